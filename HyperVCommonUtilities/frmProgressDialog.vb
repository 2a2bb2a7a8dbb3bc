''' <summary>
''' The progress window of ProcessingDialog: a description, a progress bar and a Cancel button.
''' </summary>
Public Class frmProgressDialog
    Inherits Form

    ''' <summary>
    ''' Raised only from the Cancel button's Click handler. The form neither closes nor stops
    ''' anything on its own, so a listener must decide what Cancel does.
    ''' </summary>
    Public Event CancelClicked As EventHandler

    Friend WithEvents lblDescription As Label
    Friend WithEvents pbProgress As ProgressBar
    Friend WithEvents btnCancel As Button

    Public Sub New()
        lblDescription = New Label With {.Location = New Point(12, 12), .Size = New Size(396, 48)}
        pbProgress = New ProgressBar With {.Location = New Point(12, 66), .Size = New Size(396, 20)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New Point(333, 96), .Size = New Size(75, 25)}
        Text = "Processing"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        MaximizeBox = False
        MinimizeBox = False
        ' With ControlBox off, the title bar shows no Close, Minimize or Maximize buttons, so
        ' Cancel is the form's only visible way to ask for a stop.
        ControlBox = False
        ShowInTaskbar = False
        ' Sized to the controls with 12-pixel margins: 12 + 396 + 12 = 420 wide, and the button's
        ' bottom edge at 96 + 25 = 121 leaves 12 below.
        ClientSize = New Size(420, 133)
        Controls.AddRange(New Control() {lblDescription, pbProgress, btnCancel})
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        RaiseEvent CancelClicked(Me, EventArgs.Empty)
    End Sub
End Class
