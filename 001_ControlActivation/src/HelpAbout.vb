''' <summary>
''' The about dialog: the program's name and version.
''' </summary>
Public Class HelpAbout
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Text = "About " & My.Settings.Application_Name
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(300, 90)
        Dim lblAbout As New Label With {.AutoSize = True, .Location = New Point(12, 12), _
            .Text = My.Settings.Application_Name & vbCrLf & "Version " & My.Application.Info.Version.ToString}
        ' At x 213 with the default 75-pixel button width, OK ends at 288, inside the 300-pixel
        ' client width.
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = Windows.Forms.DialogResult.OK, .Location = New Point(213, 55)}
        Controls.Add(lblAbout)
        Controls.Add(btnOK)
        ' Enter presses OK, and because OK's DialogResult is OK, pressing it closes the dialog
        ' when it is shown with ShowDialog.
        AcceptButton = btnOK
    End Sub
End Class
