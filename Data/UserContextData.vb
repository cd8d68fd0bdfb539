''' <summary>
''' ユーザコンテキスト(事務所・所属・ユーザ)
''' </summary>
Public Class UserContextData

    ''' <summary>事務所ID</summary>
    Public Property JimushoID As String

    ''' <summary>所属</summary>
    Public Property Komonsaki As New KomonsakiData

    ''' <summary>ユーザ</summary>
    Public Property User As New UserData

    ''' <summary>所属</summary>
    Public Class KomonsakiData
        ''' <summary>所属ID</summary>
        Public Property KomonsakiID As String
    End Class

    ''' <summary>ユーザ</summary>
    Public Class UserData
        ''' <summary>ユーザID</summary>
        Public Property UserID As String
    End Class

End Class
