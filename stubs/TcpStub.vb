' Base of the stand-ins in stubs/, for tests and tries only: listens on 127.0.0.1 at the given port
' (0 takes a free one) and serves each client on a thread of its own.
Public MustInherit Class TcpStub
    Private ReadOnly listener As TcpListener

    Protected Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub AcceptLoop()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Protected MustOverride Sub Serve(client As TcpClient)
End Class
