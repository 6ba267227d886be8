' Annual soil loss and P loss risk layers from the MMP plan, the erosion model and the project's layers.
Option Strict Off
Option Explicit On

Partial Public Class mwMmpTools

    ''' <summary>
    ''' Builds one soil-loss polygon layer and/or one P-risk polygon layer for each plan year and
    ''' adds them to the map. It returns True only when every step up to the project save has run.
    ''' Every earlier exit leaves False and a reason in ErrMsg, and the Finally block still runs.
    ''' </summary>
    Private Function GenerateAndAddMmpRiskLayers(ByVal SoilLoss As Boolean, ByVal PRisk As Boolean, ByRef ErrMsg As String) As Boolean

        Dim FldsLyrObj As MapWinGIS.Shapefile, SoilsLyrObj As MapWinGIS.Shapefile = Nothing, FldSoils As MapWinGIS.Shapefile
        Dim FldMwShpIDCol As Integer, FldNameCol As Integer, FldSubNamCol As Integer, FldLblCol As Integer
        Dim FldSlopeCol As Integer, FldDistCol As Integer, AreaSymCol As Integer, MusymCol As Integer
        Dim MmpObj As MMP.Application, PlanFileObj As MMP.PlanFile, PlanFileName As String
        Dim R2 As MODRUSLE2.Rusle2 = Nothing, GdbFileName As String
        Dim YrNum As Integer, MaxYrs As Integer, LastStartYr As Integer, FldID As Integer, RowNum As Integer
        Dim k As Integer, s As Integer, i As Integer, FirstLyr As Integer = -1, Done As Boolean = False
        ' Index 0 of Kinds, Wanted and ColSpecs, and the first index of ShpName and ShpObj, is
        ' always soil loss; index 1 is always P risk.
        Dim Kinds() As String = {"_Soil_Loss", "_P_Risk"}, Wanted() As Boolean = {SoilLoss, PRisk}
        Dim ColSpecs() As String = { _
            "MWShapeID:I:10,FLD_SHPID:I:10,FIELD_LBL:S:23,AREASYMBOL:S:10,MUSYM:S:10,CROP_NAME:S:25,SOIL_LOSS:D:8:2,SOIL_T:D:6:1", _
            "MWShapeID:I:10,FLD_SHPID:I:10,FIELD_LBL:S:23,CROP_NAME:S:25,SOIL_LOSS:D:8:2,DIST_WATER:I:6,PRAC_CODES:S:50,RISK_CODE:I:2,P_RISK:S:10"}
        Dim ShpName(,) As String, ShpObj(,) As MapWinGIS.Shapefile = Nothing, Lyr As MapWindow.Interfaces.Layer
        Dim FldShp As MapWinGIS.Shape, CropName As String, SlopeLen As Double, DistWater As Double, Practices As String = ""
        Dim Loss As Double, T As Double, LossSum As Double, AreaSum As Double, Area As Double, Rating As String
        Dim AreaSym As String, Musym As String, FldLbl As String
        Dim Scheme As MapWinGIS.ShapefileColorScheme, Brk As MapWinGIS.ShapefileColorBreak
        Dim RiskNames() As String = {"Low", "Medium", "High", "Very High"}
        Dim RiskColors() As Drawing.Color = {Color.Green, Color.Yellow, Color.Orange, Color.Red}

        ErrMsg = ""

        GenerateAndAddMmpRiskLayers = False

        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        FldsLyrObj = MapWinIntf.Layers(GetFieldsHandle()).GetObject
        FldMwShpIDCol = FindShpCol(FldsLyrObj, "MWShapeID")
        FldNameCol = FindShpCol(FldsLyrObj, "FIELD_NAME")
        FldSubNamCol = FindShpCol(FldsLyrObj, "SUBFLD_NAM")
        If FldMwShpIDCol < 0 Or FldNameCol < 0 Or FldSubNamCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If
        ' FIELD_LBL, SLOPE_LEN and DIST_WATER are optional. A -1 index gives an empty label, a
        ' slope length of 0, or a distance searched from water layers.
        FldLblCol = FindShpCol(FldsLyrObj, "FIELD_LBL")
        FldSlopeCol = FindShpCol(FldsLyrObj, "SLOPE_LEN")
        FldDistCol = FindShpCol(FldsLyrObj, "DIST_WATER")

        If GetNumFields() = 0 Then
            ErrMsg = "Project's fields layer does not have any fields."
            Exit Function
        End If

        ' Soil loss needs the soils layer; P risk uses it, when there is one, for the field's soil loss.
        If GetSoilsHandle() >= 0 Then
            SoilsLyrObj = MapWinIntf.Layers(GetSoilsHandle()).GetObject
            AreaSymCol = FindShpCol(SoilsLyrObj, "AREASYMBOL")
            MusymCol = FindShpCol(SoilsLyrObj, "MUSYM")
        ElseIf SoilLoss Then
            ErrMsg = "Project does not have a soils layer."
            Exit Function
        End If

        PlanFileName = GetMmpPlanFileOrDefault()
        If Not System.IO.File.Exists(PlanFileName) Then
            ErrMsg = "Can't find MMP plan file:" & vbCrLf & vbCrLf & PlanFileName
            Exit Function
        End If

        Try
            MmpObj = New MMP.Application
        Catch ex As System.Runtime.InteropServices.COMException
            ErrMsg = "MMP is not installed."
            Exit Function
        End Try

        Try
            Try
                PlanFileObj = MmpObj.OpenPlanFile(PlanFileName, "")
            Catch ex As Exception
                ErrMsg = "Unable to open MMP plan file:" & vbCrLf & vbCrLf & PlanFileName
                Exit Function
            End Try

            ' StartCrpYr of operation row 0 is used as the calendar year of plan year 1; a value
            ' of 0 means it is unset.
            LastStartYr = CInt(PlanFileObj.Value("Operation", 0, "StartCrpYr"))
            If LastStartYr = 0 Then
                ErrMsg = "MMP plan's starting year and month are not set."
                Exit Function
            End If

            ' The erosion model reads the project's database (.gdb beside the project file).
            GdbFileName = System.IO.Path.ChangeExtension(MapWinIntf.Project.FileName, ".gdb")
            If SoilsLyrObj IsNot Nothing Then
                Try
                    ' If this fails when only P risk is wanted, R2 stays Nothing. No soils are
                    ' then clipped, and every field's soil loss is 0.
                    R2 = New MODRUSLE2.Rusle2(GdbFileName)
                Catch ex As System.Runtime.InteropServices.COMException
                    If SoilLoss Then
                        ErrMsg = "Unable to open RUSLE2 database:" & vbCrLf & vbCrLf & GdbFileName
                        Exit Function
                    End If
                End Try
            End If

            MaxYrs = CInt(PlanFileObj.Value("PlanInfo", 0, "PlanYears"))
            ' Columns run from 0 to MaxYrs, but only 1 to MaxYrs are filled, because YrNum starts
            ' at 1.
            ReDim ShpName(1, MaxYrs), ShpObj(1, MaxYrs)

            ' Every name is checked before any layer is made, so no partial set of years is left.
            For k = 0 To 1
                If Not Wanted(k) Then Continue For
                For YrNum = 1 To MaxYrs
                    ' Names follow the calendar year. For example, start year 2020 with 3 plan
                    ' years gives MMP_2020, MMP_2021 and MMP_2022 plus the kind suffix, all in the
                    ' project file's folder.
                    ShpName(k, YrNum) = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName) & _
                            System.IO.Path.DirectorySeparatorChar & "MMP_" & (LastStartYr + YrNum - 1) & Kinds(k) & ".shp"
                    If System.IO.File.Exists(ShpName(k, YrNum)) Then
                        ErrMsg = "At least one annual " & If(k = 0, "soil loss", "P risk") & " shapefile already exists." & _
                                vbCrLf & vbCrLf & ShpName(k, YrNum)
                        Exit Function
                    End If
                Next
            Next

            For k = 0 To 1
                If Not Wanted(k) Then Continue For
                For YrNum = 1 To MaxYrs
                    ShpObj(k, YrNum) = New MapWinGIS.Shapefile
                    ShpObj(k, YrNum).CreateNew(ShpName(k, YrNum), MapWinGIS.ShpfileType.SHP_POLYGON)
                    For Each ColSpec As String In ColSpecs(k).Split(","c)
                        ' Appending ":0" supplies a decimals part to specs that lack one.
                        ' "MWShapeID:I:10" becomes {MWShapeID, I, 10, 0}, while
                        ' "SOIL_LOSS:D:8:2:0" keeps C(3) = 2.
                        Dim C() As String = (ColSpec & ":0").Split(":"c)
                        AddShpCol(ShpObj(k, YrNum), C(0), If(C(1) = "S", MapWinGIS.FieldType.STRING_FIELD, _
                                If(C(1) = "I", MapWinGIS.FieldType.INTEGER_FIELD, MapWinGIS.FieldType.DOUBLE_FIELD)), CInt(C(2)), CInt(C(3)))
                    Next
                Next
            Next

            ' The stop button: ItemClicked removes it when the user confirms, which ends the loop.
            With MapWinIntf.Toolbar.AddButton(MmpStopMmpCmd, MmpFieldToolbar, "", "")
                .Tooltip = MmpStopMmpCmd
                .Picture = StopSignPicture()
            End With

            For FldID = 0 To GetNumFields() - 1
                RowNum = GetMmpFieldRowNum(PlanFileObj, FldsLyrObj.CellValue(FldNameCol, FldID), _
                                           FldsLyrObj.CellValue(FldSubNamCol, FldID))
                ' Fields with no row in the plan get no shape in any layer.
                If RowNum < 0 Then Continue For

                FldShp = FldsLyrObj.Shape(FldID)
                FldLbl = If(FldLblCol >= 0, CStr(FldsLyrObj.CellValue(FldLblCol, FldID)), "")
                ' The field's soils, clipped as CalcFieldSoils clips them.
                FldSoils = Nothing
                If R2 IsNot Nothing Then
                    FldSoils = New MapWinGIS.Shapefile
                    ' A failed clip leaves the field with no soils, so its soil loss stays 0 in
                    ' every year.
                    If Not MapWinGeoProc.SpatialOperations.ClipShapesWithPolygon(SoilsLyrObj, FldShp, FldSoils, True, True) Then FldSoils = Nothing
                End If
                ' Val turns a blank or non-numeric slope length into 0.
                SlopeLen = If(FldSlopeCol >= 0, Val(CStr(FldsLyrObj.CellValue(FldSlopeCol, FldID))), 0)
                ' Distance to water and practice codes depend only on the field, so they are found
                ' once per field rather than once per year.
                If PRisk Then
                    DistWater = GetFieldDistToWater(FldsLyrObj, FldID, FldDistCol)
                    Practices = GetFieldPracticeCodes(FldShp)
                End If

                For YrNum = 1 To MaxYrs
                    ' Keeps the host responsive, and stops once the stop button has been removed.
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling exits with the shapefiles still unsaved; Done is still False, so
                    ' the Finally block closes them.
                    If MapWinIntf.Toolbar.ButtonItem(MmpStopMmpCmd) Is Nothing Then
                        ErrMsg = "Generation of layers was cancelled."
                        Exit Function
                    End If

                    CropName = GetMmpPrimaryCropName(PlanFileObj, RowNum, YrNum)
                    LossSum = 0 : AreaSum = 0
                    ' When the year has no crop, the sums stay 0. No soil-loss shapes are added,
                    ' and the P-risk row gets loss 0 and an empty CROP_NAME.
                    If FldSoils IsNot Nothing And CropName <> "" Then
                        For i = 0 To FldSoils.NumShapes - 1
                            AreaSym = If(AreaSymCol >= 0, CStr(FldSoils.CellValue(AreaSymCol, i)), "")
                            Musym = If(MusymCol >= 0, CStr(FldSoils.CellValue(MusymCol, i)), "")
                            Loss = R2.SoilLoss(AreaSym, Musym, CropName, SlopeLen)
                            ' A negative loss marks a soil with no result. It is left out of both
                            ' the weighted mean and the soil-loss layer.
                            If Loss < 0 Then Continue For
                            Area = MapWinGeoProc.Utils.Area(FldSoils.Shape(i))
                            LossSum += Loss * Area : AreaSum += Area
                            T = R2.SoilT(AreaSym, Musym)
                            ' A soil piece goes into the soil-loss layer only when its T is known
                            ' (not negative) and its loss exceeds T. Setting s to NumShapes makes
                            ' each insert an append, so s is the new row.
                            If SoilLoss And T >= 0 And Loss > T Then
                                s = ShpObj(0, YrNum).NumShapes
                                ShpObj(0, YrNum).EditInsertShape(FldSoils.Shape(i), s)
                                SetShpCells(ShpObj(0, YrNum), s, "MWShapeID", s, "FLD_SHPID", FldsLyrObj.CellValue(FldMwShpIDCol, FldID), _
                                        "FIELD_LBL", FldLbl, "AREASYMBOL", AreaSym, "MUSYM", Musym, "CROP_NAME", CropName, _
                                        "SOIL_LOSS", Math.Round(Loss, 2), "SOIL_T", T)
                            End If
                        Next
                    End If

                    If PRisk Then
                        ' The field's soil loss is the area-weighted mean of its soils' (0 when unknown).
                        Loss = If(AreaSum > 0, LossSum / AreaSum, 0)
                        Rating = PlanFileObj.PLossRisk(RowNum, YrNum, Loss, DistWater, Practices)
                        ' RISK_CODE is the rating's one-based position in RiskNames, so "High"
                        ' gives 3. A rating not in the list gives 0, which no colour break covers.
                        s = ShpObj(1, YrNum).NumShapes
                        ShpObj(1, YrNum).EditInsertShape(FldShp, s)
                        SetShpCells(ShpObj(1, YrNum), s, "MWShapeID", s, "FLD_SHPID", FldsLyrObj.CellValue(FldMwShpIDCol, FldID), _
                                "FIELD_LBL", FldLbl, "CROP_NAME", CropName, "SOIL_LOSS", Math.Round(Loss, 2), _
                                "PRAC_CODES", Practices, "RISK_CODE", Array.IndexOf(RiskNames, Rating) + 1, "P_RISK", Rating)
                        ' A distance of -1 means no water was found, and DIST_WATER is then left
                        ' unset.
                        If DistWater >= 0 Then SetShpCells(ShpObj(1, YrNum), s, "DIST_WATER", DistWater)
                    End If
                Next YrNum
            Next FldID

            For k = 0 To 1
                If Not Wanted(k) Then Continue For
                For YrNum = 1 To MaxYrs
                    If MapWinIntf.Project.ProjectProjection <> "" Then
                        ShpObj(k, YrNum).Projection = MapWinIntf.Project.ProjectProjection
                    End If
                    ' Shapes are written only here, after every field and year has been processed.
                    ' Done is set only after all files are closed and labelled, so the Finally
                    ' block leaves them alone.
                    ShpObj(k, YrNum).StopEditingShapes(True, True)
                    ShpObj(k, YrNum).Close()
                    If k = 0 Then
                        ' Label file fields are one-based. Soil-loss layers label with MUSYM (5)
                        ' and SOIL_LOSS (7); P-risk layers label with FIELD_LBL (3) and P_RISK
                        ' (9).
                        CreateLabelFile(System.IO.Path.ChangeExtension(ShpName(k, YrNum), ".lbl"), 5, 7, "Arial", "11.25", Color.Black, 1)
                    Else
                        CreateLabelFile(System.IO.Path.ChangeExtension(ShpName(k, YrNum), ".lbl"), 3, 9, "Arial", "11.25", Color.Black, 1)
                    End If
                Next
            Next
            Done = True

            For k = 0 To 1
                If Not Wanted(k) Then Continue For
                For YrNum = 1 To MaxYrs
                    Lyr = MapWinIntf.Layers.Add(ShpName(k, YrNum))
                    Lyr.Visible = False
                    Lyr.DrawFill = True
                    ' Soil-loss layers are drawn red; P-risk layers start black and are then
                    ' coloured by their rating scheme.
                    Lyr.Color = If(k = 0, Color.Red, Color.Black)
                    Lyr.OutlineColor = Lyr.Color
                    Lyr.LineOrPointSize = 1
                    Lyr.ShapeLayerFillTransparency = 0.3
                    Lyr.Name = System.IO.Path.GetFileNameWithoutExtension(ShpName(k, YrNum))
                    ' Year 1 moves to the last position and each later year one place before it.
                    ' With 12 layers, years 1, 2 and 3 move to 11, 10 and 9.
                    Lyr.MoveTo(MapWinIntf.Layers.NumLayers - YrNum, 0)
                    If k = 1 Then
                        ' P risk layers are coloured by rating.
                        Scheme = New MapWinGIS.ShapefileColorScheme
                        ' Index 7 is RISK_CODE in the P-risk columns (0 is MWShapeID through 6
                        ' PRAC_CODES), so breaks 1 to 4 match codes 1 to 4.
                        Scheme.FieldIndex = 7
                        Scheme.Key = ""
                        For i = 1 To 4
                            Brk = New MapWinGIS.ShapefileColorBreak
                            Brk.Caption = RiskNames(i - 1)
                            Brk.StartValue = i
                            Brk.EndValue = i
                            ' RGB packs red into the low byte, so Color.Green (0, 128, 0) gives
                            ' 32768.
                            Brk.StartColor = System.Convert.ToUInt32(RGB(RiskColors(i - 1).R, RiskColors(i - 1).G, RiskColors(i - 1).B))
                            Brk.EndColor = Brk.StartColor
                            Scheme.Add(Brk)
                        Next
                        Lyr.ColoringScheme = Scheme
                    End If
                    ' Only year 1 of each kind is shown. FirstLyr holds the first such layer,
                    ' which is soil loss when both kinds are wanted, and it becomes the current
                    ' layer.
                    If YrNum = 1 Then
                        If FirstLyr < 0 Then FirstLyr = Lyr.Handle
                        Lyr.Visible = True
                    End If
                Next
            Next

            MapWinIntf.Layers.CurrentLayer = FirstLyr
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        Finally
            ' Unfinished layers are dropped unwritten, so a cancel leaves no half-written layer.
            If Not Done And ShpObj IsNot Nothing Then
                For Each Sf As MapWinGIS.Shapefile In ShpObj
                    If Sf IsNot Nothing Then Sf.Close()
                Next
            End If
            ' This runs on every exit, including cancel and errors, so the stop button never
            ' outlasts the run.
            If MapWinIntf.Toolbar.ButtonItem(MmpStopMmpCmd) IsNot Nothing Then MapWinIntf.Toolbar.RemoveButton(MmpStopMmpCmd)
            MmpObj = Nothing
            GC.Collect()
        End Try

        ' This is reached only when the Try block finished without an Exit Function.
        GenerateAndAddMmpRiskLayers = True

    End Function

    ' The plan's name for the field's first primary crop of the plan year, "" when it has none.
    Private Function GetMmpPrimaryCropName(ByVal PlanFileObj As MMP.PlanFile, ByVal RowNum As Integer, ByVal YrNum As Integer) As String
        Dim p As Integer, f As Integer
        ' The result is also "" when the first matching crop row names a CropDef missing from the
        ' CropDef table; later crop rows are not tried.
        GetMmpPrimaryCropName = ""
        For p = 0 To PlanFileObj.RowCount("Crop") - 1
            ' A crop row matches when its Field equals the field row's Field, its CropYrNum equals
            ' the plan year, its CropDef is not empty and it is primary.
            If PlanFileObj.Value("Field", RowNum, "Field") = PlanFileObj.Value("Crop", p, "Field") AndAlso _
                    Val(PlanFileObj.Value("Crop", p, "CropYrNum").ToString) = YrNum AndAlso _
                    PlanFileObj.Value("Crop", p, "CropDef").ToString <> "" AndAlso CBool(PlanFileObj.Value("Crop", p, "IsPrimary")) Then
                For f = 0 To PlanFileObj.RowCount("CropDef") - 1
                    If PlanFileObj.Value("Crop", p, "CropDef") = PlanFileObj.Value("CropDef", f, "CropDef") Then
                        Return PlanFileObj.Value("CropDef", f, "Name").ToString
                    End If
                Next
                Exit Function
            End If
        Next
    End Function

    ' Feet from the field to water: its DIST_WATER, else the nearest IS_WATER = "Y" shape of any layer; -1 when none.
    Private Function GetFieldDistToWater(ByVal FldsLyrObj As MapWinGIS.Shapefile, ByVal FldID As Integer, ByVal DistCol As Integer) As Double
        Dim L As Integer, h As Integer, j As Integer, WaterCol As Integer, Sf As MapWinGIS.Shapefile, Best As Double = -1, D As Double
        ' A numeric DIST_WATER cell is returned unchanged. Otherwise every shapefile layer that
        ' has an IS_WATER column is searched.
        If DistCol >= 0 AndAlso IsNumeric(FldsLyrObj.CellValue(DistCol, FldID)) Then Return CDbl(FldsLyrObj.CellValue(DistCol, FldID))
        For L = 0 To MapWinIntf.Layers.NumLayers - 1
            h = MapWinIntf.Layers.GetHandle(L)
            If Not LayerIsShapefile(h) Then Continue For
            Sf = MapWinIntf.Layers(h).GetObject
            WaterCol = FindShpCol(Sf, "IS_WATER")
            If WaterCol < 0 Then Continue For
            For j = 0 To Sf.NumShapes - 1
                If UCase(CStr(Sf.CellValue(WaterCol, j))) = "Y" Then
                    D = ShapeDistance(FldsLyrObj.Shape(FldID), Sf.Shape(j))
                    ' Best starts at -1, meaning no water found, so the first water shape always
                    ' sets it.
                    If Best < 0 Or D < Best Then Best = D
                End If
            Next
        Next
        ' Map units are divided by 0.3048 and rounded, so 30.48 gives 100.
        GetFieldDistToWater = If(Best < 0, -1, Math.Round(Best / 0.3048))
    End Function

    ' The practice codes of the practices on or touching the field (practices that clip fields only touch them).
    Private Function GetFieldPracticeCodes(ByVal FldShp As MapWinGIS.Shape) As String
        Dim L As Integer, h As Integer, j As Integer, CodeCol As Integer, Sf As MapWinGIS.Shapefile, Code As String
        Dim Codes As New List(Of String)
        For L = 0 To MapWinIntf.Layers.NumLayers - 1
            h = MapWinIntf.Layers.GetHandle(L)
            If Not IsPracticeLayer(h) Then Continue For
            Sf = MapWinIntf.Layers(h).GetObject
            CodeCol = FindShpCol(Sf, "PRAC_CODE")
            For j = 0 To Sf.NumShapes - 1
                Code = Trim(CStr(Sf.CellValue(CodeCol, j)))
                ' A distance under 1 map unit counts as touching. Each code is kept once, in layer
                ' order and then row order, and joined with spaces, e.g. "A B".
                If Code <> "" AndAlso Not Codes.Contains(Code) AndAlso ShapeDistance(FldShp, Sf.Shape(j)) < 1 Then Codes.Add(Code)
            Next
        Next
        GetFieldPracticeCodes = String.Join(" ", Codes.ToArray())
    End Function

    ' Distance in map units between two shapes: 0 when they overlap, else the shortest vertex-to-segment distance.
    Private Function ShapeDistance(ByVal A As MapWinGIS.Shape, ByVal B As MapWinGIS.Shape) As Double
        ' Overlapping shapes return 0 before any vertex checks run.
        If ShapeHasPoints(MapWinGeoProc.SpatialOperations.Intersection(A, B)) Then Return 0
        ' Both directions are needed. Checking only A's vertices against B's segments misses the
        ' case where a vertex of B is nearest to the middle of a segment of A.
        ShapeDistance = Math.Min(VertexToSegmentDistance(A, B), VertexToSegmentDistance(B, A))
    End Function

    ''' <summary>
    ''' Returns the smallest distance from any vertex of A to any segment of B, or Double.MaxValue
    ''' when either shape has no points.
    ''' </summary>
    Private Function VertexToSegmentDistance(ByVal A As MapWinGIS.Shape, ByVal B As MapWinGIS.Shape) As Double
        Dim i As Integer, j As Integer, p As Integer, P0 As MapWinGIS.Point, Q1 As MapWinGIS.Point, Q2 As MapWinGIS.Point
        Dim dx As Double, dy As Double, t As Double, Starts As New List(Of Integer)
        VertexToSegmentDistance = Double.MaxValue
        ' Starts lists the first point index of each part, so no segment ever joins the last point
        ' of one part to the first point of the next.
        For p = 0 To B.NumParts - 1
            Starts.Add(B.Part(p))
        Next
        For i = 0 To A.numPoints - 1
            P0 = A.Point(i)
            For j = 0 To B.numPoints - 1
                Q1 = B.Point(j)
                ' At the last point of a part or of the shape, Q2 = Q1, and the segment shrinks to
                ' that single point.
                Q2 = If(j + 1 < B.numPoints AndAlso Not Starts.Contains(j + 1), B.Point(j + 1), Q1)
                dx = Q2.x - Q1.x : dy = Q2.y - Q1.y
                ' t is P0's projection onto the segment, clamped to 0..1. For P0 (2,1), Q1 (0,0)
                ' and Q2 (4,0), t = 8/16 = 0.5, the nearest point is (2,0) and the distance is 1.
                t = If(dx = 0 And dy = 0, 0, Math.Max(0, Math.Min(1, ((P0.x - Q1.x) * dx + (P0.y - Q1.y) * dy) / (dx * dx + dy * dy))))
                VertexToSegmentDistance = Math.Min(VertexToSegmentDistance, Math.Sqrt((Q1.x + t * dx - P0.x) ^ 2 + (Q1.y + t * dy - P0.y) ^ 2))
            Next
        Next
    End Function

    ' Sets cells of one row from pairs of column name and value.
    Private Sub SetShpCells(ByVal ShpF As MapWinGIS.Shapefile, ByVal ShpNum As Integer, ByVal ParamArray NamesAndValues() As Object)
        ' Pairs are read two at a time. A trailing name with no value is ignored, because the loop
        ' stops at Length - 2.
        For i As Integer = 0 To NamesAndValues.Length - 2 Step 2
            ShpF.EditCellValue(FindShpCol(ShpF, CStr(NamesAndValues(i))), ShpNum, NamesAndValues(i + 1))
        Next
    End Sub

    ' A red octagon for the stop button.
    Private Function StopSignPicture() As Drawing.Bitmap
        Dim Bmp As New Drawing.Bitmap(16, 16), Pts(7) As Drawing.PointF
        For a As Integer = 0 To 7
            ' Eight points lie on a circle of radius 7.5 centred at (7.5, 7.5), starting at 22.5°
            ' and spaced 45° apart, so the octagon has a flat top, bottom and sides.
            Pts(a) = New Drawing.PointF(CSng(7.5 + 7.5 * Math.Cos((a + 0.5) * Math.PI / 4)), CSng(7.5 + 7.5 * Math.Sin((a + 0.5) * Math.PI / 4)))
        Next
        Using g As Drawing.Graphics = Drawing.Graphics.FromImage(Bmp)
            g.FillPolygon(Drawing.Brushes.Red, Pts)
        End Using
        StopSignPicture = Bmp
    End Function

End Class
