' Imports conservation practice shapes from another shapefile into a map layer, adds soils and
' watershed layers with label files, and builds new feature layers, including ones filled with
' flooded soil polygons. ImportPracticeShapefile works out which column scheme the source uses and
' reprojects it when it can. It then lets the user pick rows in a dialog, appends the chosen
' shapes and attributes to the target layer, and recalculates fields. ClipAndAddSoils buffers the
' fields layer, clips a soils file to it and passes the result to AddSoilsLayer.
' AddSoilFeatureLayer has CreateAndAddFeatureLayer make an empty layer, then reads it back from
' the last layer position and copies matching soil polygons into it.
Option Explicit On

Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports MapWindow.Interfaces
Imports MapWinGIS
Imports MapWinGeoProc
Imports MapWinGeoProc.Enumerations
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

#Region "Variables"

    ''' <summary>
    ''' Limits the NOTES text copied during import and also sets the NOTES column width in new
    ''' feature layers, so imported notes always fit the column.
    ''' </summary>
    Private Const MaxNotesLen As Integer = 100

#End Region

#Region "Import Practice Shapefile"

    ''' <summary>
    ''' Returns True once the dialog is confirmed and the selected rows have been processed, and
    ''' False on any early exit or cancel. NumSelPracs counts the rows the user picked, while
    ''' NumImpPracs counts only the shapes that were actually inserted. Rows rejected by the clip
    ''' check or by a failed insert make NumImpPracs smaller than NumSelPracs. LayerHandle must name
    ''' a shapefile layer, because its object is used as a Shapefile.
    ''' </summary>
    Private Function ImportPracticeShapefile(ByVal ShpFileName As String, _
        ByVal LayerHandle As Integer, _
        ByRef NumImpPracs As Integer, _
        ByRef NumSelPracs As Integer, _
        ByRef ErrMsg As String) As Boolean

        Dim PracNmCol, RowNum As Integer
        Dim SbDistCol As Integer
        Dim PracCdCol As Integer
        Dim PlanAmtCol As Integer
        Dim PlanDateCol As Integer
        Dim AppAmtCol As Integer
        Dim AppDateCol As Integer
        Dim NotesCol As Integer
        Dim ImportPracticesSHP As New MapWinGIS.Shapefile
        Dim uf As ImportPracticesForm

        Dim psfReproj As New MapWinGIS.Shapefile

        Dim SrcPrj, DestPrj As String
        Dim PracNm As String
        Dim lIndex As Integer
        Dim PracLblCol As Integer
        Dim PracNmCol2 As Integer
        Dim PracCdCol2 As Integer
        Dim SbDistCol2 As Integer
        Dim ClipFldCol2 As Integer
        Dim NotesCol2 As Integer
        Dim AppAmtCol2 As Integer
        Dim AppDateCol2 As Integer
        Dim PlanAmtCol2 As Integer
        Dim PlanDateCol2 As Integer

        Dim RetVal As Boolean = False
        ErrMsg = ""
        NumImpPracs = 0

        If ImportPracticesSHP.Open(ShpFileName, Nothing) = False Then
            ErrMsg = "Unable to open import shapefile."
            GoTo ExitImportPracticeShapefile
        End If

        Dim LayerSHP As MapWinGIS.Shapefile

        LayerSHP = MapWinIntf.Layers.Item(LayerHandle).GetObject()

        ' Shapes are inserted into the target layer as they are, so point, line and polygon types
        ' must match exactly.
        If ImportPracticesSHP.ShapefileType <> LayerSHP.ShapefileType Then
            ImportPracticesSHP.Close()
            ErrMsg = "Import shapefile's type does not match selected layer's type."
            GoTo ExitImportPracticeShapefile
        End If

        If ImportPracticesSHP.NumShapes = 0 Then
            ImportPracticesSHP.Close()
            ErrMsg = "Import shapefile does not contain any shapes."
            GoTo ExitImportPracticeShapefile
        End If

        Dim NoPrj As Boolean = False
        ' Three column schemes are tried in order: PRAC_NAME/PRAC_CODE with full attributes, then
        ' PRACTICE_7/PRACTICE_C with different amount and date names, then bare NAME/CODE. Only
        ' the first scheme has SB_DIST. The third has no amounts, dates or notes, so those columns
        ' are set to -1 and skipped later.
        PracNmCol = FindShpCol(ImportPracticesSHP, "PRAC_NAME")
        If PracNmCol >= 0 Then
            SbDistCol = FindShpCol(ImportPracticesSHP, "SB_DIST")
            PracCdCol = FindShpCol(ImportPracticesSHP, "PRAC_CODE")
            PlanAmtCol = FindShpCol(ImportPracticesSHP, "PLAN_AMT")
            PlanDateCol = FindShpCol(ImportPracticesSHP, "PLAN_DATE")
            AppAmtCol = FindShpCol(ImportPracticesSHP, "APP_AMT")
            AppDateCol = FindShpCol(ImportPracticesSHP, "APP_DATE")
            NotesCol = FindShpCol(ImportPracticesSHP, "NOTES")
        Else
            PracNmCol = FindShpCol(ImportPracticesSHP, "PRACTICE_7")
            SbDistCol = -1

            If PracNmCol >= 0 Then
                PracCdCol = FindShpCol(ImportPracticesSHP, "PRACTICE_C")
                PlanAmtCol = FindShpCol(ImportPracticesSHP, "PLANNED_AM")
                PlanDateCol = FindShpCol(ImportPracticesSHP, "PLANNED_DA")
                AppAmtCol = FindShpCol(ImportPracticesSHP, "APPLIED_AM")
                AppDateCol = FindShpCol(ImportPracticesSHP, "APPLIED_DA")
                NotesCol = FindShpCol(ImportPracticesSHP, "NOTES")
            Else
                PracNmCol = FindShpCol(ImportPracticesSHP, "NAME")
                PracCdCol = FindShpCol(ImportPracticesSHP, "CODE")
                PlanAmtCol = -1
                PlanDateCol = -1
                AppAmtCol = -1
                AppDateCol = -1
                NotesCol = -1

                ' This applies only to the NAME/CODE scheme. With no projection there,
                ' reprojection is skipped and the coordinates are taken to be in the layer's own
                ' system already.
                If ImportPracticesSHP.Projection = "" Then
                    NoPrj = True
                End If
            End If
        End If

        ' Only name and code are required; every other source column is optional and is skipped
        ' later when it is -1.
        If PracNmCol < 0 Or PracCdCol < 0 Then
            ImportPracticesSHP.Close()
            ErrMsg = "Import shapefile does not have the expected PRAC_NAME/PRAC_CODE, PRACTICE_7/PRACTICE_C, or NAME/CODE columns."
            GoTo ExitImportPracticeShapefile
        End If

        Dim TmpPracFile As String = ""

        If ((ImportPracticesSHP.NumShapes > 0) And (NoPrj = False)) Then

            SrcPrj = ImportPracticesSHP.Projection
            ' A source without a projection is treated as longitude/latitude, so the
            ' ProjectShapefile call below still has a source projection.
            If SrcPrj = "" Then
                SrcPrj = LongLatProjection
            End If
            DestPrj = MapWinIntf.Project.ProjectProjection
            If DestPrj = "" Then
                ' This logic below assumes that if the project projection is empty,
                ' that the import shapefile is in longlat.  Project the first point
                ' to longlat to determine the UTM zone
                Dim x As Double = ImportPracticesSHP.Shape(0).Point(0).x
                Dim y As Double = ImportPracticesSHP.Shape(0).Point(0).y
                If SpatialReference.ProjectPoint(x, y, SrcPrj, LongLatProjection) = False Then
                    ImportPracticesSHP.Close()
                    ErrMsg = "Unable to project shapfile. Try setting project's projection (see File | Settings)."
                    GoTo ExitImportPracticeShapefile
                End If

                ' The longitude computed above picks the UTM zone, and that zone number is
                ' formatted into the UtmProjection template, which becomes the destination
                ' projection.
                Dim DestPrjZone As Integer = SpatialReference.GetUTMZone(x)
                DestPrj = String.Format(UtmProjection, DestPrjZone)
            End If
            ' On success psfReproj holds a reprojected copy on disk; its file name is kept in
            ' TmpPracFile so the Finally block can delete it.
            If SpatialReference.ProjectShapefile(SrcPrj, DestPrj, ImportPracticesSHP, psfReproj) = False Then
                ErrMsg = "Unable to project shapefile. Make sure it has projection file (.prj) and project's projection is correct (see File | Settings)."
                ImportPracticesSHP.Close()
                GoTo ExitImportPracticeShapefile
            End If


            ' From here on ImportPracticesSHP refers to the reprojected copy, so row indices, the
            ' dialog list and the final Close all apply to that copy.
            ImportPracticesSHP.Close()
            TmpPracFile = psfReproj.Filename
            ImportPracticesSHP = psfReproj

        End If

        'Find fields in the selected layer
        PracNmCol2 = FindShpCol(LayerSHP, "PRAC_NAME")
        ' A target column that is not found comes back as -1; the PRAC_LBL, NOTES, CLIP_FLD,
        ' amount and date writes below check for this before writing.
        PracCdCol2 = FindShpCol(LayerSHP, "PRAC_CODE")
        PracLblCol = FindShpCol(LayerSHP, "PRAC_LBL")
        SbDistCol2 = FindShpCol(LayerSHP, "SB_DIST")
        ClipFldCol2 = FindShpCol(LayerSHP, "CLIP_FLD")
        PlanAmtCol2 = FindShpCol(LayerSHP, "PLAN_AMT")
        PlanDateCol2 = FindShpCol(LayerSHP, "PLAN_DATE")
        AppAmtCol2 = FindShpCol(LayerSHP, "APP_AMT")
        AppDateCol2 = FindShpCol(LayerSHP, "APP_DATE")
        NotesCol2 = FindShpCol(LayerSHP, "NOTES")

        uf = New ImportPracticesForm
        Try
            With uf
                .MsgTitle = MmpMenu
                .LayerName = MapWinIntf.Layers.Item(LayerHandle).Name

                ' List entries are added in shape order, so a selected list index equals the
                ' source shape index used during the import. An applied date takes precedence over
                ' a planned date. For example, name Fence and code 382 with no dates gives "Fence
                ' (code 382)".
                For RowNum = 0 To ImportPracticesSHP.NumShapes - 1
                    PracNm = ImportPracticesSHP.CellValue(PracNmCol, RowNum) & " (code " & ImportPracticesSHP.CellValue(PracCdCol, RowNum)
                    If (AppDateCol >= 0) AndAlso (ImportPracticesSHP.CellValue(AppDateCol, RowNum).ToString <> "") Then
                        PracNm = PracNm & ", applied " & ImportPracticesSHP.CellValue(AppDateCol, RowNum) & ")"
                    ElseIf (PlanDateCol >= 0) AndAlso (ImportPracticesSHP.CellValue(PlanDateCol, RowNum).ToString <> "") Then
                        PracNm = PracNm & ", planned " & ImportPracticesSHP.CellValue(PlanDateCol, RowNum) & ")"
                    Else
                        PracNm &= ")"
                    End If
                    .PracListBox.Items.Add(PracNm)
                Next

                ' Clip is checked by default and stays checked when the group box is hidden, so
                ' polygon layers without CLIP_FLD still go through the clip check and
                ' CalcAndLabelFields(CalcSoilsIfClipped).
                .ClipRadioBtn.Checked = True
                ' The clip choice is offered only for polygon target layers that have a CLIP_FLD
                ' column.
                .ClipGroupBox.Visible = (((LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON) And (ClipFldCol2 >= 0)))

                ' On Cancel the GoTo still passes through Finally, which closes the source,
                ' deletes any temporary copy and disposes the form, and RetVal stays False.
                If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                    NumSelPracs = .PracListBox.SelectedIndices.Count

                    ' Each shape is appended at index NumShapes, so after a successful insert its
                    ' row is NumShapes - 1, which every attribute write below targets.
                    LayerSHP.StartEditingShapes(True)
                    For lIndex = 0 To NumSelPracs - 1
                        RowNum = .PracListBox.SelectedIndices(lIndex)

                        ' When clipping is chosen for a polygon layer, OkayToClipFields decides
                        ' for each shape; a False result skips the row without counting it as
                        ' imported.
                        If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON AndAlso .ClipRadioBtn.Checked = True Then
                            If OkayToClipFields(ImportPracticesSHP.Shape(RowNum)) = False Then
                                Continue For
                            End If
                        End If

                        If LayerSHP.EditInsertShape(ImportPracticesSHP.Shape(RowNum), LayerSHP.NumShapes) = True Then
                            NumImpPracs += 1

                            'Transfer data
                            LayerSHP.EditCellValue(PracNmCol2, LayerSHP.NumShapes - 1, Trim(Mid(Trim(ImportPracticesSHP.CellValue(PracNmCol, RowNum)), 1, MaxPracNameLen)))
                            ' The value is trimmed, cut to the maximum length, then trimmed again
                            ' so that a cut landing on a space leaves no trailing blank. This
                            ' applies to both the name and the code.
                            LayerSHP.EditCellValue(PracCdCol2, LayerSHP.NumShapes - 1, Trim(Mid(Trim(ImportPracticesSHP.CellValue(PracCdCol, RowNum)), 1, MaxPracCodeLen)))
                            If PracLblCol >= 0 Then
                                ' The label is built from the values just written to the layer, so
                                ' it shows the shortened text, for example "Fence (382)".
                                LayerSHP.EditCellValue(PracLblCol, LayerSHP.NumShapes - 1, LayerSHP.CellValue(PracNmCol2, LayerSHP.NumShapes - 1) & " (" & LayerSHP.CellValue(PracCdCol2, LayerSHP.NumShapes - 1) & ")")
                            End If
                            If (NotesCol2 >= 0) And (NotesCol >= 0) Then
                                LayerSHP.EditCellValue( _
                                    NotesCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    Mid(Trim(ImportPracticesSHP.CellValue(NotesCol, RowNum)), 1, MaxNotesLen))
                            End If
                            ' When the source has no SB_DIST, the new row gets a setback of "0".
                            If (SbDistCol >= 0) Then
                                LayerSHP.EditCellValue( _
                                    SbDistCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    ImportPracticesSHP.CellValue(SbDistCol, RowNum))
                            Else
                                LayerSHP.EditCellValue(SbDistCol2, LayerSHP.NumShapes - 1, "0")
                            End If
                            ' CLIP_FLD gets C when the clip button is checked, N when the
                            ' non-spread button is checked, and S for any other choice.
                            If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON And ClipFldCol2 >= 0 Then
                                If .ClipRadioBtn.Checked Then
                                    LayerSHP.EditCellValue(ClipFldCol2, LayerSHP.NumShapes - 1, "C")
                                ElseIf .NonSpreadRadioBtn.Checked Then
                                    LayerSHP.EditCellValue(ClipFldCol2, LayerSHP.NumShapes - 1, "N")
                                Else
                                    LayerSHP.EditCellValue(ClipFldCol2, LayerSHP.NumShapes - 1, "S")
                                End If
                            End If

                            ' Runs only after SB_DIST and CLIP_FLD have been written for the new
                            ' row.
                            AddSetback(LayerSHP, LayerSHP.NumShapes - 1)

                            ' Amounts are copied only when the value is present, non-blank and
                            ' greater than zero. AndAlso keeps a missing column or blank text from
                            ' reaching the numeric test. Amounts are stored as text of at most 8
                            ' characters and dates of at most 10 characters, so "125.75" is stored
                            ' as is.
                            If (PlanAmtCol2 >= 0) And (PlanAmtCol >= 0) AndAlso (Trim(ImportPracticesSHP.CellValue(PlanAmtCol, RowNum).ToString) <> "") AndAlso _
                                (ImportPracticesSHP.CellValue(PlanAmtCol, RowNum) > 0) Then
                                LayerSHP.EditCellValue( _
                                    PlanAmtCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    Mid(Trim(ImportPracticesSHP.CellValue(PlanAmtCol, RowNum)), 1, 8))
                            End If
                            If (PlanDateCol2 >= 0) And (PlanDateCol >= 0) Then
                                LayerSHP.EditCellValue( _
                                    PlanDateCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    Mid(Trim(ImportPracticesSHP.CellValue(PlanDateCol, RowNum)), 1, 10))
                            End If
                            If (AppAmtCol2 >= 0) And (AppAmtCol >= 0) AndAlso (Trim(ImportPracticesSHP.CellValue(AppAmtCol, RowNum).ToString) <> "") AndAlso _
                                (ImportPracticesSHP.CellValue(AppAmtCol, RowNum) > 0) Then
                                LayerSHP.EditCellValue( _
                                    AppAmtCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    Mid(Trim(ImportPracticesSHP.CellValue(AppAmtCol, RowNum)), 1, 8))
                            End If
                            If (AppDateCol2 >= 0) And (AppDateCol >= 0) Then
                                LayerSHP.EditCellValue( _
                                    AppDateCol2, _
                                    LayerSHP.NumShapes - 1, _
                                    Mid(Trim(ImportPracticesSHP.CellValue(AppDateCol, RowNum)), 1, 10))
                            End If
                        End If
                    Next

                    ' Saves the inserted shapes and attribute edits to the layer's files before
                    ' fields are recalculated.
                    LayerSHP.StopEditingShapes(True, True)

                    ' Soils are recalculated only for polygon layers imported with clipping; any
                    ' other case uses the never-calculate-soils mode.
                    If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON And .ClipRadioBtn.Checked = True Then
                        CalcAndLabelFields(CalcSoilsIfClipped, False, False)
                    Else
                        CalcAndLabelFields(CalcSoilsNever, False, False)
                    End If

                Else
                    GoTo ExitImportPracticeShapefile
                End If
            End With
        Finally
            ' Runs on success, on cancel and on an exception, so the source (or its reprojected
            ' copy) is closed in every path.
            ImportPracticesSHP.Close()

            If TmpPracFile <> "" Then
                ' Only the temporary reprojected copy is deleted; the user's source shapefile is
                ' never deleted here.
                MapWinGeoProc.DataManagement.DeleteShapefile(TmpPracFile)
            End If
            uf.Dispose()
        End Try

        RetVal = True

ExitImportPracticeShapefile:

        Return RetVal

    End Function

#End Region

#Region "Add Soil Layers"

    ''' <summary>
    ''' Requires a MUSYM column; without it, or if the file cannot be opened, it returns False
    ''' before any layer or label file is created.
    ''' </summary>
    Private Function AddSoilsLayer(ByVal FileName As String) As Boolean

        Dim aL As Layer
        Dim L As Integer
        Dim Shp As New MapWinGIS.Shapefile
        Dim RetVal As Boolean = False
        Dim MsymCol As Integer
        Dim LaySHPFileType As MapWindow.Interfaces.eLayerType

        'Create label file
        If Shp.Open(FileName, Nothing) = False Then
            Return RetVal
        End If
        MsymCol = FindShpCol(Shp, "MUSYM")
        Shp.Close()

        If MsymCol < 0 Then
            Return RetVal
        End If
        ' The label file is written beside the shapefile before the layer is added. The MUSYM
        ' position is passed plus one, as in the other CreateLabelFile calls in this class.
        CreateLabelFile(System.IO.Path.ChangeExtension(FileName, ".lbl"), MsymCol + 1, 0, "Arial", CStr(9.75), System.Drawing.Color.BurlyWood, 1)

        'Add layer
        aL = MapWinIntf.Layers.Add(FileName)
        aL.DrawFill = False
        aL.OutlineColor = Color.BurlyWood

        ' The soils layer goes one position above the topmost image layer.
        aL.MoveTo(GetTopImageLayerNum() + 1, 0)

        'set projections
        If (MapWinIntf.Project.ProjectProjection <> "") Then

            ' Every point, line and polygon layer with an empty projection gets the project
            ' projection; layers that already have one are left alone, and the whole loop is
            ' skipped when the project has none.
            For L = 0 To MapWinIntf.Layers.NumLayers() - 1
                LaySHPFileType = MapWinIntf.Layers(MapWinIntf.Layers.GetHandle(L)).LayerType
                If LaySHPFileType = eLayerType.PointShapefile Or _
                    LaySHPFileType = eLayerType.LineShapefile Or _
                    LaySHPFileType = eLayerType.PolygonShapefile Then

                    Shp = MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(L)).GetObject
                    If Shp.Projection = "" Then
                        Shp.Projection = MapWinIntf.Project.ProjectProjection
                    End If
                End If
            Next

        End If

        ' Saves the project to its current file so the new layer and projection assignments are
        ' kept.
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        RetVal = True

        Return RetVal

    End Function

    ''' <summary>
    ''' BufDist is in feet and is multiplied by 0.3048 to get meters, so 100 feet buffers by 30.48
    ''' meters. Returns False when there is no fields layer or when buffering, clipping or adding
    ''' the layer fails.
    ''' </summary>
    Private Function ClipAndAddSoils(ByVal SrcFileName As String, _
           ByVal ClipFileName As String, _
           ByVal BufDist As Double) As Boolean

        Dim AoIShp As New MapWinGIS.Shapefile
        Dim BufShpFileName As String
        Dim RetVal As Boolean = False
        Dim ClipOk As Boolean

        Dim AoILayerHandle As Integer = GetFieldsHandle()

        If AoILayerHandle < 0 Then
            Exit Function
        End If

        ' GetTempFileName supplies a unique path for the buffer output.
        BufShpFileName = System.IO.Path.GetTempFileName()
        Dim AoIFileName As String = MapWinIntf.Layers.Item(AoILayerHandle).FileName

        If SpatialOperations.BufferPolygonSF( _
            AoIFileName, _
            BufShpFileName, _
            BufDist * 0.3048, _
            True, _
            CType(1, Buffer_HoleTreatment), _
            CType(1, Buffer_CapStyle)) = False Then

            ' Deletes whatever the failed buffer call left behind before exiting.
            DataManagement.DeleteShapefile(BufShpFileName)
            GoTo ExitClipAndAddSoils
        End If

        AoIShp.Open(BufShpFileName)
        ' Only the first shape of the buffer output is used as the clipping polygon.
        Dim AoIShape As MapWinGIS.Shape = AoIShp.Shape(0)
        ClipOk = SpatialOperations.ClipShapesWithPolygon( _
            SrcFileName, _
            AoIShape, _
            ClipFileName, _
            True, _
            True)

        'clean-up
        AoIShp.Close()
        DataManagement.DeleteShapefile(BufShpFileName)

        If ClipOk = False Then
            GoTo ExitClipAndAddSoils
        End If

        If AddSoilsLayer(ClipFileName) = False Then
            GoTo ExitClipAndAddSoils
        End If

        RetVal = True

