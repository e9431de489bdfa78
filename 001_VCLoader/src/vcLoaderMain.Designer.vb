<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VCLoaderMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VCLoaderMain))
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblSNVC = New System.Windows.Forms.Label()
        Me.lblVerVC = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.tmrBlink = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.tmrStartApplication = New System.Windows.Forms.Timer(Me.components)
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblAPI = New System.Windows.Forms.Label()
        Me.tmrExitApplication = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(123, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Software Version Loader"
        '
        'lblSNVC
        '
        Me.lblSNVC.AutoSize = True
        Me.lblSNVC.Location = New System.Drawing.Point(172, 12)
        Me.lblSNVC.Name = "lblSNVC"
        Me.lblSNVC.Size = New System.Drawing.Size(16, 13)
        Me.lblSNVC.TabIndex = 0
        Me.lblSNVC.Text = "---"
        '
        'lblVerVC
        '
        Me.lblVerVC.AutoSize = True
        Me.lblVerVC.Location = New System.Drawing.Point(172, 32)
        Me.lblVerVC.Name = "lblVerVC"
        Me.lblVerVC.Size = New System.Drawing.Size(16, 13)
        Me.lblVerVC.TabIndex = 0
        Me.lblVerVC.Text = "---"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(12, 12)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(88, 13)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Serial number VC"
        '
        'tmrBlink
        '
        Me.tmrBlink.Interval = 250
        '
        'tmrStartUpdate
        '
        Me.tmrStartUpdate.Interval = 2000
        '
        'tmrStartApplication
        '
        Me.tmrStartApplication.Interval = 1000
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 76)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(16, 13)
        Me.lblStatus.TabIndex = 0
        Me.lblStatus.Text = "---"
        '
        'lblAPI
        '
        Me.lblAPI.AutoSize = True
        Me.lblAPI.Location = New System.Drawing.Point(12, 100)
        Me.lblAPI.Name = "lblAPI"
        Me.lblAPI.Size = New System.Drawing.Size(16, 13)
        Me.lblAPI.TabIndex = 0
        Me.lblAPI.Text = "---"
        '
        'tmrExitApplication
        '
        Me.tmrExitApplication.Interval = 1000
        '
        'VCLoaderMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(462, 123)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.lblAPI)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblVerVC)
        Me.Controls.Add(Me.lblSNVC)
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.Name = "VCLoaderMain"
        Me.Text = "VoiceClientLoader"
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblSNVC As System.Windows.Forms.Label
    Friend WithEvents lblVerVC As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents tmrBlink As System.Windows.Forms.Timer
    Friend WithEvents tmrStartUpdate As System.Windows.Forms.Timer
    Friend WithEvents tmrStartApplication As System.Windows.Forms.Timer
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblAPI As System.Windows.Forms.Label
    Friend WithEvents tmrExitApplication As System.Windows.Forms.Timer

End Class
