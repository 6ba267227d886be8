' Tests of the plan jobs: creating and updating an MMP plan, and the crop and manure application layers from a plan.
Imports MapWinGIS

Public Class PlanTests
    ' Two years from 2024; F1: corn then alfalfa, manure in year 2; F2: a crop that is not primary, manure in year 1.
    Private Const Plan As String = "MMP plan|[InitInfo]|StateAbbr|IN|[PlanInfo]|PlanYears|2|[Operation]|StartCrpYr|2024|" &
        "[Field]|Field{0}ID{0}SubID|1{0}F1{0}|2{0}F2{0}|[CropDef]|CropDef{0}Name{0}ToMaxCrop|10{0}Corn{0}1|20{0}Alfalfa{0}18|" &
        "[Crop]|Field{0}CropYrNum{0}CropDef{0}IsPrimary|1{0}1{0}10{0}Yes|1{0}2{0}20{0}Yes|2{0}1{0}20{0}No|" &
        "[ManureApp]|Field{0}CropYrNum|1{0}2|2{0}1"

    ''' <summary>A blank IN project with fields F1 (x 500000-500200) and F2 (x 500300-500500), 200 m squares.</summary>
    Private Shared Function FieldFarm() As Farm
        Dim F As New Farm
        F.NewProject()
        F.DrawField("F1", 500000)
        F.DrawField("F2", 500300)
        Return F
    End Function

    ''' <summary>
    ''' The plan lives beside the project file under the same name with an .mmp extension, so tests
    ''' can write it before a command runs and read it back afterwards.
    ''' </summary>
    Private Shared Function PlanPath(ByVal F As Farm) As String
        Return Path.ChangeExtension(F.ProjFile, ".mmp")
    End Function

    Private Shared Sub WritePlan(ByVal F As Farm, ByVal Text As String)
        ' String.Format runs before Replace, so the tab goes into every column gap first and then
        ' the rows are split; "F1{0}" thus ends with a tab, leaving an empty SubID.
        File.WriteAllText(PlanPath(F), String.Format(Text, vbTab).Replace("|", vbLf))
    End Sub

    Private Shared Function OpenPlan(ByVal FileName As String) As MMP.PlanFile
        Return New MMP.Application().OpenPlanFile(FileName)
    End Function

    Private Shared Function Acres(ByVal Shp As Shape) As Double
        ' Utils.Area gives square metres of the UTM shape; times 10.76391 square feet a square
        ' metre, over 43560 square feet an acre. A 200 m square, 40000 m², comes to about 9.88
        ' acres. Tests compare these values as ratios, so the exact factor matters less than using
        ' it for both sides.
        Return MapWinGeoProc.Utils.Area(Shp) * 10.76391 / 43560
    End Function

    <Fact>
    Public Sub CreatePlanWritesFieldsAndOpensIt()
        Using F As Farm = FieldFarm()
            ' The path queued for the file prompt is the one the command must write and then
            ' report through HostTests.Opened.
            Ui.File(PlanPath(F))
            Assert.Equal(PlanPath(F), HostTests.Opened(Sub() F.Click("Create MMP Plan")))
            Assert.Empty(Ui.Unanswered)
            Dim P = OpenPlan(PlanPath(F))
            Assert.Equal("IN", P.Value("InitInfo", 0, "StateAbbr"))
            ' A plan made from scratch gets five plan years and takes the state from the project,
            ' IN here.
            Assert.Equal(5, P.Value("PlanInfo", 0, "PlanYears"))
            Assert.Equal(2, P.RowCount("Field"))
            ' Field numbers start at 1 and follow the layer's order of fields, so F1 is 1 and F2
            ' is 2.
            Assert.Equal({"F1", "F2"}, {P.Value("Field", 0, "ID"), P.Value("Field", 1, "ID")})
            Assert.Equal({1, 2}, {P.Value("Field", 0, "Field"), P.Value("Field", 1, "Field")})
            Assert.Equal(9.9, CDbl(P.Value("Field", 1, "Size")), 2)
            Assert.Equal(9.9, CDbl(P.Value("Field", 1, "SpreadSize")), 2)
        End Using
    End Sub

    <Fact>
    Public Sub UpdatePlanMatchesByNameAndAppendsNewFields()
        Using F As Farm = FieldFarm()
            ' F2 already has row number 4 with a note, and F1 is known only as sub-field "b" with
            ' number 7 and size 2.
            WritePlan(F, "MMP plan|[InitInfo]|StateAbbr|IN|[PlanInfo]|PlanYears|3|[Field]|Field{0}ID{0}SubID{0}Size{0}Notes|" &
                      "4{0}F2{0}{0}1{0}kept|7{0}F1{0}b{0}2{0}other sub-field")
            Ui.File(PlanPath(F))
            HostTests.Opened(Sub() F.Click("Update MMP Plan"))
            Dim P = OpenPlan(PlanPath(F))
            Assert.Equal(3, P.Value("PlanInfo", 0, "PlanYears"))
            ' F2 matches by ID with an empty SubID and is updated in place. F1's "b" row does not
            ' match the project's F1, so that row stays and a third row is appended for it.
            Assert.Equal(3, P.RowCount("Field"))
            Assert.Equal({"F2", "F1", "F1"}, {P.Value("Field", 0, "ID"), P.Value("Field", 1, "ID"), P.Value("Field", 2, "ID")})
            ' The appended row takes one more than the highest Field number already in the plan:
            ' the largest is 7, so the new F1 row gets 8.
            Assert.Equal({4, 7, 8}, {P.Value("Field", 0, "Field"), P.Value("Field", 1, "Field"), P.Value("Field", 2, "Field")})
            Assert.Equal("kept", P.Value("Field", 0, "Notes"))
            Assert.Equal(9.9, CDbl(P.Value("Field", 0, "Size")), 2)
            ' The unmatched "b" row keeps its old size of 2 rather than being measured from the
            ' layer.
            Assert.Equal(2.0, P.Value("Field", 1, "Size"))
            Assert.Equal(9.9, CDbl(P.Value("Field", 2, "Size")), 2)
        End Using
    End Sub

    <Fact>
    Public Sub ExportRefusesOtherStateAndOpenPlan()
        Using F As Farm = FieldFarm()
            ' An OH plan against the IN project must be refused before anything is written; Before
            ' lets the test compare the file byte for byte.
            WritePlan(F, "MMP plan|[InitInfo]|StateAbbr|OH|[Field]|Field{0}ID|1{0}F1")
            Dim Before As String = File.ReadAllText(PlanPath(F))
            Ui.File(PlanPath(F))
            F.Click("Update MMP Plan")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Unable to update MMP plan." & vbCrLf & vbCrLf & "Plan's state does not match project's state."))
            Assert.Equal(Before, File.ReadAllText(PlanPath(F)))
            Dim Other As String = Path.Combine(F.Dir, "Other.mmp")
            ' A shown window titled like the planner with Other.mmp makes Create treat that plan
            ' as open. DoEvents lets the window appear before the click, and no file may be made.
            Using Planner As New Form With {.Text = "Manure Management Planner - Other.mmp"}
                Planner.Show()
                Application.DoEvents()
                Ui.File(Other)
                F.Click("Create MMP Plan")
                Assert.Contains(Ui.Seen, Function(s) s.EndsWith("That plan is already open in MMP."))
                Assert.False(File.Exists(Other))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CropLayersShowPrimaryCropsByYear()
        Using F As Farm = FieldFarm()
            WritePlan(F, Plan)
            Ui.Button("Yes")
            F.Click("Add MMP Crop Layers")
            Assert.Empty(Ui.Unanswered)
            ' One layer is made for each plan year, named from StartCrpYr plus CropYrNum minus
            ' one: year 1 is 2024 and year 2 is 2025.
            Dim Y1 As Integer = F.Handle("MMP_2024_Crops"), Y2 As Integer = F.Handle("MMP_2025_Crops")
            ' Only the first year's layer is shown and made current; later years start hidden.
            Assert.True(F.Host.Layers(Y1).Visible)
            Assert.False(F.Host.Layers(Y2).Visible)
            Assert.Equal(Y1, F.Host.Layers.CurrentLayer)
            Dim S1 = F.Shapes("MMP_2024_Crops"), S2 = F.Shapes("MMP_2025_Crops")
            ' F2's only crop is not primary, so 2024 holds just F1's corn; F2 gets no shape that
            ' year.
            Assert.Equal(1, S1.NumShapes)
            Assert.Equal("Corn", Cell(S1, "CROP_NAME", 0))
            Assert.Equal(1, CInt(Cell(S1, "GROUP_CODE", 0)))
            Assert.Equal("F1", Cell(S1, "FIELD_LBL", 0))
            Assert.Equal("Alfalfa", Cell(S2, "GROUP_NAME", 0))
            Assert.Equal(5, CInt(Cell(S2, "GROUP_CODE", 0)))
            Dim Cs = CType(F.Host.Layers(Y1).ColoringScheme, ShapefileColorScheme)
            ' One break for the one crop group present, captioned and coloured by the command's
            ' own crop grouping.
            Assert.Equal(1, Cs.NumBreaks)
            Assert.Equal("Corn grain", Cs.ColorBreak(0).Caption)
            Assert.Equal(CUInt(RGB(0, 128, 0)), Cs.ColorBreak(0).StartColor)
            Assert.True(File.Exists(Path.Combine(F.Dir, "North", "MMP_2025_Crops.lbl")))
            Ui.Button("Yes")
            F.Click("Add MMP Crop Layers")
            ' A second run finds the layers from the first and stops rather than overwriting them.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("At least one crop shapefile already exists."))
        End Using
        ' A plan of more than ten years gets a layer for each year.
        Using F As Farm = FieldFarm()
            ' F2's crop moves to year 11 and is made primary, so the layer for 2024 + 11 - 1 =
            ' 2034 must exist and hold alfalfa.
            WritePlan(F, Plan.Replace("PlanYears|2", "PlanYears|11").Replace("2{0}1{0}20{0}No", "2{0}11{0}20{0}Yes"))
            Ui.Button("Yes")
            F.Click("Add MMP Crop Layers")
            Assert.Equal("Alfalfa", Cell(F.Shapes("MMP_2034_Crops"), "GROUP_NAME", 0))
        End Using
    End Sub

    <Fact>
    Public Sub ManureAppLayersShowManuredFieldsLessSetbacks()
        Using F As Farm = FieldFarm()
            WritePlan(F, Plan)
            ' The setback square spans x 500400 to 500600 and reaches past the fields' y range, so
            ' it covers exactly the east half of F2 (500300 to 500500) and none of F1.
            Dim Sb = F.Shapes("setbacks"), Shp As New Shape
            Shp.Create(ShpfileType.SHP_POLYGON)
            ' The ring ends on its first point so the polygon is closed.
            For Each Xy In {"500400 4399900", "500400 4400300", "500600 4400300", "500600 4399900", "500400 4399900"}
                Shp.InsertPoint(New MapWinGIS.Point With {.x = CDbl(Xy.Split(" "c)(0)), .y = CDbl(Xy.Split(" "c)(1))}, Shp.numPoints)
            Next
            Sb.StartEditingShapes(True)
            Sb.EditInsertShape(Shp, 0)
            ' Saving the edit writes the setback to the shapefile before the command reads it.
            Sb.StopEditingShapes(True, True)
            Ui.Button("Yes")
            F.Click("Add MMP Annual Manure App Layers")
            Assert.Empty(Ui.Unanswered)
            Dim Fld = F.Shapes("fields"), S1 = F.Shapes("MMP_2024_Manure_Apps"), S2 = F.Shapes("MMP_2025_Manure_Apps")
            ' Year 1 manures F2 and year 2 manures F1, so each year's layer has one shape.
            Assert.Equal({1, 1}, {S1.NumShapes, S2.NumShapes})
            ' FLD_SHPID links each manure shape back to its field by MWShapeID; F2 is shape 1 of
            ' the fields layer and F1 is shape 0.
            Assert.Equal(Cell(Fld, "MWShapeID", 1), Cell(S1, "FLD_SHPID", 0))
            Assert.Equal(Cell(Fld, "MWShapeID", 0), Cell(S2, "FLD_SHPID", 0))
            ' Half of F2 lies under the setback, so its manured area is half the field's; F1 has
            ' no setback and keeps its whole area.
            Assert.Equal(Acres(Fld.Shape(1)) / 2, Acres(S1.Shape(0)), 3)
            Assert.Equal(Acres(Fld.Shape(0)), Acres(S2.Shape(0)), 3)
            Assert.True(F.Host.Layers(F.Handle("MMP_2024_Manure_Apps")).Visible)
            Assert.False(F.Host.Layers(F.Handle("MMP_2025_Manure_Apps")).Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PlanLayersRefuseMissingOrIncompletePlans()
        Using F As Farm = FieldFarm()
            Ui.Button("Yes")
            F.Click("Add MMP Crop Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Can't find MMP plan file:"))
            ' An empty StartCrpYr leaves no year to name the layers by, so the command stops with
            ' a message.
            WritePlan(F, Plan.Replace("StartCrpYr|2024", "StartCrpYr|"))
            Ui.Button("Yes")
            F.Click("Add MMP Crop Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("MMP plan's starting year and month are not set."))
            ' Cutting the text before the ManureApp section leaves a plan with no manure rows at
            ' all.
            WritePlan(F, Plan.Substring(0, Plan.IndexOf("|[ManureApp]")))
            Ui.Button("Yes")
            F.Click("Add MMP Annual Manure App Layers")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("MMP plan does not have any manure applications."))
            ' Only fields and setbacks remain, so none of the refused commands left a layer
            ' behind.
            Assert.Equal(2, F.Host.Layers.NumLayers)
        End Using
    End Sub
End Class
