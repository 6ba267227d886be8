' Modeless prompt while the user draws the plots' outer edge in the host; the caller polls NextClicked and CancelClicked.
Public Class PlotsDrawEdgeForm
    Inherits Form

    Public NextClicked As Boolean = False
    Public CancelClicked As Boolean = False
    Private PromptLbl As New Label With {.Name = "PromptLbl", .Text = "Draw the field's outer edge as one line on the design_edge layer, then click Next.", .Location = New Point(12, 12), .Size = New Size(476, 18)}
    Private WithEvents NextBtn As New Button With {.Name = "NextBtn", .Text = "Next", .Location = New Point(332, 38), .Size = New Size(75, 23)}
    Private WithEvents CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(413, 38), .Size = New Size(75, 23)}

    Public Sub New()
        Name = "PlotsDrawEdgeForm"
        Text = "Research Plots"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(500, 73)
        Controls.AddRange(New Control() {PromptLbl, NextBtn, CancelBtn})
        AcceptButton = NextBtn
        CancelButton = CancelBtn
    End Sub

    Private Sub NextBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextBtn.Click
        NextClicked = True
        Hide()
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles CancelBtn.Click
        CancelClicked = True
        Hide()
    End Sub

    ' Closing the window counts as Cancel, so the caller's wait ends.
    Private Sub PlotsDrawEdgeForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If Not NextClicked Then CancelClicked = True
    End Sub

End Class
