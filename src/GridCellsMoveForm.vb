' Modeless prompt while the user moves the grid in the host; the caller polls DoneClicked and CancelClicked.
Public Class GridCellsMoveForm
    Inherits Form

    Public DoneClicked As Boolean = False
    Public CancelClicked As Boolean = False
    Private PromptLbl As New Label With {.Name = "PromptLbl", .Text = "Move the grid over the field on the map, then click Done.", .Location = New Point(12, 12), .Size = New Size(476, 18)}
    Private WithEvents DoneBtn As New Button With {.Name = "DoneBtn", .Text = "Done", .Location = New Point(332, 38), .Size = New Size(75, 23)}
    Private WithEvents CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(413, 38), .Size = New Size(75, 23)}

    Public Sub New()
        Name = "GridCellsMoveForm"
        Text = "Subdivide Field into Grid"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(500, 73)
        Controls.AddRange(New Control() {PromptLbl, DoneBtn, CancelBtn})
        AcceptButton = DoneBtn
        CancelButton = CancelBtn
    End Sub

    Private Sub DoneBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DoneBtn.Click
        DoneClicked = True
        Hide()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelBtn.Click
        CancelClicked = True
        Hide()
    End Sub

    ' Closing the window counts as Cancel, so the caller's wait ends.
    Private Sub GridCellsMoveForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not DoneClicked Then CancelClicked = True
    End Sub

End Class
