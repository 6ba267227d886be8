' Dialog asking the width of the research plots and whether to snap to all layers while drawing.
Public Class PlotsDrawingForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public PlotWidthEdit As New TextBox With {.Name = "PlotWidthEdit", .Location = New Point(130, 12), .Size = New Size(80, 20)}
    Public SnapToCheckBox As New CheckBox With {.Name = "SnapToCheckBox", .Text = "Snap to all layers while drawing", .Location = New Point(12, 42), .AutoSize = True}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(94, 76), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(175, 76), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "PlotsDrawingForm"
        Text = "Research Plots"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(262, 111)
        Controls.Add(New Label With {.Text = "Plot width (feet):", .Location = New Point(12, 15), .AutoSize = True})
        Controls.AddRange(New Control() {PlotWidthEdit, SnapToCheckBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' The parsed width is not kept; after OK only the text box holds it.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        Dim PlotWidth As Integer
        ' A digits-only parse lets no sign through, so PlotWidth <= 0 only has to catch "0". "30"
        ' passes, while "-30", "30.5" and "" fail the parse.
        If Not Integer.TryParse(Trim(PlotWidthEdit.Text), Globalization.NumberStyles.None, Nothing, PlotWidth) OrElse PlotWidth <= 0 Then
            MsgBox("The plot width must be a whole number of feet, more than 0.", MsgBoxStyle.Exclamation, MsgTitle)
            PlotWidthEdit.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
