<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class settings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.labelGateway = New System.Windows.Forms.Label()
        Me.comboGateway = New System.Windows.Forms.ComboBox()
        Me.labelPort = New System.Windows.Forms.Label()
        Me.textPort = New System.Windows.Forms.TextBox()
        Me.checkLog = New System.Windows.Forms.CheckBox()
        Me.labelPPI = New System.Windows.Forms.Label()
        Me.gridPPI = New System.Windows.Forms.DataGridView()
        Me.labelPiConnect = New System.Windows.Forms.Label()
        Me.gridPiConnect = New System.Windows.Forms.DataGridView()
        Me.labelChargeItPro = New System.Windows.Forms.Label()
        Me.gridChargeItPro = New System.Windows.Forms.DataGridView()
        Me.buttonOK = New System.Windows.Forms.Button()
        Me.buttonCancel = New System.Windows.Forms.Button()
        CType(Me.gridPPI, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridPiConnect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridChargeItPro, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labelGateway
        '
        Me.labelGateway.Location = New System.Drawing.Point(12, 15)
        Me.labelGateway.Name = "labelGateway"
        Me.labelGateway.Size = New System.Drawing.Size(110, 21)
        Me.labelGateway.Text = "Payment Gateway"
        '
        'comboGateway
        '
        Me.comboGateway.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboGateway.Items.AddRange(New Object() {"Open Edge PayMover", "PPI PayMover", "PiConnect", "Payment Innovators (TSYS)", "ChargeItPro"})
        Me.comboGateway.Location = New System.Drawing.Point(128, 12)
        Me.comboGateway.Name = "comboGateway"
        Me.comboGateway.Size = New System.Drawing.Size(200, 21)
        Me.comboGateway.TabIndex = 0
        '
        'labelPort
        '
        Me.labelPort.Location = New System.Drawing.Point(12, 42)
        Me.labelPort.Name = "labelPort"
        Me.labelPort.Size = New System.Drawing.Size(110, 21)
        Me.labelPort.Text = "Port Number"
        '
        'textPort
        '
        Me.textPort.Location = New System.Drawing.Point(128, 39)
        Me.textPort.Name = "textPort"
        Me.textPort.Size = New System.Drawing.Size(80, 20)
        Me.textPort.TabIndex = 1
        '
        'checkLog
        '
        Me.checkLog.Location = New System.Drawing.Point(350, 12)
        Me.checkLog.Name = "checkLog"
        Me.checkLog.Size = New System.Drawing.Size(200, 21)
        Me.checkLog.TabIndex = 2
        Me.checkLog.Text = "Log Activity"
        '
        'labelPPI
        '
        Me.labelPPI.Location = New System.Drawing.Point(12, 72)
        Me.labelPPI.Name = "labelPPI"
        Me.labelPPI.Size = New System.Drawing.Size(560, 18)
        Me.labelPPI.Text = "PayMover and ChargeItPro accounts (PPISettings.xml)"
        '
        'gridPPI
        '
        Me.gridPPI.Location = New System.Drawing.Point(12, 92)
        Me.gridPPI.Name = "gridPPI"
        Me.gridPPI.Size = New System.Drawing.Size(560, 110)
        Me.gridPPI.TabIndex = 3
        '
        'labelPiConnect
        '
        Me.labelPiConnect.Location = New System.Drawing.Point(12, 210)
        Me.labelPiConnect.Name = "labelPiConnect"
        Me.labelPiConnect.Size = New System.Drawing.Size(560, 18)
        Me.labelPiConnect.Text = "PiConnect accounts (PiConnectSettings.xml)"
        '
        'gridPiConnect
        '
        Me.gridPiConnect.Location = New System.Drawing.Point(12, 230)
        Me.gridPiConnect.Name = "gridPiConnect"
        Me.gridPiConnect.Size = New System.Drawing.Size(560, 110)
        Me.gridPiConnect.TabIndex = 4
        '
        'labelChargeItPro
        '
        Me.labelChargeItPro.Location = New System.Drawing.Point(12, 348)
        Me.labelChargeItPro.Name = "labelChargeItPro"
        Me.labelChargeItPro.Size = New System.Drawing.Size(560, 18)
        Me.labelChargeItPro.Text = "ChargeItPro locations (ChargeItProSettings.xml)"
        '
        'gridChargeItPro
        '
        Me.gridChargeItPro.Location = New System.Drawing.Point(12, 368)
        Me.gridChargeItPro.Name = "gridChargeItPro"
        Me.gridChargeItPro.Size = New System.Drawing.Size(560, 110)
        Me.gridChargeItPro.TabIndex = 5
        '
        'buttonOK
        '
        Me.buttonOK.Location = New System.Drawing.Point(416, 490)
        Me.buttonOK.Name = "buttonOK"
        Me.buttonOK.Size = New System.Drawing.Size(75, 23)
        Me.buttonOK.TabIndex = 6
        Me.buttonOK.Text = "OK"
        Me.buttonOK.UseVisualStyleBackColor = True
        '
        'buttonCancel
        '
        Me.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.buttonCancel.Location = New System.Drawing.Point(497, 490)
        Me.buttonCancel.Name = "buttonCancel"
        Me.buttonCancel.Size = New System.Drawing.Size(75, 23)
        Me.buttonCancel.TabIndex = 7
        Me.buttonCancel.Text = "Cancel"
        Me.buttonCancel.UseVisualStyleBackColor = True
        '
        'settings
        '
        Me.AcceptButton = Me.buttonOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.buttonCancel
        Me.ClientSize = New System.Drawing.Size(584, 525)
        Me.Controls.Add(Me.labelGateway)
        Me.Controls.Add(Me.comboGateway)
        Me.Controls.Add(Me.labelPort)
        Me.Controls.Add(Me.textPort)
        Me.Controls.Add(Me.checkLog)
        Me.Controls.Add(Me.labelPPI)
        Me.Controls.Add(Me.gridPPI)
        Me.Controls.Add(Me.labelPiConnect)
        Me.Controls.Add(Me.gridPiConnect)
        Me.Controls.Add(Me.labelChargeItPro)
        Me.Controls.Add(Me.gridChargeItPro)
        Me.Controls.Add(Me.buttonOK)
        Me.Controls.Add(Me.buttonCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "settings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
        CType(Me.gridPPI, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridPiConnect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridChargeItPro, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents labelGateway As System.Windows.Forms.Label
    Friend WithEvents comboGateway As System.Windows.Forms.ComboBox
    Friend WithEvents labelPort As System.Windows.Forms.Label
    Friend WithEvents textPort As System.Windows.Forms.TextBox
    Friend WithEvents checkLog As System.Windows.Forms.CheckBox
    Friend WithEvents labelPPI As System.Windows.Forms.Label
    Friend WithEvents gridPPI As System.Windows.Forms.DataGridView
    Friend WithEvents labelPiConnect As System.Windows.Forms.Label
    Friend WithEvents gridPiConnect As System.Windows.Forms.DataGridView
    Friend WithEvents labelChargeItPro As System.Windows.Forms.Label
    Friend WithEvents gridChargeItPro As System.Windows.Forms.DataGridView
    Friend WithEvents buttonOK As System.Windows.Forms.Button
    Friend WithEvents buttonCancel As System.Windows.Forms.Button

End Class
