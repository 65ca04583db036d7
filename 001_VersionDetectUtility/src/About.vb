''' <summary>
''' A plain About window: the application's title and version, and a button that closes it.
''' </summary>
Public Class About
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents is required for the Handles clause on OKButton_Click.
    ''' </summary>
    Friend WithEvents OKButton As New Button()

    Public Sub New()
        Dim info As New Label()
        info.Location = New Point(20, 20)
        info.Size = New Size(260, 40)
        ' The title and version go on separate lines, which is why the label is 40 pixels high.
        info.Text = My.Application.Info.Title & Environment.NewLine & "Version " & My.Application.Info.Version.ToString()
        OKButton.Location = New Point(110, 70)
        OKButton.Text = "OK"
        Me.Text = "About " & My.Application.Info.Title
        Me.ClientSize = New Size(300, 110)
        ' FixedDialog keeps the fixed client size from being resized.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        ' Pressing Enter clicks OKButton and so closes the window.
        Me.AcceptButton = OKButton
        Me.Controls.Add(info)
        Me.Controls.Add(OKButton)
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Me.Close()
    End Sub
End Class
