''' <summary>
''' Runs a TCP server on a port read from AppConfig, passing each received request string to a new
''' handleClient and sending back its reply. Load reads settings and turns logging off; Shown starts
''' the server only if a port was configured, and the Start button can start it later. Each start
''' rereads settings, and the Start/Stop buttons and status label follow whether listening
''' succeeded. The logging flag is read once per connection and passed to the request processor.
''' </summary>
Public Class frmMain
    Dim PaymentGateway As String
    Dim Portnumber As String
    ''' <summary>
    ''' False after Load calls DisableLog; only EnableLog turns it on.
    ''' </summary>
    Dim LogStatus As Boolean

    Public Sub EnableLog()
        LogStatus = True
    End Sub

    Public Sub DisableLog()
        LogStatus = False
    End Sub

    Public Function GetLogStatus() As Boolean
        GetLogStatus = LogStatus
    End Function

    Public Function GetPaymentGateway() As String
        GetPaymentGateway = PaymentGateway
    End Function

    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
        settings.ShowDialog()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Application.Exit()
    End Sub

    Private Sub buttonStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonStart.Click
        StartServer()
    End Sub

    Private Sub buttonStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonStop.Click
        ' Re-enabling Start lets StartServer listen again with freshly read settings.
        TCPServer.Close()
        buttonStart.Enabled = True
        buttonStop.Enabled = False
        labelStatus.Text = "Server Not Started"
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'get settings
        Dim Config As New AppConfig
        Config.GetSettings()

        PaymentGateway = Config.GetPaymentGateway()
        Portnumber = Config.GetPortnumber()
        buttonStart.Enabled = True
        buttonStop.Enabled = False
        labelStatus.Text = "Server Not Started"

        DisableLog()

    End Sub

    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        'start server
        If Len(Portnumber) > 0 Then
            StartServer()
        End If

    End Sub


    Private Sub StartServer()
        ' Rereading settings here lets changes saved in the settings dialog apply on the next
        ' start.
        Dim Config As New AppConfig

        'load settings
        Config.GetSettings()


        PaymentGateway = Config.GetPaymentGateway()
        Portnumber = Config.GetPortnumber()


        'start server 
        Try
            ' A non-numeric port makes Convert.ToInt32 throw, which, like a failed Listen, reaches
            ' the Catch before the buttons change, so they stay as they were.
            TCPServer.Listen(Convert.ToInt32(Portnumber))
            buttonStart.Enabled = False
            buttonStop.Enabled = True
            labelStatus.Text = "Server Started"

        Catch ex As Exception
            labelStatus.Text = "Unable to Start Server"

        End Try

    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Close is called only while the server is listening.
        If TCPServer.Active = True Then
            TCPServer.Close()
        End If

    End Sub

    Private Sub TCPServer_Connection(ByVal sender As Object, ByVal e As Dart.PowerTCP.Sockets.ConnectionEventArgs) Handles TCPServer.Connection
        Dim RequestStr As String
        Dim ResultStr As String
        Dim PaymentController As New handleClient
        Dim LogActivity As Boolean

        ' Read once here, so toggling logging later does not change this request.
        LogActivity = GetLogStatus()

        'transaction logic
        Try
            ' One receive and one send per connection; any exception is swallowed, so that client
            ' gets no reply.
            If e.Tcp.Connected Then
                RequestStr = e.Tcp.Receive.ToString()
                ResultStr = PaymentController.ProcessClient(RequestStr, LogActivity)
                e.Tcp.Send(ResultStr)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub OnLineManualToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OnLineManualToolStripMenuItem.Click
        Dim pdfFilePath As String = System.AppDomain.CurrentDomain.BaseDirectory() & "SolnoRenUserManual.pdf"
        Dim pdfProcess As New System.Diagnostics.Process()

        pdfProcess.StartInfo.UseShellExecute = True
        pdfProcess.StartInfo.FileName = """" & pdfFilePath & """" 'Pass the pdfFilePath to the command line properly
        pdfProcess.Start()

    End Sub

    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        AboutSolnoRen.ShowDialog()

    End Sub
End Class
