' Dialog asking the name and sub-name of a field.
Public Class NewFieldForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    Public FldNameEdit As New TextBox With {.Name = "FldNameEdit", .Location = New Point(120, 12), .Size = New Size(180, 20)}
    ''' <summary>
    ''' Optional: OkBtn_Click never checks it, so it may be left empty.
    ''' </summary>
    Public FldSubNameEdit As New TextBox With {.Name = "FldSubNameEdit", .Location = New Point(120, 40), .Size = New Size(80, 20)}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(144, 76), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(225, 76), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "NewFieldForm"
        Text = "Field Name"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(312, 111)
        Controls.Add(New Label With {.Text = "Field name:", .Location = New Point(12, 15), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Sub-field name:", .Location = New Point(12, 43), .AutoSize = True})
        Controls.AddRange(New Control() {FldNameEdit, FldSubNameEdit, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Only the field name is required, and a name of only spaces counts as empty after Trim. Until
    ''' it is filled the dialog stays open, since OkBtn sets no DialogResult of its own.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        If Trim(FldNameEdit.Text) = "" Then
            MsgBox("Enter a field name.", MsgBoxStyle.Exclamation, MsgTitle)
            FldNameEdit.Focus()
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
