<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.TIMER_CONNECT = New System.Windows.Forms.Timer(Me.components)
        Me.TIMER_SEND_DATA = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblUSB2CANState = New System.Windows.Forms.Label()
        Me.lblMCState = New System.Windows.Forms.Label()
        Me.lblHeadSetState = New System.Windows.Forms.Label()
        Me.lblSpeed = New System.Windows.Forms.Label()
        Me.lblMikeState = New System.Windows.Forms.Label()
        Me.lblSNVC = New System.Windows.Forms.Label()
        Me.lblSNUSB2CAN = New System.Windows.Forms.Label()
        Me.lblSEState = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblVerVC = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TIMER_INPUT_TIMEOUT = New System.Windows.Forms.Timer(Me.components)
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblConf = New System.Windows.Forms.Label()
        Me.lblProtokolV = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lblModel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'TIMER_CONNECT
        '
        Me.TIMER_CONNECT.Interval = 200
        '
        'TIMER_SEND_DATA
        '
        Me.TIMER_SEND_DATA.Interval = 50
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(20, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(140, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "USB2CAN Connection state"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(20, 56)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(106, 13)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "MC Connection state"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(20, 76)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(129, 13)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Headset connection state"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(20, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Speed"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(20, 116)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(56, 13)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Mike state"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(20, 156)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(104, 13)
        Me.Label6.TabIndex = 0
        Me.Label6.Text = "Software Version VC"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(20, 176)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(124, 13)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Serial number USB2CAN"
        '
        'lblUSB2CANState
        '
        Me.lblUSB2CANState.AutoSize = True
        Me.lblUSB2CANState.Location = New System.Drawing.Point(180, 16)
        Me.lblUSB2CANState.Name = "lblUSB2CANState"
        Me.lblUSB2CANState.Size = New System.Drawing.Size(16, 13)
        Me.lblUSB2CANState.TabIndex = 0
        Me.lblUSB2CANState.Text = "---"
        '
        'lblMCState
        '
        Me.lblMCState.AutoSize = True
        Me.lblMCState.Location = New System.Drawing.Point(180, 56)
        Me.lblMCState.Name = "lblMCState"
        Me.lblMCState.Size = New System.Drawing.Size(16, 13)
        Me.lblMCState.TabIndex = 0
        Me.lblMCState.Text = "---"
        '
        'lblHeadSetState
        '
        Me.lblHeadSetState.AutoSize = True
        Me.lblHeadSetState.Location = New System.Drawing.Point(180, 76)
        Me.lblHeadSetState.Name = "lblHeadSetState"
        Me.lblHeadSetState.Size = New System.Drawing.Size(16, 13)
        Me.lblHeadSetState.TabIndex = 0
        Me.lblHeadSetState.Text = "---"
        '
        'lblSpeed
        '
        Me.lblSpeed.AutoSize = True
        Me.lblSpeed.Location = New System.Drawing.Point(180, 96)
        Me.lblSpeed.Name = "lblSpeed"
        Me.lblSpeed.Size = New System.Drawing.Size(16, 13)
        Me.lblSpeed.TabIndex = 0
        Me.lblSpeed.Text = "---"
        '
        'lblMikeState
        '
        Me.lblMikeState.AutoSize = True
        Me.lblMikeState.Location = New System.Drawing.Point(180, 116)
        Me.lblMikeState.Name = "lblMikeState"
        Me.lblMikeState.Size = New System.Drawing.Size(16, 13)
        Me.lblMikeState.TabIndex = 0
        Me.lblMikeState.Text = "---"
        '
        'lblSNVC
        '
        Me.lblSNVC.AutoSize = True
        Me.lblSNVC.Location = New System.Drawing.Point(180, 136)
        Me.lblSNVC.Name = "lblSNVC"
        Me.lblSNVC.Size = New System.Drawing.Size(16, 13)
        Me.lblSNVC.TabIndex = 0
        Me.lblSNVC.Text = "---"
        '
        'lblSNUSB2CAN
        '
        Me.lblSNUSB2CAN.AutoSize = True
        Me.lblSNUSB2CAN.Location = New System.Drawing.Point(180, 176)
        Me.lblSNUSB2CAN.Name = "lblSNUSB2CAN"
        Me.lblSNUSB2CAN.Size = New System.Drawing.Size(16, 13)
        Me.lblSNUSB2CAN.TabIndex = 0
        Me.lblSNUSB2CAN.Text = "---"
        '
        'lblSEState
        '
        Me.lblSEState.AutoSize = True
        Me.lblSEState.Location = New System.Drawing.Point(180, 36)
        Me.lblSEState.Name = "lblSEState"
        Me.lblSEState.Size = New System.Drawing.Size(16, 13)
        Me.lblSEState.TabIndex = 0
        Me.lblSEState.Text = "---"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(20, 36)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(104, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "SE Connection state"
        '
        'lblVerVC
        '
        Me.lblVerVC.AutoSize = True
        Me.lblVerVC.Location = New System.Drawing.Point(180, 156)
        Me.lblVerVC.Name = "lblVerVC"
        Me.lblVerVC.Size = New System.Drawing.Size(16, 13)
        Me.lblVerVC.TabIndex = 0
        Me.lblVerVC.Text = "---"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(20, 136)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(88, 13)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Serial number VC"
        '
        'TIMER_INPUT_TIMEOUT
        '
        Me.TIMER_INPUT_TIMEOUT.Interval = 1000
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(308, 176)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(61, 13)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Confidence"
        '
        'lblConf
        '
        Me.lblConf.AutoSize = True
        Me.lblConf.Location = New System.Drawing.Point(384, 176)
        Me.lblConf.Name = "lblConf"
        Me.lblConf.Size = New System.Drawing.Size(16, 13)
        Me.lblConf.TabIndex = 2
        Me.lblConf.Text = "---"
        '
        'lblProtokolV
        '
        Me.lblProtokolV.AutoSize = True
        Me.lblProtokolV.Location = New System.Drawing.Point(384, 156)
        Me.lblProtokolV.Name = "lblProtokolV"
        Me.lblProtokolV.Size = New System.Drawing.Size(16, 13)
        Me.lblProtokolV.TabIndex = 2
        Me.lblProtokolV.Text = "---"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(308, 156)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(68, 13)
        Me.Label12.TabIndex = 1
        Me.Label12.Text = "Protokol Ver."
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(224, 16)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(36, 13)
        Me.Label11.TabIndex = 0
        Me.Label11.Text = "Model"
        '
        'lblModel
        '
        Me.lblModel.AutoSize = True
        Me.lblModel.Location = New System.Drawing.Point(276, 16)
        Me.lblModel.Name = "lblModel"
        Me.lblModel.Size = New System.Drawing.Size(16, 13)
        Me.lblModel.TabIndex = 0
        Me.lblModel.Text = "---"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(455, 213)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.lblProtokolV)
        Me.Controls.Add(Me.Label8)
        Me.Controls.Add(Me.lblConf)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblSNUSB2CAN)
        Me.Controls.Add(Me.lblVerVC)
        Me.Controls.Add(Me.lblMikeState)
        Me.Controls.Add(Me.lblSNVC)
        Me.Controls.Add(Me.lblSEState)
        Me.Controls.Add(Me.lblSpeed)
        Me.Controls.Add(Me.lblMCState)
        Me.Controls.Add(Me.lblHeadSetState)
        Me.Controls.Add(Me.lblModel)
        Me.Controls.Add(Me.lblUSB2CANState)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "VoiceClient"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TIMER_CONNECT As System.Windows.Forms.Timer
    Friend WithEvents TIMER_SEND_DATA As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblUSB2CANState As System.Windows.Forms.Label
    Friend WithEvents lblMCState As System.Windows.Forms.Label
    Friend WithEvents lblHeadSetState As System.Windows.Forms.Label
    Friend WithEvents lblSpeed As System.Windows.Forms.Label
    Friend WithEvents lblMikeState As System.Windows.Forms.Label
    Friend WithEvents lblSNVC As System.Windows.Forms.Label
    Friend WithEvents lblSNUSB2CAN As System.Windows.Forms.Label
    Friend WithEvents lblSEState As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblVerVC As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents TIMER_INPUT_TIMEOUT As System.Windows.Forms.Timer
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblConf As System.Windows.Forms.Label
    Friend WithEvents lblProtokolV As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents lblModel As System.Windows.Forms.Label

End Class
