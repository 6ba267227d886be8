' Stand-in for MapWinGeoProc.SpatialReference: reprojection of points and shapefiles (proj4 or WKT), on ProjNET.
Imports System.Globalization
Imports System.IO
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace MapWinGeoProc
    ''' <summary>
    ''' Reprojects single points and whole shapefiles between two projection strings, each read
    ''' through MapWinGIS.ProjText and turned into a ProjNET transform by GetTransform. Built
    ''' transforms are cached in the shared Transforms dictionary under the key source, line feed,
    ''' destination, and all access to it is inside SyncLock. A Nothing transform stands for
    ''' identical trimmed strings, so coordinates pass through unchanged. ProjectShapefile copies
    ''' fields, points, parts and cell values into a new temp-folder shapefile, saves it, sets
    ''' DestProj, then reopens it as OutShapefile; on any failure it closes and deletes that file
    ''' and returns False.
    ''' </summary>
    Public NotInheritable Class SpatialReference
        Private Shared ReadOnly Ctf As New CoordinateTransformationFactory()
        Private Shared ReadOnly Transforms As New Dictionary(Of String, MathTransform)

        Private Sub New()
        End Sub

        ''' <summary>The UTM zone (1 to 60) of a longitude in degrees.</summary>
        Public Shared Function GetUTMZone(ByVal Longitude As Double) As Integer
            Return Math.Max(1, Math.Min(60, CInt(Math.Floor((Longitude + 180.0) / 6.0)) + 1))
        End Function

        ''' <summary>Projects one point in place; False (and x, y unchanged) when a projection is unknown or the point fails.</summary>
        Public Shared Function ProjectPoint(ByRef x As Double, ByRef y As Double, ByVal SourceProj As String, ByVal DestProj As String) As Boolean
            Dim t As MathTransform = Nothing
            If Not GetTransform(SourceProj, DestProj, t) Then Return False
            If t Is Nothing Then Return True
            Try
                Dim r As Double() = t.Transform(New Double() {x, y})
                If Double.IsNaN(r(0)) OrElse Double.IsNaN(r(1)) OrElse Double.IsInfinity(r(0)) OrElse Double.IsInfinity(r(1)) Then Return False
                x = r(0) : y = r(1)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Writes a projected copy of InShapefile (with its attributes and a .prj of DestProj) to a new file in the temp folder and opens it as OutShapefile.</summary>
        Public Shared Function ProjectShapefile(ByVal SourceProj As String, ByVal DestProj As String, ByVal InShapefile As MapWinGIS.Shapefile, ByRef OutShapefile As MapWinGIS.Shapefile) As Boolean
            Dim t As MathTransform = Nothing, outFile As String, res As MapWinGIS.Shapefile = Nothing
            If InShapefile Is Nothing OrElse Not GetTransform(SourceProj, DestProj, t) Then Return False
            outFile = Path.Combine(Path.GetTempPath(), "prj" & Guid.NewGuid().ToString("N").Substring(0, 12) & ".shp")
            Try
                res = New MapWinGIS.Shapefile
                If Not res.CreateNew(outFile, InShapefile.ShapefileType) Then Return False
                For f As Integer = 0 To InShapefile.NumFields - 1
                    Dim src As MapWinGIS.Field = InShapefile.Field(f), fld As New MapWinGIS.Field
                    fld.Name = src.Name : fld.Type = src.Type : fld.Width = src.Width : fld.Precision = src.Precision
                    res.EditInsertField(fld, f)
                Next
                For s As Integer = 0 To InShapefile.NumShapes - 1
                    Dim shp As MapWinGIS.Shape = InShapefile.Shape(s), ns As New MapWinGIS.Shape
                    ns.Create(shp.ShapeType)
                    For i As Integer = 0 To shp.numPoints - 1
                        Dim pt As MapWinGIS.Point = shp.Point(i), np As New MapWinGIS.Point
                        Dim x As Double = pt.x, y As Double = pt.y
                        If t IsNot Nothing Then
                            Dim r As Double() = t.Transform(New Double() {x, y})
                            x = r(0) : y = r(1)
                            If Double.IsNaN(x) OrElse Double.IsNaN(y) OrElse Double.IsInfinity(x) OrElse Double.IsInfinity(y) Then Throw New ArgumentException("Point cannot be projected.")
                        End If
                        np.x = x : np.y = y
                        ns.InsertPoint(np, i)
                    Next
                    ' Parts go in after the points, since InsertPoint moves the start of each later part.
                    For p As Integer = 0 To shp.NumParts - 1
                        ns.InsertPart(shp.Part(p), p)
                    Next
                    res.EditInsertShape(ns, s)
                    For f As Integer = 0 To InShapefile.NumFields - 1
                        res.EditCellValue(f, s, InShapefile.CellValue(f, s))
                    Next
                Next
                If Not res.StopEditingShapes(True, True) Then Throw New IOException("Projected shapefile not saved.")
                res.Projection = DestProj
                res.Close()
                res = New MapWinGIS.Shapefile
                If Not res.Open(outFile) Then Throw New IOException("Projected shapefile not opened.")
                OutShapefile = res
                Return True
            Catch
                If res IsNot Nothing Then res.Close()
                DataManagement.DeleteShapefile(outFile)
                Return False
            End Try
        End Function

        ' True with t = Nothing when both name the same system; False when either cannot be read.
        Friend Shared Function GetTransform(ByVal SourceProj As String, ByVal DestProj As String, ByRef t As MathTransform) As Boolean
            Dim key As String, a As CoordinateSystem, b As CoordinateSystem
            t = Nothing
            SourceProj = If(SourceProj, "").Trim() : DestProj = If(DestProj, "").Trim()
            If SourceProj = "" OrElse DestProj = "" Then Return False
            If SourceProj = DestProj Then Return True
            key = SourceProj & vbLf & DestProj
            SyncLock Transforms
                If Transforms.TryGetValue(key, t) Then Return True
                Try
                    a = MapWinGIS.ProjText.ToCoordinateSystem(SourceProj) : b = MapWinGIS.ProjText.ToCoordinateSystem(DestProj)
                    If a Is Nothing OrElse b Is Nothing Then Return False
                    t = Ctf.CreateFromCoordinateSystems(a, b).MathTransform
                Catch
                    Return False
                End Try
                Transforms(key) = t
            End SyncLock
            Return True
        End Function
    End Class
End Namespace
