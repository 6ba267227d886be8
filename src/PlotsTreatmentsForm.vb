' Dialog naming the treatments of the research plots (one grid row a treatment, added by the caller).
Public Class PlotsTreatmentsForm
    Inherits Form

    ''' <summary>
    ''' Users can neither add nor delete rows, so the row count stays as it was filled from outside.
    ''' </summary>
    Public TreatGrid As New DataGridView With {.Name = "TreatGrid", .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .Location = New Point(12, 12), .Size = New Size(300, 200)}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(237, 222), .Size = New Size(75, 23)}

    Public Sub New()
        Name = "PlotsTreatmentsForm"
        Text = "Research Plots Treatment Names"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(324, 257)
        ' The treatment number column is read-only; only names can be edited.
        TreatGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TreatNum", .HeaderText = "Treatment", .ReadOnly = True, .Width = 80})
        ' MaxInputLength caps a typed name at 20 characters.
        TreatGrid.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "TreatName", .HeaderText = "Name", .MaxInputLength = 20, .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill})
        ' A cleared name reads back as "", not DBNull.
        TreatGrid.Columns(1).DefaultCellStyle.DataSourceNullValue = ""
        Controls.AddRange(New Control() {TreatGrid, OkBtn})
        ' There is no Cancel button and no CancelButton. Closing the modal dialog from its title
        ' bar still gives DialogResult.Cancel.
        AcceptButton = OkBtn
    End Sub

    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        ' EndEdit commits the cell still being edited, so a name typed without leaving the cell is
        ' in the grid before the dialog closes.
        TreatGrid.EndEdit()
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
