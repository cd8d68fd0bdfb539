''' <summary>
''' データベースアクセス時の例外
''' </summary>
Public Class Pap05DBException
    Inherits Exception

    ''' <param name="message">メッセージ</param>
    ''' <param name="innerException">元の例外</param>
    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

End Class
