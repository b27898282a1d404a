''' <summary>
''' Drives frmMain's default instance through starting, stopping, the About menu and the settings
''' dialog, with Program's helpers writing SolnoRen.ini and talking to port 9600 over TCP. Each test
''' writes the ini before ShowMain, since ShowMain waits for the status text that the configured
''' port leads to. Each test also closes or disposes the form, so port 9600 is free and the next
''' ShowMain gets a fresh default instance.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Public Sub StartWritesDefaultSettingsAndServesUntilClosed()
        ' With no ini present, the test sees what startup writes on its own: exactly these two
        ' lines, in this order.
        File.Delete(BaseDir & "SolnoRen.ini")
        Dim Main As frmMain = ShowMain("Server Started")

        Assert.Equal({"PaymentGateway=Open Edge PayMover", "Portnumber=9600"}, File.ReadAllLines(BaseDir & "SolnoRen.ini"))
        ' PayMover answers "EMV" with "no" and four empty fields, which proves a full encrypted
        ' round trip over the socket.
        Assert.Equal("no~~~~", SendTcp("EMV"))

        Main.Close()
        ' Once the form is closed nothing listens on 9600, so the TcpClient constructor in Connect
        ' throws.
        Assert.Throws(Of SocketException)(Sub() Connect())
    End Sub

    <Fact>
    Public Sub TcpClientsInTurnGetTheirReplies()
        UseGateway("Open Edge PayMover")
        ' A hand edit left a blank line at the end.
        File.AppendAllText(BaseDir & "SolnoRen.ini", vbLf)
        ' Despite the trailing blank line, startup must still read both settings and reach "Server
        ' Started".
        Dim Main As frmMain = ShowMain("Server Started")
        Try
            Assert.Equal("no~~~~", SendTcp("EMV"))
            ' The gateway changes while the server runs, and the next connection is expected to
            ' answer for the new one.
            UseGateway("PiConnect")
            Assert.Equal("yes~~~~", SendTcp("EMV"))
        Finally
            ' Closing in Finally frees the port even when an assertion fails, so later tests can
            ' listen again.
            Main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub StopAndStartServer()
        UseGateway("Open Edge PayMover")
        Dim Main As frmMain = ShowMain("Server Started")
        Try
            Main.buttonStop.PerformClick()
            Assert.Equal("Server Not Started", Main.labelStatus.Text)
            Assert.True(Main.buttonStart.Enabled)
            Assert.Throws(Of SocketException)(Sub() Connect())

            Main.buttonStart.PerformClick()
            Assert.Equal("Server Started", Main.labelStatus.Text)
            Assert.Equal("no~~~~", SendTcp("EMV"))

            ' A port that is not a number
            Main.buttonStop.PerformClick()
            ' Start must fail on "abc", report it in the label and leave Start enabled for another
            ' try.
            UseGateway("Open Edge PayMover", "abc")
            Main.buttonStart.PerformClick()
            Assert.Equal("Unable to Start Server", Main.labelStatus.Text)
            Assert.True(Main.buttonStart.Enabled)
        Finally
            Main.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AboutOpensFromTheMenuAndOkClosesIt()
        ' An empty port keeps the server from starting, so the test waits for "Server Not
        ' Started".
        UseGateway("Open Edge PayMover", "")
        Dim Main As frmMain = ShowMain("Server Not Started")
        Dim Shown As AboutSolnoRen = Nothing
        ' The timer clicks OK from the UI thread every 100 ms once an About form is open, so the
        ' test does not hang if the menu click waits for that form to close.
        Dim Closer As New Timer With {.Interval = 100}
        AddHandler Closer.Tick,
            Sub()
                ' Shown keeps the form the tick found, so after the click it still refers to the
                ' form that OK closed.
                Shown = Application.OpenForms.OfType(Of AboutSolnoRen)().FirstOrDefault()
                If Shown IsNot Nothing Then Shown.buttonOK.PerformClick()
            End Sub
        Closer.Start()
        Main.AboutToolStripMenuItem.PerformClick()
        Closer.Stop()
        Main.Close()

        ' AboutSolnoRen_Load copies the assembly title into labelTitle; after Close the form is no
        ' longer visible.
        Assert.Equal("DP/Charge Advanced Payment Server", Shown.labelTitle.Text)
        Assert.False(Shown.Visible)
    End Sub

    <Fact>
    Public Sub ManualShipsBesideTheProgram()
        ' A PDF file starts with the signature "%PDF", so this checks that the manual was copied
        ' intact to the output folder.
        Assert.StartsWith("%PDF", File.ReadAllText(BaseDir & "SolnoRenUserManual.pdf"))
    End Sub

    <Fact>
    Public Sub SettingsOkSavesAndCancelLeavesTheFiles()
        UseGateway("Open Edge PayMover")
        ' Even with this file removed, the saved table is expected to hold a first row ahead of
        ' the added one, which is read back as Rows(1).
        File.Delete(BaseDir & "PiConnectSettings.xml")
        ' settings reads and sets logging through frmMain's default instance, so the test checks
        ' that same instance.
        Dim Main As frmMain = Global.SolnoRen.My.MyProject.Forms.frmMain
        Dim Dialog As New settings
        Dialog.Show()
        Assert.Equal("Open Edge PayMover", Dialog.comboGateway.Text)
        Dialog.comboGateway.SelectedItem = "PiConnect"
        Dialog.textPort.Text = "9700"
        Dialog.checkLog.Checked = True
        ' Only three values are given; ShowTable's default fills the fourth column with "", which
        ' is why the saved row ends in "".
        CType(Dialog.gridPiConnect.DataSource, DataTable).Rows.Add("VISA", "ACCT1", "SN1")
        Dialog.buttonOK.PerformClick()

        Dim Config As New AppConfig
        Dim Saved As New DataSet
        Config.GetSettings()
        Config.GetPiConnectDataSet(Saved)
        Assert.Equal("PiConnect", Config.GetPaymentGateway())
        Assert.Equal("9700", Config.GetPortnumber())
        Assert.True(Main.GetLogStatus())
        Assert.Equal({"VISA", "ACCT1", "SN1", ""}, Saved.Tables(0).Rows(1).ItemArray)

        ' Cancel: the dialog shows what is saved and leaves it as it was.
        Dialog = New settings
        ' A new dialog loads what OK saved, so it shows 9700.
        Dialog.Show()
        Assert.Equal("9700", Dialog.textPort.Text)
        Dialog.textPort.Text = "9800"
        ' Cancel only closes, so the ini keeps 9700.
        Dialog.buttonCancel.PerformClick()
        Config.GetSettings()
        Assert.Equal("9700", Config.GetPortnumber())
        ' Disposing makes the next use of the default instance create a new form.
        Main.Dispose()
    End Sub
End Class
