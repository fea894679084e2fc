' Stand-in for the DDNS web service, for tests and tries only. HTTP on 127.0.0.1:
' GET /sql/?user=U&pw=P answers the address registered for U when P matches, else an empty body.
' Requests come in proxy form (absolute URL in the request line) as well as in plain form.
Public Class DdnsStub
    Inherits TcpStub

    Private ReadOnly users As Dictionary(Of String, String())

    ' users: name -> {password, address}
    Public Sub New(port As Integer, users As Dictionary(Of String, String()))
        MyBase.New(port)
        Me.users = users
    End Sub

    Protected Overrides Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine As String = reader.ReadLine()
            Do While reader.ReadLine() <> ""
            Loop
            Dim url As New Uri(New Uri("http://localhost"), requestLine.Split(" "c)(1))
            Dim query As New Dictionary(Of String, String)
            For Each pair As String In url.Query.TrimStart("?"c).Split("&"c)
                Dim parts As String() = pair.Split(New Char() {"="c}, 2)
                If parts.Length = 2 Then query(parts(0)) = Uri.UnescapeDataString(parts(1))
            Next
            Dim body As String = ""
            Dim entry As String() = Nothing
            If url.AbsolutePath = "/sql/" AndAlso query.ContainsKey("user") AndAlso query.ContainsKey("pw") AndAlso
                users.TryGetValue(query("user"), entry) AndAlso entry(0) = query("pw") Then
                body = entry(1)
            End If
            Dim answer As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf &
                "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & body)
            stream.Write(answer, 0, answer.Length)
        End Using
    End Sub
End Class
