' Dialog asking the name, setback and kind of a new feature.
Public Class NewFeatureForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public StateFips As String = ""
    Public FeatNameEdit As New TextBox With {.Name = "FeatNameEdit", .Location = New Point(120, 12), .Size = New Size(200, 20)}
    ''' <summary>
    ''' Starts at "0", so an untouched setback passes the check in OkBtn_Click.
    ''' </summary>
    Public SetbackEdit As New TextBox With {.Name = "SetbackEdit", .Text = "0", .Location = New Point(120, 40), .Size = New Size(60, 20)}
    Public IsWaterCheckBox As New CheckBox With {.Name = "IsWaterCheckBox", .Text = "Surface water", .Location = New Point(12, 68), .AutoSize = True}
    ''' <summary>
    ''' Exactly one of the three buttons in this box is checked, Clip by default. SpreadRadioBtn is
    ''' private, so Spreadable reads as neither public button being checked.
    ''' </summary>
    Public ClipGroupBox As New GroupBox With {.Name = "ClipGroupBox", .Text = "Inside fields the area is", .Location = New Point(12, 94), .Size = New Size(308, 92)}
    Public ClipRadioBtn As New RadioButton With {.Name = "ClipRadioBtn", .Text = "Clipped out of the fields", .Location = New Point(10, 18), .AutoSize = True, .Checked = True}
    Public NonSpreadRadioBtn As New RadioButton With {.Name = "NonSpreadRadioBtn", .Text = "Non-spreadable", .Location = New Point(10, 42), .AutoSize = True}
    Private SpreadRadioBtn As New RadioButton With {.Name = "SpreadRadioBtn", .Text = "Spreadable", .Location = New Point(10, 66), .AutoSize = True}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(164, 198), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(245, 198), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "NewFeatureForm"
        Text = "New Feature"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(332, 233)
        Controls.Add(New Label With {.Text = "Feature name:", .Location = New Point(12, 15), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Setback (feet):", .Location = New Point(12, 43), .AutoSize = True})
        ClipGroupBox.Controls.AddRange(New Control() {ClipRadioBtn, NonSpreadRadioBtn, SpreadRadioBtn})
        Controls.AddRange(New Control() {FeatNameEdit, SetbackEdit, IsWaterCheckBox, ClipGroupBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Checks run in order and only the first failure is reported, with focus moved to its box; the
    ''' dialog closes only when every check passes.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        Dim Setback As Integer
        ' Trim makes a name made only of spaces count as empty.
        If Trim(FeatNameEdit.Text) = "" Then
            MsgBox("Enter a feature name.", MsgBoxStyle.Exclamation, MsgTitle)
            FeatNameEdit.Focus()
        ElseIf Not Integer.TryParse(Trim(SetbackEdit.Text), Globalization.NumberStyles.None, Nothing, Setback) Then
            MsgBox("The setback must be a whole number of feet, 0 or more.", MsgBoxStyle.Exclamation, MsgTitle)
            SetbackEdit.Focus()
        Else
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
