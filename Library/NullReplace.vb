''' <summary>
''' DBNull・Nothing を既定値に置き換える
''' </summary>
Public Class NullReplace

    ''' <summary>DBNull・Nothing は 0、それ以外は Integer に変換して返す。</summary>
    ''' <param name="value">値</param>
    Public Shared Function NInt(ByVal value As Object) As Integer
        Return If(IsNull(value), 0, CInt(value))
    End Function

    ''' <summary>DBNull・Nothing は False、それ以外は Boolean に変換して返す。</summary>
    ''' <param name="value">値</param>
    Public Shared Function NBool(ByVal value As Object) As Boolean
        Return If(IsNull(value), False, CBool(value))
    End Function

    ''' <summary>DBNull・Nothing は空文字、それ以外は String に変換して返す。</summary>
    ''' <param name="value">値</param>
    Public Shared Function NStr(ByVal value As Object) As String
        Return If(IsNull(value), String.Empty, CStr(value))
    End Function

    Private Shared Function IsNull(ByVal value As Object) As Boolean
        Return value Is Nothing OrElse IsDBNull(value)
    End Function

End Class
