' Tests of the import and export jobs (fields, features, practices; toolkit XML, GIS XML, iGIS, GISRoam, Irris).
Imports System.Xml
Imports MapWinGIS

Public Class ExchangeTests
    ''' <summary>
    ''' Proj4 strings for test data: LL puts source shapefiles in degrees, and Utm16 is UTM zone 16
    ''' in metres, whose central meridian is 87 W. Utm16 is the projection Farmstead sets and the
    ''' one an imported project is expected to end up with.
    ''' </summary>
    Const LL As String = "+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs"
    Const Utm16 As String = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

    ''' <summary>
    ''' Finds the fields layer by the base name of its file, case-insensitively, not by layer name
    ''' as Farm.Handle does. Returns Nothing when no loaded layer has a file named fields.
    ''' </summary>
    Private Shared Function FieldsOf(ByVal F As Farm) As Shapefile
        For i As Integer = 0 To F.Host.Layers.NumLayers - 1
            Dim L = F.Host.Layers(F.Host.Layers.GetHandle(i))
            If Path.GetFileNameWithoutExtension(L.FileName).ToLower = "fields" Then Return CType(L.GetObject(), Shapefile)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub FieldsAreImportedFromShapefile()
        Using F As New Farm
            F.NewProject()
            ' Two long/lat boxes, each 0.003° by 0.002°. The second has empty FIELD_NAME and
            ' SUBFLD_NAM and is expected back as Import 2.
            Dim Src As String = MakeShp(Path.Combine(F.Dir, "imp.shp"), ShpfileType.SHP_POLYGON, LL, "FIELD_NAME,SUBFLD_NAM",
                Box(-84.4, 39.75, -84.397, 39.752) & "|North|A", Box(-84.396, 39.75, -84.393, 39.752) & "||")
            Ui.File(Src)
            F.Click("Fields from Shapefile")
            Dim Sf As Shapefile = FieldsOf(F)
            Assert.Equal({"North", "Import 2"}, Cells(Sf, "FIELD_NAME"))
            Assert.Equal("A", CStr(Cell(Sf, "SUBFLD_NAM", 0)))
            ' At 39.75° N, 0.003° of longitude is about 257 m and 0.002° of latitude about 222 m.
            ' That gives roughly 57,000 m², or about 14.1 acres, hence the range 13.8 to 14.4.
            Assert.InRange(CDbl(Cell(Sf, "ACRES", 0)), 13.8, 14.4)
            ' A coordinate in degrees would be near -84.4; an easting above 400000 shows that the
            ' geometry was stored in metres.
            Assert.True(Sf.Shape(0).Extents.xMin > 400000, "reprojected to UTM")
            ' The blank project had no projection of its own and has taken zone 16, the zone of
            ' the imported data.
            Assert.Equal(Utm16, F.Host.Project.ProjectProjection)
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    ''' <summary>A farm project in UTM 16 with field F1, a line practice layer Waterways (412) and a point feature layer Wells.</summary>
    Private Shared Sub Farmstead(ByVal F As Farm, Optional ByVal Name As String = "North")
        ' Uses the default state IN, which the exports below write out as StateAbbr IN, StateCode
        ' 18 and Location=Indiana.
        F.NewProject(Name)
        ' Set before anything is drawn, so the coordinates below are read as UTM metres.
        F.Host.Project.ProjectProjection = Utm16
        ' A 300 m by 200 m field is 60,000 m², which is about 14.83 acres. The later acreage
        ' checks use the range 14.7 to 14.9 for this reason.
        F.DrawField("F1", Box(500000, 4400000, 500300, 4400200))
        Ui.Input("Waterways")
        F.Click("Practice Layer - Line")
        Ui.Fill(Of NewPracticeForm)(Sub(x)
                                        x.PracNameEdit.Text = "Waterway"
                                        x.PracCodeEdit.Text = "412"
                                    End Sub)
        ' The waterway runs diagonally inside F1, so F1 is expected to list practice 412 in the
        ' exports.
        F.Draw("Waterways", "500100 4400050, 500200 4400150")
        Ui.Input("Wells")
        F.Click("Feature Layer - Point")
        Ui.Fill(Of NewFeatureForm)(Sub(x)
                                       x.FeatNameEdit.Text = "Well 1"
                                       x.SetbackEdit.Text = "150"
                                   End Sub)
        ' The well at x 500400 lies 100 m east of the field's east edge (500300), outside F1.
        F.Draw("Wells", "500400 4400100")
    End Sub

    <Fact>
    Public Sub ConservationPlanIsExportedAndImportedAsFields()
        Using F As New Farm
            Farmstead(F)
            Dim Xml As String = Path.Combine(F.Dir, "North", "North.consplan.xml")
            Ui.File(Xml)
            Ui.Button("OK")
            F.Click("Conservation Plan to XML File")
            ' The failure message joins every message seen, to show what the command reported
            ' instead.
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("1 fields exported")), String.Join(" | ", Ui.Seen))
            Dim Doc As New XmlDocument
            Doc.Load(Xml)
            Assert.Equal("18", Doc.SelectSingleNode("//StateCode").InnerText)
            Dim Lus As XmlNodeList = Doc.SelectNodes("//ConservationPlanningLandUnit")
            Assert.Equal(2, Lus.Count)
            Assert.Equal("CR", Lus(0).SelectSingleNode("LandUseCode").InnerText)
            Assert.Equal("F1", Lus(0).SelectSingleNode("LandUnitNumber").InnerText)
            ' Sorted because the order in which practice codes are written is not checked. 412
            ' comes from the drawn waterway; 590 appears without anything being drawn for it.
            Assert.Equal({"412", "590"}, Lus(0).SelectNodes(".//PracticeCode").Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(s) s).ToArray())
            Assert.Equal("HQ", Lus(1).SelectSingleNode("LandUseCode").InnerText)
            ' Tract and county are filled in and saved so that the Toolkit import below has FSA
            ' values to build names from.
            Lus(0).SelectSingleNode("TractNumber").InnerText = "1234"
            Lus(0).SelectSingleNode("CountyCode").InnerText = "153"
            Doc.Save(Xml)
            F.NewProject("South")
            Ui.File(Xml)
            F.Click("Fields from Toolkit XML File")
            Dim Sf As Shapefile = FieldsOf(F)
            ' The imported field is named tract-field, here 1234 and F1.
            Assert.Equal({"1234-F1"}, Cells(Sf, "FIELD_NAME"))
            ' COUNTY joins the document's StateCode 18 with CountyCode 153, giving 18153.
            Assert.Equal({"1234", "F1", "18153"}, {Cells(Sf, "FSA_TRACT")(0), Cells(Sf, "FSA_FIELD")(0), Cells(Sf, "COUNTY")(0)})
            Assert.InRange(CDbl(Cell(Sf, "ACRES", 0)), 14.7, 14.9)
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub ConservationPlanTakesStartDateAndManureFromPlan()
        Using F As New Farm
            Farmstead(F)
            ' Kept as strings so that they can be compared with PlannedAmount, which the export
            ' writes as text.
            Dim Ac As String = CStr(Cell(FieldsOf(F), "ACRES", 0)), Sp As String = CStr(Cell(FieldsOf(F), "SPRD_ACRE", 0))
            Dim Doc As New XmlDocument
            ' A plan without a start date gives no planned dates; one with a start date gives its first day.
            For Each Start As String In {"", "2025-03-01"}
                ' Writes the .mmp file beside the project, with "|" turned into newlines.
                ' StartPlnYr/StartPlnMo is a header row over either an empty tab-separated pair or
                ' 2025 and 3. The Field table maps ID 4 to F1, and the ManureApp rows for field 4
                ' go with the 633 Waste Utilization instance expected below.
                File.WriteAllText(Path.ChangeExtension(F.ProjFile, ".mmp"), String.Format("MMP plan|[InitInfo]|StateAbbr|IN|[Operation]|StartPlnYr{0}StartPlnMo|{1}|" &
                    "[Field]|Field{0}ID|4{0}F1|[ManureApp]|Field{0}CropYrNum|3{0}1|4{0}2|4{0}3", vbTab, If(Start = "", vbTab, "2025" & vbTab & "3")).Replace("|", vbLf))
                ' Each pass writes its own file, so the second load cannot read the first pass's
                ' output.
                Dim Xml As String = Path.Combine(F.Dir, "North", "North" & Start & ".consplan.xml")
                Ui.File(Xml)
                Ui.Button("OK")
                F.Click("Conservation Plan to XML File")
                Doc.Load(Xml)
                ' Each instance becomes "code date amount display". A missing date or amount
                ' leaves two adjacent spaces, as in "412   Waterway".
                Dim Pracs = Doc.SelectNodes("//ConservationPlanningLandUnit[LandUnitNumber='F1']//PracticeInstance").Cast(Of XmlNode) _
                    .Select(Function(n) n("PracticeCode").InnerText & " " & n("PlannedDate").InnerText & " " & n("PlannedAmount").InnerText & " " & n("PracticeDisplay").InnerText)
                ' The waterway gets no date or amount. With StartPlnYr 2025 and StartPlnMo 3, 590
                ' and 633 get 2025-03-01, and their amounts are the field's ACRES and SPRD_ACRE.
                Assert.Equal({"412   Waterway", "590 " & Start & " " & Ac & " Nutrient Management", "633 " & Start & " " & Sp & " Waste Utilization"}, Pracs.OrderBy(Function(s) s).ToArray())
            Next
            ' Checked against the second pass's document, the one left loaded.
            Assert.Empty(Doc.SelectNodes("//ConservationPlanningLandUnit[LandUseCode='HQ']//PracticeInstance"))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    ''' <summary>The first point (long, lat) of a base64 WKB polygon, line or point.</summary>
    Private Shared Function WkbStart(ByVal B64 As String) As Double()
        ' Reads standard WKB: byte 0 is the byte order and bytes 1 to 4 the geometry type.
        ' BitConverter reads in machine order.
        Dim B() As Byte = Convert.FromBase64String(B64)
        ' For type 1 (point), x starts at byte 5. For type 2 (line), a point count comes first, so
        ' x starts at 9. For type 3 (polygon), a ring count and the first ring's point count come
        ' first, so x starts at 13.
        Dim At As Integer = Choose(BitConverter.ToInt32(B, 1), 5, 9, 13)
        Return {BitConverter.ToDouble(B, At), BitConverter.ToDouble(B, At + 8)}
    End Function

    <Fact>
    Public Sub GisDataIsExportedToXml()
        Using F As New Farm
            Farmstead(F)
            Dim Xml As String = Path.Combine(F.Dir, "North", "North.gis.xml")
            Ui.File(Xml)
            Ui.Button("OK")
            F.Click("GIS Data to XML File")
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("1 fields exported") And s.Contains("1 features exported") And s.Contains("1 practices exported")), String.Join(" | ", Ui.Seen))
            Dim Doc As New XmlDocument
            Doc.Load(Xml)
            ' The state given when the project was made, IN by default.
            Assert.Equal("IN", Doc.SelectSingleNode("//Farm/StateAbbr").InnerText)
            Dim Fld As XmlNode = Doc.SelectSingleNode("//CropField")
            Assert.Equal("F1", Fld.SelectSingleNode("FieldName").InnerText)
            Assert.InRange(CDbl(Fld.SelectSingleNode("FieldArea").InnerText), 14.7, 14.9)
            ' The field's first vertex is (500000, 4400000). Easting 500000 lies on zone 16's
            ' central meridian, so the longitude is close to -87.000.
            Dim Ll() As Double = WkbStart(Fld.SelectSingleNode("WKBBase64Shape").InnerText)
            Assert.InRange(Ll(0), -87.001, -86.999)
            Assert.InRange(Ll(1), 39.7, 39.8)
            Dim Feat As XmlNode = Doc.SelectSingleNode("//GeographicFeature")
            Assert.Equal({"Well 1", "150"}, {Feat.SelectSingleNode("Name").InnerText, Feat.SelectSingleNode("SetbackDistance").InnerText})
            ' 400 m east of the central meridian at about 39.75° N is roughly 0.0047°, giving a
            ' longitude of about -86.9953.
            Assert.InRange(WkbStart(Feat.SelectSingleNode("WKBBase64Shape").InnerText)(0), -86.999, -86.99)
            Dim Prac As XmlNode = Doc.SelectSingleNode("//ConservationPractice")
            Assert.Equal({"Waterway", "412"}, {Prac.SelectSingleNode("Name").InnerText, Prac.SelectSingleNode("Code").InnerText})
            Assert.NotEqual("", Prac.SelectSingleNode("WKBBase64Shape").InnerText)
        End Using
    End Sub

    <Fact>
    Public Sub FeaturesAreImportedFromShapefile()
        Using F As New Farm
            Farmstead(F)
            Dim Src As String = MakeShp(Path.Combine(F.Dir, "wells.shp"), ShpfileType.SHP_POINT, LL, "NAME,SB_DIST,IS_WATER",
                "-86.996 39.7505|Spring|100|y", "-86.995 39.7505|Old well|-5|", "-86.994 39.7505|Pond|50|Y")
            F.Host.ChooseLayer(F.Handle("Wells"))
            Ui.File(Src)
            Ui.Fill(Of ImportPracticesForm)(Sub(x)
                                                x.PracListBox.SetSelected(0, True)
                                                x.PracListBox.SetSelected(1, True)
                                            End Sub)
            F.Click("Features from Shapefile")
            Dim Sf As Shapefile = F.Shapes("Wells")
            Assert.Equal({"Well 1", "Spring", "Old well"}, Cells(Sf, "FEAT_NAME"))
            ' The negative setback -5 comes back as 0.
            Assert.Equal({"150", "100", "0"}, Cells(Sf, "SB_DIST"))
            ' IS_WATER "y" becomes Y, and empty becomes N.
            Assert.Equal({"N", "Y", "N"}, Cells(Sf, "IS_WATER"))
            ' -86.996 is 0.004° east of 87 W, about 342 m, so the easting is near 500342.
            Assert.InRange(Sf.Shape(1).Point(0).x, 500300, 500400)
            Assert.Equal(2, F.Shapes("setbacks").NumShapes)
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub PracticesAreImportedFromShapefile()
        Using F As New Farm
            Farmstead(F)
            ' Already in zone 16, so the points are copied without reprojection. The PRACTICE_7
            ' and PRACTICE_C columns come back as PRAC_NAME and PRAC_CODE.
            Dim Src As String = MakeShp(Path.Combine(F.Dir, "ways.shp"), ShpfileType.SHP_POLYLINE, Utm16, "PRACTICE_7,PRACTICE_C,APPLIED_DA",
                "500010 4400010, 500090 4400090|Terrace|600|20200115", "500020 4400010, 500020 4400190|Diversion|362|")
            F.Host.ChooseLayer(F.Handle("Waterways"))
            Ui.File(Src)
            ' Only item 1, Diversion, is chosen, so Terrace is not added.
            Ui.Fill(Of ImportPracticesForm)(Sub(x) x.PracListBox.SetSelected(1, True))
            F.Click("Practices from Shapefile")
            Dim Sf As Shapefile = F.Shapes("Waterways")
            Assert.Equal({"Waterway", "Diversion"}, Cells(Sf, "PRAC_NAME"))
            Assert.Equal({"412", "362"}, Cells(Sf, "PRAC_CODE"))
            ' Same projection as the layer, so the first x of 500020 is kept to three decimals.
            Assert.Equal(500020.0, Sf.Shape(1).Point(0).x, 3)
            ' With no project projection, long/lat practices go to the UTM zone of their first point (16, near 84 W).
            F.Host.Project.ProjectProjection = ""
            Ui.File(MakeShp(Path.Combine(F.Dir, "ll.shp"), ShpfileType.SHP_POLYLINE, LL, "PRAC_NAME,PRAC_CODE", "-84.4 39.75, -84.398 39.751|Terrace|600"))
            Ui.Fill(Of ImportPracticesForm)(Sub(x) x.PracListBox.SetSelected(0, True))
            F.Click("Practices from Shapefile")
            ' -84.4 is 2.6° east of 87 W. At 39.75° N that is about 222.5 km, so the easting is
            ' near 722500.
            Assert.InRange(F.Shapes("Waterways").Shape(2).Point(0).x, 700000, 750000)
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    ''' <summary>Colours the fields layer by ACRES (one red break, caption Crop) and the Waterways layer orange.</summary>
    Private Shared Sub Colour(ByVal F As Farm)
        ' One break from 0 to 100 covers F1's roughly 14.8 acres, so the whole layer gets the
        ' break's colour 255. The exports write that colour as ff0000 and 255,0,0,…
        Dim Scheme As New ShapefileColorScheme With {.FieldIndex = Col(FieldsOf(F), "ACRES")}
        Scheme.Add(New ShapefileColorBreak With {.Caption = "Crop", .StartValue = 0, .EndValue = 100, .StartColor = 255, .EndColor = 255})
        F.Host.Layers(F.Handle("fields")).ColoringScheme = Scheme
        ' Orange (255, 128, 0), which the iGIS export writes as ff8000.
        F.Host.Layers(F.Handle("Waterways")).Color = Drawing.Color.FromArgb(255, 128, 0)
    End Sub

    Private Shared Sub Check(ByVal ParamArray Names() As String)
        Ui.Fill(Of ExportiGISForm)(Sub(x)
                                       For i As Integer = 0 To x.LayerListBox.Items.Count - 1
                                           ' Checks exactly the layers named and unchecks every
                                           ' other item, so nothing left checked earlier leaks
                                           ' into an export.
                                           x.LayerListBox.SetItemChecked(i, Names.Contains(CStr(x.LayerListBox.Items(i))))
                                       Next
                                   End Sub)
    End Sub

    Private Shared Function Unzip(ByVal Zip As String) As String
        ' Extracts beside the archive. This is also used for the GISRoam .poly and .point files,
        ' which these tests open as zip archives.
        Dim Dir As String = Zip & ".d"
        Dim Z As New ICSharpCode.SharpZipLib.Zip.FastZip
        Z.ExtractZip(Zip, Dir, "")
        Return Dir
    End Function

    Private Shared Sub HasShapefile(ByVal Dir As String, ByVal Name As String)
        ' The assertion message names the missing file.
        For Each Ext As String In {".shp", ".shx", ".dbf", ".prj"}
            Assert.True(File.Exists(Path.Combine(Dir, Name & Ext)), Name & Ext)
        Next
    End Sub

    <Fact>
    Public Sub LayersAreExportedToIgisZip()
        Using F As New Farm
            ' The hyphen in Big-Farm becomes an underscore in the exported file names.
            Farmstead(F, "Big-Farm")
            Colour(F)
            Dim Zip As String = Path.Combine(F.Dir, "Big-Farm", "Big-Farm.igis.zip")
            Check("fields", "Waterways")
            Ui.File(Zip)
            Ui.Button("OK")
            F.Click("Layers to iGIS Zip File")
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("File successfully created.")), String.Join(" | ", Ui.Seen))
            Dim Dir As String = Unzip(Zip)
            ' The fields layer has no .prj and goes in without one.
            Assert.True(File.Exists(Path.Combine(Dir, "Big_Farm_fields.shp")) And Not File.Exists(Path.Combine(Dir, "Big_Farm_fields.prj")))
            HasShapefile(Dir, "Big_Farm_Waterways")
            Dim Sf As New Shapefile
            Sf.Open(Path.Combine(Dir, "Big_Farm_fields.shp"))
            ' The colour comes from the single break in the colour scheme.
            Assert.Equal({"ff0000"}, Cells(Sf, "COLOR"))
            Sf.Open(Path.Combine(Dir, "Big_Farm_Waterways.shp"))
            ' No scheme is set on this layer, so the colour comes from the layer colour.
            Assert.Equal({"ff8000"}, Cells(Sf, "COLOR"))
        End Using
    End Sub

    <Fact>
    Public Sub LayersAreExportedToGisRoamFiles()
        Using F As New Farm
            Farmstead(F)
            Colour(F)
            ' A pond inside the field cuts a hole in it, which the long/lat copy keeps.
            Ui.Input("Ponds")
            F.Click("Feature Layer - Polygon")
            Ui.Fill(Of NewFeatureForm)(Sub(x) x.FeatNameEdit.Text = "Pond")
            ' The pond box lies wholly inside F1.
            F.Draw("Ponds", Box(500100, 4400050, 500200, 4400150))
            ' Ponds is left unchecked; its hole shows only in the fields copy.
            Check("fields", "Wells")
            Ui.Button("Yes")
            Ui.Button("OK")
            F.Click("Layers to GISRoam Files")
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("2 GISRoam file(s)")) And Ui.Seen.Any(Function(s) s.Contains("successfully created")), String.Join(" | ", Ui.Seen))
            ' GISRoam files are named farm_layer with the geometry kind as the extension.
            Dim Dir As String = Unzip(Path.Combine(F.Dir, "North", "North_fields.poly"))
            Dim Sf As New Shapefile
            Assert.True(Sf.Open(Path.Combine(Dir, "North_fields.shp")))
            ' F1's west edge is on easting 500000, the central meridian, so in long/lat its xMin
            ' is about -87.000.
            Assert.InRange(Sf.Shape(0).Extents.xMin, -87.001, -86.999)
            ' The outer ring plus the ring cut out by the pond.
            Assert.Equal(2, Sf.Shape(0).NumParts)
            Dim Legend As New XmlDocument
            Legend.Load(Path.Combine(Dir, "North_fields.legend"))
            ' The legend keys on the scheme's field, and its entry carries the break caption Crop.
            Assert.Equal("ACRES", Legend.DocumentElement.GetAttribute("Attribute"))
            Dim Entry As XmlElement = CType(Legend.SelectSingleNode("//LegendEntry"), XmlElement)
            Assert.Equal({"Crop", "255,0,0,180"}, {Entry.GetAttribute("Title"), Entry.GetAttribute("Color")})
            Dir = Unzip(Path.Combine(F.Dir, "North", "North_Wells.point"))
            HasShapefile(Dir, "North_Wells")
        End Using
    End Sub

    <Fact>
    Public Sub IrrisFileIsExportedForSelectedField()
        Using F As New Farm
            Farmstead(F)
            ' A 3 by 3 grid of 100 m cells whose lower-left corner is F1's corner. ASCII grids
            ' list rows from north to south, so the 300 cell covers x 500100 to 500200 and y
            ' 4400000 to 4400100.
            File.WriteAllText(Path.Combine(F.Dir, "North", "dem.asc"), "ncols 3" & vbLf & "nrows 3" & vbLf & "xllcorner 500000" & vbLf & "yllcorner 4400000" & vbLf &
                              "cellsize 100" & vbLf & "NODATA_value -9999" & vbLf & "100 100 100" & vbLf & "100 100 100" & vbLf & "100 300 100" & vbLf)
            F.Host.ChooseLayer(F.Handle("fields"))
            F.Host.ChooseShapes(0)
            Dim Irr As String = Path.Combine(F.Dir, "North", "F1.irr")
            Ui.Button("Yes")
            Ui.File(Irr)
            F.Click("Irris Scheduler File for Field")
            ' The first message says Irris is not installed, and the file is still written.
            Assert.True(Ui.Seen(0).Contains("does not appear to be installed"), String.Join(" | ", Ui.Seen))
            Dim Lines() As String = File.ReadAllLines(Irr)
            Assert.Equal({"[IrrInfo]", "FileVersion=2", "", "[Field]", "FarmName=North", "FieldName=F1", "Location=Indiana"}, Lines.Take(7).ToArray())
            ' Latitude.
            Assert.InRange(CDbl(Lines(7).Split("="c)(1)), 39.7, 39.8)
            ' Longitude, just east of 87 W.
            Assert.InRange(CDbl(Lines(8).Split("="c)(1)), -87.0, -86.99)
            ' 300 m × 3.2808 ≈ 984 ft, so the sample came from the 300 cell, not from a 100 one.
            Assert.Equal("Elevation=984", Lines(9))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub FieldImportNamesFsaFieldsAndReportsCoveredOnes()
        Using F As New Farm
            F.NewProject()
            ' The second box lies wholly inside the first. The third overlaps the first by a 50 m
            ' strip (x 500250 to 500300) and has no CLUNBR.
            Dim Src As String = MakeShp(Path.Combine(F.Dir, "clu.shp"), ShpfileType.SHP_POLYGON, Utm16, "TRACTNBR,CLUNBR,COMMENTS",
                Box(500000, 4400000, 500300, 4400200) & "|1234|5|wet", Box(500100, 4400050, 500200, 4400150) & "|1234|6|", Box(500250, 4400000, 500400, 4400200) & "|77||")
            Ui.File(Src)
            Ui.Button("OK")
            F.Click("Fields from Shapefile")
            ' The covered second polygon is the one left out.
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("2 of 3 fields imported")), String.Join(" | ", Ui.Seen))
            Dim Sf As Shapefile = FieldsOf(F)
            ' With TRACTNBR and CLUNBR the field is named 1234-5; without CLUNBR it becomes Import
            ' 3.
            Assert.Equal({"1234-5", "Import 3"}, Cells(Sf, "FIELD_NAME"))
            Assert.Equal({"wet", ""}, Cells(Sf, "NOTES"))
            ' The third box is 150 m by 200 m, which would be about 7.4 acres. Without the 50 m
            ' overlap it is 100 m by 200 m, 20,000 m², about 4.94 acres.
            Assert.InRange(CDbl(Cell(Sf, "ACRES", 1)), 4.8, 5.0)
        End Using
    End Sub

    <Fact>
    Public Sub ImportsAndExportsRefuseWhatTheyCannotUse()
        Using F As New Farm
            F.NewProject()
            Ui.Button("OK")
            F.Click("Layers to GISRoam Files")
            ' The blank project has no projection yet, so GISRoam export stops with only this
            ' message.
            Assert.Equal({"MMP Tools: Project does not have a projection."}, Ui.Seen)
            F.Host.Project.ProjectProjection = Utm16
            Ui.Button("OK")
            F.Click("Irris Scheduler File for Field")
            ' A projection alone is not enough; nothing is selected on the fields layer.
            Assert.Equal({"MMP Tools: Select a field on the fields layer."}, Ui.Seen)
            Ui.Button("OK")
            F.Click("Features from Shapefile")
            Assert.True(Ui.Seen(0).Contains("First add or select a feature layer"), String.Join(" | ", Ui.Seen))
            Ui.Input("Wells")
            F.Click("Feature Layer - Point")
            F.Host.ChooseLayer(F.Handle("Wells"))
            ' A polygon shapefile offered to a point layer.
            Ui.File(MakeShp(Path.Combine(F.Dir, "poly.shp"), ShpfileType.SHP_POLYGON, Utm16, "FEAT_NAME", Box(0, 0, 1, 1) & "|A"))
            Ui.Button("OK")
            F.Click("Features from Shapefile")
            Assert.True(Ui.Seen(1).Contains("type does not match"), String.Join(" | ", Ui.Seen))
            Dim Xml As String = Path.Combine(F.Dir, "empty.xml")
            ' The state code is present, but there are no ConservationPlanningLandUnit nodes.
            File.WriteAllText(Xml, "<CustomerFolder><StateCode>18</StateCode></CustomerFolder>")
            Ui.File(Xml)
            Ui.Button("OK")
            F.Click("Fields from Toolkit XML File")
            Assert.True(Ui.Seen(1).Contains("does not contain any land units"), String.Join(" | ", Ui.Seen))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub IrrisExportStopsWhenDeclinedAndSkipsNodataElevation()
        Using F As New Farm
            Farmstead(F)
            ' A single 300 m NODATA cell covers the whole field, so no elevation can be read.
            File.WriteAllText(Path.Combine(F.Dir, "North", "dem.asc"), "ncols 1" & vbLf & "nrows 1" & vbLf & "xllcorner 500000" & vbLf & "yllcorner 4400000" & vbLf &
                              "cellsize 300" & vbLf & "NODATA_value -9999" & vbLf & "-9999" & vbLf)
            F.Host.ChooseLayer(F.Handle("fields"))
            F.Host.ChooseShapes(0)
            Dim Irr As String = Path.Combine(F.Dir, "North", "F1.irr")
            ' Declining the first prompt ends the command after that one message, and no file is
            ' written.
            Ui.Button("No")
            F.Click("Irris Scheduler File for Field")
            Assert.Equal(1, Ui.Seen.Count)
            Assert.False(File.Exists(Irr))
            Ui.Button("Yes")
            Ui.File(Irr)
            F.Click("Irris Scheduler File for Field")
            Dim Lines() As String = File.ReadAllLines(Irr)
            ' The location lines are still written; only Elevation is dropped.
            Assert.True(Lines.Any(Function(l) l.StartsWith("Longitude=")) And Not Lines.Any(Function(l) l.StartsWith("Elevation")), String.Join(" ", Lines))
        End Using
    End Sub
End Class
