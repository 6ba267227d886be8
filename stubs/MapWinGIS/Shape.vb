' Stand-in for the MapWinGIS Shape/ShapeClass: points plus part starts, convertible to and from NetTopologySuite geometry.
Imports System.Linq
Imports NetTopologySuite.Geometries

Namespace MapWinGIS
    Public Class Shape
        Friend ReadOnly Pts As New List(Of Point)
        Friend ReadOnly Parts As New List(Of Integer)
        Public Property ShapeType As ShpfileType = ShpfileType.SHP_NULLSHAPE

        Public Function Create(ShpType As ShpfileType) As Boolean
            Pts.Clear() : Parts.Clear()
            ShapeType = ShpType
            Return True
        End Function

        Public ReadOnly Property numPoints As Integer
            Get
                Return Pts.Count
            End Get
        End Property

        Public ReadOnly Property NumParts As Integer
            Get
                Return Parts.Count
            End Get
        End Property

        ''' <summary>Index of the part's first point.</summary>
        Public ReadOnly Property Part(PartIndex As Integer) As Integer
            Get
                Return Parts(PartIndex)
            End Get
        End Property

        Public ReadOnly Property Point(PointIndex As Integer) As Point
            Get
                If PointIndex < 0 OrElse PointIndex >= Pts.Count Then Return Nothing
                Return Pts(PointIndex)
            End Get
        End Property

        Public Function InsertPoint(NewPoint As Point, ByRef PointIndex As Integer) As Boolean
            If NewPoint Is Nothing Then Return False
            PointIndex = Math.Max(0, Math.Min(PointIndex, Pts.Count))
            Pts.Insert(PointIndex, NewPoint)
            For i As Integer = 0 To Parts.Count - 1
                If Parts(i) > PointIndex Then Parts(i) += 1
            Next
            Return True
        End Function

        Public Function InsertPart(PointIndex As Integer, ByRef PartIndex As Integer) As Boolean
            PartIndex = Math.Max(0, Math.Min(PartIndex, Parts.Count))
            Parts.Insert(PartIndex, PointIndex)
            Return True
        End Function

        Public ReadOnly Property Extents As Extents
            Get
                Dim e As New Extents
                If Pts.Count > 0 Then
                    ' The z bounds are always set to 0, while a MapWinGIS shape's Extents also
                    ' carries its Z range.
                    e.SetBounds(Pts.Min(Function(p) p.x), Pts.Min(Function(p) p.y), 0, Pts.Max(Function(p) p.x), Pts.Max(Function(p) p.y), 0)
                End If
                Return e
            End Get
        End Property

        ''' <summary>Point index ranges of the parts (a shape without parts is one part).</summary>
        Private Function PartRanges() As List(Of Integer())
            Dim r As New List(Of Integer())
            Dim starts As List(Of Integer) = If(Parts.Count = 0, New List(Of Integer) From {0}, Parts.OrderBy(Function(i) i).ToList())
            For i As Integer = 0 To starts.Count - 1
                Dim s As Integer = starts(i), e As Integer = If(i < starts.Count - 1, starts(i + 1), Pts.Count)
                If e > s Then r.Add(New Integer() {s, e})
            Next
            Return r
        End Function

        Private Function Coords(s As Integer, e As Integer, closeRing As Boolean) As Coordinate()
            Dim c As New List(Of Coordinate)
            For i As Integer = s To e - 1
                c.Add(New Coordinate(Pts(i).x, Pts(i).y))
            Next
            If closeRing AndAlso c.Count > 0 AndAlso Not c(0).Equals2D(c(c.Count - 1)) Then c.Add(c(0).Copy())
            Return c.ToArray()
        End Function

        ''' <summary>The shape as NetTopologySuite geometry: Point, MultiPoint, (Multi)LineString or (Multi)Polygon.
        ''' Polygon rings are told apart by nesting: a ring inside an odd number of others is a hole.</summary>
        Public Function ToGeometry(Optional Factory As GeometryFactory = Nothing) As Geometry
            Return ToGeometryAs(ShapeType, If(Factory, NetTopologySuite.NtsGeometryServices.Instance.CreateGeometryFactory()))
        End Function

        Friend Function ToGeometryAs(ShpType As ShpfileType, gf As GeometryFactory) As Geometry
            Dim ranges As List(Of Integer()) = PartRanges()
            Select Case BaseType(ShpType)
                Case ShpfileType.SHP_POINT
                    If Pts.Count = 0 Then Return gf.CreatePoint()
                    Return gf.CreatePoint(New Coordinate(Pts(0).x, Pts(0).y))
                Case ShpfileType.SHP_MULTIPOINT
                    Return gf.CreateMultiPointFromCoords(Coords(0, Pts.Count, False))
                Case ShpfileType.SHP_POLYLINE
                    Dim lines As New List(Of LineString)
                    For Each r As Integer() In ranges
                        Dim c As Coordinate() = Coords(r(0), r(1), False)
                        If c.Length >= 2 Then lines.Add(gf.CreateLineString(c))
                    Next
                    If lines.Count = 1 Then Return lines(0)
                    Return gf.CreateMultiLineString(lines.ToArray())
                Case ShpfileType.SHP_POLYGON
                    Dim rings As New List(Of LinearRing)
                    For Each r As Integer() In ranges
                        Dim c As Coordinate() = Coords(r(0), r(1), True)
                        If c.Length >= 4 Then rings.Add(gf.CreateLinearRing(c))
                    Next
                    Dim polys As New List(Of Polygon)
                    Dim ringPolys As List(Of Polygon) = rings.Select(Function(rg) gf.CreatePolygon(rg)).ToList()
                    Dim depth(rings.Count - 1) As Integer, owner(rings.Count - 1) As Integer
                    For i As Integer = 0 To rings.Count - 1
                        owner(i) = -1
                        Dim probe As Geometry = gf.CreatePoint(rings(i).Coordinates(0))
                        For j As Integer = 0 To rings.Count - 1
                            If i <> j AndAlso ringPolys(j).Area > ringPolys(i).Area AndAlso ringPolys(j).Covers(probe) Then
                                depth(i) += 1
                                If owner(i) < 0 OrElse ringPolys(j).Area < ringPolys(owner(i)).Area Then owner(i) = j
                            End If
                        Next
                    Next
                    For i As Integer = 0 To rings.Count - 1
                        If depth(i) Mod 2 = 0 Then
                            Dim holes As New List(Of LinearRing)
                            For k As Integer = 0 To rings.Count - 1
                                If depth(k) Mod 2 = 1 AndAlso owner(k) = i Then holes.Add(rings(k))
                            Next
                            polys.Add(gf.CreatePolygon(rings(i), holes.ToArray()))
                        End If
                    Next
                    If polys.Count = 1 Then Return polys(0)
                    Return gf.CreateMultiPolygon(polys.ToArray())
            End Select
            Return gf.CreateGeometryCollection()
        End Function

        ''' <summary>A shape of the given type from NetTopologySuite geometry; polygon shells run clockwise, holes anticlockwise.</summary>
        Public Shared Function FromGeometry(Geom As Geometry, ShpType As ShpfileType) As Shape
            Dim s As New Shape
            s.Create(ShpType)
            If Geom IsNot Nothing Then s.AddGeometry(Geom)
            Return s
        End Function

        Private Sub AddPart(cs As Coordinate())
            Parts.Add(Pts.Count)
            For Each c As Coordinate In cs
                Pts.Add(New Point(c.X, c.Y))
            Next
        End Sub

        Private Sub AddGeometry(g As Geometry)
            If g.IsEmpty Then Return
            If TypeOf g Is GeometryCollection Then
                For i As Integer = 0 To g.NumGeometries - 1
                    AddGeometry(g.GetGeometryN(i))
                Next
            ElseIf TypeOf g Is NetTopologySuite.Geometries.Point Then
                Pts.Add(New Point(g.Coordinate.X, g.Coordinate.Y))
            ElseIf TypeOf g Is Polygon Then
                Dim p As Polygon = DirectCast(g, Polygon)
                Dim shell As Coordinate() = p.Shell.Coordinates
                If NetTopologySuite.Algorithm.Orientation.IsCCW(shell) Then shell = shell.Reverse().ToArray()
                AddPart(shell)
                For Each h As LinearRing In p.Holes
                    Dim hc As Coordinate() = h.Coordinates
                    If Not NetTopologySuite.Algorithm.Orientation.IsCCW(hc) Then hc = hc.Reverse().ToArray()
                    AddPart(hc)
                Next
            ElseIf TypeOf g Is LineString Then
                AddPart(g.Coordinates)
            End If
        End Sub

        Friend Shared Function BaseType(t As ShpfileType) As ShpfileType
            Select Case t
                Case ShpfileType.SHP_POINT, ShpfileType.SHP_POINTZ, ShpfileType.SHP_POINTM : Return ShpfileType.SHP_POINT
                Case ShpfileType.SHP_POLYLINE, ShpfileType.SHP_POLYLINEZ, ShpfileType.SHP_POLYLINEM : Return ShpfileType.SHP_POLYLINE
                Case ShpfileType.SHP_POLYGON, ShpfileType.SHP_POLYGONZ, ShpfileType.SHP_POLYGONM : Return ShpfileType.SHP_POLYGON
                Case ShpfileType.SHP_MULTIPOINT, ShpfileType.SHP_MULTIPOINTZ, ShpfileType.SHP_MULTIPOINTM : Return ShpfileType.SHP_MULTIPOINT
            End Select
            Return ShpfileType.SHP_NULLSHAPE
        End Function
    End Class

    Public Class ShapeClass
        Inherits Shape
    End Class
End Namespace
