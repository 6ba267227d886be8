' Tests of the generated layers: contour lines from an elevation zip, water points from the topo, soil loss and P risk layers.
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Zip
Imports MapWinGIS

Public Class GeneratedLayerTests
    ''' <summary>
    ''' UTM zone 16 on NAD83 in metres as a proj4 string. One contour test writes it as the grid's
    ''' own .prj; the other sets it as the project projection.
    ''' </summary>
    Const Utm16 As String = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

    ''' <summary>
    ''' Joins every message box text the fake Ui has recorded, for use as an assertion message. When
    ''' an expected layer is missing, the refusal that was shown appears in the failure output.
    ''' </summary>
    Private Shared Function Seen() As String
        Return String.Join(" | ", Ui.Seen)
    End Function

    ' A zip in the scratch folder holding Files (name, text) as a USGS download does.
    Private Shared Function MakeZip(ByVal F As Farm, ByVal ParamArray Files As String()) As String
        ' Both paths are fixed under the farm folder, so each call replaces the previous zip.
        ' Deleting Src first keeps files from an earlier call in the same test out of the next
        ' zip.
        Dim Src As String = Path.Combine(F.Dir, "zipsrc"), Zip As String = Path.Combine(F.Dir, "usgs.zip")
        If Directory.Exists(Src) Then Directory.Delete(Src, True)
        Directory.CreateDirectory(Src)
        ' Files alternates name and contents. Stepping by two up to Length - 2 means a trailing
        ' name with no contents is ignored. For example, ("dem.asc", text, "dem.prj", wkt) writes
        ' two files, at i = 0 and i = 2.
        For i As Integer = 0 To Files.Length - 2 Step 2
            File.WriteAllText(Path.Combine(Src, Files(i)), Files(i + 1))
        Next
        ' File.Delete does not throw when the file is absent, so the first call in a test behaves
        ' like later ones.
        File.Delete(Zip)
        ' Recursive with an empty filter, so every file written under Src goes into the zip.
        Call New FastZip().CreateZip(Zip, Src, True, "")
        Return Zip
    End Function

    ' A 5 x 4 grid of 30 m cells rising 2 m a column from 100 m (328 ft to 354 ft: contours at 330, 340, 350 ft).
    Private Shared Function Dem(Optional ByVal Corner As String = "xllcorner 500000 yllcorner 4400000 cellsize 30") As String
        ' ESRI ASCII grid header: size, then the corner line, then the no-data marker. Corner can
        ' be replaced so a test can place the same values in degrees, using centre coordinates
        ' instead of corner ones.
        Dim T As String = "ncols 5" & vbLf & "nrows 4" & vbLf & Corner & vbLf & "NODATA_value -9999" & vbLf
        ' Four identical rows make every contour run straight north-south. Checking the ends: 100
        ' m is 328.08 ft and 108 m is 354.33 ft, so only 330, 340 and 350 fall inside.
        For r As Integer = 0 To 3
            T &= "100 102 104 106 108" & vbLf
        Next
        Return T
    End Function

    <Fact>
    Public Sub ContourLayerFromUsgsZip()
        Using F As New Farm
            F.NewProject()
            Dim ProjDir As String = Path.GetDirectoryName(F.ProjFile)
            Ui.File(MakeZip(F, "dem.asc", Dem(), "dem.prj", ProjText.Proj4ToWkt(Utm16)))
            F.Click("Contour Lines Layer")
            ' A negative handle means no layer named contours was loaded; the message texts then
            ' explain why.
            Assert.True(F.Handle("contours") >= 0, Seen())
            Dim Sf As Shapefile = F.Shapes("contours"), Levels As New List(Of Integer)
            For s As Integer = 0 To Sf.NumShapes - 1
                ' CInt turns the stored elevation into a whole number of feet, so the list can be
                ' compared with {330, 340, 350}.
                Levels.Add(CInt(Cell(Sf, "ELEV_FT", s)))
                ' The 340 ft line lies where the grid reaches 103.632 m: 1.816 cells east of the first cell centre.
                If Levels(s) = 340 Then
                    For p As Integer = 0 To Sf.Shape(s).numPoints - 1
                        ' The 15 is half a 30 m cell, from xllcorner to the first centre. Every
                        ' vertex must sit at that x to one decimal place, which shows the whole
                        ' line is straight, not just its start.
                        Assert.Equal(500015 + 1.816 * 30, Sf.Shape(s).Point(p).x, 1)
                    Next
                    ' One vertex is expected per grid row, four in all.
                    Assert.Equal(4, Sf.Shape(s).numPoints)
                End If
            Next
            ' Sorting keeps the check independent of the order in which the contour shapes were
            ' written.
            Assert.Equal({330, 340, 350}, Levels.OrderBy(Function(v) v).ToArray())
            ' The grid must reach the project folder unchanged, with its .prj beside it.
            Assert.Equal(Dem(), File.ReadAllText(Path.Combine(ProjDir, "dem.asc")))
            Assert.True(File.Exists(Path.Combine(ProjDir, "dem.prj")))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub ContourLinesAreProjectedToTheProjectProjection()
        Using F As New Farm
            F.NewProject()
            ' The project projection is set before the click, so the contours are expected in UTM
            ' metres even though the grid's .prj is in degrees.
            F.Host.Project.ProjectProjection = Utm16
            ' A grid in degrees whose 340 ft line lies on the zone's central meridian (87 W), i.e. at x = 500000.
            Ui.File(MakeZip(F, "dem.asc", Dem("xllcenter -87.001816 yllcenter 39.7 cellsize 0.001"), "dem.prj",
                            ProjText.Proj4ToWkt("+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs")))
            F.Click("Contour Lines Layer")
            Dim Sf As Shapefile = F.Shapes("contours"), Line As Shape = Nothing
            For s As Integer = 0 To Sf.NumShapes - 1
                ' Line stays Nothing if no shape is at 340 ft, so the assertions below would then
                ' throw.
                If CInt(Cell(Sf, "ELEV_FT", s)) = 340 Then Line = Sf.Shape(s)
            Next
            ' The zone's central meridian maps to an easting of exactly 500000, checked to whole
            ' metres.
            Assert.Equal(500000, Line.Point(0).x, 0)
            ' The range spans about 335 m. That matches the 0.003 degree of latitude between the
            ' first and last row centres, starting at 39.7 N.
            Assert.InRange(Line.Point(0).y, 4394460, 4394795)
        End Using
    End Sub

    <Fact>
    Public Sub ContourKeepsProjectDemAndRefusesBadZips()
        Using F As New Farm
            F.NewProject()
            Dim ProjDir As String = Path.GetDirectoryName(F.ProjFile)
            ' A dem.asc already in the project folder must survive every later run, failed or
            ' successful.
            File.WriteAllText(Path.Combine(ProjDir, "dem.asc"), "mine")
            ' A zip holding only a text file must be refused.
            Ui.File(MakeZip(F, "readme.txt", "no grid"))
            F.Click("Contour Lines Layer")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("does not have an ESRI ASCII grid"))
            ' Every cell becomes 100 m, so no 10 ft level lies inside the grid. The refusal must
            ' leave no contours.shp behind.
            Ui.File(MakeZip(F, "flat.asc", Dem().Replace("102 104 106 108", "100 100 100 100")))
            F.Click("Contour Lines Layer")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("does not give any contour lines"))
            Assert.False(File.Exists(Path.Combine(ProjDir, "contours.shp")))
            ' This zip is valid and gives contours, but the project's own dem.asc must keep its
            ' text "mine" rather than be replaced.
            Ui.File(MakeZip(F, "dem.asc", Dem()))
            F.Click("Contour Lines Layer")
            Assert.True(F.Handle("contours") >= 0, Seen())
            Assert.Equal("mine", File.ReadAllText(Path.Combine(ProjDir, "dem.asc")))
            ' A second run while the contours layer is loaded must be refused because the name is
            ' taken.
            Ui.File(MakeZip(F, "dem.asc", Dem()))
            F.Click("Contour Lines Layer")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already used"))
        End Using
    End Sub

    ' A 60 x 40 picture of 2 m pixels from 500000 4400080 down, white, with a 2-pixel blue line at columns BlueCol and BlueCol + 1.
    Private Shared Function MakeTopo(ByVal FileName As String, ByVal BlueCol As Integer) As String
        Using B As New Bitmap(60, 40), G As Graphics = Graphics.FromImage(B)
            G.Clear(Color.White)
            ' A negative BlueCol skips the fill, leaving an all-white picture with no blue at all.
            If BlueCol >= 0 Then G.FillRectangle(Brushes.Blue, BlueCol, 0, 2, 40)
            ' The extension picks the encoder: .png gives a lossless picture, and anything else is
            ' saved as JPEG.
            B.Save(FileName, If(FileName.EndsWith(".png"), Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
        End Using
        ' World file: 2 m pixels with y falling. The last two values are the centre of the
        ' upper-left pixel, one metre in from the corner, so the corner is 500000 4400080.
        File.WriteAllText(Path.ChangeExtension(FileName, If(FileName.EndsWith(".png"), ".pgw", ".jgw")), "2" & vbLf & "0" & vbLf & "0" & vbLf & "-2" & vbLf & "500001" & vbLf & "4400079" & vbLf)
        Return FileName
    End Function

    <Fact>
    Public Sub WaterLayerFromTopoBlueLines()
        Using F As New Farm
            F.NewProject()
            ' Blue in columns 20 and 21 covers x 500040 to 500044. Its centre, 500042, is the x
            ' that every water point must have.
            F.Host.Layers.Add(MakeTopo(Path.Combine(Path.GetDirectoryName(F.ProjFile), "topo.jpg"), 20))
            Ui.Button("Yes")
            F.Click("Water Layer from Topo Blue Lines")
            Assert.True(F.Handle("topo_water") >= 0, Seen())
            Dim Sf As Shapefile = F.Shapes("topo_water")
            ' Only a lower bound: at least eight points along the 80 m line. The spacing is left
            ' to the command.
            Assert.True(Sf.NumShapes >= 8, Sf.NumShapes.ToString)
            For s As Integer = 0 To Sf.NumShapes - 1
                Assert.Equal("Y", Cell(Sf, "IS_WATER", s))
                Assert.Equal(500042, Sf.Shape(s).Point(0).x, 0)
                ' Every point must lie within the picture's height, from 4400080 down 40 pixels of
                ' 2 m to 4400000.
                Assert.InRange(Sf.Shape(s).Point(0).y, 4400000, 4400080)
            Next
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub WaterLayerNeedsAnImageWithBlue()
        Using F As New Farm
            F.NewProject()
            Ui.Button("Yes")
            F.Click("Water Layer from Topo Blue Lines")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("not an image layer"))
            ' Another picture chosen as the topo is used, but one with no blue gives no layer.
            F.Host.Layers.Add(MakeTopo(Path.Combine(F.Dir, "scan.png"), -1))
            Ui.Button("Yes") : Ui.Button("Yes")
            F.Click("Water Layer from Topo Blue Lines")
            ' The message must name scan.png, so the user can tell which picture was searched.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("scan.png") AndAlso s.Contains("does not have any blue pixels"))
            Assert.True(F.Handle("topo_water") < 0)
            ' When no blue is found, neither a loaded layer nor a shapefile on disk may remain.
            Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(F.ProjFile), "topo_water.shp")))
        End Using
    End Sub

    ' Field F1 (a 10-acre square at 500000 4400000) on soils AbC (west 3/4, steep) and Wa (east 1/4, flat); a 2-year
    ' plan from 2024 with corn then hay, manured twice in 2024; an erosion database. Without Plan, no plan file.
    Private Shared Function RiskFarm(Optional ByVal Plan As Boolean = True) As Farm
        Dim F As New Farm
        F.NewProject()
        ' The field's side, 201.168 m, squared is about 40468.6 m², which is 10 acres of 4046.86
        ' m².
        F.DrawField("F1", "500000 4400000, 500201.168 4400000, 500201.168 4400201.168, 500000 4400201.168")
        ' Each string is a ring followed by attribute values separated by "|". The boundary x
        ' 500150.876 lies 150.876 of the field's 201.168 m east, three quarters across, so AbC
        ' holds 7.5 acres and Wa 2.5.
        F.AddShapefile("soils", ShpfileType.SHP_POLYGON, "AREASYMBOL,MUSYM", "499900 4399900, 499900 4400300, 500150.876 4400300, 500150.876 4399900|IN041|AbC",
                       "500150.876 4399900, 500150.876 4400300, 500500 4400300, 500500 4399900|IN041|Wa")
        Dim Tab As String = vbTab
        ' Tab-separated plan beside the project: two plan years from 2024, crop year 1 corn and
        ' year 2 hay, and two manure rows, both in crop year 1.
        If Plan Then File.WriteAllText(Path.ChangeExtension(F.ProjFile, ".mmp"), Join({"MMP plan", "[InitInfo]", "StateAbbr", "IN",
            "[PlanInfo]", "PlanYears", "2", "[Operation]", "StartCrpYr", "2024", "[Field]", "Field" & Tab & "ID" & Tab & "SubID", "1" & Tab & "F1" & Tab,
            "[CropDef]", "CropDef" & Tab & "Name", "1" & Tab & "Corn", "2" & Tab & "Hay",
            "[Crop]", "Field" & Tab & "CropYrNum" & Tab & "CropDef" & Tab & "IsPrimary", "1" & Tab & "1" & Tab & "1" & Tab & "Yes", "1" & Tab & "2" & Tab & "2" & Tab & "Yes",
            "[ManureApp]", "Field" & Tab & "CropYrNum", "1" & Tab & "1", "1" & Tab & "1"}, vbLf))
        ' Erosion database beside the project: one climate factor R, K, T and slope per soil, and
        ' C per crop. The tests only bound the resulting losses, so the exact formula stays with
        ' the command.
        File.WriteAllText(Path.ChangeExtension(F.ProjFile, ".gdb"), Join({"[Climate]", "R", "150", "[Soils]", "AREASYMBOL" & Tab & "MUSYM" & Tab & "K" & Tab & "T" & Tab & "SLOPE",
            "IN041" & Tab & "AbC" & Tab & "0.37" & Tab & "5" & Tab & "8", "IN041" & Tab & "Wa" & Tab & "0.2" & Tab & "5" & Tab & "0.5",
            "[Crops]", "Crop" & Tab & "C", "Corn" & Tab & "0.3", "Hay" & Tab & "0.005"}, vbLf))
        Return F
    End Function

    <Fact>
    Public Sub SoilLossLayersShowSoilsAboveT()
        Using F As Farm = RiskFarm()
            Ui.Button("Yes")
            F.Click("Add MMP Annual Soil Loss Layers")
            ' One layer per plan year, named by calendar year: start year 2024 plus two plan years
            ' gives 2024 and 2025.
            Assert.True(F.Handle("MMP_2024_Soil_Loss") >= 0 And F.Handle("MMP_2025_Soil_Loss") >= 0, Seen())
            Dim Corn As Shapefile = F.Shapes("MMP_2024_Soil_Loss")
            ' Only AbC under corn is kept; Wa, with lower K and almost no slope, is expected to
            ' stay at or below its T.
            Assert.Equal(1, Corn.NumShapes)
            Assert.Equal("AbC", Cell(Corn, "MUSYM", 0))
            Assert.Equal("Corn", Cell(Corn, "CROP_NAME", 0))
            Assert.StartsWith("F1", CStr(Cell(Corn, "FIELD_LBL", 0)))
            ' AbC's T is 5, so a loss just above 5 is the least a kept soil can show.
            Assert.InRange(CDbl(Cell(Corn, "SOIL_LOSS", 0)), 5.01, 100)
            ' The shape is cut at the soil boundary, so its east edge is 500150.876, not the
            ' field's 500201.168.
            Assert.Equal(500150.876, Corn.Shape(0).Extents.xMax, 2)
            ' Nothing exceeds T under hay, yet the 2025 layer must still exist, with no shapes.
            Assert.Equal(0, F.Shapes("MMP_2025_Soil_Loss").NumShapes)
            ' The stop button must be gone once generation finishes normally.
            Assert.Null(F.Host.Toolbar.ButtonItem("Stop MMP Layers"))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub PRiskLayersRateFieldsByLossManureWaterAndPractices()
        Using F As Farm = RiskFarm()
            ' Water 50 m (164 ft) east of the field; a buffer practice along its east edge.
            F.AddShapefile("water", ShpfileType.SHP_POINT, "IS_WATER", "500251.168 4400100|Y")
            ' A 10 m strip that only shares the field's east edge, yet its code is expected in the
            ' field's PRAC_CODES.
            F.AddShapefile("buffer", ShpfileType.SHP_POLYGON, "PRAC_NAME,PRAC_CODE",
                           "500201.168 4400000, 500201.168 4400201.168, 500211.168 4400201.168, 500211.168 4400000|Filter Strip|393")
            Ui.Button("Yes")
            F.Click("Add MMP Annual P Risk Layers")
            Assert.True(F.Handle("MMP_2024_P_Risk") >= 0 And F.Handle("MMP_2025_P_Risk") >= 0, Seen())
            Dim Y1 As Shapefile = F.Shapes("MMP_2024_P_Risk"), Y2 As Shapefile = F.Shapes("MMP_2025_P_Risk")
            ' 2024: loss >= 5 (3) + two manure apps (2) + water within 300 ft (2) - buffer (1) = 6: High.
            Assert.Equal(164, CInt(Cell(Y1, "DIST_WATER", 0)))
            Assert.Equal("393", Cell(Y1, "PRAC_CODES", 0))
            Assert.Equal("High", Cell(Y1, "P_RISK", 0))
            Assert.Equal(3, CInt(Cell(Y1, "RISK_CODE", 0)))
            ' 2025: hay, loss < 1 (0) + water (2) - buffer (1) = 1: Low.
            Assert.Equal("Low", Cell(Y2, "P_RISK", 0))
            Assert.Equal("Hay", Cell(Y2, "CROP_NAME", 0))
        End Using
    End Sub

    <Fact>
    Public Sub RiskLayersNeedPlanSoilsAndFreeNames()
        ' Without a plan file, the first attempt must be refused with a message naming the missing
        ' plan.
        Using F As Farm = RiskFarm(False)
            Ui.Button("Yes")
            F.Click("Add MMP Annual Soil Loss Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Can't find MMP plan file"))
            ' With the plan file still missing and the soils layer removed, the soils message must
            ' also appear.
            F.Host.Layers.Remove(F.Handle("soils"))
            Ui.Button("Yes")
            F.Click("Add MMP Annual Soil Loss Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("does not have a soils layer"))
        End Using
        Using F As Farm = RiskFarm()
            ' An empty file carrying only the second year's name must block the whole run. Even
            ' the 2024 layer, whose name is free, must not be added.
            File.WriteAllText(Path.Combine(Path.GetDirectoryName(F.ProjFile), "MMP_2025_P_Risk.shp"), "")
            Ui.Button("Yes")
            F.Click("Add MMP Annual P Risk Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already exists"))
            Assert.True(F.Handle("MMP_2024_P_Risk") < 0)
        End Using
    End Sub

    <Fact>
    Public Sub StopButtonCancelsLayerGeneration()
        ' Poster's window gives BeginInvoke a message queue to post the stop click onto.
        Using F As Farm = RiskFarm(), Poster As New Control
            ' Once the stop button is up, a posted click waits for the loop's DoEvents; its box is answered Yes.
            Dim Posted As Boolean = False, H As IntPtr = Poster.Handle
            AddHandler F.Host.Changed, Sub(What)
                                           ' Posted keeps this to one click. The click is posted
                                           ' on the first Changed event after the stop button
                                           ' appears.
                                           If Posted OrElse F.Host.Toolbar.ButtonItem("Stop MMP Layers") Is Nothing Then Exit Sub
                                           Posted = True
                                           ' Calling ClickItem directly would run it inside the
                                           ' Changed event; posting defers it to the message
                                           ' queue.
                                           Poster.BeginInvoke(Sub() F.Host.ClickItem("Stop MMP Layers"))
                                       End Sub
            Ui.Button("Yes") : Ui.Button("Yes")
            F.Click("Add MMP Annual P Risk Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Are you sure you want to cancel"))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("cancelled"))
            ' Each loaded layer is checked, so no partly made year layer may remain after the
            ' cancel.
            For i As Integer = 0 To F.Host.Layers.NumLayers - 1
                Assert.DoesNotContain("MMP_", F.Host.Layers(F.Host.Layers.GetHandle(i)).Name)
            Next
            ' No file starting with MMP_ may remain in the project folder either.
            Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(F.ProjFile), "MMP_*"))
            ' The stop button must be taken down after a cancel as well as after a normal finish.
            Assert.Null(F.Host.Toolbar.ButtonItem("Stop MMP Layers"))
        End Using
    End Sub
End Class
