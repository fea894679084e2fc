' Starts the stand-ins for tests and tries: the SQL Server stand-in and, when a port follows, the DDNS stand-in.
' stubs.exe <sqlPort> <saPassword> <scriptFolder> [<ddnsPort> [<user> <password> <address>]...]
Module Program
    Sub Main(args As String())
        Dim sql As New SqlServerStub(CInt(args(0)), args(1), args(2))
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & sql.Port)
        If args.Length > 3 Then
            Dim users As New Dictionary(Of String, String())
            For i As Integer = 4 To args.Length - 3 Step 3
                users(args(i)) = New String() {args(i + 1), args(i + 2)}
            Next
            Dim ddns As New DdnsStub(CInt(args(3)), users)
            Console.WriteLine("DDNS stand-in on 127.0.0.1:" & ddns.Port)
        End If
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
