' Dialog choosing whether plots are clipped at the field edge and small plots deleted.
Public Class PlotsClippingForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public ClipCheckBox As New CheckBox With {.Name = "ClipCheckBox", .Text = "Clip plots at the field boundary", .Location = New Point(12, 12), .AutoSize = True, .Checked = True}
    ''' <summary>
    ''' WithEvents so that its CheckedChanged handler can switch the percent box on and off.
    ''' </summary>
    Public WithEvents DeleteCheckBox As New CheckBox With {.Name = "DeleteCheckBox", .Text = "Delete plots smaller than this percent of the middle plot area:", .Location = New Point(12, 38), .AutoSize = True}
    ''' <summary>
    ''' Starts disabled to match the unchecked DeleteCheckBox; DeleteCheckBox_CheckedChanged keeps
    ''' the two in step from then on.
    ''' </summary>
    Public PlotPercentEdit As New TextBox With {.Name = "PlotPercentEdit", .Text = "50", .Enabled = False, .Location = New Point(30, 62), .Size = New Size(50, 20)}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(224, 96), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(305, 96), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "PlotsClippingForm"
        Text = "Clip Research Plots"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(392, 131)
        Controls.Add(New Label With {.Text = "%", .Location = New Point(84, 65), .AutoSize = True})
        Controls.AddRange(New Control() {ClipCheckBox, DeleteCheckBox, PlotPercentEdit, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Copies the check state straight to Enabled, so the box is editable only while deleting is
    ''' chosen.
    ''' </summary>
    Private Sub DeleteCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteCheckBox.CheckedChanged
        PlotPercentEdit.Enabled = DeleteCheckBox.Checked
    End Sub

    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        Dim Percent As Integer
        ' The percent is checked only when deleting is on, so with the box unchecked even "abc"
        ' passes. AndAlso reads Percent only after a successful digits-only parse. The range 1 to
        ' 100 turns away "0" and "150", while "50" passes.
        If DeleteCheckBox.Checked AndAlso Not (Integer.TryParse(Trim(PlotPercentEdit.Text), Globalization.NumberStyles.None, Nothing, Percent) AndAlso Percent >= 1 AndAlso Percent <= 100) Then
            MsgBox("The percent must be a whole number from 1 to 100.", MsgBoxStyle.Exclamation, MsgTitle)
            PlotPercentEdit.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
