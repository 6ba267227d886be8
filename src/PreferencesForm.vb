' Dialog showing a farm project's properties and setting its title, author, company, comments and plan file.
Public Class PreferencesForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    ''' <summary>
    ''' Full path of the plan file, with "" meaning none. The MmpFile label shows it in the form
    ''' ShowMmpFile picks.
    ''' </summary>
    Public MmpFileName As String = ""
    ''' <summary>
    ''' These info labels are filled only from outside. ProjFolder.Text is also the folder browsing
    ''' starts in and the folder ShowMmpFile compares against.
    ''' </summary>
    Public ProjName As New Label With {.Name = "ProjName", .Location = New Point(110, 12), .Size = New Size(290, 18), .AutoEllipsis = True}
    Public ProjFolder As New Label With {.Name = "ProjFolder", .Location = New Point(110, 34), .Size = New Size(290, 18), .AutoEllipsis = True}
    Public StateName As New Label With {.Name = "StateName", .Location = New Point(110, 56), .Size = New Size(290, 18), .AutoEllipsis = True}
    Public MmpFile As New Label With {.Name = "MmpFile", .Location = New Point(110, 78), .Size = New Size(290, 18), .AutoEllipsis = True}
    Private WithEvents BrowseBtn As New Button With {.Name = "BrowseBtn", .Text = "Browse...", .Location = New Point(244, 100), .Size = New Size(75, 23)}
    Private WithEvents ClearBtn As New Button With {.Name = "ClearBtn", .Text = "Clear", .Location = New Point(325, 100), .Size = New Size(75, 23)}
    Public ProjTitleEdit As New TextBox With {.Name = "ProjTitleEdit", .Location = New Point(110, 134), .Size = New Size(290, 20)}
    Public ProjAuthorEdit As New TextBox With {.Name = "ProjAuthorEdit", .Location = New Point(110, 162), .Size = New Size(290, 20)}
    Public ProjCompanyEdit As New TextBox With {.Name = "ProjCompanyEdit", .Location = New Point(110, 190), .Size = New Size(290, 20)}
    ''' <summary>
    ''' AcceptsReturn lets Enter add a new line here instead of pressing the OK button.
    ''' </summary>
    Public ProjCommentsEdit As New TextBox With {.Name = "ProjCommentsEdit", .Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical, .Location = New Point(110, 218), .Size = New Size(290, 80)}
    ''' <summary>
    ''' OK and Cancel close the dialog through their own DialogResult, with no check of any field.
    ''' </summary>
    Private OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(244, 310), .Size = New Size(75, 23), .DialogResult = DialogResult.OK}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(325, 310), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Dim Captions() As String = {"Project:", "Folder:", "State:", "MMP plan file:"}
        Dim EditCaptions() As String = {"Title:", "Author:", "Company:", "Comments:"}
        Dim i As Integer
        Name = "PreferencesForm"
        Text = "Project Properties"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(412, 345)
        ' Row captions are 22 pixels apart from y 12 (12, 34, 56, 78), beside the four info
        ' labels. Edit captions are 28 apart from y 137 (137, 165, 193, 221), 3 pixels below the
        ' text boxes at 134 to 218.
        For i = 0 To 3
            Controls.Add(New Label With {.Text = Captions(i), .Location = New Point(12, 12 + 22 * i), .AutoSize = True})
            Controls.Add(New Label With {.Text = EditCaptions(i), .Location = New Point(12, 137 + 28 * i), .AutoSize = True})
        Next
        Controls.AddRange(New Control() {ProjName, ProjFolder, StateName, MmpFile, BrowseBtn, ClearBtn, ProjTitleEdit, ProjAuthorEdit, ProjCompanyEdit, ProjCommentsEdit, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Only Browse and Clear call this, so the form does not set the MmpFile label until one of
    ''' them is used.
    ''' </summary>
    Private Sub ShowMmpFile()
        ' A plan file in the project folder is shown as a bare name, one elsewhere with its full path.
        If MmpFileName <> "" AndAlso IO.Path.GetDirectoryName(MmpFileName) = ProjFolder.Text Then
            MmpFile.Text = IO.Path.GetFileName(MmpFileName)
        Else
            MmpFile.Text = MmpFileName
        End If
    End Sub

    Private Sub BrowseBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BrowseBtn.Click
        Using OpenDlg As New OpenFileDialog
            OpenDlg.Title = "Select MMP Plan File"
            OpenDlg.Filter = "MMP Plan File (*.mmp)|*.mmp"
            ' Browsing starts in the project folder shown on the form.
            OpenDlg.InitialDirectory = ProjFolder.Text
            ' Cancelling the file dialog leaves MmpFileName and the label as they were.
            If OpenDlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The filter does not stop a typed name with another extension, so the extension is
            ' checked here; LCase lets ".MMP" pass.
            If LCase(IO.Path.GetExtension(OpenDlg.FileName)) <> ".mmp" Then
                MsgBox("Select an MMP plan file (.mmp).", MsgBoxStyle.Exclamation, MsgTitle)
                Exit Sub
            End If
            MmpFileName = OpenDlg.FileName
        End Using
        ' Runs after the file dialog is disposed, using the name already stored.
        ShowMmpFile()
    End Sub

    Private Sub ClearBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ClearBtn.Click
        ' An empty name makes ShowMmpFile show an empty label.
        MmpFileName = ""
        ShowMmpFile()
    End Sub

End Class
