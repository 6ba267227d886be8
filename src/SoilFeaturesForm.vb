' Dialog choosing which flooded soils become features, from which column, and how they treat fields.
Public Class SoilFeaturesForm
    Inherits Form

    ''' <summary>
    ''' Each pair of radio buttons sits in its own group box, so each pair is exclusive on its own.
    ''' Only the first button of each pair is public, and its Checked being False means the private
    ''' second option was chosen.
    ''' </summary>
    Public FreqRadioBtn As New RadioButton With {.Name = "FreqRadioBtn", .Text = "Frequently flooded", .Location = New Point(10, 18), .AutoSize = True, .Checked = True}
    Private OccRadioBtn As New RadioButton With {.Name = "OccRadioBtn", .Text = "Occasionally flooded", .Location = New Point(10, 42), .AutoSize = True}
    ''' <summary>
    ''' The column names appear only in the button text; no column is read by this form.
    ''' </summary>
    Public DcdSrcRadioBtn As New RadioButton With {.Name = "DcdSrcRadioBtn", .Text = "Dominant condition (FLODFREQDC)", .Location = New Point(10, 18), .AutoSize = True, .Checked = True}
    Private MaxSrcRadioBtn As New RadioButton With {.Name = "MaxSrcRadioBtn", .Text = "Maximum (FLODFREQMA)", .Location = New Point(10, 42), .AutoSize = True}
    Public NonSpreadRadioBtn As New RadioButton With {.Name = "NonSpreadRadioBtn", .Text = "Non-spreadable", .Location = New Point(10, 18), .AutoSize = True, .Checked = True}
    Private SpreadRadioBtn As New RadioButton With {.Name = "SpreadRadioBtn", .Text = "Spreadable", .Location = New Point(10, 42), .AutoSize = True}
    ''' <summary>
    ''' OK closes straight away with no handler, since each group always has one button checked.
    ''' </summary>
    Private OkBtn As New Button With {.Name = "OkBtn", .Text = "OK", .Location = New Point(156, 234), .Size = New Size(75, 23), .DialogResult = DialogResult.OK}
    Private CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .Location = New Point(237, 234), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        ' The group boxes are locals; once added to Controls, the form holds them.
        Dim FloodBox As New GroupBox With {.Text = "Soils that are", .Location = New Point(12, 8), .Size = New Size(300, 68)}
        Dim SrcBox As New GroupBox With {.Text = "Flooding frequency from", .Location = New Point(12, 82), .Size = New Size(300, 68)}
        ' Defaults are frequently flooded, dominant condition and non-spreadable.
        Dim SpreadBox As New GroupBox With {.Text = "Inside fields the soils are", .Location = New Point(12, 156), .Size = New Size(300, 68)}
        Name = "SoilFeaturesForm"
        Text = "Soil Flooding Features"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(324, 269)
        FloodBox.Controls.AddRange(New Control() {FreqRadioBtn, OccRadioBtn})
        SrcBox.Controls.AddRange(New Control() {DcdSrcRadioBtn, MaxSrcRadioBtn})
        SpreadBox.Controls.AddRange(New Control() {NonSpreadRadioBtn, SpreadRadioBtn})
        Controls.AddRange(New Control() {FloodBox, SrcBox, SpreadBox, OkBtn, CancelBtn})
        AcceptButton = OkBtn
        CancelButton = CancelBtn
    End Sub

End Class
