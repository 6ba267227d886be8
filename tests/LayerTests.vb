' Tests of the Add Layer jobs: aerial photo, soils (clipped or not), flooding features, feature, practice and distance layers.
Imports System.Drawing
Imports ICSharpCode.SharpZipLib.Zip
Imports MapWinGIS

Public Class LayerTests
    ''' <summary>A farm project with one 200 m square field F1.</summary>
    Private Shared Function FarmWithField(ByVal F As Farm) As String
        F.NewProject()
        F.DrawField("F1", 500000)
        Return Path.GetDirectoryName(F.ProjFile)
    End Function

    ''' <summary>A soils shapefile: AbC west of x=500050, BdB east of it, CeA far away; flooding (dominant/maximum)
    ''' AbC frequent/occasional, BdB occasional/none, CeA frequent/very frequent.</summary>
    Private Shared Function MakeSoils(ByVal FileName As String, Optional ByVal AreaCol As String = "AREASYMBOL") As String
        ' Each soil is a 2 km tall box from x0 to x1, with values separated by "|". With MUID, the
        ' area value is "IN0" plus the symbol; otherwise it is IN001.
        Dim Soil = Function(x0 As Double, x1 As Double, Sym As String) Box(x0, 4399000, x1, 4401000) & "|" & If(AreaCol = "MUID", "IN0" & Sym, "IN001") & "|" & Sym
        ' The field spans 500000 to 500200, so AbC covers 50 m of it (25%) and BdB 150 m (75%).
        ' CeA lies 20 km east, outside the field.
        Return MakeShp(FileName, ShpfileType.SHP_POLYGON, "", AreaCol & ",MUSYM,FLODFREQDC,FLODFREQMA", Soil(499000, 500050, "AbC") & "|Frequent|Occasional",
                       Soil(500050, 501000, "BdB") & "|Occasional|None", Soil(520000, 521000, "CeA") & "|Frequent|Very frequent")
    End Function

    Private Shared Function Cols(ByVal ShpFile As String) As String
        Dim Sf As New Shapefile, Names As New List(Of String)
        ' Names are read in column order and joined with commas, and the file is closed before
        ' returning.
        Sf.Open(ShpFile)
        For c = 0 To Sf.NumFields - 1
            Names.Add(Sf.Field(c).Name)
        Next
        Sf.Close()
        Return String.Join(",", Names)
    End Function

    Private Shared Sub MakeJpg(ByVal FileName As String)
        Using B As New Bitmap(50, 40)
            ' .tif is saved as TIFF with a .tfw world file; anything else as JPEG with a .jgw.
            B.Save(FileName, If(FileName.EndsWith(".tif"), Imaging.ImageFormat.Tiff, Imaging.ImageFormat.Jpeg))
        End Using
        ' 2 m pixels with the upper-left centre at 499901 4400279, so 50 by 40 pixels cover 499900
        ' to 500000 and 4400200 to 4400280.
        File.WriteAllText(Path.ChangeExtension(FileName, If(FileName.EndsWith(".tif"), ".tfw", ".jgw")), "2" & vbLf & "0" & vbLf & "0" & vbLf & "-2" & vbLf & "499901" & vbLf & "4400279" & vbLf)
    End Sub

    <Fact>
    Public Sub PhotoIsCopiedAddedAtBottomAndZoomed()
        Using F As New Farm
            F.NewProject()
            Dim Jpg As String = Path.Combine(F.Dir, "farm.jpg")
            MakeJpg(Jpg)
            ' Three answers queued in the order the command asks: the photo file, then Yes, then
            ' OK.
            Ui.File(Jpg) : Ui.Button("Yes") : Ui.Button("OK")
            F.Click("Aerial Photo")
            Dim Copy As String = Path.Combine(Path.GetDirectoryName(F.ProjFile), "farm.jpg")
            Assert.True(File.Exists(Copy) AndAlso File.Exists(Path.ChangeExtension(Copy, ".jgw")), String.Join(" | ", Ui.Seen))
            ' The handle at position 0 is the bottom layer, where the photo must go, below the
            ' fields.
            Dim Lyr = F.Host.Layers(F.Host.Layers.GetHandle(0))
            Assert.Equal(MapWindow.Interfaces.eLayerType.Image, Lyr.LayerType)
            ' The layer must point at the copy in the project folder, not at the source file.
            Assert.Equal(Path.GetFullPath(Copy), Lyr.FileName)
            ' The view is zoomed so its west edge is the photo's 499900.
            Assert.Equal(499900, F.Host.ViewXMin, 3)
            Assert.Contains(Ui.Seen, Function(s) s.Contains("draw the first field"))
            Assert.Contains("farm.jpg", File.ReadAllText(F.ProjFile))
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    <Fact>
    Public Sub UsgsZipPhotoIsTakenFromItsFolderAndBadZipRefused()
        Using F As New Farm
            F.NewProject()
            ' The picture sits in a subfolder; zipping from usgs recursively keeps that folder in
            ' the entry paths.
            Dim Src As String = Path.Combine(F.Dir, "usgs", "m_4008_se")
            Directory.CreateDirectory(Src)
            MakeJpg(Path.Combine(Src, "ortho.tif"))
            Dim Zip As String = Path.Combine(F.Dir, "usgs.zip")
            Call New FastZip().CreateZip(Zip, Path.Combine(F.Dir, "usgs"), True, "")
            Ui.File(Zip) : Ui.Button("OK")
            F.Click("Aerial Photo")
            Dim ProjDir As String = Path.GetDirectoryName(F.ProjFile)
            ' The photo is renamed photo_usgs and keeps its world file beside it.
            Assert.True(File.Exists(Path.Combine(ProjDir, "photo_usgs.tif")), String.Join(" | ", Ui.Seen))
            Assert.True(File.Exists(Path.Combine(ProjDir, "photo_usgs.tfw")))
            Assert.Equal(Path.Combine(ProjDir, "photo_usgs.tif"), F.Host.Layers(F.Host.Layers.GetHandle(0)).FileName)
            ' a second photo is saved under the next free name; a zip with files at its top is refused
            Ui.File(Zip)
            F.Click("Aerial Photo")
            ' A second import takes the _2 suffix instead of replacing the first copy.
            Assert.True(File.Exists(Path.Combine(ProjDir, "photo_usgs_2.tif")))
            Dim Bad As String = Path.Combine(F.Dir, "bad.zip")
            ' Zipping Src itself puts the picture files at the top of the zip, with no folder.
            Call New FastZip().CreateZip(Bad, Src, False, "")
            Ui.File(Bad)
            F.Click("Aerial Photo")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Does not appear to be a USGS zip file"))
            ' The project's two layers plus two photos; the refused zip adds none.
            Assert.Equal(4, F.Host.Layers.NumLayers)
        End Using
    End Sub

    <Fact>
    Public Sub SoilsAreClippedAroundFieldsAddedAndFieldSoilsComputed()
        Using F As New Farm
            Dim ProjDir As String = FarmWithField(F)
            Dim Src As String = MakeSoils(Path.Combine(F.Dir, "soilmu_a_in001.shp"))
            Dim Out As String = Path.Combine(ProjDir, "soils.shp")
            ' Five answers queued in the order the command asks, ending with No.
            Ui.File(Src) : Ui.Button("Yes") : Ui.File(Out) : Ui.Input("2500") : Ui.Button("No")
            F.Click("Soils Layer - Clip Before Adding")
            Assert.True(File.Exists(Out), String.Join(" | ", Ui.Seen))
            Assert.Empty(Ui.Unanswered)
            Dim Soils = F.Shapes("soils")
            ' Clipping keeps AbC and BdB, which overlap the field, and drops CeA 20 km away.
            Assert.Equal(2, Soils.NumShapes)
            Dim Fields = F.Shapes("fields")
            ' The dominant soil is BdB at 75%, 150 of 200 m. Its code is the area symbol without
            ' IN, followed by the symbol.
            Assert.Equal("001BdB", Cell(Fields, "SOIL1", 0))
            Assert.Equal(75.0, CDbl(Cell(Fields, "SOIL1_PCT", 0)), 1)
            Assert.Equal("001AbC", Cell(Fields, "SOIL2", 0))
            ' COUNTY is expected as 18001 for area symbol IN001.
            Assert.Equal("18001", Cell(Fields, "COUNTY", 0))
            Assert.True(File.Exists(Path.ChangeExtension(Out, ".lbl")))
        End Using
    End Sub

    <Fact>
    Public Sub ClippedSoilsAreAddedAndLabelledWhenAsked()
        Using F As New Farm
            FarmWithField(F)
            Dim Src As String = MakeSoils(Path.Combine(F.Dir, "mysoils.shp"), "MUID")
            Ui.File(Src) : Ui.Button("Yes") : Ui.Button("Yes")
            F.Click("Soils Layer - Already Clipped")
            Assert.Empty(Ui.Unanswered)
            Dim H As Integer = F.Handle("mysoils")
            Assert.True(H >= 0, String.Join(" | ", Ui.Seen))
            ' The already-clipped command keeps all three soils, including CeA.
            Assert.Equal(3, F.Shapes("mysoils").NumShapes)
            ' With MUID as the area column, SOIL1 is the full MUID value.
            Assert.Equal("IN0BdB", Cell(F.Shapes("fields"), "SOIL1", 0))
            ' The new layer's handle must be sent with LABEL_RELABEL after the second Yes.
            Assert.Contains("LABEL_RELABEL " & H, F.Host.MessageLog)
            F.Click("Soils Layer - Already Clipped")
            ' A second soils layer is refused.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already has a soils layer"))
        End Using
    End Sub

    <Fact>
    Public Sub SoilsNeedAFieldToClipAndASoilsFile()
        Using F As New Farm
            F.NewProject()
            ' With no field, the clipping command is refused before any file is asked for.
            F.Click("Soils Layer - Clip Before Adding")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Add at least one field"))
            ' fields.shp lacks the soils columns, so it is refused and the layer count stays at
            ' two.
            Ui.File(Path.Combine(Path.GetDirectoryName(F.ProjFile), "fields.shp"))
            F.Click("Soils Layer - Already Clipped")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Does not appear to be a soils shapefile"))
            Assert.Equal(2, F.Host.Layers.NumLayers)
        End Using
    End Sub

    <Fact>
    Public Sub FeatureLayerIsMadeWithColumnsAndLabelFile()
        Using F As New Farm
            F.NewProject()
            Ui.Input("wells")
            F.Click("Feature Layer - Point")
            Dim Shp As String = Path.Combine(Path.GetDirectoryName(F.ProjFile), "wells.shp")
            Assert.True(F.Handle("wells") >= 0, String.Join(" | ", Ui.Seen))
            Assert.Equal(ShpfileType.SHP_POINT, F.Shapes("wells").ShapefileType)
            ' Exact columns in order. The label file's Field="3" counts MWShapeID as 1, which
            ' points at FEAT_LBL.
            Assert.Equal("MWShapeID,FEAT_NAME,FEAT_LBL,SB_DIST,SB_DST_LBL,SB_MWSHPID,IS_WATER,CLIP_FLD,NOTES", Cols(Shp))
            Assert.Contains("Field=""3""", File.ReadAllText(Path.ChangeExtension(Shp, ".lbl")))
            ' the same name again, or a name that is no file name, is refused
            Ui.Input("wells")
            F.Click("Feature Layer - Line")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already used"))
            Ui.Input("a/b")
            F.Click("Feature Layer - Polygon")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("not a valid file name"))
            ' Only wells was added to the project's two layers; the two refused names add nothing.
            Assert.Equal(3, F.Host.Layers.NumLayers)
        End Using
    End Sub

    <Fact>
    Public Sub FloodedSoilsBecomeFeaturesWithSetbacks()
        Using F As New Farm
            FarmWithField(F)
            Ui.File(MakeSoils(Path.Combine(F.Dir, "s.shp"))) : Ui.Button("Yes") : Ui.Button("No")
            F.Click("Soils Layer - Already Clipped")
            ' Fill sets the form before its OK closes it: frequency chosen, the other buttons as
            ' the form starts.
            Ui.Fill(Of SoilFeaturesForm)(Sub(x) x.FreqRadioBtn.Checked = True) : Ui.Button("OK")
            F.Click("Feature Layer - Soil Flooding Frequency")
            ' AbC and CeA are frequent in the dominant column, giving two features.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("2 soils added as features"))
            Dim Feat = F.Shapes("frequently_flooded_soils")
            Assert.Equal(2, Feat.NumShapes)
            Assert.Equal("Frequently flooded", Cell(Feat, "FEAT_NAME", 0))
            ' N marks a non-spreadable feature, and each one gets a setback shape.
            Assert.Equal("N", Cell(Feat, "CLIP_FLD", 0))
            Assert.Equal(2, F.Shapes("setbacks").NumShapes)
            ' 200 by 200 m is 9.88 acres, and AbC's 50 m strip across the field is 2.47 acres.
            Assert.Equal(7.4, CDbl(Cell(F.Shapes("fields"), "SPRD_ACRE", 0)), 2) ' 9.9 acres less the 2.5 flooded
        End Using
    End Sub

    <Fact>
    Public Sub OccasionalFloodingFromMaximumStaysSpreadableAndIsMadeOnce()
        Using F As New Farm
            FarmWithField(F)
            Ui.File(MakeSoils(Path.Combine(F.Dir, "s.shp"))) : Ui.Button("Yes") : Ui.Button("No")
            F.Click("Soils Layer - Already Clipped")
            Dim Choose As Action(Of SoilFeaturesForm) = Sub(x)
                                                            ' With all three unchecked, the test expects
                                                            ' occasional flooding read from the maximum column
                                                            ' and kept spreadable.
                                                            x.FreqRadioBtn.Checked = False : x.DcdSrcRadioBtn.Checked = False : x.NonSpreadRadioBtn.Checked = False
                                                        End Sub
            Ui.Fill(Choose) : Ui.Button("OK")
            F.Click("Feature Layer - Soil Flooding Frequency")
            Dim Feat = F.Shapes("occasionally_flooded_soils")
            ' Only AbC has Occasional in the maximum column; BdB has None and CeA Very frequent.
            Assert.Equal(1, Feat.NumShapes)
            ' xMin 499000 shows the whole soil polygon is kept, not clipped to the field.
            Assert.Equal(499000, Feat.Shape(0).Extents.xMin, 3)
            Assert.Equal("S", Cell(Feat, "CLIP_FLD", 0))
            ' A spreadable feature adds no setback and leaves SPRD_ACRE at the full 9.9.
            Assert.Equal(0, F.Shapes("setbacks").NumShapes)
            Assert.Equal(9.9, CDbl(Cell(F.Shapes("fields"), "SPRD_ACRE", 0)), 2)
            Ui.Fill(Choose)
            F.Click("Feature Layer - Soil Flooding Frequency")
            ' A second run would reuse occasionally_flooded_soils, so it is refused.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already used"))
        End Using
    End Sub

    <Fact>
    Public Sub PracticeLayerIsMadeWithColumnsAndLabelFile()
        Using F As New Farm
            F.NewProject()
            Ui.Input("buffers")
            F.Click("Practice Layer - Polygon")
            Dim Shp As String = Path.Combine(Path.GetDirectoryName(F.ProjFile), "buffers.shp")
            Assert.True(F.Handle("buffers") >= 0, String.Join(" | ", Ui.Seen))
            Assert.Equal(ShpfileType.SHP_POLYGON, F.Shapes("buffers").ShapefileType)
            Assert.StartsWith("MWShapeID,PRAC_NAME,PRAC_CODE,PRAC_LBL,SB_DIST", Cols(Shp))
            ' Field="4" counts MWShapeID as 1 and points at PRAC_LBL. Field2 names column 6, the
            ' one after SB_DIST.
            Assert.Contains("Field=""4"" Field2=""6""", File.ReadAllText(Path.ChangeExtension(Shp, ".lbl")))
        End Using
    End Sub

    <Fact>
    Public Sub DistanceLayersAreMadeOnceEach()
        Using F As New Farm
            F.NewProject()
            Dim ProjDir As String = Path.GetDirectoryName(F.ProjFile)
            ' Each command makes its layer without asking anything.
            F.Click("Distance to Water Layer")
            F.Click("Distance to Manure Storage Layer")
            F.Click("Slope Length Layer")
            Assert.Equal("MWShapeID,DIST_WATER,DIST_LBL", Cols(Path.Combine(ProjDir, "distance_to_water.shp")))
            Assert.Equal("MWShapeID,DIST_STOR,DIST_LBL", Cols(Path.Combine(ProjDir, "distance_to_storage.shp")))
            Assert.Equal("MWShapeID,SLOPE_LEN,DIST_LBL", Cols(Path.Combine(ProjDir, "slope_length.shp")))
            Assert.Equal(ShpfileType.SHP_POLYLINE, F.Shapes("slope_length").ShapefileType)
            F.Click("Slope Length Layer")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("already used"))
            ' The project's two layers plus three distance layers; the repeated click added none.
            Assert.Equal(5, F.Host.Layers.NumLayers)
        End Using
    End Sub
End Class
