' Modeless prompt shown while the user works in the host; the caller polls its go flag (Done or Next) and CancelClicked.
Public Class HostStepForm
    Inherits Form

    ''' <summary>
    ''' Set by Cancel or by closing the window. No code here clears either flag, so an instance
    ''' reports one answer for its whole life.
    ''' </summary>
    Public CancelClicked As Boolean = False
    ''' <summary>
    ''' Protected so each subclass exposes it under its own name, such as DoneClicked or
    ''' NextClicked.
    ''' </summary>
    Protected GoClicked As Boolean = False
    Private PromptLbl As New Label With {.Name = "PromptLbl", .Location = New Point(12, 12), .Size = New Size(476, 18)}
    Private WithEvents GoBtn As New Button With {.Location = New Point(332, 38), .Size = New Size(75, 23)}
    Private WithEvents CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(413, 38), .Size = New Size(75, 23)}

    ''' <summary>
    ''' Protected, so only subclasses build it. GoText becomes both the button text and part of its
    ''' name, e.g. "Next" gives NextBtn.
    ''' </summary>
    Protected Sub New(ByVal FormName As String, ByVal Caption As String, ByVal Prompt As String, ByVal GoText As String)
        Name = FormName
        Text = Caption
        PromptLbl.Text = Prompt
        GoBtn.Name = GoText & "Btn"
        GoBtn.Text = GoText
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(500, 73)
        Controls.AddRange(New Control() {PromptLbl, GoBtn, CancelBtn})
        ' Enter works as the go button and Esc as Cancel.
        AcceptButton = GoBtn
        CancelButton = CancelBtn
    End Sub

    Private Sub GoBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GoBtn.Click
        ' Hide rather than Close keeps the instance alive, so its flags can still be read after
        ' the prompt disappears.
        GoClicked = True
        Hide()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelBtn.Click
        CancelClicked = True
        Hide()
    End Sub

    ' Closing the window counts as Cancel, so the caller's wait ends.
    Private Sub HostStepForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not GoClicked Then CancelClicked = True
    End Sub

End Class
