' Dialog picking the practices of a shapefile to import into a practice layer.
Public Class ImportPracticesForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Private LayerLbl As New Label With {.Name = "LayerLbl", .Text = "Select the practices to import.", .Location = New Point(12, 9), .Size = New Size(360, 20), .AutoEllipsis = True}
    ''' <summary>
    ''' MultiExtended lets Shift and Ctrl pick ranges and several items at once; the list is not
    ''' filled here.
    ''' </summary>
    Public PracListBox As New ListBox With {.Name = "PracListBox", .SelectionMode = SelectionMode.MultiExtended, .HorizontalScrollbar = True, .Location = New Point(12, 32), .Size = New Size(360, 160)}
    ''' <summary>
    ''' The three radio buttons share this box, so exactly one is checked, starting with Clip.
    ''' </summary>
    Public ClipGroupBox As New GroupBox With {.Name = "ClipGroupBox", .Text = "Inside fields the area is", .Location = New Point(12, 198), .Size = New Size(360, 92)}
    Public ClipRadioBtn As New RadioButton With {.Name = "ClipRadioBtn", .Text = "Clipped out of the fields", .Location = New Point(10, 18), .AutoSize = True, .Checked = True}
    Public NonSpreadRadioBtn As New RadioButton With {.Name = "NonSpreadRadioBtn", .Text = "Non-spreadable", .Location = New Point(10, 42), .AutoSize = True}
    ''' <summary>
    ''' Private with no handler, so Spreadable can only be told apart by neither public radio button
    ''' being checked.
    ''' </summary>
    Private SpreadRadioBtn As New RadioButton With {.Name = "SpreadRadioBtn", .Text = "Spreadable", .Location = New Point(10, 66), .AutoSize = True}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(216, 302), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(297, 302), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
    ''' <summary>
    ''' Backing store for LayerName; it starts as "", so the getter returns "" until the property is
    ''' first set.
    ''' </summary>
    Private LayerNameVal As String = ""

    Public Sub New()
        Name = "ImportPracticesForm"
        Text = "Import Practices"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(384, 337)
        ClipGroupBox.Controls.AddRange(New Control() {ClipRadioBtn, NonSpreadRadioBtn, SpreadRadioBtn})
        Controls.AddRange(New Control() {LayerLbl, PracListBox, ClipGroupBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ' The layer the practices go into, named in the form's prompt.
    Public Property LayerName() As String
        Get
            Return LayerNameVal
        End Get
        Set(ByVal Value As String)
            LayerNameVal = Value
            ' AutoEllipsis cuts a long layer name short on screen without changing the stored
            ' value.
            LayerLbl.Text = "Select the practices to import into layer '" & Value & "'."
        End Set
    End Property

    ''' <summary>
    ''' With no practice selected the dialog stays open with a warning, because OkBtn has no
    ''' DialogResult of its own; otherwise OK closes it.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        If PracListBox.SelectedIndices.Count = 0 Then
            MsgBox("Select one or more practices to import.", MsgBoxStyle.Exclamation, MsgTitle)
            PracListBox.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
