' Water points from the topo image's blue pixels, and contour lines from an elevation grid.
Option Strict Off
Option Explicit On

Partial Public Class mwMmpTools

    ''' <summary>
    ''' Block size in pixels for thinning blue pixels into points. For example, a 1000 x 800 image
    ''' has 200 x 160 blocks, so it gives at most 32000 water points.
    ''' </summary>
    Private Const WaterPointSpacing As Integer = 5 'pixels: one water point at most per block of this size
    ''' <summary>
    ''' Contour levels are whole multiples of this many feet, for example 330, 340, 350.
    ''' </summary>
    Private Const ContourIntervalFt As Integer = 10

    ''' <summary>
    ''' Returns True only after the point layer has been added and the project saved. On every
    ''' failure it sets ErrMsg and returns False, and ErrMsg is cleared first so a caller can test
    ''' it.
    ''' </summary>
    Private Function GenerateAndAddWaterLayer(ByVal TopoFileName As String, ByRef ErrMsg As String) As Boolean

        Dim Topo As New MapWinGIS.Image, WaterShp As MapWinGIS.Shapefile, ShpFileName As String
        Dim Pts As New List(Of Double()), r0 As Integer, c0 As Integer, r As Integer, c As Integer
        Dim n As Integer, SumC As Double, SumR As Double, s As Integer, i As Integer
        Dim Shp As MapWinGIS.Shape, Pt As MapWinGIS.Point

        ErrMsg = ""
        GenerateAndAddWaterLayer = False

        ' The shapefile goes in the project's folder under a fixed name. An existing file is never
        ' overwritten; the call fails instead.
        ShpFileName = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName) & _
                System.IO.Path.DirectorySeparatorChar & "topo_water.shp"
        If System.IO.File.Exists(ShpFileName) Then
            ErrMsg = "That layer's name is already used by another file in project folder." & vbCrLf & vbCrLf & ShpFileName
            Exit Function
        End If

        If Not Topo.Open(TopoFileName) Then
            ErrMsg = "Unable to open topo image."
            Exit Function
        End If
        ' Thinning: each block of WaterPointSpacing x WaterPointSpacing pixels holding blue pixels
        ' gives one point at their mean position, so a line gives points a few pixels apart.
        For r0 = 0 To Topo.Height - 1 Step WaterPointSpacing
            For c0 = 0 To Topo.Width - 1 Step WaterPointSpacing
                n = 0 : SumC = 0 : SumR = 0
                ' Math.Min clamps the last block at the image edge. With Width 12 the column
                ' blocks are 0-4, 5-9 and 10-11.
                For r = r0 To Math.Min(r0 + WaterPointSpacing, Topo.Height) - 1
                    For c = c0 To Math.Min(c0 + WaterPointSpacing, Topo.Width) - 1
                        If IsBluePixel(Topo.Value(r, c)) Then n += 1 : SumC += c : SumR += r
                    Next
                Next
                ' The mean pixel position becomes map coordinates. Rows count down from the top,
                ' so the row is flipped. With Height 100, a mean row of 99 maps to YllCenter and a
                ' mean row of 0 maps to YllCenter + 99 * dY.
                If n > 0 Then Pts.Add(New Double() {Topo.XllCenter + SumC / n * Topo.dX, _
                        Topo.YllCenter + (Topo.Height - 1 - SumR / n) * Topo.dY})
            Next
        Next
        ' Pts already holds map coordinates, so the image is closed before any shapes are written.
        Topo.Close()

        ' Nothing has been created on disk yet, so failing here leaves no file behind.
        If Pts.Count = 0 Then
            ErrMsg = "Topo image does not have any blue pixels."
            Exit Function
        End If

        ' The layer is a feature layer, so points added or deleted later are water features too.
        If Not CreateAndAddFeatureLayer(ShpFileName, MapWinGIS.ShpfileType.SHP_POINT, False) Then
            ErrMsg = "Unable to create water layer."
            Exit Function
        End If
        ' The code takes the last layer in the map to be the one just created, and edits its
        ' shapefile object directly.
        WaterShp = MapWinIntf.Layers(MapWinIntf.Layers.GetHandle(MapWinIntf.Layers.NumLayers - 1)).GetObject
        WaterShp.StartEditingShapes(True)
        For i = 0 To Pts.Count - 1
            Shp = New MapWinGIS.Shape
            Shp.Create(MapWinGIS.ShpfileType.SHP_POINT)
            Pt = New MapWinGIS.Point
            Pt.x = Pts(i)(0) : Pt.y = Pts(i)(1)
            Shp.InsertPoint(Pt, 0)
            ' Each point is appended at the end, and its MWShapeID is set to that shape index.
            s = WaterShp.NumShapes
            WaterShp.EditInsertShape(Shp, s)
            ' Columns are looked up by name on every point, so their order in the table does not
            ' matter.
            WaterShp.EditCellValue(FindShpCol(WaterShp, "MWShapeID"), s, s)
            WaterShp.EditCellValue(FindShpCol(WaterShp, "FEAT_NAME"), s, "Water")
            WaterShp.EditCellValue(FindShpCol(WaterShp, "IS_WATER"), s, "Y")
            WaterShp.EditCellValue(FindShpCol(WaterShp, "SB_DIST"), s, 0)
        Next
        ' Edits are committed here; before this the new points are not written to the shapefile.
        WaterShp.StopEditingShapes(True, True)

        ' The project is saved so that it keeps the newly added layer.
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        GenerateAndAddWaterLayer = True

    End Function

    ' Blue line pixels: a strong blue well above red and above green (OLE colour R + G*256 + B*65536).
    Private Function IsBluePixel(ByVal OleColor As Integer) As Boolean
        ' Splits the OLE colour into bytes. RGB(30, 60, 200) gives B = 200 >= 128, B - R = 170 >=
        ' 64 and B - G = 140 >= 16, so it counts as blue.
        Dim R As Integer = OleColor And &HFF, G As Integer = (OleColor >> 8) And &HFF, B As Integer = (OleColor >> 16) And &HFF
        IsBluePixel = B >= 128 And B - R >= 64 And B - G >= 16
    End Function

    ''' <summary>
    ''' Reads an elevation grid in metres and writes polylines at every ContourIntervalFt feet to
    ''' contours.shp. It adds them as a layer, saves the project and returns True; otherwise it sets
    ''' ErrMsg and returns False.
    ''' </summary>
    Private Function GenerateAndAddContourLayer(ByVal FileName As String, ByVal MakeVisible As Boolean, ByRef ErrMsg As String) As Boolean

        Dim Sep As String = System.IO.Path.DirectorySeparatorChar
        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim ShpFileName As String = ProjDir & Sep & "contours.shp", AscFileName As String = FileName
        Dim TempDir As String = "", Found() As String, Zipper As ICSharpCode.SharpZipLib.Zip.FastZip
        Dim Dem As New MapWinGIS.Grid, ContShp As MapWinGIS.Shapefile = Nothing, Lyr As MapWindow.Interfaces.Layer
        Dim Z(,) As Double, nC As Integer, nR As Integer, NoData As Double, c As Integer, r As Integer, k As Integer
        Dim MinZ As Double = Double.MaxValue, MaxZ As Double = Double.MinValue, LevelFt As Integer, Lm As Double
        Dim V(3) As Double, Crossed As New List(Of Integer), Center As Double, t As Double
        ' Corner k of a cell is at offset (DC(k), DR(k)), going round the cell: top-left,
        ' top-right, bottom-right, bottom-left. Edge k joins corner k to corner (k + 1) Mod 4, so
        ' even edges are horizontal and odd edges are vertical.
        Dim DC() As Integer = {0, 1, 1, 0}, DR() As Integer = {0, 0, 1, 1}
        ' SegKey and SegPt run in step. Entries 2i and 2i+1 are the two ends of segment i. Ends
        ' maps an edge key to the segments that have an end on that edge.
        Dim SegKey As New List(Of Long), SegPt As New List(Of Double()), Ends As New Dictionary(Of Long, List(Of Integer))
        Dim Used() As Boolean, Line As List(Of Double()), Key As Long, i As Integer, j As Integer, e As Integer, Dir As Integer
        Dim Shp As MapWinGIS.Shape, Pt As MapWinGIS.Point, s As Integer, ElevCol As Integer
        Dim GridProj As String, MapProj As String = MapWinIntf.Project.ProjectProjection

        ErrMsg = ""
        GenerateAndAddContourLayer = False

        If System.IO.File.Exists(ShpFileName) Then
            ErrMsg = "That layer's name is already used by another file in project folder." & vbCrLf & vbCrLf & ShpFileName
            Exit Function
        End If

        Try
            Select Case LCase(System.IO.Path.GetExtension(FileName))
                Case ".zip"
                    ' The zip is unpacked into a fresh random temporary folder, which the Finally
                    ' block deletes.
                    TempDir = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.GetRandomFileName())
                    Zipper = New ICSharpCode.SharpZipLib.Zip.FastZip
                    Zipper.ExtractZip(FileName, TempDir, "")
                    Found = System.IO.Directory.GetFiles(TempDir, "*.asc", System.IO.SearchOption.AllDirectories)
                    If Found.Length = 0 Then
                        ErrMsg = "Zip file does not have an ESRI ASCII grid (.asc) of elevations."
                        Exit Function
                    End If
                    ' If the zip holds several .asc files, the first one found is used.
                    AscFileName = Found(0)
                    ' The Irris export reads the project's elevations from dem.asc.
                    If Not System.IO.File.Exists(ProjDir & Sep & "dem.asc") Then
                        System.IO.File.Copy(AscFileName, ProjDir & Sep & "dem.asc")
                        If System.IO.File.Exists(System.IO.Path.ChangeExtension(AscFileName, ".prj")) Then
                            System.IO.File.Copy(System.IO.Path.ChangeExtension(AscFileName, ".prj"), ProjDir & Sep & "dem.prj", True)
                        End If
                    End If
                ' A plain .asc file is read where it is.
                Case ".asc"
                Case Else
                    ErrMsg = "File is not an ESRI ASCII grid (.asc) or a zip file holding one."
                    Exit Function
            End Select

            If Not Dem.Open(AscFileName, MapWinGIS.GridDataType.UnknownDataType, True, MapWinGIS.GridFileType.UseExtension) Then
                ErrMsg = "Unable to open elevation grid."
                Exit Function
            End If
            nC = Dem.Header.NumberCols : nR = Dem.Header.NumberRows : NoData = Dem.Header.NodataValue
            GridProj = Dem.Header.Projection
            ' Z is indexed (column, row). NoData cells are left out of the min and max.
            ReDim Z(nC - 1, nR - 1)
            For r = 0 To nR - 1
                For c = 0 To nC - 1
                    Z(c, r) = Dem.Value(c, r)
                    ' If every cell is NoData, MinZ stays above MaxZ, so no levels are traced and
                    ' the no-contour error follows.
                    If Z(c, r) <> NoData Then MinZ = Math.Min(MinZ, Z(c, r)) : MaxZ = Math.Max(MaxZ, Z(c, r))
                Next
            Next

            ContShp = New MapWinGIS.Shapefile
            ContShp.CreateNew(ShpFileName, MapWinGIS.ShpfileType.SHP_POLYLINE)
            AddShpCol(ContShp, "MWShapeID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
            AddShpCol(ContShp, "ELEV_FT", MapWinGIS.FieldType.INTEGER_FIELD, 6, 0)
            ElevCol = FindShpCol(ContShp, "ELEV_FT")

            ' Marching squares on each level (feet; the grid holds metres). A crossing point is keyed
            ' by its cell edge, so the segments of neighbouring cells are joined into polylines.
            If MaxZ >= MinZ Then
                ' Metres are divided by 0.3048 to give feet, then rounded inward to multiples of
                ' the interval. For example, MinZ 100 m is 328.08 ft, giving 330, and MaxZ 120 m
                ' is 393.7 ft, giving 390, so the levels run 330 to 390.
                For LevelFt = CInt(Math.Ceiling(MinZ / 0.3048 / ContourIntervalFt)) * ContourIntervalFt To _
                        CInt(Math.Floor(MaxZ / 0.3048 / ContourIntervalFt)) * ContourIntervalFt Step ContourIntervalFt
                    Lm = LevelFt * 0.3048
                    ' Segments are joined only within one level.
                    SegKey.Clear() : SegPt.Clear() : Ends.Clear()
                    For r = 0 To nR - 2
                        For c = 0 To nC - 2
                            For k = 0 To 3
                                V(k) = Z(c + DC(k), r + DR(k))
                            Next
                            ' Cells with any NoData corner are skipped, so lines stop at gaps in
                            ' the grid.
                            If V(0) = NoData Or V(1) = NoData Or V(2) = NoData Or V(3) = NoData Then Continue For
                            Crossed.Clear()
                            For k = 0 To 3
                                ' An edge is crossed when its two corners lie on opposite sides of
                                ' the level, and a value equal to the level counts as above. Going
                                ' round the cell the side changes an even number of times, so the
                                ' count is 0, 2 or 4. Consecutive entries are paired into
                                ' segments.
                                If (V(k) >= Lm) <> (V((k + 1) Mod 4) >= Lm) Then Crossed.Add(k)
                            Next
                            ' The default pairing {0,1},{2,3} cuts off corners 1 and 3. The
                            ' reordered {3,0},{1,2} cuts off corners 0 and 2, which is used when
                            ' the centre lies on the other side from corner 0.
                            If Crossed.Count = 4 Then
                                ' Saddle: the centre decides which corners are cut off.
                                Center = (V(0) + V(1) + V(2) + V(3)) / 4
                                If (Center >= Lm) <> (V(0) >= Lm) Then Crossed = New List(Of Integer) From {3, 0, 1, 2}
                            End If
                            For i = 0 To Crossed.Count - 1
                                k = Crossed(i) : e = (k + 1) Mod 4
                                ' t is the fraction along the edge from corner k. V(k) = 100, V(e)
                                ' = 104 and Lm = 101 give t = 0.25. The two values differ because
                                ' the edge is crossed.
                                t = (Lm - V(k)) / (V(e) - V(k))
                                ' Both cells sharing an edge compute the same key. The bottom edge
                                ' of cell (c, r) and the top edge of cell (c, r+1) both give
                                ' ((r+1) * nC + c) * 2. Even keys are horizontal edges and odd
                                ' keys are vertical ones, and CLng keeps large grids from
                                ' overflowing Integer.
                                If k Mod 2 = 0 Then Key = (CLng(r + DR(k)) * nC + c) * 2 Else Key = (CLng(r) * nC + c + DC(k)) * 2 + 1
                                SegKey.Add(Key)
                                SegPt.Add(GridPointToMap(Dem.Header, c + DC(k) + t * (DC(e) - DC(k)), r + DR(k) + t * (DR(e) - DR(k)), GridProj, MapProj))
                                If Not Ends.ContainsKey(Key) Then Ends.Add(Key, New List(Of Integer))
                                ' Points are added in pairs, so (Count - 1) \ 2 is this point's
                                ' segment. Each cell uses an edge at most once, so a key lists at
                                ' most two segments.
                                Ends(Key).Add((SegKey.Count - 1) \ 2)
                            Next
                        Next
                    Next
                    ReDim Used(SegKey.Count \ 2)
                    For i = 0 To SegKey.Count \ 2 - 1
                        If Used(i) Then Continue For
                        Used(i) = True
                        ' Starts a line from segment i. It then walks forward from its second end,
                        ' appending points, and backward from its first end, prepending them.
                        Line = New List(Of Double()) From {SegPt(2 * i), SegPt(2 * i + 1)}
                        For Dir = 0 To 1
                            Key = SegKey(2 * i + 1 - Dir)
                            Do
                                j = -1
                                ' Takes an unused segment on the current edge and moves on to that
                                ' segment's other end. A closed loop stops when it returns to the
                                ' starting segment, which is already marked used.
                                For Each Seg As Integer In Ends(Key)
                                    If Not Used(Seg) Then j = Seg : Exit For
                                Next
                                If j < 0 Then Exit Do
                                Used(j) = True
                                e = If(SegKey(2 * j) = Key, 2 * j + 1, 2 * j)
                                Key = SegKey(e)
                                If Dir = 0 Then Line.Add(SegPt(e)) Else Line.Insert(0, SegPt(e))
                            Loop
                        Next
                        Shp = New MapWinGIS.Shape
                        Shp.Create(MapWinGIS.ShpfileType.SHP_POLYLINE)
                        ' Each contour is a single part starting at point 0.
                        Shp.InsertPart(0, 0)
                        For j = 0 To Line.Count - 1
                            Pt = New MapWinGIS.Point
                            Pt.x = Line(j)(0) : Pt.y = Line(j)(1)
                            Shp.InsertPoint(Pt, j)
                        Next
                        s = ContShp.NumShapes
                        ContShp.EditInsertShape(Shp, s)
                        ' Column 0 is MWShapeID, the first column added, and it is set to the
                        ' shape index.
                        ContShp.EditCellValue(0, s, s)
                        ContShp.EditCellValue(ElevCol, s, LevelFt)
                    Next
                Next
            End If

            If ContShp.NumShapes = 0 Then
                ErrMsg = "Elevation grid does not give any contour lines."
                Exit Function
            End If
            If MapProj <> "" Then ContShp.Projection = MapProj
            ContShp.StopEditingShapes(True, True)
        Finally
            ' This runs on every exit, including the early Exit Function calls, so the shapefile
            ' and grid are closed and the temporary folder removed.
            If ContShp IsNot Nothing Then ContShp.Close()
            Dem.Close()
            If TempDir <> "" AndAlso System.IO.Directory.Exists(TempDir) Then System.IO.Directory.Delete(TempDir, True)
        End Try

        ' The label file sits beside the shapefile and uses the same brown as the lines.
        CreateLabelFile(System.IO.Path.ChangeExtension(ShpFileName, ".lbl"), ElevCol + 1, 0, "Arial", "8.25", Color.SaddleBrown, 1)

        Lyr = MapWinIntf.Layers.Add(ShpFileName)
        Lyr.Color = Color.SaddleBrown
        Lyr.OutlineColor = Color.SaddleBrown
        Lyr.LineOrPointSize = 1
        Lyr.Name = System.IO.Path.GetFileNameWithoutExtension(ShpFileName)
        ' The layer is placed one position after the layer number GetTopImageLayerNum returns.
        Lyr.MoveTo(GetTopImageLayerNum() + 1, 0)
        Lyr.Visible = MakeVisible

        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        GenerateAndAddContourLayer = True

    End Function

    ' A fractional grid position (column, row; row 0 at the top) in map coordinates, reprojected
    ' when the grid's projection is known and differs from the project's.
    Private Function GridPointToMap(ByVal Hdr As MapWinGIS.GridHeader, ByVal Col As Double, ByVal Row As Double, _
                                    ByVal GridProj As String, ByVal MapProj As String) As Double()
        ' Row 0 is the top of the grid, so with NumberRows 50, Row 49 maps to YllCenter.
        Dim x As Double = Hdr.XllCenter + Col * Hdr.dX, y As Double = Hdr.YllCenter + (Hdr.NumberRows - 1 - Row) * Hdr.dY
        ' Reprojection happens only when both projections are known and they differ.
        If GridProj <> "" And MapProj <> "" And GridProj <> MapProj Then MapWinGeoProc.SpatialReference.ProjectPoint(x, y, GridProj, MapProj)
        GridPointToMap = New Double() {x, y}
    End Function

End Class
