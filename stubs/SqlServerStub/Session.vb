''' <summary>
''' One client connection of the stand-in: reads its TDS messages and answers them, running
''' the SQL on a SQLite connection of its own.
''' </summary>
Public Class Session

    Private Const PacketSize As Integer = 4096
    Private Const DoneToken As Byte = &HFD, DoneProcToken As Byte = &HFE, DoneInProcToken As Byte = &HFF
    Private Const IntN As Byte = &H26, BitN As Byte = &H68, DateTimeN As Byte = &H6F, VarChar As Byte = &HA7, NVarChar As Byte = &HE7

    ' Version 16.0, encryption not supported.
    Private Shared ReadOnly PreloginResponse As Byte() = {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2}
    ' Japanese_CI_AS: LCID 0x0411, case, kana and width ignored; varchar is Shift_JIS (code page 932).
    Private Shared ReadOnly Collation As Byte() = {&H11, &H4, &HD0, 0, 0}
    Private Shared ReadOnly Ansi As Encoding = CodePagesEncodingProvider.Instance.GetEncoding(932)
    Private Shared _lastTransaction As Long

    Private ReadOnly _client As TcpClient
    Private ReadOnly _db As SqliteConnection
    Private ReadOnly _out As New MemoryStream
    Private ReadOnly _w As New BinaryWriter(_out)
    Private _transaction As Byte()

    Public Sub New(ByVal client As TcpClient, ByVal db As SqliteConnection)
        _client = client
        _db = db
    End Sub

    ''' <summary>Answers the client's messages until it goes away.</summary>
    Public Sub Run()
        Using client As TcpClient = _client, db As SqliteConnection = _db
            Try
                db.Open()
                Do
                    Dim type As Byte
                    Dim r As BinaryReader = ReadMessage(type)
                    Select Case type
                        Case &H12 ' PRELOGIN
                            _w.Write(PreloginResponse)
                        Case &H10 ' LOGIN7: any login is accepted
                            Token(&HAD, {1, &H74, 0, 0, 4}, BVarChar("SqlServerStub"), {16, 0, 0, 0})
                            Token(&HE3, {4}, BVarChar(PacketSize.ToString), BVarChar(PacketSize.ToString))
                            Token(&HE3, {7}, BVarByte(Collation), {0})
                            Done(DoneToken, 0, 0, 0)
                        Case 1 ' SQL batch
                            SkipHeaders(r)
                            Execute(New String(r.ReadChars(CInt(r.BaseStream.Length - r.BaseStream.Position) \ 2)), New List(Of SqliteParameter), DoneToken)
                        Case 3 ' RPC
                            Rpc(r)
                        Case 14 ' transaction manager request
                            TransactionRequest(r)
                        Case 6 ' attention
                            ' Only the acknowledgement is sent. Each batch has already finished
                            ' before the next message is read, so nothing is cancelled, whereas
                            ' SQL Server stops the running request.
                            Done(DoneToken, &H20, 0, 0)
                    End Select
                    Send()
                Loop
            Catch ex As IOException
                ' The client has closed the connection.
            End Try
        End Using
    End Sub

    ''' <summary>sp_executesql: the statement, its declarations, then the parameters.</summary>
    Private Sub Rpc(ByVal r As BinaryReader)
        Dim sql As String = Nothing
        Dim params As New List(Of SqliteParameter)
        Dim index As Integer = 0

        SkipHeaders(r)
        r.ReadBytes(6) ' procedure ID (sp_executesql) and option flags
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As New String(r.ReadChars(r.ReadByte()))
            r.ReadByte() ' status flags
            Dim value As Object = ReadValue(r)
            If index = 0 Then
                sql = CStr(value)
            ElseIf index > 1 Then
                params.Add(New SqliteParameter(name, value))
            End If
            index += 1
        End While

        Execute(sql, params, DoneProcToken)
    End Sub

    ''' <summary>Begin, commit and rollback. A transaction takes SQLite's write lock when it begins.</summary>
    Private Sub TransactionRequest(ByVal r As BinaryReader)
        SkipHeaders(r)
        Dim request As Short = r.ReadInt16()
        If request = 5 Then
            Execute("BEGIN IMMEDIATE", New List(Of SqliteParameter), DoneToken,
                    Sub()
                        _transaction = BitConverter.GetBytes(Interlocked.Increment(_lastTransaction))
                        Token(&HE3, {8}, BVarByte(_transaction), {0})
                    End Sub)
        Else
            ' Any request other than begin (5) and commit (7) is run as a rollback. SQL Server
            ' also has other requests, such as save.
            Execute(If(request = 7, "COMMIT", "ROLLBACK"), New List(Of SqliteParameter), DoneToken,
                    Sub() Token(&HE3, {request + 2}, {0}, BVarByte(_transaction)))
        End If
    End Sub

    ''' <summary>
    ''' Runs the SQL and writes its result sets, then the closing DONE or DONEPROC with the rows
    ''' affected, or an ERROR when a statement fails.
    ''' </summary>
    Private Sub Execute(ByVal sql As String, ByVal params As List(Of SqliteParameter), ByVal closing As Byte, _
            Optional ByVal succeeded As Action = Nothing)
        Dim status As Short = 0
        Dim count As Long = 0

        Try
            Using cmd As SqliteCommand = _db.CreateCommand()
                cmd.CommandText = Rewrite(sql)
                cmd.Parameters.AddRange(params)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Done(If(closing = DoneProcToken, DoneInProcToken, DoneToken), &H11, &HC1, WriteRows(reader))
                        End If
                    Loop While reader.NextResult()
                    If reader.RecordsAffected >= 0 Then
                        status = &H10
                        count = reader.RecordsAffected
                    End If
                End Using
            End Using
            If succeeded IsNot Nothing Then succeeded()
        Catch ex As SqliteException
            Token(&HAA, BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CShort(ex.Message.Length)),
                  Encoding.Unicode.GetBytes(ex.Message), BVarChar("SqlServerStub"), {0}, BitConverter.GetBytes(1))
            status = 2
        End Try

        Done(closing, status, 0, count)
    End Sub

    ''' <summary>Rewrites only what SQLite lacks of the T-SQL that the library sends.</summary>
    Private Shared Function Rewrite(ByVal sql As String) As String
        ' Dropping the XLOCK hint means no row lock is taken. Exclusive access rests instead on
        ' the database-wide write lock of BEGIN IMMEDIATE, which, unlike SQL Server, also blocks
        ' transactions on other rows. A statement outside a transaction holds no lock beyond
        ' itself.
        sql = Regex.Replace(sql, "with\s*\(\s*xlock\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "getdate\(\)", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bisnull\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' Statements of one batch need no semicolon between them in T-SQL.
        Return Regex.Replace(sql, "(?<=\S\s+)(?=\b(insert|update|delete)\b)", ";", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>COLMETADATA and a ROW for each row; returns the number of rows.</summary>
    Private Function WriteRows(ByVal reader As SqliteDataReader) As Long
        Dim types(reader.FieldCount - 1) As Byte
        Dim rows As Long = 0

        _w.Write(CByte(&H81))
        _w.Write(CShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            types(i) = TdsType(reader.GetDataTypeName(i))
            _w.Write(0) ' user type
            _w.Write(CShort(1)) ' nullable
            _w.Write(types(i))
            If types(i) = VarChar OrElse types(i) = NVarChar Then
                _w.Write(CShort(8000))
                _w.Write(Collation)
            Else
                _w.Write(FixedLength(types(i)))
            End If
            _w.Write(BVarChar(reader.GetName(i)))
        Next

        While reader.Read()
            _w.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                WriteValue(types(i), If(reader.IsDBNull(i), Nothing, reader.GetValue(i)))
            Next
            rows += 1
        End While

        Return rows
    End Function

    Private Sub WriteValue(ByVal type As Byte, ByVal value As Object)
        If value Is Nothing Then
            If type = VarChar OrElse type = NVarChar Then _w.Write(&HFFFFUS) Else _w.Write(CByte(0))
            Return
        End If

        Select Case type
            Case IntN
                _w.Write(CByte(4))
                _w.Write(CInt(value))
            Case BitN
                _w.Write(CByte(1))
                _w.Write(CBool(value))
            Case DateTimeN
                Dim time As Date = Date.Parse(CStr(value), CultureInfo.InvariantCulture)
                _w.Write(CByte(8))
                _w.Write((time.Date - New Date(1900, 1, 1)).Days)
                _w.Write(CInt(time.TimeOfDay.Ticks * 3 / 100000))
            Case Else
                Dim bytes As Byte() = If(type = NVarChar, Encoding.Unicode, Ansi).GetBytes(CStr(value))
                _w.Write(CUShort(bytes.Length))
                _w.Write(bytes)
        End Select
    End Sub

    ''' <summary>A parameter value: int, bit, datetime, char, varchar or nvarchar, or NULL.</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()

        If type = VarChar OrElse type = NVarChar OrElse type = &HAF Then
            r.ReadBytes(7) ' maximum length and collation
            Dim length As UShort = r.ReadUInt16()
            If length = &HFFFF Then Return DBNull.Value
            Return If(type = NVarChar, Encoding.Unicode, Ansi).GetString(r.ReadBytes(length))
        End If

        r.ReadByte() ' maximum length
        Dim size As Byte = r.ReadByte()
        If size = 0 Then Return DBNull.Value
        Select Case type
            Case BitN
                Return r.ReadBoolean()
            Case DateTimeN
                Return New Date(1900, 1, 1).AddDays(r.ReadInt32()).AddTicks(CLng(r.ReadUInt32() * 100000 / 3))
            Case Else
                Return If(size = 8, r.ReadInt64(), r.ReadInt32())
        End Select
    End Function

    Private Shared Function TdsType(ByVal declaredType As String) As Byte
        Select Case declaredType.Split("("c)(0).ToLowerInvariant()
            Case "int", "integer"
                Return IntN
            Case "bit"
                Return BitN
            Case "datetime"
                Return DateTimeN
            Case "varchar", "char"
                Return VarChar
            Case Else
                ' Declared types not listed above, such as bigint or decimal, go out as nvarchar
                ' text, whereas SQL Server returns them in their own types.
                Return NVarChar
        End Select
    End Function

    Private Shared Function FixedLength(ByVal type As Byte) As Byte
        Return If(type = IntN, 4, If(type = BitN, 1, 8))
    End Function

    Private Sub Token(ByVal type As Byte, ByVal ParamArray parts As Byte()())
        _w.Write(type)
        _w.Write(CShort(parts.Sum(Function(part) part.Length)))
        For Each part As Byte() In parts
            _w.Write(part)
        Next
    End Sub

    Private Sub Done(ByVal token As Byte, ByVal status As Short, ByVal command As Short, ByVal count As Long)
        _w.Write(token)
        _w.Write(status)
        _w.Write(command)
        _w.Write(count)
    End Sub

    Private Shared Function BVarChar(ByVal text As String) As Byte()
        Return BVarByte(Encoding.Unicode.GetBytes(text), text.Length)
    End Function

    Private Shared Function BVarByte(ByVal bytes As Byte(), Optional ByVal length As Integer = -1) As Byte()
        Return New Byte() {CByte(If(length < 0, bytes.Length, length))}.Concat(bytes).ToArray()
    End Function

    Private Shared Sub SkipHeaders(ByVal r As BinaryReader)
        r.ReadBytes(r.ReadInt32() - 4)
    End Sub

    ''' <summary>Reads the packets of one message; returns its payload and type.</summary>
    Private Function ReadMessage(ByRef type As Byte) As BinaryReader
        Dim stream As NetworkStream = _client.GetStream()
        Dim message As New MemoryStream
        Dim header(7) As Byte

        Do
            stream.ReadExactly(header)
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            stream.ReadExactly(body)
            message.Write(body)
        Loop Until (header(1) And 1) = 1

        message.Position = 0
        Return New BinaryReader(message, Encoding.Unicode)
    End Function

    ''' <summary>Sends what was written as a tabular result, in packets of the negotiated size.</summary>
    Private Sub Send()
        Dim stream As NetworkStream = _client.GetStream()
        Dim data As Byte() = _out.ToArray()
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Dim last As Boolean

        _out.SetLength(0)
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            last = offset + size = data.Length
            stream.Write(New Byte() {4, If(last, 1, 0), (size + 8) >> 8, (size + 8) And &HFF, 0, 0, packetId Mod 256, 0})
            stream.Write(data, offset, size)
            offset += size
            packetId += 1
        Loop Until last
    End Sub

End Class
