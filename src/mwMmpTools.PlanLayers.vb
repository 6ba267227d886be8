' Builds per-year polygon shapefiles from an MMP nutrient-management plan and adds them to the
' open MapWindow project. One set holds manure applications and the other holds primary crops.
' Both functions follow the same path. They check the project's fields layer, open the plan
' through the MMP COM application, and create one shapefile per plan year. They copy each matching
' field polygon into the right year's file, save and close the files, then add them as layers with
' only the first year visible. Each function returns False with a message in ErrMsg on any early
' exit. The MMP object is released in a Finally block whichever way the function leaves.
Option Strict Off
Option Explicit On

Imports System.IO

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Creates one manure-application shapefile per plan year. A field appears in a year's file
    ''' when the plan has at least one ManureApp row for that field in that crop year. Setback areas
    ''' are cut out of the field polygon first.
    ''' </summary>
    Private Function GenerateAndAddMmpManureAppLayers(ByRef ErrMsg As String) As Boolean

        Dim MmpManureAppLyr As Integer, ManureAppLyr As MapWindow.Interfaces.Layer
        Dim FldsLyrObj As MapWinGIS.Shapefile, FldLyrFldsMwShpIDCol As Integer
        Dim FldLyrFldNameCol As Integer, FldLyrSubFldNamCol As Integer
        Dim ManureAppShpfileName() As String
        Dim ManureAppShpfileObj() As MapWinGIS.Shapefile, ManureAppFldShpIDCol As Integer
        Dim FldShp As MapWinGIS.Shape
        Dim RowNum As Integer
        Dim SetbacksLyrObj As MapWinGIS.Shapefile, SetbackNum As Integer
        Dim p As Integer, s As Integer
        Dim FldID As Integer

        Dim MmpObj As MMP.Application, PlanFileObj As MMP.PlanFile, PlanFileName As String
        Dim YrNum As Integer, MaxYrs As Integer, LastStartYr As Integer

        ErrMsg = ""

        ' The result stays False until the last line, so every Exit Function below reports failure
        ' with ErrMsg already set.
        GenerateAndAddMmpManureAppLayers = False

        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        FldsLyrObj = MapWinIntf.Layers(GetFieldsHandle()).GetObject
        ' FindShpCol gives a negative index for a missing column, which the test below treats as
        ' an invalid fields layer.
        FldLyrFldsMwShpIDCol = FindShpCol(FldsLyrObj, "MWShapeID")
        FldLyrFldNameCol = FindShpCol(FldsLyrObj, "FIELD_NAME")
        FldLyrSubFldNamCol = FindShpCol(FldsLyrObj, "SUBFLD_NAM")
        If FldLyrFldsMwShpIDCol < 0 Or FldLyrFldNameCol < 0 Or FldLyrSubFldNamCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If

        If GetNumFields() = 0 Then
            ErrMsg = "Project's fields layer does not have any fields."
            Exit Function
        End If

        PlanFileName = GetMmpPlanFileOrDefault()
        If Not File.Exists(PlanFileName) Then
            ErrMsg = "Can't find MMP plan file:" & vbCrLf & vbCrLf & PlanFileName
            Exit Function
        End If

        ' A COMException here means the MMP application could not be created, and is reported as
        ' MMP not being installed.
        Try
            MmpObj = New MMP.Application
        Catch ex As System.Runtime.InteropServices.COMException
            ErrMsg = "MMP is not installed."
            Exit Function
        End Try

        ' Because of this Finally, the COM object is released and collected even when an Exit
        ' Function inside the Try returns early.
        Try
            Try
                PlanFileObj = MmpObj.OpenPlanFile(PlanFileName, "")
            Catch ex As Exception
                ErrMsg = "Unable to open MMP plan file:" & vbCrLf & vbCrLf & PlanFileName
                Exit Function
            End Try

            ' A zero start year is taken to mean the plan's start date was never filled in. The
            ' value is later used to build file names.
            LastStartYr = CInt(PlanFileObj.Value("Operation", 0, "StartCrpYr"))
            If LastStartYr = 0 Then
                ErrMsg = "MMP plan's starting year and month are not set."
                Exit Function
            End If

            If PlanFileObj.RowCount("ManureApp") = 0 Then
                ErrMsg = "MMP plan does not have any manure applications."
                Exit Function
            End If

            MaxYrs = CInt(PlanFileObj.Value("PlanInfo", 0, "PlanYears"))

            ' Arrays are sized MaxYrs + 1 so they can be indexed by plan year 1..MaxYrs, and index
            ' 0 stays unused.
            ReDim Preserve ManureAppShpfileName(MaxYrs), ManureAppShpfileObj(MaxYrs)

            ' The calendar year in the name is start year plus plan year minus one. For example,
            ' StartCrpYr 2010 and PlanYears 3 give MMP_2010, MMP_2011 and MMP_2012 beside the
            ' project file.
            For YrNum = 1 To MaxYrs
                ManureAppShpfileName(YrNum) = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName) & _
                        System.IO.Path.DirectorySeparatorChar & "MMP_" & (LastStartYr + YrNum - 1) & _
                        "_Manure_Apps.shp"
                ' Every year's name is checked before any file is created, so an existing file
                ' stops the run without leaving a partial set.
                If File.Exists(ManureAppShpfileName(YrNum)) Then
                    ErrMsg = "At least one annual manure app shapefile already exists." & vbCrLf & _
                            vbCrLf & ManureAppShpfileName(YrNum)
                    Exit Function
                End If
            Next

            For YrNum = 1 To MaxYrs
                ManureAppShpfileObj(YrNum) = New MapWinGIS.Shapefile
                ManureAppShpfileObj(YrNum).CreateNew(ManureAppShpfileName(YrNum), MapWinGIS.ShpfileType.SHP_POLYGON)
                AddShpCol(ManureAppShpfileObj(YrNum), "MWShapeID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
                AddShpCol(ManureAppShpfileObj(YrNum), "FLD_SHPID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
            Next
            ' Every year's file gets its columns in the same order, so the index found in year 1
            ' is used for all years.
            ManureAppFldShpIDCol = FindShpCol(ManureAppShpfileObj(1), "FLD_SHPID")

            ' FldID serves both as the shape index and as the attribute row in the fields layer.
            For FldID = 0 To GetNumFields() - 1
                RowNum = GetMmpFieldRowNum(PlanFileObj, FldsLyrObj.CellValue(FldLyrFldNameCol, FldID), _
                                           FldsLyrObj.CellValue(FldLyrSubFldNamCol, FldID))
                ' A negative row means the field/subfield pair was not found in the plan's Field
                ' table, so the field is left out of every year.
                If RowNum < 0 Then GoTo NextFldID

                FldShp = FldsLyrObj.Shape(FldID)

                ' FldShp accumulates the differences. Each setback that overlaps the field is
                ' subtracted in turn, and a setback with no overlap leaves the shape unchanged.
                If GetSetbacksHandle() >= 0 Then
                    SetbacksLyrObj = MapWinIntf.Layers(GetSetbacksHandle()).GetObject
                    For SetbackNum = 0 To SetbacksLyrObj.NumShapes - 1
                        If ShapeHasPoints(MapWinGeoProc.SpatialOperations.Intersection(FldShp, SetbacksLyrObj.Shape(SetbackNum))) Then
                            FldShp = MapWinGeoProc.SpatialOperations.Difference(FldShp, SetbacksLyrObj.Shape(SetbackNum))
                        End If
                    Next
                End If

                ' At most one shape per field per year is written. The first ManureApp row for
                ' this field in year YrNum inserts it, and the GoTo skips any further rows for
                ' that year.
                For YrNum = 1 To MaxYrs
                    For p = 0 To PlanFileObj.RowCount("ManureApp") - 1
                        If PlanFileObj.Value("Field", RowNum, "Field") = PlanFileObj.Value("ManureApp", p, "Field") Then
                            ' CropYrNum is converted to a number before comparing it with the
                            ' loop's year.
                            If CDbl(PlanFileObj.Value("ManureApp", p, "CropYrNum").ToString) = YrNum Then
                                ' Inserting at index NumShapes appends the shape, and s is then
                                ' the row whose FLD_SHPID is set to the source field's MWShapeID.
                                s = ManureAppShpfileObj(YrNum).NumShapes
                                ManureAppShpfileObj(YrNum).EditInsertShape(FldShp, s)
                                ManureAppShpfileObj(YrNum).EditCellValue(ManureAppFldShpIDCol, s, _
                                        FldsLyrObj.CellValue(FldLyrFldsMwShpIDCol, FldID))
                                GoTo NextYrNum
                            End If
                        End If
                    Next
NextYrNum:
                Next
NextFldID:
            Next FldID

            ' Files take the project's projection only when one is set. StopEditingShapes(True,
            ' True) writes the edits before each file is closed.
            With MapWinIntf.Project
                For YrNum = 1 To MaxYrs
                    If .ProjectProjection <> "" Then
                        ManureAppShpfileObj(YrNum).Projection = .ProjectProjection
                    End If
                    ManureAppShpfileObj(YrNum).StopEditingShapes(True, True)
                    ManureAppShpfileObj(YrNum).Close()
                Next YrNum
            End With

            ' All new layers start hidden. Only the first plan year is turned on and made the
            ' current layer below.
            For YrNum = 1 To MaxYrs
                'add layer to project
                ManureAppLyr = MapWinIntf.Layers.Add(ManureAppShpfileName(YrNum))
                ManureAppLyr.Visible = False
                'set layer properties
                ManureAppLyr.DrawFill = True
                ManureAppLyr.Color = Drawing.Color.BurlyWood
                ManureAppLyr.OutlineColor = Drawing.Color.BurlyWood
                ManureAppLyr.LineOrPointSize = 1
                ManureAppLyr.ShapeLayerFillTransparency = 0.3
                ManureAppLyr.Name = System.IO.Path.GetFileNameWithoutExtension(ManureAppShpfileName(YrNum))
                'move up the layer list
                ManureAppLyr.MoveTo(MapWinIntf.Layers.NumLayers - YrNum, 0)
                If YrNum = 1 Then
                    MmpManureAppLyr = ManureAppLyr.Handle
                    ManureAppLyr.Visible = True
                End If
            Next

            MapWinIntf.Layers.CurrentLayer = MmpManureAppLyr
            ' The project is saved so the new layers stay in it.
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        Finally
            ' Runs on success and on every early exit after the MMP object was created.
            MmpObj = Nothing
            GC.Collect()
        End Try

        GenerateAndAddMmpManureAppLayers = True

    End Function

    ''' <summary>
    ''' Creates one crop shapefile per plan year. Each field gets the first primary crop the plan
    ''' gives it in that year. Fields are tagged with a crop group code 1–8, which drives a per-year
    ''' color scheme and a label file. Setbacks are not cut out here.
    ''' </summary>
    Private Function GenerateAndAddMmpCropLayers(ByRef ErrMsg As String) As Boolean

        Dim MmpCropLyr As Integer, CropLyr As MapWindow.Interfaces.Layer
        Dim FldsLyrObj As MapWinGIS.Shapefile
        Dim FldsLyrFldsMwShpIDCol As Integer, FldLyrFldLblCol As Integer
        Dim FldLyrFldNameCol As Integer, FldLyrSubFldNamCol As Integer
        Dim CropShpfileName() As String
        Dim CropShpfileObj() As MapWinGIS.Shapefile, CropFldShpIDCol As Integer
        Dim CropFldLblCol As Integer, CropGroupCodeCol As Integer
        Dim CropGroupNameCol As Integer, CropDefCol As Integer
        Dim CropNameCol As Integer
        Dim f As Integer, FldShp As MapWinGIS.Shape
        Dim RowNum As Integer, cLnum As Integer
        Dim YrNum As Integer
        Dim p As Integer, s As Integer
        Dim FldID As Integer

        Dim MmpObj As MMP.Application, PlanFileObj As MMP.PlanFile, PlanFileName As String
        Dim MaxYrs As Integer, LastStartYr As Integer
        ' Names and colors are indexed 0–7, while the group codes stored in the shapefile run 1–8.
        ' Code c is therefore looked up at index c - 1.
        Dim c As Integer, ClassifiedCategoryName(7) As String
        Dim CropScheme As MapWinGIS.ShapefileColorScheme
        Dim CropBreak As MapWinGIS.ShapefileColorBreak
        Dim GroupColor As Drawing.Color
        ' The first index is the plan year and the second is the group code. Index 0 is unused in
        ' both. A true entry means that code occurs in that year. It is sized to the plan's years
        ' once they are read.
        Dim UsedCropGroupArray(10, 8) As Boolean
        Dim ClassifiedCategoryColor(7) As Drawing.Color

        ClassifiedCategoryName(0) = "Corn grain"
        ClassifiedCategoryName(1) = "Corn silage"
        ClassifiedCategoryName(2) = "Soybean"
        ClassifiedCategoryName(3) = "Small grain"
        ClassifiedCategoryName(4) = "Alfalfa"
        ClassifiedCategoryName(5) = "Grass-legume"
        ClassifiedCategoryName(6) = "Grass"
        ClassifiedCategoryName(7) = "Other"
        ClassifiedCategoryColor(0) = Color.Green
        ClassifiedCategoryColor(1) = Color.Olive
        ClassifiedCategoryColor(2) = Color.Maroon
        ClassifiedCategoryColor(3) = Color.Navy
        ClassifiedCategoryColor(4) = Color.Purple
        ClassifiedCategoryColor(5) = Color.Teal
        ClassifiedCategoryColor(6) = Color.Lime
        ClassifiedCategoryColor(7) = Color.Gray

        ErrMsg = ""

        GenerateAndAddMmpCropLayers = False

        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        FldsLyrObj = MapWinIntf.Layers(GetFieldsHandle()).GetObject
        FldsLyrFldsMwShpIDCol = FindShpCol(FldsLyrObj, "MWShapeID")
        FldLyrFldNameCol = FindShpCol(FldsLyrObj, "FIELD_NAME")
        FldLyrSubFldNamCol = FindShpCol(FldsLyrObj, "SUBFLD_NAM")
        If FldsLyrFldsMwShpIDCol < 0 Or FldLyrFldNameCol < 0 Or FldLyrSubFldNamCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If

        ' FIELD_LBL is optional. When it is absent the crop files' label column is left empty.
        FldLyrFldLblCol = FindShpCol(FldsLyrObj, "FIELD_LBL")

        If GetNumFields = 0 Then
            ErrMsg = "Project's fields layer does not have any fields."
            Exit Function
        End If

        PlanFileName = GetMmpPlanFileOrDefault()
        If Not File.Exists(PlanFileName) Then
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

            LastStartYr = CInt(PlanFileObj.Value("Operation", 0, "StartCrpYr"))
            If LastStartYr = 0 Then
                ErrMsg = "MMP plan's starting year and month are not set."
                Exit Function
            End If

            MaxYrs = CInt(PlanFileObj.Value("PlanInfo", 0, "PlanYears"))

            ReDim Preserve CropShpfileName(MaxYrs), CropShpfileObj(MaxYrs)
            ' ReDim without Preserve clears every flag. The array becomes [year 0..MaxYrs, code
            ' 0..8], with row 0 and column 0 unused.
            ReDim UsedCropGroupArray(MaxYrs, 8)

            For YrNum = 1 To MaxYrs
                CropShpfileName(YrNum) = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName) & _
                        System.IO.Path.DirectorySeparatorChar & "MMP_" & (LastStartYr + YrNum - 1) & _
                        "_Crops.shp"
                If File.Exists(CropShpfileName(YrNum)) Then
                    ErrMsg = "At least one crop shapefile already exists." & vbCrLf & _
                            vbCrLf & CropShpfileName(YrNum)
                    Exit Function
                End If
            Next

            For YrNum = 1 To MaxYrs
                CropShpfileObj(YrNum) = New MapWinGIS.Shapefile
                CropShpfileObj(YrNum).CreateNew(CropShpfileName(YrNum), MapWinGIS.ShpfileType.SHP_POLYGON)
                AddShpCol(CropShpfileObj(YrNum), "MWShapeID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
                AddShpCol(CropShpfileObj(YrNum), "FLD_SHPID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
                ' The widths set here bound the text stored. GROUP_NAME at 12 characters holds the
                ' longest name in the list above.
                AddShpCol(CropShpfileObj(YrNum), "FIELD_LBL", MapWinGIS.FieldType.STRING_FIELD, 23, 0)
                AddShpCol(CropShpfileObj(YrNum), "GROUP_CODE", MapWinGIS.FieldType.INTEGER_FIELD, 2, 0)
                AddShpCol(CropShpfileObj(YrNum), "GROUP_NAME", MapWinGIS.FieldType.STRING_FIELD, 12, 0)
                AddShpCol(CropShpfileObj(YrNum), "CROP_DEF", MapWinGIS.FieldType.INTEGER_FIELD, 4, 0)
                AddShpCol(CropShpfileObj(YrNum), "CROP_NAME", MapWinGIS.FieldType.STRING_FIELD, 25, 0)
            Next
            ' Column indexes are read from year 1, because every year's file was built with the
            ' same columns in the same order.
            CropFldShpIDCol = FindShpCol(CropShpfileObj(1), "FLD_SHPID")
            CropFldLblCol = FindShpCol(CropShpfileObj(1), "FIELD_LBL")
            CropGroupCodeCol = FindShpCol(CropShpfileObj(1), "GROUP_CODE")
            CropGroupNameCol = FindShpCol(CropShpfileObj(1), "GROUP_NAME")
            CropDefCol = FindShpCol(CropShpfileObj(1), "CROP_DEF")
            CropNameCol = FindShpCol(CropShpfileObj(1), "CROP_NAME")

            For FldID = 0 To GetNumFields() - 1
                RowNum = GetMmpFieldRowNum(PlanFileObj, FldsLyrObj.CellValue(FldLyrFldNameCol, FldID), _
                                           FldsLyrObj.CellValue(FldLyrSubFldNamCol, FldID))
                If RowNum < 0 Then GoTo NextFldID

                FldShp = FldsLyrObj.Shape(FldID)

                For YrNum = 1 To MaxYrs
                    For p = 0 To PlanFileObj.RowCount("Crop") - 1
                        If PlanFileObj.Value("Field", RowNum, "Field") = PlanFileObj.Value("Crop", p, "Field") Then
                            ' Crop rows for other plan years are skipped, and the next crop row is
                            ' tried.
                            If (CDbl(PlanFileObj.Value("Crop", p, "CropYrNum").ToString) <> YrNum) Then GoTo NextcLNum
                            ' cLnum is 1 only when the crop row names a crop definition. Rows
                            ' without one, or rows not marked IsPrimary, are skipped.
                            If ((PlanFileObj.Value("Crop", p, "CropDef").ToString) = "") Then
                                cLnum = 0
                            Else
                                cLnum = 1
                            End If
                            If cLnum = 0 OrElse Not CBool(PlanFileObj.Value("Crop", p, "IsPrimary")) Then
                                GoTo NextcLNum
                            End If
                            s = CropShpfileObj(YrNum).NumShapes
                            ' The whole field polygon is appended, without setback cutting. The
                            ' field's MWShapeID and, when present, its label are then copied onto
                            ' the new row.
                            CropShpfileObj(YrNum).EditInsertShape(FldShp, s)
                            CropShpfileObj(YrNum).EditCellValue(CropFldShpIDCol, s, _
                                    FldsLyrObj.CellValue(FldsLyrFldsMwShpIDCol, FldID))
                            If FldLyrFldLblCol >= 0 Then
                                CropShpfileObj(YrNum).EditCellValue(CropFldLblCol, s, _
                                        FldsLyrObj.CellValue(FldLyrFldLblCol, FldID))
                            End If
                            ' Looks up the crop row's CropDef in the CropDef table to fill
                            ' CROP_DEF and CROP_NAME and to work out the group.
                            For f = 0 To PlanFileObj.RowCount("CropDef") - 1
                                If PlanFileObj.Value("Crop", p, "CropDef") = _
                                        PlanFileObj.Value("CropDef", f, "CropDef") Then
                                    CropShpfileObj(YrNum).EditCellValue(CropDefCol, s, _
                                            PlanFileObj.Value("Crop", p, "CropDef"))
                                    CropShpfileObj(YrNum).EditCellValue(CropNameCol, s, _
                                            PlanFileObj.Value("CropDef", f, "Name"))
                                    ' When ToMaxCrop is null, the group code and name stay unset.
                                    ' The shape then matches no color break, because breaks only
                                    ' cover codes 1–8.
                                    If Not (IsDBNull(PlanFileObj.Value("CropDef", f, "ToMaxCrop"))) Then
                                        ' Maps ToMaxCrop codes to groups 1–8. For example, 19
                                        ' gives c = 2, stored with GROUP_NAME "Corn silage" from
                                        ' index 1. Any unlisted code falls into 8, "Other".
                                        Select Case PlanFileObj.Value("CropDef", f, "ToMaxCrop")
                                            Case 1 'Corn
                                                c = 1
                                            Case 19 'Corn silage
                                                c = 2
                                            Case 2 'Soybeans
                                                c = 3
                                            Case 3, 4, 5, 13 'barley, wht_sr, wht_wr, oats, Triticale
                                                c = 4
                                            Case 18 'alfalfa
                                                c = 5
                                            Case 16 'tall fescue
                                                c = 6
                                            Case 17 'Ky. Bluegrass
                                                c = 7
                                            Case Else
                                                c = 8
                                        End Select
                                        ' Marks the group as present in this year, so that year's
                                        ' color scheme gets a break for it.
                                        UsedCropGroupArray(YrNum, c) = True
                                        CropShpfileObj(YrNum).EditCellValue(CropGroupCodeCol, s, c)
                                        CropShpfileObj(YrNum).EditCellValue(CropGroupNameCol, s, ClassifiedCategoryName(c - 1))
                                    End If
                                    ' The first matching CropDef row ends the search. Control then
                                    ' skips to the next year, whether or not a definition was
                                    ' found.
                                    GoTo NextcRowNum
                                End If
                            Next f
NextcRowNum:
                            ' Only one primary crop is written per field per year, so the
                            ' remaining crop rows for this year are ignored.
                            GoTo NextYrNum
                        End If
NextcLNum:
                    Next p

NextYrNum:
                Next YrNum
NextFldID:
            Next FldID

            With MapWinIntf.Project
                For YrNum = 1 To MaxYrs
                    If .ProjectProjection <> "" Then
                        CropShpfileObj(YrNum).Projection = .ProjectProjection
                    End If
                    CropShpfileObj(YrNum).StopEditingShapes(True, True)
                    CropShpfileObj(YrNum).Close()
                    ' A .lbl file with the same base name is written next to each closed
                    ' shapefile. It gets the label and crop-name column indexes plus one, with
                    ' Arial 11.25 black text.
                    CreateLabelFile(System.IO.Path.ChangeExtension(CropShpfileName(YrNum), ".lbl"), CropFldLblCol + 1, CropNameCol + 1, "Arial", "11.25", Color.Black, 1)
                Next YrNum
            End With

            For YrNum = 1 To MaxYrs
                'add layer to project
                CropLyr = MapWinIntf.Layers.Add(CropShpfileName(YrNum))
                CropLyr.Visible = False
                'set layer properties
                CropLyr.Color = Drawing.Color.Black
                CropLyr.DrawFill = True
                CropLyr.LineOrPointSize = 1
                CropLyr.OutlineColor = Drawing.Color.Black
                CropLyr.ShapeLayerFillTransparency = 0.3
                CropLyr.Name = System.IO.Path.GetFileNameWithoutExtension(CropShpfileName(YrNum))
                'move up the layer list
                CropLyr.MoveTo(MapWinIntf.Layers.NumLayers - YrNum, 0)
                'set colors
                CropScheme = New MapWinGIS.ShapefileColorScheme
                CropScheme.FieldIndex = CropGroupCodeCol
                CropScheme.Key = ""
                ' Breaks are added only for groups that occur in this year, so the legend lists
                ' just the crops present.
                For c = 1 To 8
                    If UsedCropGroupArray(YrNum, c) Then
                        CropBreak = New MapWinGIS.ShapefileColorBreak
                        CropBreak.Caption = ClassifiedCategoryName(c - 1)
                        CropBreak.StartValue = c
                        CropBreak.EndValue = c
                        GroupColor = ClassifiedCategoryColor(c - 1)
                        ' RGB packs red in the low byte and blue in the high byte. For example,
                        ' Navy (0, 0, 128) becomes 128 × 65536 = 8388608, converted to UInt32 for
                        ' MapWinGIS.
                        CropBreak.StartColor = System.Convert.ToUInt32(RGB(GroupColor.R, GroupColor.G, GroupColor.B))
                        CropBreak.EndColor = CropBreak.StartColor
                        CropScheme.Add(CropBreak)
                    End If
                Next
                CropLyr.ColoringScheme = CropScheme
                ' As with the manure layers, only the first year's layer is shown, and its handle
                ' becomes the current layer before the project is saved.
                If YrNum = 1 Then
                    MmpCropLyr = CropLyr.Handle
                    CropLyr.Visible = True
                End If
            Next

            MapWinIntf.Layers.CurrentLayer = MmpCropLyr
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        Finally
            MmpObj = Nothing
            GC.Collect()
        End Try

        ' Reached only when no check exited early, so True means all year files were created and
        ' added as layers.
        GenerateAndAddMmpCropLayers = True

    End Function

End Class
