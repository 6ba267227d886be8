' Modeless prompt while the user draws the split line in the host; the caller polls DoneClicked and CancelClicked.
Public Class DrawSplitLineForm
    Inherits HostStepForm

    Public Sub New()
        MyBase.New("DrawSplitLineForm", "Split Field with Line", "Draw one line across the field on the split_line layer, then click Done.", "Done")
    End Sub

    Public ReadOnly Property DoneClicked() As Boolean
        Get
            Return GoClicked
        End Get
    End Property

End Class
