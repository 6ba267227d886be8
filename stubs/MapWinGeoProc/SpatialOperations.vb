' Stand-in for MapWinGeoProc.SpatialOperations: overlay, buffer, clip and split of MapWinGIS shapes and shapefiles, on NetTopologySuite.
Imports System.IO
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Prepared
Imports NetTopologySuite.Operation.Buffer
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Operation.Polygonize
Imports MapWinGIS
Imports MapWinGeoProc.Enumerations

Namespace MapWinGeoProc
    Public NotInheritable Class SpatialOperations
        Private Sub New()
        End Sub

        ''' <summary>The part two shapes share, typed as the lower-dimension one (so polygons that only touch give no points); Nothing on failure.</summary>
        Public Shared Function Intersection(ByVal Shape1 As MapWinGIS.Shape, ByVal Shape2 As MapWinGIS.Shape) As MapWinGIS.Shape
            Try
                Dim a As Geometry = ToGeom(Shape1), b As Geometry = ToGeom(Shape2)
                If a Is Nothing OrElse b Is Nothing Then Return Nothing
                Dim t As ShpfileType = If(Dimension(Shape1.ShapeType) <= Dimension(Shape2.ShapeType), Shape1.ShapeType, Shape2.ShapeType)
                If Not a.EnvelopeInternal.Intersects(b.EnvelopeInternal) Then Return ToShape(Nothing, t)
                Return ToShape(OverlayNGRobust.Overlay(a, b, SpatialFunction.Intersection), t)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>Shape1 less Shape2, typed as Shape1; a shape with no points when nothing is left, Nothing on failure.</summary>
        Public Shared Function Difference(ByVal Shape1 As MapWinGIS.Shape, ByVal Shape2 As MapWinGIS.Shape) As MapWinGIS.Shape
            Try
                Dim a As Geometry = ToGeom(Shape1), b As Geometry = ToGeom(Shape2)
                If a Is Nothing OrElse b Is Nothing Then Return Nothing
                Return ToShape(OverlayNGRobust.Overlay(a, b, SpatialFunction.Difference), Shape1.ShapeType)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>The union of two shapes into Result, typed as the higher-dimension one.</summary>
        Public Shared Function MergeShapes(ByVal Shape1 As MapWinGIS.Shape, ByVal Shape2 As MapWinGIS.Shape, ByRef Result As MapWinGIS.Shape) As Boolean
            Try
                Dim a As Geometry = ToGeom(Shape1), b As Geometry = ToGeom(Shape2)
                If a Is Nothing OrElse b Is Nothing Then Return False
                Dim t As ShpfileType = If(Dimension(Shape1.ShapeType) >= Dimension(Shape2.ShapeType), Shape1.ShapeType, Shape2.ShapeType)
                Result = ToShape(OverlayNGRobust.Overlay(a, b, SpatialFunction.Union), t)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A polygon around a point, line or polygon shape at Distance map units (round corners) into Result.</summary>
        Public Shared Function BufferShape(ByVal Shp As MapWinGIS.Shape, ByVal Distance As Double, ByRef Result As MapWinGIS.Shape) As Boolean
            Try
                Dim g As Geometry = ToGeom(Shp)
                If g Is Nothing Then Return False
                Result = ToShape(g.Buffer(Distance), ShpfileType.SHP_POLYGON)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>A polygon covering Distance map units on one side of a line (left or right as seen along it), or on both, into Result.</summary>
        Public Shared Function BufferLine(ByVal Line As MapWinGIS.Shape, ByVal Distance As Double, ByVal Side As Buffer_LineSide, ByVal CapStyle As Buffer_CapStyle, ByRef Result As MapWinGIS.Shape) As Boolean
            Try
                Dim g As Geometry = ToGeom(Line), bp As BufferParameters = Params(CapStyle), d As Double = Math.Abs(Distance)
                If g Is Nothing Then Return False
                If Side <> Buffer_LineSide.Both Then
                    bp.IsSingleSided = True
                    If Side = Buffer_LineSide.Right Then d = -d ' a negative distance buffers the right side
                End If
                Result = ToShape(BufferOp.Buffer(g, d, bp), ShpfileType.SHP_POLYGON)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Buffers every shape of InFile by Distance map units and writes the polygons, merged into one when asked, as the shapefile OutFile
        ''' (OutFile itself is the main file, whatever its extension); the input's projection is kept.</summary>
        Public Shared Function BufferPolygonSF(ByVal InFile As String, ByVal OutFile As String, ByVal Distance As Double, ByVal MergeResults As Boolean,
                                               ByVal HoleTreatment As Buffer_HoleTreatment, ByVal CapStyle As Buffer_CapStyle) As Boolean
            Dim src As New Shapefile, res As New List(Of Geometry), bp As BufferParameters = Params(CapStyle)
            If Not src.Open(InFile) Then Return False
            Try
                For i As Integer = 0 To src.NumShapes - 1
                    Dim g As Geometry = ToGeom(src.Shape(i))
                    If g IsNot Nothing Then res.Add(BufferOp.Buffer(g, Distance, bp))
                Next
                If MergeResults AndAlso res.Count > 1 Then res = New List(Of Geometry) From {OverlayNGRobust.Union(res)}
                Dim dest As New Shapefile
                If Not dest.CreateNew(OutFile, ShpfileType.SHP_POLYGON) Then Return False
                dest.EditInsertField(New Field With {.Name = "MWShapeID", .Type = FieldType.INTEGER_FIELD, .Width = 10}, 0)
                For Each g As Geometry In res
                    If HoleTreatment = Buffer_HoleTreatment.FillHoles Then g = FillHoles(g)
                    Dim s As MapWinGIS.Shape = ToShape(g, ShpfileType.SHP_POLYGON)
                    If s.numPoints > 0 Then
                        dest.EditInsertShape(s, dest.NumShapes)
                        dest.EditCellValue(0, dest.NumShapes - 1, dest.NumShapes - 1)
                    End If
                Next
                Return Save(dest, src.Projection)
            Catch
                Return False
            Finally
                src.Close()
            End Try
        End Function

        ''' <summary>The parts of InputSF's shapes inside ClipPolygon, as a new shapefile in memory (Result), each piece with its row's attributes when
        ''' CopyAttributes, and InputSF's projection when CopyProjection.</summary>
        Public Shared Function ClipShapesWithPolygon(ByVal InputSF As Shapefile, ByVal ClipPolygon As MapWinGIS.Shape, ByRef Result As Shapefile,
                                                     Optional ByVal CopyAttributes As Boolean = False, Optional ByVal CopyProjection As Boolean = True) As Boolean
            Dim dest As New Shapefile
            If InputSF Is Nothing OrElse Not dest.CreateNew("", InputSF.ShapefileType) Then Return False
            If Not ClipInto(InputSF, ClipPolygon, dest, CopyAttributes) Then Return False
            If CopyProjection AndAlso InputSF.Projection <> "" Then dest.Projection = InputSF.Projection
            Result = dest
            Return True
        End Function

        ''' <summary>As the other overload, reading the shapefile InputFile and writing the result to the shapefile OutputFile (replacing it).</summary>
        Public Shared Function ClipShapesWithPolygon(ByVal InputFile As String, ByVal ClipPolygon As MapWinGIS.Shape, ByVal OutputFile As String,
                                                     Optional ByVal CopyAttributes As Boolean = False, Optional ByVal CopyProjection As Boolean = True) As Boolean
            Dim src As New Shapefile, dest As New Shapefile
            If String.Equals(Path.GetFullPath(InputFile), Path.GetFullPath(OutputFile), StringComparison.OrdinalIgnoreCase) Then Return False
            If Not src.Open(InputFile) Then Return False
            Try
                DataManagement.DeleteShapefile(OutputFile)
                If Not dest.CreateNew(OutputFile, src.ShapefileType) Then Return False
                If Not ClipInto(src, ClipPolygon, dest, CopyAttributes) Then Return False
                Return Save(dest, If(CopyProjection, src.Projection, ""))
            Catch
                Return False
            Finally
                src.Close()
            End Try
        End Function

        ''' <summary>Cuts a polygon shape along a line into its pieces, one polygon shape each, in a new shapefile in memory (Result).</summary>
        Public Shared Function ClipPolygonWithLine(ByVal Polygon As MapWinGIS.Shape, ByVal Line As MapWinGIS.Shape, ByRef Result As Shapefile) As Boolean
            Try
                Dim pg As Geometry = ToGeom(Polygon), ln As Geometry = ToGeom(Line), dest As New Shapefile
                If pg Is Nothing OrElse ln Is Nothing OrElse Dimension(Polygon.ShapeType) <> 2 OrElse Dimension(Line.ShapeType) <> 1 OrElse pg.IsEmpty Then Return False
                Dim pz As New Polygonizer()
                pz.Add(OverlayNGRobust.Overlay(pg.Boundary, ln, SpatialFunction.Union)) ' the union nodes the lines where they cross
                If Not dest.CreateNew("", ShpfileType.SHP_POLYGON) Then Return False
                For Each piece As Geometry In pz.GetPolygons()
                    If pg.Contains(piece.InteriorPoint) Then dest.EditInsertShape(ToShape(piece, ShpfileType.SHP_POLYGON), dest.NumShapes)
                Next
                Result = dest
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Shared Function ClipInto(ByVal src As Shapefile, ByVal clip As MapWinGIS.Shape, ByVal dest As Shapefile, ByVal CopyAttributes As Boolean) As Boolean
            Dim cg As Geometry = ToGeom(clip)
            If cg Is Nothing OrElse Dimension(clip.ShapeType) <> 2 Then Return False
            Dim prep As IPreparedGeometry = PreparedGeometryFactory.Prepare(cg)
            If CopyAttributes Then
                For f As Integer = 0 To src.NumFields - 1
                    Dim sf As Field = src.Field(f)
                    dest.EditInsertField(New Field With {.Name = sf.Name, .Type = sf.Type, .Width = sf.Width, .Precision = sf.Precision}, f)
                Next
            End If
            For i As Integer = 0 To src.NumShapes - 1
                Dim sh As MapWinGIS.Shape = src.Shape(i)
                If sh Is Nothing OrElse sh.numPoints = 0 Then Continue For
                Dim ex As Extents = sh.Extents
                If Not cg.EnvelopeInternal.Intersects(New Envelope(ex.xMin, ex.xMax, ex.yMin, ex.yMax)) Then Continue For
                Dim g As Geometry = ToGeom(sh)
                If g Is Nothing OrElse Not prep.Intersects(g) Then Continue For
                Dim s As MapWinGIS.Shape = ToShape(If(prep.Covers(g), g, OverlayNGRobust.Overlay(g, cg, SpatialFunction.Intersection)), src.ShapefileType)
                If s.numPoints = 0 Then Continue For
                dest.EditInsertShape(s, dest.NumShapes)
                If CopyAttributes Then
                    For f As Integer = 0 To src.NumFields - 1
                        dest.EditCellValue(f, dest.NumShapes - 1, src.CellValue(f, i))
                    Next
                End If
            Next
            Return True
        End Function

        ' Writes a new shapefile's files, with a .prj when a projection is given.
        Private Shared Function Save(ByVal dest As Shapefile, ByVal Proj As String) As Boolean
            If Not dest.StopEditingShapes(True, True) Then Return False
            If Proj <> "" Then dest.Projection = Proj
            dest.Close()
            Return True
        End Function

        Private Shared Function Params(ByVal CapStyle As Buffer_CapStyle) As BufferParameters
            Dim bp As New BufferParameters()
            Select Case CapStyle
                Case Buffer_CapStyle.FlatCaps : bp.EndCapStyle = EndCapStyle.Flat
                Case Buffer_CapStyle.SquareCaps : bp.EndCapStyle = EndCapStyle.Square
                Case Else : bp.EndCapStyle = EndCapStyle.Round
            End Select
            Return bp
        End Function

        Private Shared Function FillHoles(ByVal g As Geometry) As Geometry
            Dim polys As New List(Of Polygon)
            For i As Integer = 0 To g.NumGeometries - 1
                Dim p As Polygon = TryCast(g.GetGeometryN(i), Polygon)
                If p IsNot Nothing AndAlso Not p.IsEmpty Then polys.Add(g.Factory.CreatePolygon(p.Shell))
            Next
            If polys.Count = 0 Then Return g
            Return OverlayNGRobust.Union(polys.Cast(Of Geometry)(), g.Factory)
        End Function
    End Class
End Namespace
