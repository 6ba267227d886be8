' Modeless prompt while the user moves the grid in the host; the caller polls DoneClicked and CancelClicked.
Public Class GridCellsMoveForm
    Inherits HostStepForm

    Public Sub New()
        MyBase.New("GridCellsMoveForm", "Subdivide Field into Grid", "Move the grid over the field on the map, then click Done.", "Done")
    End Sub

    Public ReadOnly Property DoneClicked() As Boolean
        Get
            Return GoClicked
        End Get
    End Property

End Class
