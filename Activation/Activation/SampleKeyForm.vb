Namespace Activation
''' <summary>
''' Shows the layout of a licence key as LicenseForm expects it pasted: the two marker lines that
''' cmdOk_Click strips and the key text between them. The body is a placeholder, not a key.
''' </summary>
Friend Class SampleKeyForm
    Inherits Form

    Public gstrShowOption As String = "NONE"
    Private ReadOnly txtSample As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private WithEvents cmdClose As New Button With {.Text = "Close", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "Sample license key"
        Me.ClientSize = New Size(520, 220)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Controls.Add(txtSample)
        Me.Controls.Add(cmdClose)
        Me.AcceptButton = cmdClose
    End Sub

    Private Sub SampleKeyForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If gstrShowOption = "SHOW_SAMPLELICENSEKEY" Then
            txtSample.Text = "----- BEGIN LICENSE KEY (COPY BELOW THIS LINE) -----" & vbCrLf & _
                "<the license key text you received, as one or more lines>" & vbCrLf & _
                "----- END LICENSE KEY (COPY ABOVE THIS LINE) -----" & vbCrLf & vbCrLf & _
                "Paste the whole block, marker lines included, into the license key box."
        End If
    End Sub
End Class
End Namespace
