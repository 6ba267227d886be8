' Stand-in for MapWinGeoProc.Utils (area, point in polygon) and the shape/geometry helpers of this stand-in, on NetTopologySuite.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Utilities
Imports MapWinGIS

Namespace MapWinGeoProc
    Public NotInheritable Class Utils
        Private Sub New()
        End Sub

        ''' <summary>The area of a polygon shape in map units squared (holes left out); 0 for no shape or no area.</summary>
        Public Shared Function Area(ByVal Shp As MapWinGIS.Shape) As Double
            Dim g As Geometry = Geo.ToGeom(Shp)
            Return If(g Is Nothing, 0.0, g.Area)
        End Function

        ''' <summary>True when the point lies inside the polygon shape or on its edge.</summary>
        Public Shared Function PointInPolygon(ByVal Shp As MapWinGIS.Shape, ByVal Pt As MapWinGIS.Point) As Boolean
            Dim g As Geometry = Geo.ToGeom(Shp)
            If g Is Nothing OrElse Pt Is Nothing Then Return False
            Return g.Covers(g.Factory.CreatePoint(New Coordinate(Pt.x, Pt.y)))
        End Function
    End Class

    Friend Module Geo
        ''' <summary>0 for point types, 1 for lines, 2 for polygons, -1 for none.</summary>
        Function Dimension(ByVal t As ShpfileType) As Integer
            Select Case CInt(t) Mod 10
                Case 1, 8 : Return 0
                Case 3 : Return 1
                Case 5 : Return 2
            End Select
            Return -1
        End Function

        ''' <summary>The shape as geometry, polygons made valid; Nothing for no shape or an unknown type.</summary>
        Function ToGeom(ByVal Shp As MapWinGIS.Shape) As Geometry
            If Shp Is Nothing OrElse Dimension(Shp.ShapeType) < 0 Then Return Nothing
            Dim g As Geometry = Shp.ToGeometry()
            If Dimension(Shp.ShapeType) = 2 AndAlso Not g.IsValid Then g = GeometryFixer.Fix(g)
            Return g
        End Function

        ''' <summary>The parts of g with the dimension of type t (so edges and corners that polygons only touch at are dropped), as a shape of type t.</summary>
        Function ToShape(ByVal g As Geometry, ByVal t As ShpfileType) As MapWinGIS.Shape
            Dim keep As New List(Of Geometry)
            Collect(g, Dimension(t), keep)
            Return MapWinGIS.Shape.FromGeometry(New GeometryFactory().CreateGeometryCollection(keep.ToArray()), t)
        End Function

        Private Sub Collect(ByVal g As Geometry, ByVal d As Integer, ByVal keep As List(Of Geometry))
            If g Is Nothing Then Return
            If TypeOf g Is GeometryCollection Then
                For i As Integer = 0 To g.NumGeometries - 1
                    Collect(g.GetGeometryN(i), d, keep)
                Next
            ElseIf Not g.IsEmpty AndAlso CInt(g.Dimension) = d Then
                keep.Add(g)
            End If
        End Sub
    End Module
End Namespace
