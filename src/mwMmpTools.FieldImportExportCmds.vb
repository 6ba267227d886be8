' Command handlers for a MapWindow plugin that edits farm field layers, imports field, feature and
' practice shapes, and exports plans and GIS data. All but the zoom commands first check that a
' farm project is open. They then check the current layer or selection and ask for confirmation or
' a file, and pass the real work to helpers such as SplitFieldWithLine, ImportFieldShapefile or
' ExportToMMP. Those helpers return False and put an explanation in the ByRef RetMsg string, which
' the handlers show in a message box. Several handlers stay silent when RetMsg is empty. The MMP
' plan, practices and GIS-data exports create an MMP COM application object and release it in a
' Finally block with a forced garbage collection.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports MapWinGIS
Imports MapWinGeoProc

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin


#Region "Field Tools"

    ''' <summary>
    ''' Builds a water point layer from a topo image. GenerateAndAddWaterLayer receives only the
    ''' image's file name, not the map layer object.
    ''' </summary>
    Private Sub DoAddWaterLayerCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        Dim TopoHandle As Integer = GetTopoHandle()
        ' A negative handle means GetTopoHandle found no topo layer. Only a Yes answer continues,
        ' and No and Cancel both end the command.
        If TopoHandle < 0 Then
            If MsgBox("Project does not appear to have a topo layer." & vbCrLf & vbCrLf & _
                "Is the currently selected layer the topo layer?" & vbCrLf & vbCrLf & _
                "If not, click No and select the topo layer.", _
                MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, _
                MmpMenu & " - Water Layer from Topo Blue Lines") _
                <> MsgBoxResult.Yes Then Exit Sub
            ' Falls back to whatever layer is current, which must be an image layer.
            TopoHandle = MapWinIntf.Layers.CurrentLayer
            If MapWinIntf.Layers(TopoHandle).LayerType <> MapWindow.Interfaces.eLayerType.Image Then
                MsgBox("Selected layer is not an image layer.", vbCritical, MmpMenu)
                Exit Sub
            End If
        End If
        Dim TopoFn As String = MapWinIntf.Layers(TopoHandle).FileName
        ' Second confirmation; again only Yes proceeds.
        If MsgBox("This command will generate a point layer of likely areas of water based on 'blue' pixels in the topo image." _
                 & vbCrLf & vbCrLf & _
                 "When done, you may need to clean up the water layer." & _
                 " To delete non-water points, select the water layer, then click the Select button (arrow) on the toolbar" & _
                 " and draw a box around the points to delete, then click the Remove Shape button (-shp) on the toolbar." & _
                 vbCrLf & vbCrLf & _
                 "You can also add points to the water layer using the Add New Shape button (+shp) on the toolbar." _
                 & vbCrLf & vbCrLf & _
                 "Are you ready to proceed?", _
                 MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, _
                 MmpMenu & " - Water Layer from Topo Blue Lines") _
                 <> MsgBoxResult.Yes Then Exit Sub
        ' On failure the file name is shown with RetMsg so the user can tell which image failed.
        If Not GenerateAndAddWaterLayer(TopoFn, RetMsg) Then
            MsgBox(TopoFn & vbCrLf & vbCrLf & RetMsg, MsgBoxStyle.Critical, MmpMenu)
        End If
    End Sub

    ''' <summary>
    ''' Renames the single selected field and rewrites its label column. FindShpCol gives a negative
    ''' index for a missing column, and any missing one of the three stops the command before the
    ''' dialog opens.
    ''' </summary>
    Private Sub DoRenameFieldCmd()
        Dim NewFieldName As String = ""
        Dim NewFieldSubName As String = ""
        If Not FarmProjectOpen() Then Exit Sub

        ' Requires the fields layer to be current and exactly one shape selected, so
        ' SelectedShapes(0) below always exists.
        If MapWinIntf.Layers.CurrentLayer <> GetFieldsHandle() OrElse MapWinIntf.View.SelectedShapes.NumSelected <> 1 Then
            MsgBox("Select a field on the fields layer.", vbCritical, MmpMenu)
            Exit Sub
        End If
        ' ShapeIndex is the row in the fields shapefile, used both to read the current names and
        ' for the later edits.
        Dim ShapeNum As Integer = MapWinIntf.View.SelectedShapes(0).ShapeIndex
        Dim fs As MapWinGIS.Shapefile = CType(MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject(), MapWinGIS.Shapefile)
        Dim FldNameCol As Integer = FindShpCol(fs, "FIELD_NAME")
        Dim SubFldNamCol As Integer = FindShpCol(fs, "SUBFLD_NAM")
        Dim FldLblCol As Integer = FindShpCol(fs, "FIELD_LBL")
        If (FldNameCol < 0 Or SubFldNamCol < 0 Or FldLblCol < 0) Then
            MsgBox("Project does not have a valid fields layer.", vbCritical, MmpMenu)
            Exit Sub
        End If

        Using NewFieldForm As New NewFieldForm
            NewFieldForm.FldNameEdit.MaxLength = MaxFieldNameLen
            NewFieldForm.FldSubNameEdit.MaxLength = MaxFieldSubnameLen
            NewFieldForm.MsgTitle = MmpMenu
            NewFieldForm.Text = MmpRenameFieldCmd

            ' Prefills the dialog with the names stored for this field.
            NewFieldForm.FldNameEdit.Text = CType(fs.CellValue(FldNameCol, ShapeNum), String)
            NewFieldForm.FldSubNameEdit.Text = CType(fs.CellValue(SubFldNamCol, ShapeNum), String)

            ' The same form instance is shown again after a rejected name, so the user's last
            ' entry stays in the boxes to correct. Cancel leaves through Exit Sub, and the Using
            ' block still disposes the form. Both names are trimmed before validation and storage,
            ' so " North " is checked and saved as "North".
            Dim Valid As Boolean = False
            Do While Not Valid
                If NewFieldForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    NewFieldName = Trim(NewFieldForm.FldNameEdit.Text)
                    NewFieldSubName = Trim(NewFieldForm.FldSubNameEdit.Text)
                    If FieldNameIsValid(NewFieldName, NewFieldSubName, ShapeNum) Then
                        Valid = True
                    Else
                        MsgBox("That name is already used or is invalid.", MsgBoxStyle.Critical, MmpMenu)
                    End If
                Else
                    Exit Sub
                End If
            Loop
        End Using

        ' All three cells are written in one edit session. FIELD_LBL is derived from the new name
        ' and subname by ToFieldLabel, so it matches them. Labels are regenerated afterwards so
        ' the map shows the new text.
        fs.StartEditingShapes()
        fs.EditCellValue(FldNameCol, ShapeNum, NewFieldName)
        fs.EditCellValue(SubFldNamCol, ShapeNum, NewFieldSubName)
        fs.EditCellValue(FldLblCol, ShapeNum, ToFieldLabel(NewFieldName, NewFieldSubName))
        fs.StopEditingShapes()
        GenerateLabels(GetFieldsHandle, False)
    End Sub

    ''' <summary>
    ''' Subdivides the selected field by soil. Yes passes True (combine same-soil areas), No passes
    ''' False (one field per area), and Cancel ends without changes. vbYes equals MsgBoxResult.Yes,
    ''' so the comparison works on the MsgBoxResult.
    ''' </summary>
    Private Sub DoSubdivideFieldCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If MapWinIntf.Layers.CurrentLayer <> GetFieldsHandle() OrElse MapWinIntf.View.SelectedShapes.NumSelected <> 1 Then
            MsgBox("Select a field on the fields layer.", vbCritical, MmpMenu)
            Exit Sub
        End If
        Dim ShapeNum As Integer = MapWinIntf.View.SelectedShapes(0).ShapeIndex
        Dim fs As MapWinGIS.Shapefile = CType(MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject(), MapWinGIS.Shapefile)
        Dim Ans As MsgBoxResult = MsgBox("The selected field will be subdivided by soil type." & _
                                         vbCrLf & vbCrLf & _
                                         "Do you want to combine all areas of the field with the same soil into a single field?" & _
                                         " Click Yes if so or click No to make each area a separate field.", _
                                         vbQuestion Or vbYesNoCancel, MmpMenu)
        If Ans = MsgBoxResult.Cancel Then Exit Sub
        ' A failure from SubdivideFieldBySoil is always shown, even with an empty RetMsg, unlike
        ' the split and grid commands.
        If Not SubdivideFieldBySoil(fs, ShapeNum, Ans = vbYes, RetMsg) Then
            MsgBox(RetMsg, vbCritical, MmpMenu)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Splits the selected field along a user-drawn line. Here No and Cancel both exit, and only
    ''' Yes proceeds.
    ''' </summary>
    Private Sub DoSplitFieldCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If MapWinIntf.Layers.CurrentLayer <> GetFieldsHandle() OrElse MapWinIntf.View.SelectedShapes.NumSelected <> 1 Then
            MsgBox("Select a field on the fields layer.", vbCritical, MmpMenu)
            Exit Sub
        End If
        Dim ShapeNum As Integer = MapWinIntf.View.SelectedShapes(0).ShapeIndex
        Dim fs As MapWinGIS.Shapefile = CType(MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject(), MapWinGIS.Shapefile)
        Dim Ans As MsgBoxResult = MsgBox("The selected field will be split into two fields based on a line that you draw across the field." & _
                                         vbCrLf & vbCrLf & _
                                         "Are you ready to proceed?", _
                                         vbQuestion Or vbYesNoCancel, MmpMenu)
        If Ans <> MsgBoxResult.Yes Then Exit Sub
        ' Both operands of And are evaluated, so the split runs before RetMsg is tested. A False
        ' return with an empty RetMsg shows nothing.
        If Not SplitFieldWithLine(fs, ShapeNum, RetMsg) And Not RetMsg = "" Then
            MsgBox(RetMsg, vbCritical, MmpMenu)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Divides the selected field into grid cells; same selection checks and Yes-only confirmation
    ''' as the split command.
    ''' </summary>
    Private Sub DoGridFieldCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If MapWinIntf.Layers.CurrentLayer <> GetFieldsHandle() OrElse MapWinIntf.View.SelectedShapes.NumSelected <> 1 Then
            MsgBox("Select a field on the fields layer.", vbCritical, MmpMenu)
            Exit Sub
        End If
        Dim ShapeNum As Integer = MapWinIntf.View.SelectedShapes(0).ShapeIndex
        Dim fs As MapWinGIS.Shapefile = CType(MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject(), MapWinGIS.Shapefile)
        Dim Ans As MsgBoxResult = MsgBox("The selected field will be subdivided into grid cells based on a cell size that you specify." & _
                                         vbCrLf & vbCrLf & _
                                         "Are you ready to proceed?", _
                                         vbQuestion Or vbYesNoCancel, MmpMenu)
        If Ans <> MsgBoxResult.Yes Then Exit Sub
        ' Same reporting rule as the split: a failure is only reported when RetMsg has text.
        If Not SubdivideFieldIntoGrid(fs, ShapeNum, RetMsg) And Not RetMsg = "" Then
            MsgBox(RetMsg, vbCritical, MmpMenu)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Refuses to run on a project with no fields; otherwise hands off to CalcAndLabelFields.
    ''' </summary>
    Private Sub DoRecalcFieldLayerCmd()
        If Not FarmProjectOpen() Then Exit Sub
        If GetNumFields() = 0 Then
            MsgBox("Nothing to calculate - add at least one field.", vbCritical, MmpMenu)
            Exit Sub
        End If
        CalcAndLabelFields(CalcSoilsAlways, True, True)
    End Sub

    ''' <summary>
    ''' Only point, line and polygon shapefile layers can be labeled, and image or other layer types
    ''' get an error. The soils layer needs an extra confirmation from ConfirmSoilsLabeling, which
    ''' AndAlso calls only when soils is the current layer.
    ''' </summary>
    Private Sub DoRelabelLayerCmd()
        If Not FarmProjectOpen() Then Exit Sub
        Dim LayerType As MapWindow.Interfaces.eLayerType = MapWinIntf.Layers(MapWinIntf.Layers.CurrentLayer).LayerType
        If LayerType = MapWindow.Interfaces.eLayerType.PointShapefile Or _
           LayerType = MapWindow.Interfaces.eLayerType.LineShapefile Or _
           LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile Then
            If MapWinIntf.Layers.CurrentLayer = GetSoilsHandle() AndAlso Not ConfirmSoilsLabeling() Then
                Exit Sub
            End If
            GenerateLabels(MapWinIntf.Layers.CurrentLayer, True)
        Else
            MsgBox("Layer cannot be labeled.", vbCritical, MmpMenu)
        End If
    End Sub

    ''' <summary>
    ''' The zoom commands exit silently when their layer is missing (negative handle). The fields
    ''' zoom also skips a fields layer that holds no shapes.
    ''' </summary>
    Private Sub DoZoomToFieldsCmd()
        Dim FieldsHandle As Integer = GetFieldsHandle()
        If FieldsHandle < 0 OrElse GetNumFields() <= 0 Then Exit Sub
        MapWinIntf.Layers(FieldsHandle).ZoomTo()
    End Sub

    Private Sub DoZoomToSoilsCmd()
        Dim SoilsHandle As Integer = GetSoilsHandle()
        If SoilsHandle < 0 Then Exit Sub
        MapWinIntf.Layers(SoilsHandle).ZoomTo()
    End Sub

    Private Sub DoZoomToWatershedCmd()
        Dim WsdHandle As Integer = GetWatershedHandle()
        If WsdHandle < 0 Then Exit Sub
        MapWinIntf.Layers(WsdHandle).ZoomTo()
    End Sub

    Private Sub DoZoomToPhotoCmd()
        Dim PhotoHandle As Integer = GetPhotoHandle()
        If PhotoHandle < 0 Then Exit Sub
        MapWinIntf.Layers(PhotoHandle).ZoomTo()
    End Sub
