''' <summary>
''' First-start dialog of both programs: asks the serial number and the model (rdStandard checked
''' is model 0, the other button model 1). OK or Cancel closes it with that DialogResult.
''' </summary>
Public Class dgSelectModel
    Inherits System.Windows.Forms.Form

    Friend WithEvents edSeriennummer As New TextBox With {.Location = New Point(120, 12), .Width = 150}
    Friend WithEvents rdStandard As New RadioButton With {.Text = "Standard", .Location = New Point(15, 44), .Checked = True}
    Friend WithEvents rdARTipsolo As New RadioButton With {.Text = "ARTipsolo", .Location = New Point(135, 44)}
    Friend WithEvents btnOK As New Button With {.Text = "OK", .Location = New Point(114, 80), .DialogResult = DialogResult.OK}
    Friend WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(195, 80), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Select model"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(285, 115)
        Me.Controls.AddRange(New Control() {New Label With {.Text = "Serial number", .Location = New Point(12, 15), .AutoSize = True},
                                            edSeriennummer, rdStandard, rdARTipsolo, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub
End Class
