''' <summary>
''' データベース接続
''' </summary>
Public Class Connection

    ''' <summary>サーバ設定の接続文字列で、開いていないコネクションを作る。</summary>
    ''' <param name="name">データベース名</param>
    ''' <returns>コネクション</returns>
    Public Shared Function Create(ByVal name As String) As SqlConnection
        Return New SqlConnection(ServerConfiguration.Instance.ConnectionString(name))
    End Function

End Class
