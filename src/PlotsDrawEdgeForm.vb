' Modeless prompt while the user draws the plots' outer edge in the host; the caller polls NextClicked and CancelClicked.
Public Class PlotsDrawEdgeForm
    Inherits HostStepForm

    Public Sub New()
        MyBase.New("PlotsDrawEdgeForm", "Research Plots", "Draw the field's outer edge as one line on the design_edge layer, then click Next.", "Next")
    End Sub

    Public ReadOnly Property NextClicked() As Boolean
        Get
            Return GoClicked
        End Get
    End Property

End Class
