Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents butChangeComputer As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents txtStatus As System.Windows.Forms.TextBox
    Friend WithEvents txtComputerName As System.Windows.Forms.TextBox
    Friend WithEvents butStop As System.Windows.Forms.Button
    Friend WithEvents butStart As System.Windows.Forms.Button
    Friend WithEvents butTest As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents butReloadConfig As System.Windows.Forms.Button
    Friend WithEvents butReloadDictionary As System.Windows.Forms.Button
    Friend WithEvents lblTotalPerSec As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents butReloadClients As System.Windows.Forms.Button
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents btnMaintenance As System.Windows.Forms.Button
    Friend WithEvents ButNotifications As System.Windows.Forms.Button
    Friend WithEvents butClearLogFile As System.Windows.Forms.Button
    Friend WithEvents butReloadProxy As System.Windows.Forms.Button
    Friend WithEvents CommandsTab As System.Windows.Forms.TabPage
    Friend WithEvents StatisticsTab As System.Windows.Forms.TabPage
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblTotalRequests As System.Windows.Forms.Label
    Friend WithEvents lblAccessRequest As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblAccountingRequest As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblAccepted As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblRejected As System.Windows.Forms.Label

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.butChangeComputer = New System.Windows.Forms.Button
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.txtStatus = New System.Windows.Forms.TextBox
        Me.txtComputerName = New System.Windows.Forms.TextBox
        Me.butTest = New System.Windows.Forms.Button
        Me.butStop = New System.Windows.Forms.Button
        Me.butStart = New System.Windows.Forms.Button
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.CommandsTab = New System.Windows.Forms.TabPage
        Me.btnMaintenance = New System.Windows.Forms.Button
        Me.ButNotifications = New System.Windows.Forms.Button
        Me.butClearLogFile = New System.Windows.Forms.Button
        Me.butReloadProxy = New System.Windows.Forms.Button
        Me.butReloadConfig = New System.Windows.Forms.Button
        Me.butReloadDictionary = New System.Windows.Forms.Button
        Me.butReloadClients = New System.Windows.Forms.Button
        Me.StatisticsTab = New System.Windows.Forms.TabPage
        Me.lblRejected = New System.Windows.Forms.Label
        Me.Label10 = New System.Windows.Forms.Label
        Me.lblAccepted = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.lblAccountingRequest = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.lblAccessRequest = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.lblTotalPerSec = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.lblTotalRequests = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.CommandsTab.SuspendLayout()
        Me.StatisticsTab.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(96, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Computer Name:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(56, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(40, 16)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Status:"
        '
        'butChangeComputer
        '
        Me.butChangeComputer.Location = New System.Drawing.Point(248, 16)
        Me.butChangeComputer.Name = "butChangeComputer"
        Me.butChangeComputer.Size = New System.Drawing.Size(136, 24)
        Me.butChangeComputer.TabIndex = 1
        Me.butChangeComputer.Text = "Change Computer"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 1000
        '
        'txtStatus
        '
        Me.txtStatus.BackColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.txtStatus.Location = New System.Drawing.Point(96, 48)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(136, 20)
        Me.txtStatus.TabIndex = 3
        Me.txtStatus.Text = ""
        '
        'txtComputerName
        '
        Me.txtComputerName.Location = New System.Drawing.Point(96, 16)
        Me.txtComputerName.Name = "txtComputerName"
        Me.txtComputerName.ReadOnly = True
        Me.txtComputerName.Size = New System.Drawing.Size(136, 20)
        Me.txtComputerName.TabIndex = 0
        Me.txtComputerName.Text = ""
        '
        'butTest
        '
        Me.butTest.Location = New System.Drawing.Point(8, 40)
        Me.butTest.Name = "butTest"
        Me.butTest.Size = New System.Drawing.Size(40, 24)
        Me.butTest.TabIndex = 2
        Me.butTest.Text = "Test"
        Me.butTest.Visible = False
        '
        'butStop
        '
        Me.butStop.Enabled = False
        Me.butStop.Location = New System.Drawing.Point(320, 48)
        Me.butStop.Name = "butStop"
        Me.butStop.Size = New System.Drawing.Size(64, 23)
        Me.butStop.TabIndex = 5
        Me.butStop.Text = "Stop"
        '
        'butStart
        '
        Me.butStart.Enabled = False
        Me.butStart.Location = New System.Drawing.Point(248, 48)
        Me.butStart.Name = "butStart"
        Me.butStart.Size = New System.Drawing.Size(64, 23)
        Me.butStart.TabIndex = 4
        Me.butStart.Text = "Start"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.CommandsTab)
        Me.TabControl1.Controls.Add(Me.StatisticsTab)
        Me.TabControl1.Location = New System.Drawing.Point(8, 80)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(376, 136)
        Me.TabControl1.TabIndex = 18
        '
        'CommandsTab
        '
        Me.CommandsTab.Controls.Add(Me.btnMaintenance)
        Me.CommandsTab.Controls.Add(Me.ButNotifications)
        Me.CommandsTab.Controls.Add(Me.butClearLogFile)
        Me.CommandsTab.Controls.Add(Me.butReloadProxy)
        Me.CommandsTab.Controls.Add(Me.butReloadConfig)
        Me.CommandsTab.Controls.Add(Me.butReloadDictionary)
        Me.CommandsTab.Controls.Add(Me.butReloadClients)
        Me.CommandsTab.Location = New System.Drawing.Point(4, 22)
        Me.CommandsTab.Name = "CommandsTab"
        Me.CommandsTab.Size = New System.Drawing.Size(368, 110)
        Me.CommandsTab.TabIndex = 1
        Me.CommandsTab.Text = "Commands"
        '
        'btnMaintenance
        '
        Me.btnMaintenance.Location = New System.Drawing.Point(144, 76)
        Me.btnMaintenance.Name = "btnMaintenance"
        Me.btnMaintenance.Size = New System.Drawing.Size(112, 23)
        Me.btnMaintenance.TabIndex = 9
        Me.btnMaintenance.Text = "Run Maintenance"
        '
        'ButNotifications
        '
        Me.ButNotifications.Location = New System.Drawing.Point(144, 44)
        Me.ButNotifications.Name = "ButNotifications"
        Me.ButNotifications.Size = New System.Drawing.Size(112, 23)
        Me.ButNotifications.TabIndex = 8
        Me.ButNotifications.Text = "Send Notifications"
        '
        'butClearLogFile
        '
        Me.butClearLogFile.Location = New System.Drawing.Point(272, 12)
        Me.butClearLogFile.Name = "butClearLogFile"
        Me.butClearLogFile.Size = New System.Drawing.Size(80, 23)
        Me.butClearLogFile.TabIndex = 10
        Me.butClearLogFile.Text = "Clear Log"
        '
        'butReloadProxy
        '
        Me.butReloadProxy.Location = New System.Drawing.Point(144, 12)
        Me.butReloadProxy.Name = "butReloadProxy"
        Me.butReloadProxy.Size = New System.Drawing.Size(112, 24)
        Me.butReloadProxy.TabIndex = 7
        Me.butReloadProxy.Text = "Reload Proxy File"
        '
        'butReloadConfig
        '
        Me.butReloadConfig.Location = New System.Drawing.Point(8, 11)
        Me.butReloadConfig.Name = "butReloadConfig"
        Me.butReloadConfig.Size = New System.Drawing.Size(120, 24)
        Me.butReloadConfig.TabIndex = 3
        Me.butReloadConfig.Text = "Reload Configuration"
        '
        'butReloadDictionary
        '
        Me.butReloadDictionary.Location = New System.Drawing.Point(8, 75)
        Me.butReloadDictionary.Name = "butReloadDictionary"
        Me.butReloadDictionary.Size = New System.Drawing.Size(120, 24)
        Me.butReloadDictionary.TabIndex = 5
        Me.butReloadDictionary.Text = "Reload Dictionary"
        '
        'butReloadClients
        '
        Me.butReloadClients.Location = New System.Drawing.Point(8, 43)
        Me.butReloadClients.Name = "butReloadClients"
        Me.butReloadClients.Size = New System.Drawing.Size(120, 24)
        Me.butReloadClients.TabIndex = 4
        Me.butReloadClients.Text = "Reload Clients"
        '
        'StatisticsTab
        '
        Me.StatisticsTab.Controls.Add(Me.lblRejected)
        Me.StatisticsTab.Controls.Add(Me.Label10)
        Me.StatisticsTab.Controls.Add(Me.lblAccepted)
        Me.StatisticsTab.Controls.Add(Me.Label8)
        Me.StatisticsTab.Controls.Add(Me.lblAccountingRequest)
        Me.StatisticsTab.Controls.Add(Me.Label7)
        Me.StatisticsTab.Controls.Add(Me.lblAccessRequest)
        Me.StatisticsTab.Controls.Add(Me.Label6)
        Me.StatisticsTab.Controls.Add(Me.lblTotalPerSec)
        Me.StatisticsTab.Controls.Add(Me.Label5)
        Me.StatisticsTab.Controls.Add(Me.lblTotalRequests)
        Me.StatisticsTab.Controls.Add(Me.Label3)
        Me.StatisticsTab.Location = New System.Drawing.Point(4, 22)
        Me.StatisticsTab.Name = "StatisticsTab"
        Me.StatisticsTab.Size = New System.Drawing.Size(368, 110)
        Me.StatisticsTab.TabIndex = 0
        Me.StatisticsTab.Text = "Statistics"
        '
        'lblRejected
        '
        Me.lblRejected.Location = New System.Drawing.Point(104, 88)
        Me.lblRejected.Name = "lblRejected"
        Me.lblRejected.Size = New System.Drawing.Size(72, 16)
        Me.lblRejected.TabIndex = 11
        Me.lblRejected.Text = "0"
        '
        'Label10
        '
        Me.Label10.Location = New System.Drawing.Point(48, 88)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(56, 16)
        Me.Label10.TabIndex = 10
        Me.Label10.Text = "Rejected:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAccepted
        '
        Me.lblAccepted.Location = New System.Drawing.Point(104, 72)
        Me.lblAccepted.Name = "lblAccepted"
        Me.lblAccepted.Size = New System.Drawing.Size(72, 16)
        Me.lblAccepted.TabIndex = 9
        Me.lblAccepted.Text = "0"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(48, 72)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(56, 16)
        Me.Label8.TabIndex = 8
        Me.Label8.Text = "Accepted:"
        Me.Label8.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAccountingRequest
        '
        Me.lblAccountingRequest.Location = New System.Drawing.Point(288, 56)
        Me.lblAccountingRequest.Name = "lblAccountingRequest"
        Me.lblAccountingRequest.Size = New System.Drawing.Size(72, 16)
        Me.lblAccountingRequest.TabIndex = 7
        Me.lblAccountingRequest.Text = "0"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(176, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(112, 16)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Accounting Request:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAccessRequest
        '
        Me.lblAccessRequest.Location = New System.Drawing.Point(104, 56)
        Me.lblAccessRequest.Name = "lblAccessRequest"
        Me.lblAccessRequest.Size = New System.Drawing.Size(72, 16)
        Me.lblAccessRequest.TabIndex = 5
        Me.lblAccessRequest.Text = "0"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(8, 56)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(96, 16)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Access Request:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblTotalPerSec
        '
        Me.lblTotalPerSec.Location = New System.Drawing.Point(112, 24)
        Me.lblTotalPerSec.Name = "lblTotalPerSec"
        Me.lblTotalPerSec.Size = New System.Drawing.Size(72, 16)
        Me.lblTotalPerSec.TabIndex = 3
        Me.lblTotalPerSec.Text = "0"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 16)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Total Requests/Sec:"
        '
        'lblTotalRequests
        '
        Me.lblTotalRequests.Location = New System.Drawing.Point(112, 8)
        Me.lblTotalRequests.Name = "lblTotalRequests"
        Me.lblTotalRequests.Size = New System.Drawing.Size(72, 16)
        Me.lblTotalRequests.TabIndex = 1
        Me.lblTotalRequests.Text = "0"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(88, 16)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Total Requests:"
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 223)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.butStop)
        Me.Controls.Add(Me.butStart)
        Me.Controls.Add(Me.txtComputerName)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.butChangeComputer)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.butTest)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Melretro RADIUS Controller"
        Me.TabControl1.ResumeLayout(False)
        Me.CommandsTab.ResumeLayout(False)
        Me.StatisticsTab.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
