' Modeless prompt while the user selects plots to leave out in the host; the caller polls NextClicked and CancelClicked.
Public Class PlotsExcludeForm
    Inherits HostStepForm

    Public Sub New()
        MyBase.New("PlotsExcludeForm", "Research Plots", "Select the plots to leave out of the design, then click Next.", "Next")
    End Sub

    Public ReadOnly Property NextClicked() As Boolean
        Get
            Return GoClicked
        End Get
    End Property

End Class
