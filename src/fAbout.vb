''' <summary>
''' The About dialog: the product name and version that it is given, and OK to close it.
''' </summary>
Public Class fAbout
    Inherits Form

    ''' <summary>
    ''' The host application is only accepted: the dialog needs nothing from it.
    ''' </summary>
    Public Sub New(ByVal application As Object, ByVal sProductName As String, ByVal sVersion As String)
        Dim lblProductName As New Label With {.Text = sProductName, .AutoSize = True, .Location = New Point(12, 12)}
        Dim lblVersion As New Label With {.Text = "Version " & sVersion, .AutoSize = True, .Location = New Point(12, 36)}
        Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(12, 64)}

        Text = "About " & sProductName
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(260, 100)
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lblProductName, lblVersion, btnOK})
    End Sub
End Class
