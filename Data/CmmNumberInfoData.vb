''' <summary>
''' マイナンバーファイル(M_CmmNumberInfo)
''' </summary>
Public Class CmmNumberInfoData
    Inherits DataSet

    Public Sub New()
        ' GetInsertSQL lists all fourteen columns in this order, so the real table must have every
        ' one of them. The ParameterCollection must also carry a value for each column except
        ' LastUpdateTime.
        With Tables.Add("M_CmmNumberInfo").Columns
            .Add("JimushoID", GetType(String))
            .Add("KomonsakiID", GetType(String))
            .Add("NumberID", GetType(Integer))
            .Add("HyojiID", GetType(String))
            .Add("NumberShoriID", GetType(Integer))
            .Add("DataKubun", GetType(Integer))
            .Add("Name", GetType(String))
            .Add("Address", GetType(String))
            .Add("HonninKakunin", GetType(Boolean))
            .Add("Biko", GetType(String))
            .Add("JugyoinNumberID", GetType(Integer))
            .Add("RowVersion", GetType(Integer))
            .Add("LastUpdateUserID", GetType(String))
            ' GetInsertSQL writes getdate() in place of @LastUpdateTime, so a value put here is
            ' not stored by that INSERT.
            .Add("LastUpdateTime", GetType(Date))
        End With
    End Sub

    ''' <summary>マイナンバーファイル</summary>
    Public ReadOnly Property M_CmmNumberInfo As DataTable
        Get
            Return Tables("M_CmmNumberInfo")
        End Get
    End Property

End Class
