<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.Button1 = New System.Windows.Forms.Button()
        Me.cmdSaveAndRestart = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtAgentUpdateURL = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtManagementServer = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.NumericReconnectTimer = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.NumericConnectoinTimeout = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkWindowsServiceMonitoring = New System.Windows.Forms.CheckBox()
        Me.chkMonitors = New System.Windows.Forms.CheckBox()
        Me.chkEventlogMonitoring = New System.Windows.Forms.CheckBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.txtAgentID = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.IPAgent = New EvteLinIPAddressControl.EvteLinIPAddressControl()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NumericReconnectTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumericConnectoinTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(381, 294)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 1
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'cmdSaveAndRestart
        '
        Me.cmdSaveAndRestart.Location = New System.Drawing.Point(271, 294)
        Me.cmdSaveAndRestart.Name = "cmdSaveAndRestart"
        Me.cmdSaveAndRestart.Size = New System.Drawing.Size(104, 23)
        Me.cmdSaveAndRestart.TabIndex = 0
        Me.cmdSaveAndRestart.Text = "Save and restart"
        Me.cmdSaveAndRestart.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtAgentUpdateURL)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.txtManagementServer)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.NumericReconnectTimer)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.NumericConnectoinTimeout)
        Me.GroupBox1.Controls.Add(Me.IPAgent)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.chkWindowsServiceMonitoring)
        Me.GroupBox1.Controls.Add(Me.chkMonitors)
        Me.GroupBox1.Controls.Add(Me.chkEventlogMonitoring)
        Me.GroupBox1.Controls.Add(Me.txtAgentID)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(11, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(445, 270)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Agent Settings"
        '
        'txtAgentUpdateURL
        '
        Me.txtAgentUpdateURL.Location = New System.Drawing.Point(116, 206)
        Me.txtAgentUpdateURL.Name = "txtAgentUpdateURL"
        Me.txtAgentUpdateURL.Size = New System.Drawing.Size(316, 20)
        Me.txtAgentUpdateURL.TabIndex = 7
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(7, 209)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(67, 13)
        Me.Label8.TabIndex = 15
        Me.Label8.Text = "Update URL"
        '
        'txtManagementServer
        '
        Me.txtManagementServer.Location = New System.Drawing.Point(116, 23)
        Me.txtManagementServer.Name = "txtManagementServer"
        Me.txtManagementServer.Size = New System.Drawing.Size(316, 20)
        Me.txtManagementServer.TabIndex = 0
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(171, 111)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(49, 13)
        Me.Label6.TabIndex = 13
        Me.Label6.Text = "Seconds"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(7, 111)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(89, 13)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Reconnect Timer"
        '
        'NumericReconnectTimer
        '
        Me.NumericReconnectTimer.Location = New System.Drawing.Point(116, 108)
        Me.NumericReconnectTimer.Maximum = New Decimal(New Integer() {300, 0, 0, 0})
        Me.NumericReconnectTimer.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericReconnectTimer.Name = "NumericReconnectTimer"
        Me.NumericReconnectTimer.Size = New System.Drawing.Size(49, 20)
        Me.NumericReconnectTimer.TabIndex = 3
        Me.NumericReconnectTimer.Value = New Decimal(New Integer() {30, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(171, 85)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(49, 13)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "Seconds"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 85)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(102, 13)
        Me.Label4.TabIndex = 9
        Me.Label4.Text = "Connection Timeout"
        '
        'NumericConnectoinTimeout
        '
        Me.NumericConnectoinTimeout.Location = New System.Drawing.Point(116, 82)
        Me.NumericConnectoinTimeout.Maximum = New Decimal(New Integer() {300, 0, 0, 0})
        Me.NumericConnectoinTimeout.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericConnectoinTimeout.Name = "NumericConnectoinTimeout"
        Me.NumericConnectoinTimeout.Size = New System.Drawing.Size(49, 20)
        Me.NumericConnectoinTimeout.TabIndex = 2
        Me.NumericConnectoinTimeout.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(7, 51)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(89, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Agent IP Address"
        '
        'chkWindowsServiceMonitoring
        '
        Me.chkWindowsServiceMonitoring.AutoSize = True
        Me.chkWindowsServiceMonitoring.Location = New System.Drawing.Point(116, 183)
        Me.chkWindowsServiceMonitoring.Name = "chkWindowsServiceMonitoring"
        Me.chkWindowsServiceMonitoring.Size = New System.Drawing.Size(161, 17)
        Me.chkWindowsServiceMonitoring.TabIndex = 6
        Me.chkWindowsServiceMonitoring.Text = "Windows Service Monitoring"
        Me.chkWindowsServiceMonitoring.UseVisualStyleBackColor = True
        '
        'chkMonitors
        '
        Me.chkMonitors.AutoSize = True
        Me.chkMonitors.Location = New System.Drawing.Point(116, 159)
        Me.chkMonitors.Name = "chkMonitors"
        Me.chkMonitors.Size = New System.Drawing.Size(128, 17)
        Me.chkMonitors.TabIndex = 5
        Me.chkMonitors.Text = "Ressource monitoring"
        Me.chkMonitors.UseVisualStyleBackColor = True
        '
        'chkEventlogMonitoring
        '
        Me.chkEventlogMonitoring.AutoSize = True
        Me.chkEventlogMonitoring.Location = New System.Drawing.Point(116, 135)
        Me.chkEventlogMonitoring.Name = "chkEventlogMonitoring"
        Me.chkEventlogMonitoring.Size = New System.Drawing.Size(119, 17)
        Me.chkEventlogMonitoring.TabIndex = 4
        Me.chkEventlogMonitoring.Text = "Eventlog monitoring"
        Me.chkEventlogMonitoring.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 26)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(103, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Management Server"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(14, 297)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(251, 18)
        Me.lblStatus.TabIndex = 3
        '
        'txtAgentID
        '
        Me.txtAgentID.Location = New System.Drawing.Point(116, 238)
        Me.txtAgentID.Name = "txtAgentID"
        Me.txtAgentID.Size = New System.Drawing.Size(316, 20)
        Me.txtAgentID.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 241)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(49, 13)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Agent ID"
        '
        'IPAgent
        '
        Me.IPAgent.Location = New System.Drawing.Point(116, 51)
        Me.IPAgent.Name = "IPAgent"
        Me.IPAgent.Size = New System.Drawing.Size(168, 24)
        Me.IPAgent.TabIndex = 1
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(468, 327)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdSaveAndRestart)
        Me.Controls.Add(Me.Button1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Evtelin Windows Agent Configuration"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NumericReconnectTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumericConnectoinTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents cmdSaveAndRestart As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkWindowsServiceMonitoring As System.Windows.Forms.CheckBox
    Friend WithEvents chkMonitors As System.Windows.Forms.CheckBox
    Friend WithEvents chkEventlogMonitoring As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents IPAgent As EvteLinIPAddressControl.EvteLinIPAddressControl
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents NumericConnectoinTimeout As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents NumericReconnectTimer As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtManagementServer As System.Windows.Forms.TextBox
    Friend WithEvents txtAgentUpdateURL As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtAgentID As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

End Class
