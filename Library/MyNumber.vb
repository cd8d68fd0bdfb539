''' <summary>
''' マイナンバーの保存形式(M_CmmNumberBasicInfo.Number)への変換
''' </summary>
Public Class MyNumber

    ''' <summary>マイナンバーを保存形式(UTF-8 のバイトの Base64)にする。</summary>
    ''' <param name="number">マイナンバー</param>
    ''' <returns>保存形式</returns>
    Public Shared Function NumberEncoder(ByVal number As String) As String
        ' Each digit is one UTF-8 byte, so a 12-digit number gives 12 bytes and 16 Base64
        ' characters. Nothing makes GetBytes throw ArgumentNullException.
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(number))
    End Function

    ''' <summary>保存形式からマイナンバーに戻す。戻せないときは空文字。</summary>
    ''' <param name="text">保存形式</param>
    ''' <returns>マイナンバー</returns>
    Public Shared Function NumberDecoder(ByVal text As String) As String
        Try
            Return Encoding.UTF8.GetString(Convert.FromBase64String(text))
        Catch ex As FormatException
            ' Only malformed Base64 comes back empty. Nothing still throws ArgumentNullException,
            ' and bytes that are not valid UTF-8 decode with replacement characters rather than an
            ' empty string.
            Return String.Empty
        End Try
    End Function

End Class
