' Stand-in for MapWinGeoProc.SpatialReference: proj4 or WKT projections and reprojection of points and shapefiles, on ProjNET.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace MapWinGeoProc
    Public NotInheritable Class SpatialReference
        Private Shared ReadOnly Csf As New CoordinateSystemFactory()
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
                    For p As Integer = 0 To shp.NumParts - 1
                        ns.InsertPart(shp.Part(p), p)
                    Next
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
                    a = ParseProjection(SourceProj) : b = ParseProjection(DestProj)
                    If a Is Nothing OrElse b Is Nothing Then Return False
                    t = Ctf.CreateFromCoordinateSystems(a, b).MathTransform
                Catch
                    Return False
                End Try
                Transforms(key) = t
            End SyncLock
            Return True
        End Function

        ''' <summary>A coordinate system from a proj4 string (longlat, utm, tmerc, lcc, aea, merc) or from WKT; Nothing when not understood.</summary>
        Friend Shared Function ParseProjection(ByVal Text As String) As CoordinateSystem
            Dim p As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim proj As String = Nothing, gcs As GeographicCoordinateSystem, unit As LinearUnit, toM As Double
            Dim pars As New List(Of ProjectionParameter), cls As String
            Text = If(Text, "").Trim()
            If Text = "" Then Return Nothing
            If Not Text.StartsWith("+") Then
                Try
                    Return TryCast(Csf.CreateFromWkt(Text), CoordinateSystem)
                Catch
                    Return Nothing
                End Try
            End If
            For Each tok As String In Text.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim kv As String() = tok.TrimStart("+"c).Split(New Char() {"="c}, 2)
                p(kv(0)) = If(kv.Length > 1, kv(1), "")
            Next
            If Not p.TryGetValue("proj", proj) Then Return Nothing
            gcs = MakeGeographic(p)
            If gcs Is Nothing Then Return Nothing
            Select Case proj.ToLowerInvariant()
                Case "longlat", "latlong", "lonlat", "latlon"
                    Return gcs
                Case "utm"
                    Dim zone As Integer
                    If Not Integer.TryParse(Val(p, "zone", ""), zone) OrElse zone < 1 OrElse zone > 60 Then Return Nothing
                    p("lat_0") = "0" : p("lon_0") = CStr(zone * 6 - 183) : p("k_0") = "0.9996"
                    p("x_0") = "500000" : p("y_0") = If(p.ContainsKey("south"), "10000000", "0")
                    cls = "Transverse_Mercator"
                Case "tmerc" : cls = "Transverse_Mercator"
                Case "merc" : cls = "Mercator_1SP"
                Case "lcc" : cls = If(p.ContainsKey("lat_2"), "Lambert_Conformal_Conic_2SP", "Lambert_Conformal_Conic_1SP")
                Case "aea" : cls = "Albers_Conic_Equal_Area"
                Case Else : Return Nothing
            End Select
            Select Case Val(p, "units", "m").ToLowerInvariant()
                Case "m" : unit = LinearUnit.Metre
                Case "us-ft" : unit = LinearUnit.USSurveyFoot
                Case "ft" : unit = LinearUnit.Foot
                Case Else : Return Nothing
            End Select
            If p.ContainsKey("to_meter") Then
                toM = Num(p, "to_meter", 1)
                If Math.Abs(toM - unit.MetersPerUnit) > 0.000000001 Then unit = New LinearUnit(toM, "unit", "", -1, "", "", "")
            End If
            pars.Add(New ProjectionParameter("latitude_of_origin", Num(p, "lat_0", Num(p, "lat_1", 0))))
            pars.Add(New ProjectionParameter("central_meridian", Num(p, "lon_0", 0)))
            pars.Add(New ProjectionParameter("scale_factor", Num(p, "k_0", Num(p, "k", 1))))
            ' proj4 false easting and northing are metres; ProjNET takes them in the projection's unit.
            pars.Add(New ProjectionParameter("false_easting", Num(p, "x_0", 0) / unit.MetersPerUnit))
            pars.Add(New ProjectionParameter("false_northing", Num(p, "y_0", 0) / unit.MetersPerUnit))
            If p.ContainsKey("lat_1") Then pars.Add(New ProjectionParameter("standard_parallel_1", Num(p, "lat_1", 0)))
            If p.ContainsKey("lat_2") Then pars.Add(New ProjectionParameter("standard_parallel_2", Num(p, "lat_2", 0)))
            Return Csf.CreateProjectedCoordinateSystem(proj, gcs, Csf.CreateProjection(cls, cls, pars), unit,
                New AxisInfo("East", AxisOrientationEnum.East), New AxisInfo("North", AxisOrientationEnum.North))
        End Function

        Private Shared Function MakeGeographic(ByVal p As Dictionary(Of String, String)) As GeographicCoordinateSystem
            Dim ell As Ellipsoid = Nothing, shift As Wgs84ConversionInfo = Nothing, datum As String = Val(p, "datum", "").ToUpperInvariant()
            Select Case datum
                Case "NAD83" : ell = Ellipsoid.GRS80 : shift = New Wgs84ConversionInfo()
                Case "WGS84" : ell = Ellipsoid.WGS84 : shift = New Wgs84ConversionInfo()
                Case "NAD27" : ell = Ellipsoid.Clarke1866 : shift = New Wgs84ConversionInfo(-8, 160, 176, 0, 0, 0, 0)
                Case "" : datum = "unknown"
                Case Else : Return Nothing
            End Select
            Select Case Val(p, "ellps", "").ToUpperInvariant()
                Case "" : If ell Is Nothing AndAlso Not p.ContainsKey("a") Then ell = Ellipsoid.WGS84
                Case "GRS80" : ell = Ellipsoid.GRS80
                Case "WGS84" : ell = Ellipsoid.WGS84
                Case "WGS72" : ell = Ellipsoid.WGS72
                Case "CLRK66" : ell = Ellipsoid.Clarke1866
                Case "CLRK80" : ell = Ellipsoid.Clarke1880
                Case "INTL" : ell = Ellipsoid.International1924
                Case Else : Return Nothing
            End Select
            If p.ContainsKey("a") Then
                Dim a As Double = Num(p, "a", 6378137)
                If p.ContainsKey("rf") Then
                    ell = Csf.CreateFlattenedSphere("custom", a, Num(p, "rf", 0), LinearUnit.Metre)
                Else
                    ell = Csf.CreateEllipsoid("custom", a, Num(p, "b", a), LinearUnit.Metre)
                End If
            End If
            If p.ContainsKey("towgs84") Then
                Dim v As Double() = Array.ConvertAll(p("towgs84").Split(","c), Function(s) Double.Parse(s, CultureInfo.InvariantCulture))
                ReDim Preserve v(6)
                shift = New Wgs84ConversionInfo(v(0), v(1), v(2), v(3), v(4), v(5), v(6))
            End If
            Return Csf.CreateGeographicCoordinateSystem("longlat " & datum, AngularUnit.Degrees,
                Csf.CreateHorizontalDatum(datum, DatumType.HD_Geocentric, ell, shift), PrimeMeridian.Greenwich,
                New AxisInfo("Lon", AxisOrientationEnum.East), New AxisInfo("Lat", AxisOrientationEnum.North))
        End Function

        Private Shared Function Val(ByVal p As Dictionary(Of String, String), ByVal key As String, ByVal def As String) As String
            Dim v As String = Nothing
            Return If(p.TryGetValue(key, v), v, def)
        End Function

        Private Shared Function Num(ByVal p As Dictionary(Of String, String), ByVal key As String, ByVal def As Double) As Double
            Dim v As String = Nothing, d As Double
            If p.TryGetValue(key, v) AndAlso Double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return def
        End Function
    End Class
End Namespace
