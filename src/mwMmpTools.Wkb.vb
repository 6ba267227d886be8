' Converts geometries between MapWinGIS shapes and Base64-encoded WKB strings, in both directions,
' for points, lines and polygons. The readers decode the Base64 text and check the byte-order flag
' and geometry type. They then project each longitude/latitude pair from the class's
' LongLatProjection into a destination projection and build a new shape. The writers do the
' reverse, projecting each vertex back to LongLatProjection before packing it. A reader given an
' empty destination projection builds a UTM one from the first longitude. Each function returns
' success as its Boolean result and the geometry through a ByRef argument, and swallows any
' exception so that the result stays False.
Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Proj4 template whose {0} takes a UTM zone number; the readers use it only when the caller
    ''' passes no destination projection.
    ''' </summary>
    Private Const UtmProjection As String = "+proj=utm +zone={0} +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

#Region " WKB Conversion "

    ''' <summary>
    ''' Accepts a WKB Polygon (type 3) or MultiPolygon (type 6). Each polygon becomes its own shape
    ''' whose rings become parts, and every polygon after the first is merged into DestShape. If a
    ''' later polygon fails, DestShape may already hold the earlier ones while the result stays
    ''' False.
    ''' </summary>
    Private Function WkbPolygonToShape(ByVal WkbStr As String, ByVal DestProjection As String, ByRef DestShape As MapWinGIS.Shape) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte
        Dim wkbType As Integer
        Dim numParts As Integer
        Dim iPart As Integer
        Dim numRingPoints As Integer
        Dim numRings As Integer
        Dim iRing As Integer
        Dim iPoint As Integer
        Dim x As Double
        Dim y As Double
        Dim pt As MapWinGIS.Point
        Dim tmpShape As MapWinGIS.Shape
        Dim utmZone As Integer

        WkbPolygonToShape = False

        ' Empty input returns False without touching DestShape.
        If WkbStr = "" Then Exit Function

        Try
            ' Invalid Base64 throws and ends in the catch with False. The next check treats any
            ' nonzero first byte as little-endian and requires it to match this machine, because
            ' every later BitConverter read uses machine byte order.
            WkbArr = Convert.FromBase64String(WkbStr)
            ' check for wkb type
            If BitConverter.ToBoolean(WkbArr, 0) <> BitConverter.IsLittleEndian Then Exit Function
            wkbType = BitConverter.ToUInt32(WkbArr, 1)
            If (wkbType <> 3) And (wkbType <> 6) Then Exit Function

            ' A single Polygon rewinds to offset 0 so the part loop re-reads its own 5-byte
            ' header. A MultiPolygon has a 4-byte count at offset 5 and its first embedded polygon
            ' header at offset 9.
            If wkbType = 3 Then
                numParts = 1
                WkbPos = 0
            Else
                numParts = BitConverter.ToUInt32(WkbArr, 5)
                WkbPos = 9
            End If

            ' Each part must carry its own byte-order byte and type 3; any mismatch exits with
            ' False.
            For iPart = 1 To numParts
                ' read data
                If BitConverter.ToBoolean(WkbArr, WkbPos) <> BitConverter.IsLittleEndian Then Exit Function
                WkbPos += 1
                If BitConverter.ToUInt32(WkbArr, WkbPos) <> 3 Then Exit Function
                WkbPos += 4
                tmpShape = New MapWinGIS.ShapeClass
                tmpShape.ShapeType = MapWinGIS.ShpfileType.SHP_POLYGON
                ' Reading past the end of a truncated array throws inside BitConverter and lands
                ' in the catch.
                numRings = BitConverter.ToUInt32(WkbArr, WkbPos)
                WkbPos += 4
                For iRing = 1 To numRings
                    ' Each ring starts a new part at the current point count; rings of 5 and 4
                    ' points give parts starting at indices 0 and 5.
                    tmpShape.InsertPart(tmpShape.numPoints, iRing - 1)
                    numRingPoints = BitConverter.ToUInt32(WkbArr, WkbPos)
                    WkbPos += 4
                    For iPoint = 1 To numRingPoints
                        x = BitConverter.ToDouble(WkbArr, WkbPos)
                        WkbPos += 8
                        ' DestProjection is ByVal and is filled in here, so only the first vertex
                        ' of the first polygon picks the UTM zone, and later points and polygons
                        ' reuse it; the caller never sees the derived projection.
                        If (tmpShape.numPoints = 0) AndAlso (DestProjection = "") Then
                            'get utm zone
                            utmZone = MapWinGeoProc.SpatialReference.GetUTMZone(x)
                            DestProjection = String.Format(UtmProjection, utmZone)
                        End If
                        y = BitConverter.ToDouble(WkbArr, WkbPos)
                        WkbPos += 8
                        ' change projection
                        MapWinGeoProc.SpatialReference.ProjectPoint(x, y, LongLatProjection, DestProjection)
                        pt = New MapWinGIS.PointClass
                        pt.x = x
                        pt.y = y
                        tmpShape.InsertPoint(pt, tmpShape.numPoints)
                    Next
                Next

                ' merge
                If iPart = 1 Then
                    ' The first polygon becomes DestShape directly; later ones go through
                    ' MergeShapes, with DestShape as both input and output.
                    DestShape = tmpShape
                Else
                    MapWinGeoProc.SpatialOperations.MergeShapes(DestShape, tmpShape, DestShape)
                End If

            Next

            WkbPolygonToShape = True

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Writes the shape as one WKB Polygon (type 3) whose rings are the shape's parts, never as
    ''' type 6, so a merged shape comes out as a single polygon holding all of its rings. An empty
    ''' SrcProjection returns False with WkbStr empty.
    ''' </summary>
    Private Function ShapePolygonToWkb(ByVal SrcShape As MapWinGIS.Shape, ByVal SrcProjection As String, ByRef WkbStr As String) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte = Nothing
        Dim startPoint As Integer
        Dim endPoint As Integer
        Dim iPart As Integer
        Dim iPoint As Integer
        Dim x As Double
        Dim y As Double

        ShapePolygonToWkb = False
        WkbStr = ""
        If SrcProjection = "" Then Exit Function
        ' ReDim takes an upper bound, so the length is exactly 9 header bytes, plus 4 per ring,
        ' plus 16 per point; one ring of 5 points gives bound 92 and 93 bytes.
        ReDim Preserve WkbArr(SrcShape.numPoints * 16 + SrcShape.NumParts * 4 + 8)

        WkbPos = 0
        ' The byte-order byte is 1 on little-endian machines, and every count and double after it
        ' follows in that same machine order.
        Try

            ' write data
            Array.Copy(BitConverter.GetBytes(BitConverter.IsLittleEndian), 0, WkbArr, WkbPos, 1)
            WkbPos += 1
            Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(3)), 0, WkbArr, WkbPos, 4)
            WkbPos += 4
            Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(SrcShape.NumParts)), 0, WkbArr, WkbPos, 4)
            WkbPos += 4

            For iPart = 0 To SrcShape.NumParts - 1
                ' A part runs from its start index to one before the next part's start, and the
                ' last part runs to the final point; parts starting at 0 and 5 in a 9-point shape
                ' give rings 0-4 and 5-8.
                startPoint = SrcShape.Part(iPart)
                If iPart < (SrcShape.NumParts - 1) Then
                    endPoint = SrcShape.Part(iPart + 1) - 1
                Else
                    endPoint = SrcShape.numPoints - 1
                End If

                Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(endPoint - startPoint + 1)), 0, WkbArr, WkbPos, 4)
                WkbPos += 4

                For iPoint = startPoint To endPoint
                    x = SrcShape.Point(iPoint).x
                    y = SrcShape.Point(iPoint).y
                    MapWinGeoProc.SpatialReference.ProjectPoint(x, y, SrcProjection, LongLatProjection)
                    Array.Copy(BitConverter.GetBytes(x), 0, WkbArr, WkbPos, 8)
                    WkbPos += 8
                    Array.Copy(BitConverter.GetBytes(y), 0, WkbArr, WkbPos, 8)
                    WkbPos += 8
                Next
            Next

            WkbStr = Convert.ToBase64String(WkbArr)
            ShapePolygonToWkb = True

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Reads a WKB Point (type 1), with x at offset 5 and y at offset 13, and returns a one-point
    ''' SHP_POINT shape.
    ''' </summary>
    Private Function WkbPointToShape(ByVal WkbStr As String, ByVal DestProjection As String, ByRef DestShape As MapWinGIS.Shape) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte
        Dim pt As MapWinGIS.Point
        Dim tmpShape As MapWinGIS.Shape
        Dim utmZone As Integer

        WkbPointToShape = False
        If WkbStr = "" Then Exit Function

        Try
            WkbArr = Convert.FromBase64String(WkbStr)

            ' read data
            WkbPos = 0
            If BitConverter.ToBoolean(WkbArr, WkbPos) <> BitConverter.IsLittleEndian Then Exit Function
            WkbPos += 1
            If BitConverter.ToUInt32(WkbArr, WkbPos) <> 1 Then Exit Function
            WkbPos += 4
            Dim x As Double = BitConverter.ToDouble(WkbArr, WkbPos)
            WkbPos += 8
            ' The UTM zone comes from the longitude before y is read, and the derived projection
            ' stays local.
            If DestProjection = "" Then
                ' get utm zone
                utmZone = MapWinGeoProc.SpatialReference.GetUTMZone(x)
                DestProjection = String.Format(UtmProjection, utmZone)
            End If
            Dim y As Double = BitConverter.ToDouble(WkbArr, WkbPos)
            WkbPos += 8
            ' change projection
            MapWinGeoProc.SpatialReference.ProjectPoint(x, y, LongLatProjection, DestProjection)
            pt = New MapWinGIS.PointClass
            pt.x = x
            pt.y = y
            tmpShape = New MapWinGIS.ShapeClass
            tmpShape.ShapeType = MapWinGIS.ShpfileType.SHP_POINT
            tmpShape.InsertPoint(pt, tmpShape.numPoints)
            DestShape = tmpShape

            WkbPointToShape = True

        Catch
        End Try

    End Function

    ''' <summary>
    ''' Writes only the first vertex as a WKB Point; bound 20 gives 21 bytes: a 1-byte flag, a
    ''' 4-byte type and two 8-byte doubles.
    ''' </summary>
    Private Function ShapePointToWkb(ByVal SrcShape As MapWinGIS.Shape, ByVal SrcProjection As String, ByRef WkbStr As String) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte = Nothing

        ShapePointToWkb = False
        WkbStr = ""
        If SrcProjection = "" Then Exit Function
        ReDim Preserve WkbArr(20)

        Try
            WkbPos = 0

            ' write data
            Array.Copy(BitConverter.GetBytes(BitConverter.IsLittleEndian), 0, WkbArr, WkbPos, 1)
            WkbPos += 1
            Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(1)), 0, WkbArr, WkbPos, 4)
            WkbPos += 4
            Dim x As Double = SrcShape.Point(0).x
            Dim y As Double = SrcShape.Point(0).y
            ' Converts back to longitude/latitude, the system the readers expect to find in the
            ' WKB.
            MapWinGeoProc.SpatialReference.ProjectPoint(x, y, SrcProjection, LongLatProjection)
            Array.Copy(BitConverter.GetBytes(x), 0, WkbArr, WkbPos, 8)
            WkbPos += 8
            Array.Copy(BitConverter.GetBytes(y), 0, WkbArr, WkbPos, 8)

            WkbStr = Convert.ToBase64String(WkbArr)

            ShapePointToWkb = True
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Reads a WKB LineString (type 2), with a point count at offset 5 and 16-byte x/y pairs from
    ''' offset 9. Its points are appended in order to a polyline with no InsertPart call.
    ''' </summary>
    Private Function WkbLineToShape(ByVal WkbStr As String, ByVal DestProjection As String, ByRef DestShape As MapWinGIS.Shape) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte
        Dim tmpShape As MapWinGIS.Shape
        Dim numPoints As Integer
        Dim iPoint As Integer
        Dim pt As MapWinGIS.Point
        Dim utmZone As Integer

        WkbLineToShape = False
        If WkbStr = "" Then Exit Function

        Try
            ' read data
            WkbArr = Convert.FromBase64String(WkbStr)
            WkbPos = 0
            If BitConverter.ToBoolean(WkbArr, WkbPos) <> BitConverter.IsLittleEndian Then Exit Function
            WkbPos += 1
            If BitConverter.ToUInt32(WkbArr, WkbPos) <> 2 Then Exit Function
            WkbPos += 4
            numPoints = BitConverter.ToUInt32(WkbArr, WkbPos)
            WkbPos += 4

            tmpShape = New MapWinGIS.ShapeClass
            tmpShape.ShapeType = MapWinGIS.ShpfileType.SHP_POLYLINE
            For iPoint = 1 To numPoints
                Dim x As Double = BitConverter.ToDouble(WkbArr, WkbPos)
                WkbPos += 8
                ' Only the first point can set the UTM zone, so every point of the line is
                ' projected into that one zone.
                If (iPoint = 1) AndAlso (DestProjection = "") Then
                    ' get utm zone
                    utmZone = MapWinGeoProc.SpatialReference.GetUTMZone(x)
                    DestProjection = String.Format(UtmProjection, utmZone)
                End If
                Dim y As Double = BitConverter.ToDouble(WkbArr, WkbPos)
                WkbPos += 8
                MapWinGeoProc.SpatialReference.ProjectPoint(x, y, LongLatProjection, DestProjection)
                pt = New MapWinGIS.PointClass
                pt.x = x
                pt.y = y
                tmpShape.InsertPoint(pt, tmpShape.numPoints)
            Next

            ' DestShape is assigned only after every point is read, so a truncated string leaves
            ' it unchanged and returns False.
            DestShape = tmpShape

            WkbLineToShape = True
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Writes every point as one WKB LineString with no part boundaries, so a multi-part line comes
    ''' out as a single connected sequence.
    ''' </summary>
    Private Function ShapeLineToWkb(ByVal SrcShape As MapWinGIS.Shape, ByVal SrcProjection As String, ByRef WkbStr As String) As Boolean
        Dim WkbPos As Integer
        Dim WkbArr() As Byte = Nothing
        Dim iPoint As Integer

        ShapeLineToWkb = False

        WkbStr = ""
        If SrcProjection = "" Then Exit Function
        ' The length is numPoints*16 + 9: a 1-byte flag, a 4-byte type, a 4-byte count, then 16
        ' bytes per point; 3 points give 57 bytes.
        ReDim Preserve WkbArr(SrcShape.numPoints * 16 + 8)

        Try
            WkbPos = 0

            ' write data
            Array.Copy(BitConverter.GetBytes(BitConverter.IsLittleEndian), 0, WkbArr, WkbPos, 1)
            WkbPos += 1
            Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(2)), 0, WkbArr, WkbPos, 4)
            WkbPos += 4
            ' This count must equal the number of pairs that follow, since WkbLineToShape reads
            ' exactly that many.
            Array.Copy(BitConverter.GetBytes(Convert.ToUInt32(SrcShape.numPoints)), 0, WkbArr, WkbPos, 4)
            WkbPos += 4

            For iPoint = 0 To SrcShape.numPoints - 1
                Dim x As Double = SrcShape.Point(iPoint).x
                Dim y As Double = SrcShape.Point(iPoint).y
                MapWinGeoProc.SpatialReference.ProjectPoint(x, y, SrcProjection, LongLatProjection)
                Array.Copy(BitConverter.GetBytes(x), 0, WkbArr, WkbPos, 8)
                WkbPos += 8
                Array.Copy(BitConverter.GetBytes(y), 0, WkbArr, WkbPos, 8)
                WkbPos += 8
            Next

            WkbStr = Convert.ToBase64String(WkbArr)

            ShapeLineToWkb = True
        Catch
        End Try

    End Function

#End Region


End Class
