' Stand-in for Microsoft SQL Server, for tests and tries only. It speaks the little of TDS that
' System.Data.SqlClient needs: PRELOGIN (no encryption), LOGIN7 (user sa with the password given at
' start, a database <name> made as a SQLite file from <name>.sql in the script folder) and SQL_BATCH,
' which runs on that SQLite file through System.Data.SQLite and answers with typed columns and rows.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions

Public Class SqlServerStub
    Inherits TcpStub

    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly password As String
    Private ReadOnly scriptFolder As String
    Private ReadOnly databaseFiles As New Dictionary(Of String, String)

    Public Sub New(port As Integer, password As String, scriptFolder As String)
        MyBase.New(port)
        Me.password = password
        Me.scriptFolder = scriptFolder
    End Sub

    Protected Overrides Sub Serve(client As TcpClient)
        Dim db As SQLiteConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                ' Only PRELOGIN, LOGIN7 and SQL_BATCH messages get an answer. Any other message
                ' type is read and left unanswered, including RPC, attention and transaction
                ' manager requests, whereas SQL Server replies to each.
                Select Case type
                    Case &H12 ' PRELOGIN: VERSION, ENCRYPTION (not supported), INSTOPT (ok), MARS (off)
                        Send(stream, New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                 12, 0, 7, &HD0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7
                        db = Login(stream, message)
                        If db Is Nothing Then Exit Do
                    Case &H1 ' SQL_BATCH, after its ALL_HEADERS
                        Dim headers As Integer = BitConverter.ToInt32(message, 0)
                        Send(stream, RunBatch(db, Encoding.Unicode.GetString(message, headers, message.Length - headers)))
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

    ' Reads one message, joining its packets; Nothing when the client has gone.
    Private Shared Function ReadMessage(stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadExactly(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body As Byte() = ReadExactly(stream, (CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ' Sends a reply as packets of type 4 of at most 4096 bytes.
    Private Shared Sub Send(stream As Stream, data As Byte())
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(4088, data.Length - offset)
            Dim last As Boolean = offset + size = data.Length
            Dim length As Integer = size + 8
            Dim packet As Byte() = {4, CByte(If(last, 1, 0)), CByte(length >> 8), CByte(length And &HFF), 0, 0, id, 0}
            stream.Write(packet, 0, 8)
            stream.Write(data, offset, size)
            offset += size
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Function Login(stream As Stream, message As Byte()) As SQLiteConnection
        Dim user As String = LoginString(message, 40)
        Dim database As String = LoginString(message, 68)
        ' The protocol sends the password with its nibbles swapped and XORed with A5.
        Dim passwordBytes As Byte() = New Byte(BitConverter.ToUInt16(message, 46) * 2 - 1) {}
        For i As Integer = 0 To passwordBytes.Length - 1
            Dim b As Integer = message(BitConverter.ToUInt16(message, 44) + i) Xor &HA5
            passwordBytes(i) = CByte(((b << 4) Or (b >> 4)) And &HFF)
        Next
        Dim reply As New BinaryWriter(New MemoryStream())
        If user <> "sa" OrElse Encoding.Unicode.GetString(passwordBytes) <> password Then
            ErrorToken(reply, 18456, 14, "Login failed for user '" & user & "'.")
        ElseIf Not File.Exists(Path.Combine(scriptFolder, database & ".sql")) Then
            ErrorToken(reply, 4060, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
        Else
            EnvChange(reply, 1, Encoding.Unicode.GetBytes(database))
            EnvChange(reply, 7, Collation)
            EnvChange(reply, 4, Encoding.Unicode.GetBytes("4096"))
            reply.Write(CByte(&HAD)) ' LOGINACK: SQL, TDS 7.4, program name, version 12.0.2000
            reply.Write(CShort(1 + 4 + 1 + 14 + 4))
            reply.Write(New Byte() {1, &H74, 0, 0, 4})
            BVarchar(reply, "sqlstub")
            reply.Write(New Byte() {12, 0, 7, &HD0})
            Done(reply, 0, 0)
            Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
            Dim db As New SQLiteConnection("Data Source=" & DatabaseFile(database))
            db.Open()
            Return db
        End If
        Done(reply, 2, 0)
        Send(stream, CType(reply.BaseStream, MemoryStream).ToArray())
        Return Nothing
    End Function

    Private Shared Function LoginString(message As Byte(), position As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, position), BitConverter.ToUInt16(message, position + 2) * 2)
    End Function

    ' Each database is made once per start from its script, in a new SQLite file.
    Private Function DatabaseFile(database As String) As String
        SyncLock databaseFiles
            If Not databaseFiles.ContainsKey(database) Then
                Dim file As String = Path.GetTempFileName()
                Using conn As New SQLiteConnection("Data Source=" & file), cmd As SQLiteCommand = conn.CreateCommand()
                    conn.Open()
                    cmd.CommandText = IO.File.ReadAllText(Path.Combine(scriptFolder, database & ".sql"))
                    cmd.ExecuteNonQuery()
                End Using
                databaseFiles(database) = file
            End If
            Return databaseFiles(database)
        End SyncLock
    End Function

    Private Shared Function RunBatch(db As SQLiteConnection, sql As String) As Byte()
        Dim reply As New BinaryWriter(New MemoryStream())
        Try
            ' The batch text reaches SQLite unchanged, so T-SQL that SQLite does not accept fails
            ' here even where SQL Server would run it. NextResult is never called, so the reply
            ' carries at most one result set.
            Using cmd As New SQLiteCommand(sql, db), reader As SQLiteDataReader = cmd.ExecuteReader()
                Dim rows As New List(Of Object())
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
                If reader.FieldCount = 0 Then
                    Done(reply, &H10, reader.RecordsAffected)
                Else
                    Dim kinds(reader.FieldCount - 1) As String
                    Dim scales(reader.FieldCount - 1) As Integer
                    reply.Write(CByte(&H81)) ' COLMETADATA
                    reply.Write(CShort(reader.FieldCount))
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim declared As String = reader.GetDataTypeName(i).ToLowerInvariant()
                        kinds(i) = Kind(declared, If(rows.Count > 0, rows(0)(i), Nothing))
                        Dim scale As Match = Regex.Match(declared, ",\s*(\d+)")
                        scales(i) = If(scale.Success, CInt(scale.Groups(1).Value), 4)
                        reply.Write(0I) ' user type
                        reply.Write(CShort(1)) ' nullable
                        Select Case kinds(i)
                            Case "int" : reply.Write(New Byte() {&H26, 4})
                            Case "decimal" : reply.Write(New Byte() {&H6A, 17, 38, CByte(scales(i))})
                            Case "real" : reply.Write(New Byte() {&H6D, 4})
                            Case "float" : reply.Write(New Byte() {&H6D, 8})
                            Case Else
                                reply.Write(CByte(&HE7))
                                reply.Write(CShort(8000))
                                reply.Write(Collation)
                        End Select
                        BVarchar(reply, reader.GetName(i))
                    Next
                    For Each values As Object() In rows
                        reply.Write(CByte(&HD1)) ' ROW
                        For i As Integer = 0 To values.Length - 1
                            WriteValue(reply, kinds(i), scales(i), values(i))
                        Next
                    Next
                    Done(reply, &H10, rows.Count)
                End If
            End Using
        Catch ex As SQLiteException
            ' Every SQLite failure is reported as error 50000 with severity 16, whatever its
            ' cause; SQL Server gives each kind of failure its own number.
            ErrorToken(reply, 50000, 16, ex.Message)
            Done(reply, 2, 0)
        End Try
        Return CType(reply.BaseStream, MemoryStream).ToArray()
    End Function

    ' The type on the wire, from the SQLite declared type, else from the value (count(*) and other expressions).
    Private Shared Function Kind(declared As String, sample As Object) As String
        If declared = "" Then declared = If(TypeOf sample Is Long, "int", If(TypeOf sample Is Double, "float", "nvarchar"))
        If declared.Contains("int") Then Return "int"
        If declared.Contains("dec") OrElse declared.Contains("num") OrElse declared.Contains("money") Then Return "decimal"
        If declared.StartsWith("real") Then Return "real"
        If declared.StartsWith("float") OrElse declared.StartsWith("double") Then Return "float"
        Return "nvarchar"
    End Function

    Private Shared Sub WriteValue(reply As BinaryWriter, kind As String, scale As Integer, value As Object)
        If value Is Nothing OrElse IsDBNull(value) Then
            If kind = "nvarchar" Then reply.Write(CShort(-1)) Else reply.Write(CByte(0))
            Return
        End If
        Select Case kind
            Case "int"
                reply.Write(CByte(4))
                reply.Write(CInt(value))
            Case "decimal"
                Dim d As Decimal = Math.Round(CDec(value), scale)
                Dim bits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(10 ^ scale)))
                reply.Write(CByte(17))
                reply.Write(CByte(If(d < 0, 0, 1)))
                reply.Write(bits(0))
                reply.Write(bits(1))
                reply.Write(bits(2))
                reply.Write(0I)
            Case "real"
                reply.Write(CByte(4))
                reply.Write(CSng(value))
            Case "float"
                reply.Write(CByte(8))
                reply.Write(CDbl(value))
            Case Else
                Dim text As Byte() = Encoding.Unicode.GetBytes(value.ToString())
                reply.Write(CShort(text.Length))
                reply.Write(text)
        End Select
    End Sub

    Private Shared Sub EnvChange(reply As BinaryWriter, type As Byte, value As Byte())
        reply.Write(CByte(&HE3))
        reply.Write(CShort(3 + value.Length))
        reply.Write(type)
        reply.Write(CByte(If(type = 7, value.Length, value.Length \ 2)))
        reply.Write(value)
        reply.Write(CByte(0))
    End Sub

    Private Shared Sub ErrorToken(reply As BinaryWriter, number As Integer, severity As Byte, text As String)
        reply.Write(CByte(&HAA))
        reply.Write(CShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + 14 + 1 + 4))
        reply.Write(number)
        reply.Write(CByte(1)) ' state
        reply.Write(severity)
        reply.Write(CShort(text.Length))
        reply.Write(Encoding.Unicode.GetBytes(text))
        BVarchar(reply, "sqlstub")
        BVarchar(reply, "")
        reply.Write(1I) ' line
    End Sub

    Private Shared Sub Done(reply As BinaryWriter, status As Short, count As Long)
        reply.Write(CByte(&HFD))
        reply.Write(status)
        reply.Write(CShort(0))
        reply.Write(count)
    End Sub

    Private Shared Sub BVarchar(reply As BinaryWriter, text As String)
        reply.Write(CByte(text.Length))
        reply.Write(Encoding.Unicode.GetBytes(text))
    End Sub
End Class
