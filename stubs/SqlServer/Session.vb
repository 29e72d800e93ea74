' Part of the SQL Server stand-in (see Program.vb): one client connection's side of TDS.

''' <summary>
''' One client connection: reads TDS messages, answers each with one token stream.
''' </summary>
Public Class Session
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly folder As String
    Private db As SqliteConnection
    Private fmtOnly As Boolean
    Private browse As Boolean
    Private ReadOnly prepared As New Dictionary(Of Integer, String)
    Private Shared nextHandle As Integer
    Private descriptor As Long
    Private packetId As Byte

    Private Shared ReadOnly SetOption As New Regex("SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly FromTable As New Regex("^\s*SELECT\b.*?\bFROM\s+\[?(\w+)\]?\s*(WHERE\b|ORDER\b|$)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

    Public Sub New(ByVal client As TcpClient, ByVal folder As String)
        Me.client = client
        Me.stream = client.GetStream()
        Me.folder = folder
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Byte, message As Byte() = Nothing
            While ReadMessage(type, status, message)
                Dim output As New Tokens
                Try
                    ' A reset request clears only these two SET options here, while SQL Server's
                    ' connection reset also drops open transactions, temporary tables and every
                    ' other SET option.
                    If (status And &H18) <> 0 Then Reset()
                    Select Case type
                        Case 18 : PreLogin(output)
                        Case 16 : Login(message, output)
                        Case 1 : SqlBatch(Encoding.Unicode.GetString(AfterHeaders(message).ToArray()), output)
                        Case 3 : Rpc(New BinaryReader(AfterHeaders(message), Encoding.Unicode), output)
                        Case 14 : TransactionManager(New BinaryReader(AfterHeaders(message)), output)
                    End Select
                Catch ex As Exception
                    output = New Tokens
                    ' Every failure goes back as error 50000 with the exception's text, including
                    ' an sp_execute handle that was never prepared, where SQL Server would send
                    ' its own error number.
                    output.Error(50000, 16, ex.Message)
                    output.Done(&HFD, 2)
                End Try
                Send(output.ToArray())
            End While
        Catch ex As IOException
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ''' <summary>A pooled connection handed to a new user: the last user's SET options are dropped.</summary>
    Private Sub Reset()
        fmtOnly = False
        browse = False
    End Sub

    ''' <summary>Reads the packets of one message; False once the client has gone.</summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte, ByRef message As Byte()) As Boolean
        Dim body As New MemoryStream
        Dim header(7) As Byte
        Do
            If Not ReadFully(header) Then Return False
            If body.Length = 0 Then status = header(1)
            type = header(0)
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFully(payload) Then Return False
            body.Write(payload, 0, payload.Length)
            If (header(1) And 1) <> 0 Then Exit Do
        Loop
        message = body.ToArray()
        Return True
    End Function

    Private Function ReadFully(ByVal buffer As Byte()) As Boolean
        Dim got = 0
        While got < buffer.Length
            Dim n = stream.Read(buffer, got, buffer.Length - got)
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Sub Send(ByVal data As Byte())
        Const size As Integer = 4096 - 8
        Dim offset = 0
        Do
            Dim length = Math.Min(size, data.Length - offset)
            Dim last = offset + length = data.Length
            packetId = CByte((packetId + 1) Mod 256)
            stream.Write(New Byte() {4, CByte(If(last, 1, 0)), CByte((length + 8) \ 256), CByte((length + 8) Mod 256), 0, 0, packetId, 0}, 0, 8)
            stream.Write(data, offset, length)
            offset += length
        Loop Until offset = data.Length
    End Sub

    ''' <summary>What follows the ALL_HEADERS block that opens batches, RPCs and transaction requests.</summary>
    Private Shared Function AfterHeaders(ByVal message As Byte()) As MemoryStream
        Dim length = BitConverter.ToInt32(message, 0)
        Return New MemoryStream(message, length, message.Length - length)
    End Function

    Private Sub PreLogin(ByVal output As Tokens)
        ' VERSION, ENCRYPTION (not supported, so the login comes in clear), INSTOPT, MARS
        output.W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                   15, 0, &H7, &HD0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(ByVal message As Byte(), ByVal output As Tokens)
        Dim catalog = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), 2 * BitConverter.ToUInt16(message, 70))
        Dim file = Path.Combine(folder, catalog & ".db")
        If Not IO.File.Exists(file) Then
            output.Error(4060, 11, "Cannot open database """ & catalog & """ requested by the login. The login failed.")
            output.Done(&HFD, 2)
            Return
        End If
        db = New SqliteConnection("Data Source=" & file)
        db.Open()
        output.EnvChange(1, catalog)
        output.EnvChange(7, Tokens.Collation, New Byte() {})
        output.LoginAck()
        ' The packet size is always announced as 4096, whatever the login asked for, while SQL
        ' Server grants the client's requested size within its limits.
        output.EnvChange(4, "4096")
        output.Done(&HFD, 0)
    End Sub

    Private Sub TransactionManager(ByVal r As BinaryReader, ByVal output As Tokens)
        ' Only begin, commit and rollback act; any other transaction request just gets DONE here,
        ' and the isolation level sent with begin is ignored, where SQL Server would act on both.
        Select Case r.ReadUInt16()
            Case 5 ' begin
                Execute("BEGIN")
                descriptor += 1
                output.EnvChange(8, BitConverter.GetBytes(descriptor), New Byte() {})
            Case 7 ' commit
                Execute("COMMIT")
                output.EnvChange(9, New Byte() {}, BitConverter.GetBytes(descriptor))
            Case 8 ' rollback
                Try
                    Execute("ROLLBACK")
                Catch ex As SqliteException ' SQLite may have rolled back already
                End Try
                output.EnvChange(10, New Byte() {}, BitConverter.GetBytes(descriptor))
        End Select
        output.Done(&HFD, 0)
    End Sub

    Private Sub Execute(ByVal sql As String)
        Using cmd = db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Sub SqlBatch(ByVal text As String, ByVal output As Tokens)
        RunText(text, New Dictionary(Of String, Object), output, &HFD)
        output.Done(&HFD, 0)
    End Sub

    ''' <summary>
    ''' Runs a batch's statements in order, applying SET FMTONLY and SET NO_BROWSETABLE where they
    ''' stand. False once a statement failed: the rest of the batch is not run.
    ''' </summary>
    Private Function RunText(ByVal text As String, ByVal parameters As Dictionary(Of String, Object), ByVal output As Tokens, ByVal doneToken As Byte) As Boolean
        Dim position = 0
        For Each m As Match In SetOption.Matches(text)
            If Not RunStatements(text.Substring(position, m.Index - position), parameters, output, doneToken) Then Return False
            Dim isOn = m.Groups(2).Value.ToUpperInvariant() = "ON"
            If m.Groups(1).Value.ToUpperInvariant() = "FMTONLY" Then fmtOnly = isOn Else browse = isOn
            position = m.Index + m.Length
        Next
        Return RunStatements(text.Substring(position), parameters, output, doneToken)
    End Function

    Private Function RunStatements(ByVal text As String, ByVal parameters As Dictionary(Of String, Object), ByVal output As Tokens, ByVal doneToken As Byte) As Boolean
        For Each statement In Split(text)
            Try
                RunStatement(statement, parameters, output, doneToken)
            Catch ex As SqliteException
                output.Error(50000, 16, ex.Message)
                output.Done(doneToken, &H3)
                Return False
            End Try
        Next
        Return True
    End Function

    ''' <summary>Splits on the semicolons that stand outside quotes and brackets.</summary>
    Private Shared Function Split(ByVal text As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim start = 0, quote As Char = Nothing
        For i = 0 To text.Length - 1
            Dim c = text(i)
            If quote <> Nothing Then
                If c = quote Then quote = Nothing
            ElseIf c = "'"c Or c = """"c Then
                quote = c
            ElseIf c = "["c Then
                quote = "]"c
            ElseIf c = ";"c Then
                parts.Add(text.Substring(start, i - start)) : start = i + 1
            End If
        Next
        parts.Add(text.Substring(start))
        parts.RemoveAll(Function(p) p.Trim() = "")
        Return parts
    End Function

    Private Sub RunStatement(ByVal statement As String, ByVal parameters As Dictionary(Of String, Object), ByVal output As Tokens, ByVal doneToken As Byte)
        Dim isSelect = statement.TrimStart().StartsWith("SELECT", StringComparison.OrdinalIgnoreCase)
        If fmtOnly And Not isSelect Then
            output.Done(doneToken, &H1)
            Return
        End If
        Using cmd = db.CreateCommand()
            cmd.CommandText = statement
            For Each p In parameters
                If statement.IndexOf(p.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then cmd.Parameters.AddWithValue(p.Key, p.Value)
            Next
            Using reader = cmd.ExecuteReader()
                If reader.FieldCount = 0 Then
                    output.Done(doneToken, CUShort(If(reader.RecordsAffected >= 0, &H11, &H1)), 0, Math.Max(reader.RecordsAffected, 0))
                    Return
                End If
                Dim rows As New List(Of Object())
                While Not fmtOnly AndAlso reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    For i = 0 To reader.FieldCount - 1
                        Try
                            values(i) = reader.GetValue(i)
                        Catch ex As FormatException ' a datetime kept in another text form
                            values(i) = reader.GetString(i)
                        End Try
                    Next
                    rows.Add(values)
                End While
                Dim columns = Describe(reader, statement, rows)
                output.ColMetadata(columns)
                If browse Then
                    Dim table = columns.Find(Function(c) c.Table IsNot Nothing)
                    If table IsNot Nothing Then output.BrowseInfo(table.Table, columns)
                End If
                For Each values In rows
                    output.Row(columns, values)
                Next
                output.Done(doneToken, &H11, &HC1, rows.Count)
            End Using
        End Using
    End Sub

    ''' <summary>The columns of a result; for a single-table SELECT, which table each comes from and which are its keys.</summary>
    Private Function Describe(ByVal reader As SqliteDataReader, ByVal statement As String, ByVal rows As List(Of Object())) As List(Of Column)
        ' Table and key columns are found only for a single-table SELECT that FromTable matches,
        ' while SQL Server's browse mode also names the tables of a join.
        Dim tableColumns As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Dim m = FromTable.Match(statement)
        If m.Success Then
            Using cmd = db.CreateCommand()
                cmd.CommandText = "PRAGMA table_info(" & m.Groups(1).Value & ")"
                Using info = cmd.ExecuteReader()
                    While info.Read()
                        tableColumns(info.GetString(1)) = Convert.ToInt64(info.GetValue(5)) > 0
                    End While
                End Using
            End Using
        End If
        Dim columns As New List(Of Column)
        For i = 0 To reader.FieldCount - 1
            Dim sample As Object = Nothing
            For Each values In rows
                If Not TypeOf values(i) Is DBNull Then sample = values(i) : Exit For
            Next
            Dim column As New Column(reader.GetName(i), reader.GetDataTypeName(i), sample)
            If tableColumns.ContainsKey(column.Name) Then
                column.Table = m.Groups(1).Value
                column.IsKey = tableColumns(column.Name)
            End If
            columns.Add(column)
        Next
        Return columns
    End Function

    ''' <summary>sp_executesql, and sp_prepexec and sp_execute for prepared commands.</summary>
    Private Sub Rpc(ByVal r As BinaryReader, ByVal output As Tokens)
        Dim nameLength = r.ReadUInt16()
        Dim procedure = If(nameLength = &HFFFF, r.ReadUInt16().ToString(), New String(r.ReadChars(nameLength)))
        ' The option flags are read and ignored, so a request to leave out the metadata still gets
        ' it, unlike SQL Server.
        r.ReadUInt16()
        Dim names As New List(Of String), values As New List(Of Object)
        While r.BaseStream.Position < r.BaseStream.Length
            names.Add(New String(r.ReadChars(r.ReadByte())))
            ' Each parameter's status byte is dropped, so output parameters other than
            ' sp_prepexec's handle never come back, unlike SQL Server.
            r.ReadByte()
            values.Add(ReadValue(r))
        End While
        Dim parameters As New Dictionary(Of String, Object)
        Dim first As Integer
        Dim text As String = Nothing
        Dim handle As Integer
        ' Only sp_executesql, sp_prepexec and sp_execute run here, matched by procedure id;
        ' sp_unprepare and the other system procedures get error 2812, and a procedure sent by
        ' name is not looked up as SQL Server would.
        Select Case procedure
            Case "10" : text = CStr(values(0)) : first = 2 ' sp_executesql
            Case "13" ' sp_prepexec: @handle output, @params, @stmt
                handle = Threading.Interlocked.Increment(nextHandle)
                prepared(handle) = CStr(values(2))
                text = CStr(values(2))
                first = 3
            Case "12" : text = prepared(CInt(values(0))) : first = 1 ' sp_execute
            Case Else
                output.Error(2812, 16, "Could not find stored procedure '" & procedure & "'.")
                output.Done(&HFE, 2)
                Return
        End Select
        For i = first To names.Count - 1
            parameters(names(i)) = values(i)
        Next
        Dim ok = text Is Nothing OrElse RunText(text, parameters, output, &HFF)
        output.ReturnStatus(If(ok, 0, 1))
        If handle <> 0 Then output.ReturnValue(0, names(0), handle)
        output.Done(&HFE, CUShort(If(ok, 0, 2)))
    End Sub

    ''' <summary>Reads a parameter's TYPE_INFO and value, as a value SQLite can bind.</summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim bytes = r.ReadBytes(length)
                Select Case type
                    Case &H26
                        Return If(length = 1, bytes(0), If(length = 2, BitConverter.ToInt16(bytes, 0), If(length = 4, BitConverter.ToInt32(bytes, 0), BitConverter.ToInt64(bytes, 0))))
                    Case &H68 : Return CLng(bytes(0))
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(bytes, 0)), BitConverter.ToDouble(bytes, 0))
                    Case Else
                        Dim d = Column.Epoch.AddDays(BitConverter.ToInt32(bytes, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytes, 4) / 0.3))
                        Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
                End Select
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, BIGVARCHAR, BIGCHAR
                Dim maxLength = r.ReadUInt16()
                r.ReadBytes(5)
                Dim textEncoding = If(type = &HE7 Or type = &HEF, Encoding.Unicode, Tokens.Ansi)
                If maxLength = &HFFFF Then ' varchar(max): partly length-prefixed chunks
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim data As New MemoryStream
                    Do
                        Dim chunk = r.ReadUInt32()
                        If chunk = 0 Then Exit Do
                        data.Write(r.ReadBytes(CInt(chunk)), 0, CInt(chunk))
                    Loop
                    Return textEncoding.GetString(data.ToArray())
                End If
                Dim length = r.ReadUInt16()
                Return If(length = &HFFFF, DBNull.Value, CObj(textEncoding.GetString(r.ReadBytes(length))))
            Case &H63, &H23 ' NTEXT, TEXT
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length = r.ReadInt32()
                Return If(length = -1, DBNull.Value, CObj(If(type = &H63, Encoding.Unicode, Tokens.Ansi).GetString(r.ReadBytes(length))))
            Case Else
                ' Decimal, binary, uniqueidentifier, time2-style date types and the other
                ' parameter types that SQL Server accepts are refused here.
                Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2"))
        End Select
    End Function
End Class
