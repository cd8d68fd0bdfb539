''' <summary>
''' 文字列操作
''' </summary>
Public Class Strings

    Private Shared ReadOnly ShiftJis As Encoding = GetShiftJis()

    Private Shared Function GetShiftJis() As Encoding
        ' Without this provider, .NET Core and later cannot supply code page 932, and GetEncoding
        ' throws.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(932)
    End Function

    ''' <summary>
    ''' Shift_JIS のバイト数で数えた Mid。切り取りで分かれる全角文字は含めない。
    ''' </summary>
    ''' <param name="value">文字列</param>
    ''' <param name="start">開始位置(バイト、1 から)</param>
    ''' <param name="length">長さ(バイト)</param>
    ''' <returns>切り取った文字列</returns>
    Public Shared Function MidB(ByVal value As String, ByVal start As Integer, ByVal length As Integer) As String
        Dim result As New StringBuilder
        Dim position As Integer = 1

        For Each c As Char In value
            Dim size As Integer = ShiftJis.GetByteCount(c.ToString)
            ' A character is kept only when its whole byte span lies in [start, start + length).
            ' Example with "aあb", start 2, length 2: a at byte 1 is too early; あ covers bytes 2–3
            ' and 2 + 2 ≤ 4, so it is kept; b at byte 4 ends past 4. The result is "あ". With start
            ' 3 the result is "b" instead.
            If position >= start AndAlso position + size <= start + length Then
                result.Append(c)
            End If
            position += size
        Next

        Return result.ToString
    End Function

End Class
