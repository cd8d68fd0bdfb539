' Hands out sequential numbers from two counter tables inside the caller's transaction. GetNumber
' keeps one counter per office and KomonsakiID, and GetLogNumber keeps one per office and year.
' Each method reads the counter row under an exclusive lock and works out the next value from the
' current, start and end numbers and the loop flag. It then reuses the same command to write that
' value back, or inserts a fresh row starting at 1 when none exists. For an existing row the lock
' lasts until the caller commits or rolls back, so concurrent callers in other transactions wait
' instead of drawing the same number.
Imports System.Data.SqlClient
Imports Jalnorex.Pap05.Framework.Library.Attribute
Imports Jalnorex.Pap05.Framework.Library
Imports Jalnorex.Pap05.Framework.Data

''' <summary>
''' マイナンバー採番Dac
''' </summary>
<ClassVersionAttribute("11.1.0")> _
Public Class MyNumberSaibanDac

    ''' <summary>
    ''' マイナンバーIDの採番を行う。
    ''' </summary>
    ''' <param name="userContext">ユーザコンテキスト</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <returns>採番した番号</returns>
    Public Function GetNumber(ByVal userContext As UserContextData, ByVal con As SqlConnection, ByVal trans As SqlTransaction) As Integer

        ' The command and reader are declared outside the Try blocks so the Finally clauses can
        ' close and dispose whichever of them was created.
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader
        Try
            cmd = con.CreateCommand()
            cmd.CommandType = CommandType.Text
            ' The timeout comes from server configuration under the Pap05DB entry; GetLogNumber
            ' uses the NMLogDB entry instead.
            cmd.CommandTimeout = ServerConfiguration.Instance.CommandTimeout("Pap05DB")

            'M_CmmNumberSaibanListから１レコードをロック付きで読込む
            cmd.CommandText = _
            "select " & _
            "JimushoID ," & _
            "NumberKey, " & _
            "CurrentNumber, " & _
            "StartNumber, " & _
            "EndNumber, " & _
            "LoopFlg " & _
            "from M_CmmNumberSaibanList with (XLock) " & _
            "where JimushoID = @JimushoID " & _
            "and KomonsakiID = @KomonsakiID " & _
            "and NumberKey = 'NumberID'"

            ' These two parameters stay on the command and are reused unchanged by the UPDATE or
            ' INSERT issued later through the same command, so their names must match in all three
            ' statements.
            cmd.Parameters.Add("@JimushoID", SqlDbType.VarChar, 10)
            cmd.Parameters.Add("@KomonsakiID", SqlDbType.Char, 5)

            cmd.Parameters("@JimushoID").Value = userContext.JimushoID
            cmd.Parameters("@KomonsakiID").Value = userContext.Komonsaki.KomonsakiID
            ' The command must be enlisted in the caller's transaction; the XLock hint then keeps
            ' the row locked until that transaction ends, which serialises numbering for this
            ' office and KomonsakiID.
            cmd.Transaction = trans

            Try

                reader = cmd.ExecuteReader()
                Dim CurrentNo As Integer    '現在の番号

                ' Only the first returned row is read. Worked cases with start 1 and end
                ' 999999999: current 0 gives 1, current 41 gives 42, and current 999999999 gives 1
                ' when LoopFlg is true and throws otherwise.
                If reader.HasRows = True Then
                    reader.Read()

                    'レコードがある場合
                    If NullReplace.NInt(reader("CurrentNumber")) < NullReplace.NInt(reader("StartNumber")) Then

                        '現在の番号<開始番号
                        '付番→開始番号
                        CurrentNo = NullReplace.NInt(reader("StartNumber"))

                    ElseIf NullReplace.NInt(reader("EndNumber")) <= NullReplace.NInt(reader("CurrentNumber")) Then

                        '終了番号<=現在の番号
                        'ループ可能な場合、デフォルトに戻す
                        If NullReplace.NBool(reader("LoopFlg")) = True Then
                            '付番→開始番号
                            CurrentNo = NullReplace.NInt(reader("StartNumber"))
                        Else
                            'ループ不可能な場合
                            Throw New Pap05InvalidOperationException("マイナンバー採番中にエラーが発生しました。")
                        End If
                    Else
                        '現在の番号=現在の番号+1
                        CurrentNo = NullReplace.NInt(reader("CurrentNumber")) + 1

                    End If

                    ' The select text is replaced by an UPDATE on the same command, so the
                    ' existing @JimushoID and @KomonsakiID parameters carry over and the row
                    ' locked above is the one written.
                    cmd.CommandText = "UPDATE M_CmmNumberSaibanList SET CurrentNumber = @CurrentNumber, " & _
                            "LastUpdateUserID = @UserID, LastUpdateTime = getdate() " & _
                            " WHERE (JimushoID = @JimushoID) " & _
                            "and (KomonsakiID = @KomonsakiID) " & _
                            "and (NumberKey = 'NumberID') "

                    ' These parameters are added only in this branch because the INSERT in the
                    ' other branch needs nothing beyond the two key parameters.
                    cmd.Parameters.Add("@UserID", SqlDbType.VarChar, 80)
                    cmd.Parameters.Add("@CurrentNumber", SqlDbType.Int)


                    cmd.Parameters("@UserID").Value = userContext.User.UserID
                    cmd.Parameters("@CurrentNumber").Value = CurrentNo

                Else
                    '開始番号を付番して返す

                    'レコードがない場合、新規登録
                    cmd.CommandText = "INSERT INTO M_CmmNumberSaibanList(JimushoID,KomonsakiID,NumberKey,CurrentNumber,StartNumber,EndNumber,LoopFlg) " & _
                        "VALUES(@JimushoID,@KomonsakiID,'NumberID',1,1,999999999,'0') "

                    '付番→開始番号
                    CurrentNo = 1

                End If
                ' When no row exists, the INSERT text set in the other branch creates the counter
                ' with current and start 1, end 999999999 and LoopFlg '0', and 1 is returned. The
                ' reader must be closed before ExecuteNonQuery because the connection does not run
                ' another command while a reader on it is open, unless multiple active result sets
                ' are enabled.
                reader.Close()

                cmd.ExecuteNonQuery()
                ' The number is returned only after the write succeeds; if ExecuteNonQuery fails,
                ' the SqlException is wrapped and no number is handed out.
                Return CurrentNo

            Catch exSql As SqlException

                ' Database errors from the read or the write are wrapped with a fixed message and
                ' the original as inner exception.
                Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)

            Catch ex As Pap05InvalidOperationException

                ' The exhausted-counter error is rethrown as a new exception with the same
                ' message, keeping the original as its inner exception.
                Throw New Pap05InvalidOperationException(ex.Message, ex)

            Finally

                ' Closes the reader on every exit path, including exceptions thrown before the
                ' explicit Close above.
                If reader IsNot Nothing Then
                    reader.Close()
                End If

            End Try

        Catch exSql As SqlException

            Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)

        Catch ex As Pap05InvalidOperationException

            Throw New Pap05InvalidOperationException(ex.Message, ex)

        Finally

            '終了処理
            If cmd IsNot Nothing Then
                ' Disposing the command leaves the connection and transaction open; both remain
                ' the caller's to finish.
                cmd.Dispose()
            End If

        End Try

    End Function

    ''' <summary>
    ''' マイナンバー採番ログIDの採番を行う。
    ''' </summary>
    ''' <param name="userContext">ユーザコンテキスト</param>
    ''' <param name="nendo">採番年度</param>
    ''' <param name="con">コネクション</param>
    ''' <param name="trans">トランザクション</param>
    ''' <returns>採番した番号</returns>
    Public Function GetLogNumber(ByVal userContext As UserContextData, ByVal nendo As Integer, _
                                 ByVal con As SqlConnection, ByVal trans As SqlTransaction) As Integer

        ' Same flow as GetNumber, but the counter row is keyed by office, NumberKey 'NumberLogID'
        ' and year (Nendo) with no KomonsakiID. The first call for a new year therefore inserts a
        ' new row and returns 1.
        Dim reader As SqlDataReader
        Dim cmd As SqlCommand
        Try
            cmd = con.CreateCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = ServerConfiguration.Instance.CommandTimeout("NMLogDB")

            'M_CmmNumberLogSaibanListから１レコードをロック付きで読込む
            cmd.CommandText = _
            "select " & _
            "JimushoID ," & _
            "NumberKey, " & _
            "CurrentNumber, " & _
            "StartNumber, " & _
            "EndNumber," & _
            "LoopFlg " & _
            "from M_CmmNumberLogSaibanList with (XLock) " & _
            "where JimushoID = @JimushoID " & _
            "and NumberKey = 'NumberLogID' " & _
            "and Nendo = @Nendo "

            cmd.Parameters.Add("@JimushoID", SqlDbType.VarChar, 10)
            ' The year parameter stays on the command and is reused by the UPDATE and INSERT
            ' below.
            cmd.Parameters.Add("@Nendo", SqlDbType.Int)

            cmd.Parameters("@JimushoID").Value = userContext.JimushoID
            cmd.Parameters("@Nendo").Value = nendo
            cmd.Transaction = trans

            Try

                reader = cmd.ExecuteReader()

                Dim CurrentNo As Integer

                ' Same next-value rule as GetNumber: for example start 1, end 999999999 and
                ' current 7 give 8.
                If reader.HasRows = True Then
                    reader.Read()

                    'レコードがある場合
                    If NullReplace.NInt(reader("CurrentNumber")) < NullReplace.NInt(reader("StartNumber")) Then

                        '現在の番号<開始番号
                        '付番→開始番号
                        CurrentNo = NullReplace.NInt(reader("StartNumber"))

                    ElseIf NullReplace.NInt(reader("EndNumber")) <= NullReplace.NInt(reader("CurrentNumber")) Then

                        '終了番号<=現在の番号
                        'ループ可能な場合、デフォルトに戻す
                        If NullReplace.NBool(reader("LoopFlg")) = True Then
                            '付番→開始番号
                            CurrentNo = NullReplace.NInt(reader("StartNumber"))
                        Else
                            'ループ不可能な場合
                            Throw New Pap05InvalidOperationException("マイナンバー採番中にエラーが発生しました。")
                        End If
                    Else
                        '現在の番号=現在の番号+1
                        CurrentNo = NullReplace.NInt(reader("CurrentNumber")) + 1

                    End If

                    ' Reuses the locked row's key parameters; the WHERE clause must keep matching
                    ' the select's filters or a different row would be updated.
                    cmd.CommandText = "UPDATE M_CmmNumberLogSaibanList SET CurrentNumber = @CurrentNumber, " & _
                           "LastUpdateUserID = @UserID, LastUpdateTime = getdate()" & _
                            " WHERE (JimushoID = @JimushoID) " & _
                           "and (NumberKey = 'NumberLogID') " & _
                           "and (Nendo = @Nendo)"

                    cmd.Parameters.Add("@UserID", SqlDbType.VarChar, 80)
                    cmd.Parameters.Add("@CurrentNumber", SqlDbType.Int)


                    cmd.Parameters("@UserID").Value = userContext.User.UserID
                    cmd.Parameters("@CurrentNumber").Value = CurrentNo

                Else
                    '開始番号を付番して返す

                    'レコードがない場合、新規登録
                    cmd.CommandText = "INSERT INTO M_CmmNumberLogSaibanList(JimushoID,NumberKey,Nendo,CurrentNumber,StartNumber,EndNumber,LoopFlg) " & _
                        "VALUES(@JimushoID,'NumberLogID',@Nendo,1,1,999999999,'0') "

                    '付番→開始番号
                    CurrentNo = 1

                End If
                ' The reader is closed before the write on the same connection, as in GetNumber.
                reader.Close()
                cmd.ExecuteNonQuery()
                Return CurrentNo


            Catch exSql As SqlException

                Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)

            Catch ex As Pap05InvalidOperationException

                Throw New Pap05InvalidOperationException(ex.Message, ex)

            Finally

                If reader IsNot Nothing Then
                    reader.Close()
                End If

            End Try

        Catch exSql As SqlException

            Throw New Pap05DBException("データベースアクセス時にエラーが発生しました。", exSql)

        Catch ex As Pap05InvalidOperationException

            Throw New Pap05InvalidOperationException(ex.Message, ex)

        Finally

            '終了処理
            If cmd IsNot Nothing Then
                cmd.Dispose()
            End If

        End Try

    End Function

End Class
