' Stand-in for the MapWinGIS shapefile colour scheme and its breaks (plain data holders).
Namespace MapWinGIS
    Public Class ShapefileColorBreak
        Public Property Caption As String = ""
        Public Property StartValue As Object
        Public Property EndValue As Object
        ''' <summary>OLE colour (red + green * 256 + blue * 65536).</summary>
        Public Property StartColor As UInteger
        Public Property EndColor As UInteger
    End Class

    Public Class ShapefileColorScheme
        Private ReadOnly Breaks As New List(Of ShapefileColorBreak)
        Public Property FieldIndex As Integer
        Public Property Key As String = ""

        Public ReadOnly Property NumBreaks As Integer
            Get
                Return Breaks.Count
            End Get
        End Property

        Public ReadOnly Property ColorBreak(Index As Integer) As ShapefileColorBreak
            Get
                Return Breaks(Index)
            End Get
        End Property

        Public Function Add(Brk As ShapefileColorBreak) As Integer
            Breaks.Add(Brk)
            Return Breaks.Count - 1
        End Function
    End Class
End Namespace
