''' <summary>
''' マイナンバー基本ファイル(M_CmmNumberBasicInfo)
''' </summary>
Public Class CmmNumberBasicInfoData
    Inherits DataSet

    Public Sub New()
        ' DacBase.ExecSelect fills Tables(0), which is this table because it is the only one.
        ' GetInsertSQL and GetSelectSQL take their column lists from these six columns.
        With Tables.Add("M_CmmNumberBasicInfo").Columns
            .Add("JimushoID", GetType(String))
            .Add("KomonsakiID", GetType(String))
            .Add("NumberID", GetType(Integer))
            ' Holds the form made by MyNumber.NumberEncoder (Base64 of the UTF-8 bytes), not the
            ' typed number.
            .Add("Number", GetType(String))
            .Add("LastUpdateUserID", GetType(String))
            .Add("LastUpdateTime", GetType(Date))
        End With
    End Sub

    ''' <summary>マイナンバー基本ファイル</summary>
    Public ReadOnly Property M_CmmNumberBasicInfo As DataTable
        Get
            Return Tables("M_CmmNumberBasicInfo")
        End Get
    End Property

End Class