ExitClipAndAddSoils:

        Return RetVal

    End Function

#End Region

#Region "Add New Shapefiles"

    ''' <summary>
    ''' Requires both the HUC_12 and HU_12_NAME columns; if either is missing, or the file cannot be
    ''' opened, it returns False and adds nothing. Both columns feed the blue label file.
    ''' </summary>
    Private Function AddWatershedLayer( _
        ByVal FileName As String, _
        ByVal MakeVisible As Boolean) As Boolean

        Dim HUC12_Col As Integer
        Dim HU12_Name_Col As Integer
        Dim aL As Layer
        Dim Shp As New MapWinGIS.Shapefile
        Dim RetVal As Boolean = False

        'Create label file
        If Shp.Open(FileName, Nothing) = False Then
            Exit Function
        End If
        HUC12_Col = FindShpCol(Shp, "HUC_12")
        HU12_Name_Col = FindShpCol(Shp, "HU_12_NAME")
        Shp.Close()

        If ((HUC12_Col < 0) Or (HU12_Name_Col < 0)) Then
            Exit Function
        End If

        CreateLabelFile(System.IO.Path.ChangeExtension(FileName, ".lbl"), _
            HUC12_Col + 1, HU12_Name_Col + 1, "Arial", CStr(11.25), System.Drawing.Color.Blue, 1)

        'Add layer
        aL = MapWinIntf.Layers.Add(FileName)
        aL.DrawFill = False
        aL.OutlineColor = Color.Blue
        aL.MoveTo(GetTopImageLayerNum() + 1, 0)
        ' The layer is always added; MakeVisible only controls whether it is drawn.
        aL.Visible = MakeVisible

        RetVal = True

        Return RetVal

    End Function

    ''' <summary>
    ''' Creates an empty shapefile with a fixed column set, sets its projection, writes its label
    ''' file and adds it as the last layer, then returns True.
    ''' </summary>
    Private Function CreateAndAddFeatureLayer(ByVal ShpFileName As String, _
        ByVal ShpType As MapWinGIS.ShpfileType, _
        ByVal LabelSetbackDist As Boolean) As Boolean
        'LabelSetbackDist = True to show set back distance label feature

        Dim Shp As New MapWinGIS.Shapefile
        Dim FldNum2 As Integer
        Dim aL As Layer
        Dim RetVal As Boolean = False


        'Create field file
        Shp.CreateNew(ShpFileName, ShpType)

        'Add columns to shapefile
        AddShpCol(Shp, "MWShapeID", FieldType.INTEGER_FIELD, 10, 0)
        AddShpCol(Shp, "FEAT_NAME", FieldType.STRING_FIELD, MaxFeatNameLen, 0)
        AddShpCol(Shp, "FEAT_LBL", FieldType.STRING_FIELD, 20, 0)
        AddShpCol(Shp, "SB_DIST", FieldType.INTEGER_FIELD, 4, 0)
        AddShpCol(Shp, "SB_DST_LBL", FieldType.STRING_FIELD, 8, 0) 'set back distance label
        AddShpCol(Shp, "SB_MWSHPID", FieldType.INTEGER_FIELD, 10, 0)
        AddShpCol(Shp, "IS_WATER", FieldType.STRING_FIELD, 1, 0)
        AddShpCol(Shp, "CLIP_FLD", FieldType.STRING_FIELD, 1, 0)
        AddShpCol(Shp, "NOTES", FieldType.STRING_FIELD, MaxNotesLen, 0)

        ' Saves the new column definitions to disk before the file is closed and added as a layer.
        Shp.StopEditingShapes(True, True)

        'Set projection
        If MapWinIntf.Project.ProjectProjection <> "" Then
            Shp.Projection = MapWinIntf.Project.ProjectProjection
        End If
        Shp.Close()

        'Create label file
        FldNum2 = 5
        If Not LabelSetbackDist Then
            FldNum2 = 0
        End If
        CreateLabelFile(System.IO.Path.ChangeExtension(ShpFileName, ".lbl"), 3, FldNum2, "Arial", "11.25", System.Drawing.Color.Aqua, 1)

        'Add layer
        aL = MapWinIntf.Layers.Add(ShpFileName)
        aL.Color = Color.Aqua
        aL.DrawFill = True
        ' Points are drawn as size-4 circles and lines as thin aqua outlines; both get fill
        ' transparency 1, while polygons get 0.2.
        If ShpType = ShpfileType.SHP_POINT Then
            aL.LineOrPointSize = 4
            aL.ShapeLayerFillTransparency = 1 'transparent to see ortho photos underneath
            aL.PointType = tkPointType.ptCircle
        ElseIf ShpType = ShpfileType.SHP_POLYLINE Then
            aL.LineOrPointSize = 1
            aL.OutlineColor = Color.Aqua
            aL.ShapeLayerFillTransparency = 1 'transparent to see ortho photos underneath
        Else
            aL.LineOrPointSize = 1
            aL.OutlineColor = Color.Aqua
            aL.ShapeLayerFillTransparency = 0.2 'to see ortho photos underneath
        End If
        aL.Name = System.IO.Path.GetFileNameWithoutExtension(ShpFileName)
        ' Moves the new layer to position NumLayers - 1; AddSoilFeatureLayer depends on this to
        ' find the layer it just created.
        aL.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)

        RetVal = True

        Return RetVal

    End Function

    ''' <summary>
    ''' Writes frequently_flooded_soils.shp or occasionally_flooded_soils.shp in the project folder
    ''' and refuses to run if that file already exists. UseDcdSrc chooses FLODFREQDC instead of
    ''' FLODFREQMA as the flood-frequency column of the soils layer.
    ''' </summary>
    Private Function AddSoilFeatureLayer( _
        ByVal IsFreqFlooded As Boolean, _
        ByVal UseDcdSrc As Boolean, _
        ByVal IsNonSpread As Boolean, _
        ByRef NumSoilFeats As Integer, _
        ByRef ErrMsg As String) As Boolean

        Dim ClipFldCol As Integer
        Dim SB_DistCol As Integer
        Dim SoilShp As MapWinGIS.Shapefile
        Dim i As Integer
        Dim FloodFreqCol As Integer
        Dim FeatShp As MapWinGIS.Shapefile
        Dim FeatLblCol As Integer
        Dim FeatNameCol As Integer
        Dim OutFile As String
        Dim lpath As String

        Dim RetVal As Boolean = False
        NumSoilFeats = 0
        ErrMsg = ""

        'Add flooded soils layer
        lpath = Path.GetDirectoryName(MapWinIntf.Project.FileName)

        If IsFreqFlooded = True Then
            OutFile = lpath & System.IO.Path.DirectorySeparatorChar & "frequently_flooded_soils.shp"
            'Check if file exists
            If File.Exists(OutFile) Then
                ErrMsg = "That layer's name is already used by another file in project folder."
                GoTo ExitAddSoilFeatureLayer
            End If
        Else
            OutFile = lpath & System.IO.Path.DirectorySeparatorChar & "occasionally_flooded_soils.shp"
            'Check if file exists
            If File.Exists(OutFile) Then
                ErrMsg = "That layer's name is already used by another file in project folder."
                GoTo ExitAddSoilFeatureLayer
            End If
        End If

        CreateAndAddFeatureLayer(OutFile, ShpfileType.SHP_POLYGON, False)

        'Append flooded polygons
        FeatShp = MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(MapWinIntf.Layers.NumLayers - 1)).GetObject()
        ' FeatShp is the layer in the last position, which CreateAndAddFeatureLayer's final MoveTo
        ' made the newly created layer.
        FeatNameCol = FindShpCol(FeatShp, "FEAT_NAME")
        FeatLblCol = FindShpCol(FeatShp, "FEAT_LBL")
        SB_DistCol = FindShpCol(FeatShp, "SB_DIST")
        ClipFldCol = FindShpCol(FeatShp, "CLIP_FLD")

        SoilShp = MapWinIntf.Layers.Item(GetSoilsHandle()).GetObject()
        If UseDcdSrc = True Then
            FloodFreqCol = FindShpCol(SoilShp, "FLODFREQDC")
        Else
            FloodFreqCol = FindShpCol(SoilShp, "FLODFREQMA")
        End If

        FeatShp.StartEditingShapes(True)
        For i = 0 To SoilShp.NumShapes - 1

            If IsFreqFlooded = True Then
                ' The comparison ignores case: the frequent mode keeps "frequent" and "very
                ' frequent" (so "Very Frequent" matches), the occasional mode keeps only
                ' "occasional", and every other value, including empty, is skipped.
                If LCase(SoilShp.CellValue(FloodFreqCol, i)) <> "frequent" And LCase(SoilShp.CellValue(FloodFreqCol, i)) <> "very frequent" Then
                    Continue For
                End If
            End If

            If IsFreqFlooded = False Then
                If LCase(SoilShp.CellValue(FloodFreqCol, i)) <> "occasional" Then
                    Continue For
                End If
            End If

            ' NumSoilFeats counts the soil polygons whose flood frequency matched.
            NumSoilFeats += 1

            ' Insert at current number of shapes, so added to end
            FeatShp.EditInsertShape(SoilShp.Shape(i), FeatShp.NumShapes)

            'Set name and label
            If IsFreqFlooded = True Then
                FeatShp.EditCellValue(FeatNameCol, FeatShp.NumShapes - 1, "Frequently flooded")
            Else
                FeatShp.EditCellValue(FeatNameCol, FeatShp.NumShapes - 1, "Occasionally flooded")
            End If

            ' The label repeats the name just written to the new row.
            FeatShp.EditCellValue(FeatLblCol, FeatShp.NumShapes - 1, FeatShp.CellValue(FeatNameCol, FeatShp.NumShapes - 1))

            'set-back dist
            FeatShp.EditCellValue(SB_DistCol, FeatShp.NumShapes - 1, 0)

            ' Non-spread features get N and a setback created from the row; otherwise they get S
            ' with no setback, and in both cases SB_DIST has just been set to 0.
            If IsNonSpread Then
                FeatShp.EditCellValue(ClipFldCol, FeatShp.NumShapes - 1, "N")
                AddSetback(FeatShp, FeatShp.NumShapes - 1)
            Else
                FeatShp.EditCellValue(ClipFldCol, FeatShp.NumShapes - 1, "S")
            End If
        Next

        ' Saves all copied polygons and their attributes to the new shapefile.
        FeatShp.StopEditingShapes(True, True)
        RetVal = True

ExitAddSoilFeatureLayer:
        Return RetVal

    End Function

#End Region

End Class
