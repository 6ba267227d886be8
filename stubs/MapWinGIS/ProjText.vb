' Stand-in helper for MapWinGIS projection text: proj4 strings to and from .prj WKT (read with ProjNET), for longlat, UTM and tmerc.
Imports System.Globalization
Imports ProjNet.CoordinateSystems

Namespace MapWinGIS
    Public NotInheritable Class ProjText
        Private Sub New()
        End Sub

        Private Shared Function Num(v As Double) As String
            Return v.ToString("R", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Proj4Params(Proj4 As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each tok As String In Proj4.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim t As String = tok.TrimStart("+"c)
                Dim i As Integer = t.IndexOf("="c)
                If i < 0 Then d(t) = "" Else d(t.Substring(0, i)) = t.Substring(i + 1)
            Next
            Return d
        End Function

        Private Shared Function GetNum(d As Dictionary(Of String, String), key As String, dflt As Double) As Double
            Dim v As Double
            If d.ContainsKey(key) AndAlso Double.TryParse(d(key), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return dflt
        End Function

        ''' <summary>GEOGCS WKT and the datum's short name (NAD83, WGS84, NAD27 or "") for proj4 parameters.</summary>
        Private Shared Function GeogCs(d As Dictionary(Of String, String), ByRef DatumShort As String) As String
            Dim datum As String = If(d.ContainsKey("datum"), d("datum").ToUpperInvariant(), "")
            Dim ellps As String = If(d.ContainsKey("ellps"), d("ellps").ToUpperInvariant(), "")
            Dim gcs As String, dat As String, sph As String, a As Double, rf As Double
            DatumShort = ""
            If datum = "NAD83" Then
                gcs = "GCS_North_American_1983" : dat = "D_North_American_1983" : ellps = "GRS80" : DatumShort = "NAD83"
            ElseIf datum = "WGS84" Then
                gcs = "GCS_WGS_1984" : dat = "D_WGS_1984" : ellps = "WGS84" : DatumShort = "WGS84"
            ElseIf datum = "NAD27" Then
                gcs = "GCS_North_American_1927" : dat = "D_North_American_1927" : ellps = "CLRK66" : DatumShort = "NAD27"
            Else
                gcs = "" : dat = ""
            End If
            Select Case ellps
                Case "GRS80" : sph = "GRS_1980" : a = 6378137 : rf = 298.257222101
                Case "WGS84" : sph = "WGS_1984" : a = 6378137 : rf = 298.257223563
                Case "CLRK66" : sph = "Clarke_1866" : a = 6378206.4 : rf = 294.978698213898
                Case Else
                    sph = "Custom" : a = GetNum(d, "a", 6378137)
                    Dim b As Double = GetNum(d, "b", 0)
                    rf = GetNum(d, "rf", If(b > 0 AndAlso b < a, a / (a - b), If(d.ContainsKey("a"), 0, 298.257223563)))
                    If Not d.ContainsKey("a") Then sph = "WGS_1984"
            End Select
            If gcs = "" Then gcs = "GCS_" & sph : dat = "D_" & sph
            Return "GEOGCS[""" & gcs & """,DATUM[""" & dat & """,SPHEROID[""" & sph & """," & Num(a) & "," & Num(rf) & "]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"
        End Function

        ''' <summary>WKT for a proj4 string ("" when it can't be converted).</summary>
        Public Shared Function Proj4ToWkt(Proj4 As String) As String
            If String.IsNullOrWhiteSpace(Proj4) Then Return ""
            Dim d As Dictionary(Of String, String) = Proj4Params(Proj4)
            Dim proj As String = If(d.ContainsKey("proj"), d("proj").ToLowerInvariant(), "")
            Dim ds As String = ""
            Dim geog As String = GeogCs(d, ds)
            Select Case proj
                Case "longlat", "latlong", "lonlat", "latlon"
                    Return geog
                Case "utm", "tmerc"
                    Dim lon0, k, x0, y0, lat0 As Double, name As String
                    If proj = "utm" Then
                        Dim zone As Integer = CInt(GetNum(d, "zone", 0))
                        If zone < 1 OrElse zone > 60 Then Return ""
                        Dim south As Boolean = d.ContainsKey("south")
                        lon0 = zone * 6 - 183 : k = 0.9996 : x0 = 500000 : y0 = If(south, 10000000, 0) : lat0 = 0
                        name = If(ds = "NAD83", "NAD_1983_", If(ds = "WGS84", "WGS_1984_", If(ds = "NAD27", "NAD_1927_", ""))) & "UTM_Zone_" & zone & If(south, "S", "N")
                    Else
                        lon0 = GetNum(d, "lon_0", 0) : k = GetNum(d, "k_0", GetNum(d, "k", 1)) : x0 = GetNum(d, "x_0", 0) : y0 = GetNum(d, "y_0", 0) : lat0 = GetNum(d, "lat_0", 0)
                        name = "Transverse_Mercator"
                    End If
                    Dim unitName As String = "Meter", toMeter As Double = 1
                    Dim units As String = If(d.ContainsKey("units"), d("units").ToLowerInvariant(), "m")
                    If units = "us-ft" Then unitName = "Foot_US" : toMeter = 1200.0 / 3937.0
                    If units = "ft" Then unitName = "Foot" : toMeter = 0.3048
                    If d.ContainsKey("to_meter") Then unitName = "Unit" : toMeter = GetNum(d, "to_meter", 1)
                    Return "PROJCS[""" & name & """," & geog & ",PROJECTION[""Transverse_Mercator""]," &
                        "PARAMETER[""False_Easting""," & Num(x0 / toMeter) & "],PARAMETER[""False_Northing""," & Num(y0 / toMeter) & "]," &
                        "PARAMETER[""Central_Meridian""," & Num(lon0) & "],PARAMETER[""Scale_Factor""," & Num(k) & "]," &
                        "PARAMETER[""Latitude_Of_Origin""," & Num(lat0) & "],UNIT[""" & unitName & """," & Num(toMeter) & "]]"
            End Select
            Return ""
        End Function

        ''' <summary>proj4 string for a WKT text ("" when it can't be read or is of another kind).</summary>
        Public Shared Function WktToProj4(Wkt As String) As String
            Dim cs As CoordinateSystem
            Try
                cs = New CoordinateSystemFactory().CreateFromWkt(Wkt.Trim())
            Catch
                Return ""
            End Try
            If TypeOf cs Is GeographicCoordinateSystem Then
                Return "+proj=longlat " & DatumText(DirectCast(cs, GeographicCoordinateSystem)) & " +no_defs"
            End If
            If Not TypeOf cs Is ProjectedCoordinateSystem Then Return ""
            Dim pcs As ProjectedCoordinateSystem = DirectCast(cs, ProjectedCoordinateSystem)
            Dim cls As String = pcs.Projection.ClassName.ToLowerInvariant().Replace(" ", "_")
            If cls <> "transverse_mercator" Then Return ""
            Dim toMeter As Double = pcs.LinearUnit.MetersPerUnit
            Dim lon0 As Double = Param(pcs, "central_meridian", 0), k As Double = Param(pcs, "scale_factor", 1)
            Dim x0 As Double = Param(pcs, "false_easting", 0) * toMeter, y0 As Double = Param(pcs, "false_northing", 0) * toMeter
            Dim lat0 As Double = Param(pcs, "latitude_of_origin", 0)
            Dim dt As String = DatumText(pcs.GeographicCoordinateSystem)
            Dim zone As Double = (lon0 + 183) / 6
            Dim units As String = If(Math.Abs(toMeter - 1) < 0.000000001, "+units=m", If(Math.Abs(toMeter - 1200.0 / 3937.0) < 0.000000001, "+units=us-ft", If(Math.Abs(toMeter - 0.3048) < 0.000000001, "+units=ft", "+to_meter=" & Num(toMeter))))
            If units = "+units=m" AndAlso Math.Abs(k - 0.9996) < 0.0000001 AndAlso Math.Abs(x0 - 500000) < 0.001 AndAlso lat0 = 0 AndAlso
                (Math.Abs(y0) < 0.001 OrElse Math.Abs(y0 - 10000000) < 0.001) AndAlso Math.Abs(zone - Math.Round(zone)) < 0.0000001 AndAlso zone >= 1 AndAlso zone <= 60 Then
                Return "+proj=utm +zone=" & CInt(Math.Round(zone)) & If(y0 > 0, " +south", "") & " " & dt & " +units=m +no_defs"
            End If
            Return "+proj=tmerc +lat_0=" & Num(lat0) & " +lon_0=" & Num(lon0) & " +k=" & Num(k) & " +x_0=" & Num(x0) & " +y_0=" & Num(y0) & " " & dt & " " & units & " +no_defs"
        End Function

        Private Shared Function Param(pcs As ProjectedCoordinateSystem, name As String, dflt As Double) As Double
            For i As Integer = 0 To pcs.Projection.NumParameters - 1
                Dim p As ProjectionParameter = pcs.Projection.GetParameter(i)
                If String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) Then Return p.Value
            Next
            Return dflt
        End Function

        Private Shared Function DatumText(g As GeographicCoordinateSystem) As String
            Dim n As String = New String((g.HorizontalDatum.Name & "|" & g.Name).ToUpperInvariant().Where(Function(c) Char.IsLetterOrDigit(c) OrElse c = "|"c).ToArray())
            If n.Contains("NORTHAMERICAN1983") OrElse n.Contains("NAD83") OrElse n.Contains("NAD1983") Then Return "+ellps=GRS80 +datum=NAD83"
            If n.Contains("WGS1984") OrElse n.Contains("WGS84") Then Return "+ellps=WGS84 +datum=WGS84"
            If n.Contains("NORTHAMERICAN1927") OrElse n.Contains("NAD27") OrElse n.Contains("NAD1927") Then Return "+ellps=clrk66 +datum=NAD27"
            Dim e As Ellipsoid = g.HorizontalDatum.Ellipsoid
            Dim a As Double = e.SemiMajorAxis * e.AxisUnit.MetersPerUnit, rf As Double = e.InverseFlattening
            If Math.Abs(a - 6378137) < 0.01 AndAlso Math.Abs(rf - 298.257222101) < 0.000001 Then Return "+ellps=GRS80"
            If Math.Abs(a - 6378137) < 0.01 AndAlso Math.Abs(rf - 298.257223563) < 0.000001 Then Return "+ellps=WGS84"
            If Math.Abs(a - 6378206.4) < 0.01 Then Return "+ellps=clrk66"
            Return "+a=" & Num(a) & " +rf=" & Num(rf)
        End Function

        ''' <summary>A ProjNET coordinate system for a proj4 or WKT text (Nothing when unknown).</summary>
        Public Shared Function ToCoordinateSystem(Text As String) As CoordinateSystem
            If String.IsNullOrWhiteSpace(Text) Then Return Nothing
            Dim wkt As String = If(Text.TrimStart().StartsWith("+"), Proj4ToWkt(Text), Text.Trim())
            If wkt = "" Then Return Nothing
            Try
                Return New CoordinateSystemFactory().CreateFromWkt(wkt)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>proj4 text for the content of a .prj file (WKT converted, proj4 kept; unconvertible WKT kept as it is).</summary>
        Friend Shared Function FromPrj(Content As String) As String
            Dim t As String = If(Content, "").Trim()
            If t = "" OrElse t.StartsWith("+") Then Return t
            Dim p As String = WktToProj4(t)
            Return If(p = "", t, p)
        End Function

        ''' <summary>.prj content for projection text (proj4 converted to WKT, anything else kept).</summary>
        Friend Shared Function ToPrj(Text As String) As String
            Dim t As String = If(Text, "").Trim()
            If Not t.StartsWith("+") Then Return t
            Dim w As String = Proj4ToWkt(t)
            Return If(w = "", t, w)
        End Function
    End Class
End Namespace
