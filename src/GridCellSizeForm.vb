' Dialog asking the size, in acres, of the grid cells a field is divided into.
Public Class GridCellSizeForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public CellSizeEdit As New TextBox With {.Name = "CellSizeEdit", .Location = New Point(130, 12), .Size = New Size(80, 20)}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(54, 48), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(135, 48), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "GridCellSizeForm"
        Text = "Grid Cell Size"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(222, 83)
        Controls.Add(New Label With {.Text = "Cell size (acres):", .Location = New Point(12, 15), .AutoSize = True})
        Controls.AddRange(New Control() {CellSizeEdit, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' The parsed value is not kept; after OK only the text box holds the cell size.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        Dim CellSize As Double
        ' Parsing uses the current culture's default number rules, so "2.5" passes while "0", "-1"
        ' and "abc" fail. Not (CellSize > 0) also rejects NaN, since any comparison with NaN is
        ' false, and infinity is turned away separately because it is greater than 0.
        If Not Double.TryParse(Trim(CellSizeEdit.Text), CellSize) OrElse Not (CellSize > 0) OrElse Double.IsInfinity(CellSize) Then
            MsgBox("The cell size must be a positive number of acres.", MsgBoxStyle.Exclamation, MsgTitle)
            CellSizeEdit.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
