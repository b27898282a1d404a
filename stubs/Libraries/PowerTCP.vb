' Stand-in for Dart.PowerTCP.Sockets, the commercial TCP server component that frmMain uses. It has only
' the members frmMain calls and does the work over System.Net.Sockets.
Namespace Dart.PowerTCP.Sockets

    Public Class Server
        Inherits Component

        Private Listener As TcpListener

        Public Property Editor As Object
        Public Property MaxThreads As Integer = 100

        Public Event Connection(ByVal sender As Object, ByVal e As ConnectionEventArgs)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public ReadOnly Property Active As Boolean
            Get
                Return Listener IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Listens on the port and accepts connections in the background. A port out of range or in
        ''' use throws.
        ''' </summary>
        Public Sub Listen(ByVal port As Integer)
            Dim NewListener As New TcpListener(IPAddress.Any, port)
            NewListener.Start()
            Listener = NewListener
            Dim Slots As New Semaphore(MaxThreads, MaxThreads)
            Dim AcceptThread As New Thread(Sub() Accept(NewListener, Slots))
            AcceptThread.IsBackground = True
            AcceptThread.Start()
        End Sub

        Public Sub Close()
            If Listener IsNot Nothing Then Listener.Stop()
            Listener = Nothing
        End Sub

        ' Each connection gets its own thread, at most MaxThreads at a time, and is closed once the
        ' Connection handler returns.
        Private Sub Accept(ByVal OwnListener As TcpListener, ByVal Slots As Semaphore)
            Do
                Dim Client As TcpClient
                Try
                    Client = OwnListener.AcceptTcpClient()
                Catch ex As Exception
                    Exit Sub ' Close stopped the listener
                End Try
                Slots.WaitOne()
                Dim Worker As New Thread(
                    Sub()
                        Try
                            RaiseEvent Connection(Me, New ConnectionEventArgs(New Tcp(Client)))
                        Finally
                            Client.Close()
                            Slots.Release()
                        End Try
                    End Sub)
                Worker.IsBackground = True
                Worker.Start()
            Loop
        End Sub
    End Class

    Public Class ConnectionEventArgs
        Inherits EventArgs

        Public ReadOnly Property Tcp As Tcp

        Public Sub New(ByVal Connection As Tcp)
            Tcp = Connection
        End Sub
    End Class

    ''' <summary>
    ''' One accepted connection. Text travels one byte a character (Latin-1).
    ''' </summary>
    Public Class Tcp
        Private ReadOnly Client As TcpClient
        Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

        Public Sub New(ByVal Accepted As TcpClient)
            Client = Accepted
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return Client.Connected
            End Get
        End Property

        ''' <summary>
        ''' Waits for data and returns what has arrived.
        ''' </summary>
        Public Function Receive() As String
            Dim Buffer(8191) As Byte
            Dim Count As Integer = Client.GetStream().Read(Buffer, 0, Buffer.Length)
            Return Latin1.GetString(Buffer, 0, Count)
        End Function

        Public Sub Send(ByVal Text As String)
            Dim Data As Byte() = Latin1.GetBytes(Text)
            Client.GetStream().Write(Data, 0, Data.Length)
        End Sub
    End Class

End Namespace
