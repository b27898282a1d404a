''' <summary>
''' Shows and saves the gateway, the port, activity logging and the three processor files. Each
''' opening reads what is saved now; only OK writes it back.
''' </summary>
Public Class settings
    Dim PPIDataSet As New DataSet
    Dim PiConnectDataSet As New DataSet
    Dim ChargeItProDataSet As New DataSet

    Private Sub settings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Config As New AppConfig
        Config.GetSettings()
        comboGateway.SelectedItem = Config.GetPaymentGateway()
        textPort.Text = Config.GetPortnumber()
        checkLog.Checked = frmMain.GetLogStatus()

        Config.GetPPIDataSet(PPIDataSet)
        Config.GetPiConnectDataSet(PiConnectDataSet)
        Config.GetChargeItProDataSet(ChargeItProDataSet)
        ShowTable(gridPPI, PPIDataSet)
        ShowTable(gridPiConnect, PiConnectDataSet)
        ShowTable(gridChargeItPro, ChargeItProDataSet)
    End Sub

    Private Sub settings_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' ShowDialog only hides the form; disposed, the next opening is a new form that loads anew.
        Dispose()
    End Sub

    Private Sub ShowTable(ByVal Grid As DataGridView, ByVal Data As DataSet)
        ' New rows get empty strings, as the files' first row has, since handleClient reads every
        ' column as text.
        For Each Column As DataColumn In Data.Tables(0).Columns
            Column.DefaultValue = ""
        Next
        Grid.DataSource = Data.Tables(0)
    End Sub

    Private Sub buttonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        Dim Config As New AppConfig

        ' Commit the cell and the row being edited.
        For Each Grid As DataGridView In New DataGridView() {gridPPI, gridPiConnect, gridChargeItPro}
            Grid.EndEdit()
            BindingContext(Grid.DataSource).EndCurrentEdit()
        Next

        Config.SetPaymentGateway(comboGateway.Text)
        Config.SetPortnumber(textPort.Text)
        Config.SaveSettings()
        Config.SavePPIDataSet(PPIDataSet)
        Config.SavePiConnectDataSet(PiConnectDataSet)
        Config.SaveChargeItProDataSet(ChargeItProDataSet)

        If checkLog.Checked Then
            frmMain.EnableLog()
        Else
            frmMain.DisableLog()
        End If
        Close()
    End Sub

    Private Sub buttonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonCancel.Click
        Close()
    End Sub
End Class
