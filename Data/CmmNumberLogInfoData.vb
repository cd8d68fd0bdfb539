''' <summary>
''' マイナンバーログ情報(M_CmmNumberLogInfo)
''' </summary>
Public Class CmmNumberLogInfoData
    Inherits DataSet

    Public Sub New()
        ' This is the DataSet's only table, so ExecSelect fills it as Tables(0). GetSelectSQL
        ' selects exactly these seven columns, and an INSERT from GetInsertSQL names them all.
        With Tables.Add("M_CmmNumberLogInfo").Columns
            .Add("JimushoID", GetType(String))
            .Add("Nendo", GetType(Integer))
            .Add("NumberLogID", GetType(Integer))
            .Add("KomonsakiID", GetType(String))
            .Add("NumberID", GetType(Integer))
            .Add("LastUpdateUserID", GetType(String))
            ' Inserts made through GetInsertSQL get getdate() here, so the time comes from the
            ' database server.
            .Add("LastUpdateTime", GetType(Date))
        End With
    End Sub

    ''' <summary>マイナンバーログ情報</summary>
    Public ReadOnly Property M_CmmNumberLogInfo As DataTable
        Get
            Return Tables("M_CmmNumberLogInfo")
        End Get
    End Property

End Class
