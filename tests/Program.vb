<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's files in the test output folder (its base directory) and requests in the wire format.
''' </summary>
Module Program
    Public ReadOnly BaseDir As String = ProgramBase()
    Public ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

    ' The program's code adds file names straight to its base directory, which ends in a slash when
    ' it runs as SolnoRen.exe; the test runner's domain gives it without one.
    Private Function ProgramBase() As String
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        If Not Folder.EndsWith(Path.DirectorySeparatorChar) Then
            Dim Setup As AppDomainSetup = GetType(AppDomain).GetProperty("SetupInformationNoCopy", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(AppDomain.CurrentDomain)
            Setup.ApplicationBase = Folder & Path.DirectorySeparatorChar
        End If
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    ''' <summary>
    ''' Writes SolnoRen.ini and removes the logs.
    ''' </summary>
    Public Sub UseGateway(ByVal Gateway As String, Optional ByVal Port As String = "9600")
        File.WriteAllText(BaseDir & "SolnoRen.ini", "PaymentGateway=" & Gateway & vbLf & "Portnumber=" & Port & vbLf)
        File.Delete(BaseDir & "SolnoRen.log")
        File.Delete(BaseDir & "debug.log")
    End Sub

    ''' <summary>
    ''' Passes the body to handleClient as a connection does, and returns the decrypted result.
    ''' </summary>
    Public Function Request(ByVal Body As String, Optional ByVal LogStatus As Boolean = False) As String
        Dim Client As New handleClient
        Dim Reply As String = Client.ProcessClient("1" & Body.Length.ToString("D4") & Client.DPCrypt(Body), LogStatus)
        Return Decrypt(Reply)
    End Function

    ''' <summary>
    ''' Checks the reply's header (1 and the result's length) and decrypts the result.
    ''' </summary>
    Public Function Decrypt(ByVal Reply As String) As String
        Assert.Equal("1" & (Reply.Length - 5).ToString("D4"), Left(Reply, 5))
        Return New handleClient().DPDecrypt(Mid(Reply, 6))
    End Function

    ''' <summary>
    ''' Connects to this machine's port; throws a SocketException when nothing listens there.
    ''' </summary>
    Public Sub Connect(Optional ByVal Port As Integer = 9600)
        Using New TcpClient("127.0.0.1", Port)
        End Using
    End Sub

    ''' <summary>
    ''' Sends the body over TCP to this machine's port and returns the decrypted reply.
    ''' </summary>
    Public Function SendTcp(ByVal Body As String, Optional ByVal Port As Integer = 9600) As String
        Using Client As New TcpClient("127.0.0.1", Port)
            Dim Data As Byte() = Latin1.GetBytes("1" & Body.Length.ToString("D4") & New handleClient().DPCrypt(Body))
            Client.GetStream().Write(Data, 0, Data.Length)
            Return Decrypt(New StreamReader(Client.GetStream(), Latin1).ReadToEnd())
        End Using
    End Function

    ''' <summary>
    ''' Shows frmMain's default instance, the one the program starts, and runs its messages until
    ''' the status label says the expected text.
    ''' </summary>
    Public Function ShowMain(ByVal Status As String) As frmMain
        Dim Main As frmMain = Global.SolnoRen.My.MyProject.Forms.frmMain
        Main.Show()
        WaitFor(Function() Main.labelStatus.Text = Status)
        Return Main
    End Function

    Public Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Now.AddSeconds(10)
        Do Until Condition()
            If Now > Deadline Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub
End Module
