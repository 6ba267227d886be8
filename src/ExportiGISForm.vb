' Dialog checking the layers to export (iGIS zip file or GISRoam files).
Public Class ExportiGISForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public LayerListLbl As New Label With {.Name = "LayerListLbl", .Text = "Select one or more layers to put in the iGIS zip file.", .Location = New Point(12, 9), .Size = New Size(340, 32)}
    ''' <summary>
    ''' CheckOnClick toggles a check with one click instead of select-then-click. No items are added
    ''' here, so with an empty list OK can never succeed and only Cancel closes the dialog.
    ''' </summary>
    Public LayerListBox As New CheckedListBox With {.Name = "LayerListBox", .CheckOnClick = True, .Location = New Point(12, 44), .Size = New Size(340, 180)}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(196, 234), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(277, 234), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "ExportiGISForm"
        Text = "Export Layers to iGIS Zip File"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(364, 269)
        Controls.AddRange(New Control() {LayerListLbl, LayerListBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' OkBtn has no DialogResult of its own, so the modal dialog stays open until this handler sets
    ''' one; with nothing checked it warns and puts focus back on the list.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        If LayerListBox.CheckedIndices.Count = 0 Then
            MsgBox("Select one or more layers to export.", MsgBoxStyle.Exclamation, MsgTitle)
            LayerListBox.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