#End Region 'Field Tools

#Region "Import"
    ''' <summary>
    ''' The dialog object is created first but is shown only after a farm project is confirmed open.
    ''' </summary>
    Private Sub DoImportShpFieldsCmd()
        Dim FieldsDlg As New OpenFileDialog
        FieldsDlg.Title = "Select Field Shapefile to Import"
        FieldsDlg.Filter = "Shapefile (*.shp)|*.shp"
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If FieldsDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim NumAdded As Integer
        Dim NumFields As Integer
        ' NumAdded and NumFields are filled in by ImportFieldShapefile.
        If Not ImportFieldShapefile(FieldsDlg.FileName, NumAdded, NumFields, RetMsg) Then
            MsgBox(FieldsDlg.FileName & vbCrLf & vbCrLf & _
                   "Unable to import field shapes from shapefile." & vbCrLf & vbCrLf & _
                   RetMsg, vbOKOnly + vbCritical, MmpMenu)
        Else
            ' A count message appears only for an empty or partial import. For example, 3 of 5
            ' added shows "3 of 5 fields imported", 5 of 5 shows nothing, and 0 of 0 still reports
            ' "0 of 0". Labels are regenerated only when at least one field was added.
            If NumAdded = 0 Or NumAdded < NumFields Then
                MsgBox(FieldsDlg.FileName & vbCrLf & vbCrLf & _
                       NumAdded & " of " & NumFields & " fields imported from shapefile.", MsgBoxStyle.Information, MmpMenu)
            End If
            If NumAdded > 0 Then
                GenerateLabels(GetFieldsHandle, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The dialog starts in the project's folder, which is taken from the project file path before
    ''' the open-project check runs.
    ''' </summary>
    Private Sub DoImportXmlFileCmd()
        Dim XmlFileDlg As New OpenFileDialog
        XmlFileDlg.Title = "Select Toolkit Customer XML File to Import"
        XmlFileDlg.InitialDirectory = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        XmlFileDlg.Filter = "XML File (*.xml)|*.xml"
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If XmlFileDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim FldsRead, NumFields As Integer
        ' A failure with an empty RetMsg exits without any box. FldsRead and NumFields follow the
        ' same partial-import rule as the shapefile import.
        If Not ImportCustomerXmlFile(XmlFileDlg.FileName, FldsRead, NumFields, RetMsg) Then
            If Not RetMsg = "" Then
                MsgBox(XmlFileDlg.FileName & vbCrLf & vbCrLf & _
                       "Unable to import fields from XML file." & vbCrLf & vbCrLf & _
                       RetMsg, vbOKOnly + vbCritical, MmpMenu)
            End If
            Exit Sub
        End If
        If FldsRead = 0 Or FldsRead < NumFields Then
            MsgBox(XmlFileDlg.FileName & vbCrLf & vbCrLf & _
                       FldsRead & " of " & NumFields & " crop fields imported from XML file.", _
                       MsgBoxStyle.Information, MmpMenu)
        End If
        If FldsRead > 0 Then
            GenerateLabels(GetFieldsHandle, False)
        End If
    End Sub

    ''' <summary>
    ''' Features are appended to the current layer, which must pass IsFeatureLayer. The match
    ''' between the layer's shape type and the file's is not checked here.
    ''' </summary>
    Private Sub DoImportShpFeaturesCmd()
        If Not FarmProjectOpen() Then Exit Sub
        If Not IsFeatureLayer(MapWinIntf.Layers.CurrentLayer) Then
            MsgBox("First add or select a feature layer of the same type as the feature shapefile you want to import.", vbCritical, MmpMenu)
            Exit Sub
        End If
        Dim FeaturesDlg As New OpenFileDialog
        FeaturesDlg.Title = "Select Feature Shapefile to Import"
        FeaturesDlg.Filter = "Shapefile (*.shp)|*.shp"
        If FeaturesDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim NumAdded As Integer
        Dim NumFeats As Integer
        Dim RetMsg As String = ""
        If Not ImportFeatureShapefile(FeaturesDlg.FileName, MapWinIntf.Layers.CurrentLayer, NumAdded, NumFeats, RetMsg) Then
            If Not RetMsg = "" Then
                MsgBox(FeaturesDlg.FileName & vbCrLf & vbCrLf & _
                       "Unable to import feature shapes from shapefile." & vbCrLf & vbCrLf & _
                        RetMsg, vbOKOnly + vbCritical, MmpMenu)
            End If
            Exit Sub
        End If
        If NumAdded = 0 Or NumAdded < NumFeats Then
            MsgBox(FeaturesDlg.FileName & vbCrLf & vbCrLf & _
                   NumAdded & " of " & NumFeats & " selected features imported from shapefile.", MsgBoxStyle.Information, MmpMenu)
        End If
        ' Passes True to GenerateLabels, as the relabel command does, whereas the field imports
        ' pass False.
        If NumAdded > 0 Then
            GenerateLabels(MapWinIntf.Layers.CurrentLayer, True)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the feature import, but gated by IsPracticeLayer and importing into the current
    ''' layer.
    ''' </summary>
    Private Sub DoImportShpPracticesCmd()
        If Not FarmProjectOpen() Then Exit Sub
        If Not IsPracticeLayer(MapWinIntf.Layers.CurrentLayer) Then
            MsgBox("First add or select a practice layer of the same type as the practice shapefile you want to import.", vbCritical, MmpMenu)
            Exit Sub
        End If
        Dim PracticesDlg As New OpenFileDialog
        PracticesDlg.Title = "Select Practice Shapefile to Import"
        PracticesDlg.Filter = "Shapefile (*.shp)|*.shp"
        If PracticesDlg.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim NumAdded As Integer
        Dim NumPrac As Integer
        Dim RetMsg As String = ""
        If Not ImportPracticeShapefile(PracticesDlg.FileName, MapWinIntf.Layers.CurrentLayer, NumAdded, NumPrac, RetMsg) Then
            If Not RetMsg = "" Then
                MsgBox(PracticesDlg.FileName & vbCrLf & vbCrLf & _
                       "Unable to import practice shapes from shapefile." & vbCrLf & vbCrLf & _
                        RetMsg, vbOKOnly + vbCritical, MmpMenu)
            End If
            Exit Sub
        End If
        If NumAdded = 0 Or NumAdded < NumPrac Then
            MsgBox(PracticesDlg.FileName & vbCrLf & vbCrLf & _
                   NumAdded & " of " & NumPrac & " selected practices imported from shapefile.", MsgBoxStyle.Information, MmpMenu)
        End If
        If NumAdded > 0 Then
            GenerateLabels(MapWinIntf.Layers.CurrentLayer, True)
        End If
    End Sub
#End Region

#Region "Export"
    ''' <summary>
    ''' ItemName chooses between creating a new plan (SaveFileDialog with an overwrite prompt) and
    ''' updating an existing one (OpenFileDialog). Only MmpExportUpdateMmpCmd selects update; any
    ''' other name creates a new plan.
    ''' </summary>
    Private Sub DoExportMmpCmd(ByVal ItemName As String)
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        If GetNumFields() = 0 Then
            MsgBox("Add at least one field before exporting.", vbCritical, MmpMenu)
            Exit Sub
        End If

        Dim MMPApp As MMP.Application
        ' Any exception while creating the MMP COM object is taken to mean MMP is not installed.
        ' Nothing needs releasing yet, so this Exit Sub sits outside the Finally below.
        Try
            MMPApp = New MMP.ApplicationClass
        Catch
            MsgBox("MMP is not installed.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End Try

        Try
            ' An empty region name means ProjState is not set up in MMP. PlanLen is read before
            ' that check but is not used on that path.
            Dim RegionName As String = GetRegionName(MMPApp, ProjState)
            Dim PlanLen As Integer = GetRegionDefPlanYrs(MMPApp, ProjState)
            If RegionName = "" Then
                MsgBox("State (" & ProjState & ") is not installed with MMP.", vbCritical, MmpMenu)
                Exit Sub
            End If
            Dim ProjPath As String = Path.GetDirectoryName(MapWinIntf.Project.FileName)
            Dim CreateNewFile As Boolean = True
            If ItemName = MmpExportUpdateMmpCmd Then
                CreateNewFile = False
            End If
            Dim SaveFileDialog As New SaveFileDialog
            Dim OpenFileDialog As New OpenFileDialog
            If CreateNewFile Then
                With SaveFileDialog
                    .Title = "Enter Name for New MMP Plan File"
                    .InitialDirectory = ProjPath
                    ' Both dialogs start in the project folder and suggest GetMmpPlanFileOrDefault
                    ' as the file name.
                    .FileName = GetMmpPlanFileOrDefault()
                    .Filter = "Manure Management Plan (*.mmp)|*.mmp"
                    .OverwritePrompt = True
                    If .ShowDialog() <> DialogResult.OK Then Exit Sub
                End With
            Else
                With OpenFileDialog
                    .Title = "Select MMP Plan File to Update"
                    .InitialDirectory = ProjPath
                    .FileName = GetMmpPlanFileOrDefault()
                    .Filter = "Manure Management Plan (*.mmp)|*.mmp"
                    If .ShowDialog() <> DialogResult.OK Then Exit Sub
                End With
            End If
            ' IIf evaluates both branches, which works here because both dialogs exist. Its Object
            ' result is converted to String.
            Dim FilePath As String = IIf(CreateNewFile, SaveFileDialog.FileName, OpenFileDialog.FileName)
            Dim MMPTitle As String = MmpProgName & " - " & Path.GetFileName(FilePath)
            ' FindWindow matches an exact top-level window title. The plan counts as open when a
            ' window is titled MmpProgName, " - " and the plan's file name, for example "... -
            ' Plan1.mmp". Exporting into an open plan is refused.
            If FindWindow(Nothing, MMPTitle) <> IntPtr.Zero Then
                MsgBox(FilePath & vbCrLf & vbCrLf & "That plan is already open in MMP.", vbCritical, MmpMenu)
                Exit Sub
            End If
            Try
                ' On success the COM reference is dropped and a collection forced before ShellOpen
                ' is called on the plan file.
                If ExportToMMP(MMPApp, CreateNewFile, RegionName, PlanLen, FilePath, RetMsg) Then
                    MMPApp = Nothing
                    System.GC.Collect()
                    ShellOpen(FilePath)
                Else
                    ' Only MmpExportCreateMmpCmd gets the "create" wording; every other ItemName,
                    ' including update, reports "update".
                    If ItemName = MmpExportCreateMmpCmd Then
                        MsgBox("Unable to create MMP plan." & vbCrLf & vbCrLf & RetMsg, vbCritical, MmpMenu)
                    Else
                        MsgBox("Unable to update MMP plan." & vbCrLf & vbCrLf & RetMsg, vbCritical, MmpMenu)
                    End If
                End If
            Catch ex As System.Runtime.InteropServices.COMException
                ' COM errors raised during the export are reported with their message; other
                ' exception types are not caught here.
                MsgBox("Unable to export to MMP." & vbCrLf & vbCrLf & ex.Message & ".", vbOKOnly + vbCritical, MmpMenu)
            End Try
        Finally
            ' The Finally runs on every exit from the outer Try, including the early Exit Sub
            ' paths, so the MMP object is released and collected in each case.
            MMPApp = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the MMP plan export, the output file is chosen before the MMP object is created, so
    ''' cancelling the dialog never starts MMP.
    ''' </summary>
    Private Sub DoExportPracticesCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        Dim MMPApp As MMP.Application = Nothing
        Dim ProjPath As String = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim SaveFileDialog As New SaveFileDialog
        With SaveFileDialog
            .Title = "Enter Name for XML File"
            .InitialDirectory = ProjPath
            ' The default name replaces the project file's extension, so a project "Farm.mwprj"
            ' suggests "Farm.consplan.xml" in the same folder.
            .FileName = Path.ChangeExtension(MapWinIntf.Project.FileName, ".consplan.xml")
            .Filter = "Conservation Plan XML (*.consplan.xml)|*.consplan.xml"
            .OverwritePrompt = True
            If .ShowDialog() <> DialogResult.OK Then Exit Sub
        End With
        Try
            MMPApp = New MMP.ApplicationClass
        Catch
            MsgBox("MMP is not installed.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End Try
        Try
            Dim FlsExported, PracExported As Integer
            If Not ExportPracticesToXML(SaveFileDialog.FileName, MMPApp, FlsExported, PracExported, RetMsg) Then
                MsgBox("Unable to export conservation plan." & vbCrLf & vbCrLf & _
                        RetMsg, vbCritical, MmpMenu)
            Else
                ' The success box reports the field count only.
                MsgBox(SaveFileDialog.FileName & vbCrLf & vbCrLf & _
                       FlsExported & " fields exported" & vbCrLf & vbCrLf & _
                       "Note that this is only a draft conservation plan " & _
                       "that does not contain practice narratives and may not contain all practices.", _
                       MsgBoxStyle.Information, MmpMenu)
            End If
        Finally
            MMPApp = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Same order as the practices export: the file is chosen first, then the MMP object is created
    ''' and later released in Finally.
    ''' </summary>
    Private Sub DoExportSubmitCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub
        Dim MMPApp As MMP.Application = Nothing
        Dim ProjPath As String = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim SaveFileDialog As New SaveFileDialog
        With SaveFileDialog
            .Title = "Enter Name for XML File"
            .InitialDirectory = ProjPath
            .FileName = Path.ChangeExtension(MapWinIntf.Project.FileName, ".gis.xml")
            .Filter = "GIS Data XML (*.gis.xml)|*.gis.xml"
            .OverwritePrompt = True
            If .ShowDialog() <> DialogResult.OK Then Exit Sub
        End With
        Try
            MMPApp = New MMP.ApplicationClass
        Catch
            MsgBox("MMP is not installed.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End Try
        Try
            Dim FlsExported, FtrsExported, PracExported As Integer
            ' Three counts come back from ExportGISDataToXML, and all three are shown on success.
            If Not ExportGISDataToXML(SaveFileDialog.FileName, MMPApp, FlsExported, FtrsExported, PracExported, RetMsg) Then
                MsgBox("Unable to export GIS data." & vbCrLf & vbCrLf & RetMsg, vbCritical, MmpMenu)
            Else
                MsgBox(SaveFileDialog.FileName & vbCrLf & vbCrLf & _
                       FlsExported & " fields exported" & vbCrLf & _
                       FtrsExported & " features exported" & vbCrLf & _
                       PracExported & " practices exported", MsgBoxStyle.Information, MmpMenu)
            End If
        Finally
            MMPApp = Nothing
            System.GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Builds a checklist of shapefile layers, turns the user's checks back into layer handles, and
    ''' writes those layers into one zip with CreateiGISZipFile. This export does not use MMP.
    ''' </summary>
    Private Sub DoExportiGISCmd()
        Dim RetMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub

        Dim CkLayers() As Integer = Nothing
        Using frmExporter As New ExportiGISForm
            frmExporter.MsgTitle = MmpMenu
            ' Positions run from NumLayers-1 down to 0, and GetHandle maps each position to a
            ' layer handle. Each entry's checked state starts as the layer's Visible flag.
            For i As Integer = MapWinIntf.Layers.NumLayers - 1 To 0 Step -1
                If LayerIsShapefile(MapWinIntf.Layers.GetHandle(i)) Then
                    frmExporter.LayerListBox.Items.Add(MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(i)).Name, MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(i)).Visible)
                End If
            Next
            ' Cancel leaves before anything is written, and the Using block disposes the form.
            If frmExporter.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            ' Sized to the number of checked entries. CkNdx then fills it in list order, top layer
            ' first, so every slot is set by the end of the loop.
            Array.Resize(CkLayers, frmExporter.LayerListBox.CheckedIndices.Count)
            Dim ListNdx As Integer = 0
            Dim CkNdx As Integer = 0
            ' This second pass must walk the layers in the same order and with the same shapefile
            ' filter as the loop that filled the list box. Otherwise ListNdx would point at a different
            ' list entry than layer i, and the wrong handles would be exported.
            For i As Integer = MapWinIntf.Layers.NumLayers - 1 To 0 Step -1
                If LayerIsShapefile(MapWinIntf.Layers.GetHandle(i)) Then
                    If frmExporter.LayerListBox.GetItemChecked(ListNdx) Then
                        CkLayers(CkNdx) = MapWinIntf.Layers.GetHandle(i)
                        CkNdx += 1
                    End If
                    ListNdx += 1
                End If
            Next
        End Using

        Dim ProjPath As String = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim SaveFileDialog As New SaveFileDialog
        With SaveFileDialog
            .Title = "Enter Name for iGIS Import Zip File"
            .InitialDirectory = ProjPath
            ' The default name replaces the project file's extension with ".igis.zip" in the
            ' project folder.
            .FileName = Path.ChangeExtension(MapWinIntf.Project.FileName, ".igis.zip")
            .Filter = "iGIS Import Zip File (*.igis.zip)|*.igis.zip"
            .OverwritePrompt = True
            If .ShowDialog() <> DialogResult.OK Then Exit Sub
        End With

        ' CkLayers is empty when no layer was checked, and it is passed on as is.
        If Not CreateiGISZipFile(SaveFileDialog.FileName, CkLayers, RetMsg) Then
            MsgBox("Unable to create file." & vbCrLf & vbCrLf & _
                   RetMsg, vbOKOnly + vbCritical, MmpMenu)
            Exit Sub
        Else
            MsgBox(SaveFileDialog.FileName & vbCrLf & vbCrLf & _
                    "File successfully created.", vbOKOnly + vbInformation, MmpMenu)

        End If

    End Sub

#End Region

End Class
