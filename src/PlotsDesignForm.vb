' Dialog asking the number of reps and treatments of the research plots design.
Public Class PlotsDesignForm
    Inherits Form

    ''' <summary>
    ''' Caption for this form's message boxes; it stays empty unless set from outside the form.
    ''' </summary>
    Public MsgTitle As String = ""
    ''' <summary>
    ''' Upper bound for reps times treatments. At its default of 0, every valid pair fails the check
    ''' in OkBtn_Click.
    ''' </summary>
    Public MaxPlots As Integer
    ''' <summary>
    ''' Shown beside "Plots available:"; its text is not set here and is not tied to MaxPlots by
    ''' this form.
    ''' </summary>
    Public MaxPlotsVal As New Label With {.Name = "MaxPlotsVal", .Location = New Point(160, 12), .AutoSize = True}
    Public RepsEdit As New TextBox With {.Name = "RepsEdit", .Location = New Point(160, 36), .Size = New Size(60, 20)}
    Public TreatsEdit As New TextBox With {.Name = "TreatsEdit", .Location = New Point(160, 64), .Size = New Size(60, 20)}
    Public Rep1RandomCheckBox As New CheckBox With {.Name = "Rep1RandomCheckBox", .Text = "Treatments of the first rep in random order", .Location = New Point(12, 94), .AutoSize = True}
    Public RepLayerCheckBox As New CheckBox With {.Name = "RepLayerCheckBox", .Text = "Also add a layer of the plots by rep", .Location = New Point(12, 118), .AutoSize = True}
    Private WithEvents OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(154, 152), .Size = New Size(75, 23)}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(235, 152), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Name = "PlotsDesignForm"
        Text = "Research Plots Design"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(322, 187)
        Controls.Add(New Label With {.Text = "Plots available:", .Location = New Point(12, 12), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Number of reps:", .Location = New Point(12, 39), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Number of treatments:", .Location = New Point(12, 67), .AutoSize = True})
        Controls.AddRange(New Control() {MaxPlotsVal, RepsEdit, TreatsEdit, Rep1RandomCheckBox, RepLayerCheckBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Checks reps, then treatments, then their product. The first failure is reported with focus
    ''' moved, and the dialog stays open.
    ''' </summary>
    Private Sub OkBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkBtn.Click
        Dim Reps, Treats As Integer
        ' Only digits are accepted, so no sign gets through; Reps < 1 is left to reject "0".
        If Not Integer.TryParse(Trim(RepsEdit.Text), Globalization.NumberStyles.None, Nothing, Reps) OrElse Reps < 1 Then
            MsgBox("The number of reps must be a whole number, 1 or more.", MsgBoxStyle.Exclamation, MsgTitle)
            RepsEdit.Focus()
        ElseIf Not Integer.TryParse(Trim(TreatsEdit.Text), Globalization.NumberStyles.None, Nothing, Treats) OrElse Treats < 1 Then
            MsgBox("The number of treatments must be a whole number, 1 or more.", MsgBoxStyle.Exclamation, MsgTitle)
            TreatsEdit.Focus()
        ElseIf CLng(Reps) * Treats > MaxPlots Then
            MsgBox("Reps times treatments (" & CLng(Reps) * Treats & ") is more than the " & MaxPlots & " plots available.", MsgBoxStyle.Exclamation, MsgTitle)
            RepsEdit.Focus()
        Else
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
