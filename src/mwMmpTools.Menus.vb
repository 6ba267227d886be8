' Menu state and the checks and confirmations the commands ask before they run.
Imports System.IO
Imports MapWinGIS

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Enables or disables the commands that need a farm project. The field commands are always
    ''' disabled here; ShapesSelected enables them when one field is selected. The commands that
    ''' create, manage or restore projects, Help, Updates and About are never touched.
    ''' </summary>
    Private Sub SetMenuCmds(ByVal Enable As Boolean)
        Dim CmdName As String
        Dim ProjCmds() As String = {MmpClipperGoToFarmCmd, _
            MmpAddLayerCmd, MmpAddPhotoCmd, MmpClipAndAddSoilsLayerCmd, MmpAddClippedSoilsLayerCmd, _
            MmpAddPointFeatLayerCmd, MmpAddLineFeatLayerCmd, MmpAddPolyFeatLayerCmd, MmpAddSoilFloodFeatLayerCmd, _
            MmpAddPointPracLayerCmd, MmpAddLinePracLayerCmd, MmpAddPolyPracLayerCmd, _
            MmpAddDistanceWaterLayerCmd, MmpAddDistanceStorLayerCmd, MmpAddSlopeLengthLayerCmd, _
            MmpAddContourLayerCmd, MmpAddWaterLayerCmd, MmpRecalcFieldLayerCmd, MmpRelabelLayerCmd, _
            MmpZoomToCmd, MmpZoomToFieldsCmd, MmpZoomToSoilsCmd, MmpZoomToWatershedCmd, MmpZoomToPhotoCmd, _
            MmpImportCmd, MmpImportShpFieldsCmd, MmpImportXmlFileCmd, MmpImportShpFeaturesCmd, MmpImportShpPracticesCmd, _
            MmpExportCmd, MmpExportCreateMmpCmd, MmpExportUpdateMmpCmd, MmpExportPracticesCmd, MmpExportSubmitCmd, _
            MmpExportiGISCmd, MmpExportGISRoamCmd, MmpManageSetPropsCmd, MmpManageDeleteLayerCmd, _
            MmpAdvancedCmd, MmpAdvancedAddCropLayersCmd, MmpAdvancedAddManureLayersCmd, _
            MmpAdvancedMmpR2LayersCmd, MmpAdvancedMmpPratLayersCmd, MmpAdvancedResearchPlotsCmd}

        For Each CmdName In ProjCmds
            MapWinIntf.Menus(CmdName).Enabled = Enable
        Next

        'Field commands wait for a selected field
        MapWinIntf.Menus(MmpRenameFieldCmd).Enabled = False
        MapWinIntf.Menus(MmpExportIrrisCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpRenameFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpSubdivideFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpSplitFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpGridFieldCmd).Enabled = False
    End Sub

    ''' <summary>
    ''' True when a farm project (one with a valid state in its .mwmmp file) is open; otherwise
    ''' tells the user and returns False.
    ''' </summary>
    Private Function FarmProjectOpen() As Boolean
        FarmProjectOpen = False
        If ProjState = "" Then
            MsgBox("This command needs a farm project." & vbCrLf & vbCrLf & _
                "Open a farm project (File | Open Project) or create one (" & MmpMenu & " | " & _
                MmpNewProjCmd & ").", MsgBoxStyle.Critical, MmpMenu)
            Exit Function
        End If
        FarmProjectOpen = True
    End Function

    ''' <summary>
    ''' Duplicate, Rename, Fix Labels and Archive work on a closed farm project: the chosen .mwprj
    ''' must have its .mwmmp beside it and must not be the project now open.
    ''' </summary>
    Private Function CheckManageProject(ByVal FileName As String) As Boolean
        CheckManageProject = False
        If Not File.Exists(Path.ChangeExtension(FileName, PluginExt)) Then
            MsgBox(FileName & vbCrLf & vbCrLf & "Not a farm project - there is no " & PluginExt & _
                " file beside it.", MsgBoxStyle.Critical, MmpMenu)
            Exit Function
        End If
        If MapWinIntf.Project.FileName <> "" AndAlso _
                LCase(Path.GetFullPath(FileName)) = LCase(Path.GetFullPath(MapWinIntf.Project.FileName)) Then
            MsgBox(FileName & vbCrLf & vbCrLf & "That project is open - close it (File | Close Project) and try again.", _
                MsgBoxStyle.Critical, MmpMenu)
            Exit Function
        End If
        CheckManageProject = True
    End Function

    ''' <summary>
    ''' Refuses a file that is not a soils shapefile as GetSoilsHandle recognises one (polygons with
    ''' MUSYM and AREASYMBOL or MUID), then asks the user to confirm adding it.
    ''' </summary>
    Private Function ConfirmSoilsAdd(ByVal FileName As String, ByVal AlreadyClipped As Boolean) As Boolean
        Dim SoilsF As New MapWinGIS.Shapefile
        Dim IsSoils As Boolean
        Dim NumSoils As Integer
        Dim Prompt As String

        ConfirmSoilsAdd = False
        If Not SoilsF.Open(FileName, Nothing) Then
            MsgBox(FileName & vbCrLf & vbCrLf & "Unable to open shapefile.", MsgBoxStyle.Critical, MmpMenu)
            Exit Function
        End If
        IsSoils = SoilsF.ShapefileType = MapWinGIS.ShpfileType.SHP_POLYGON And FindShpCol(SoilsF, "MUSYM") >= 0 And _
            (FindShpCol(SoilsF, "AREASYMBOL") >= 0 Or FindShpCol(SoilsF, "MUID") >= 0)
        NumSoils = SoilsF.NumShapes
        SoilsF.Close()
        If Not IsSoils Then
            MsgBox(FileName & vbCrLf & vbCrLf & "Does not appear to be a soils shapefile " & _
                "(polygons with MUSYM and AREASYMBOL or MUID columns).", MsgBoxStyle.Critical, MmpMenu)
            Exit Function
        End If

        If AlreadyClipped Then
            Prompt = "The " & NumSoils & " soil polygons of this shapefile will be added to the project as they are," & _
                " without clipping, and the soils of every field will be recalculated." & vbCrLf & vbCrLf & _
                "If it covers a whole soil survey area, use " & MmpClipAndAddSoilsLayerCmd & " instead."
        Else
            Prompt = "The " & NumSoils & " soil polygons of this shapefile will be clipped to an area around the" & _
                " outer field boundaries and saved as a new layer in the project folder, and the soils of every" & _
                " field will be recalculated."
        End If
        ConfirmSoilsAdd = MsgBox(Prompt & vbCrLf & vbCrLf & "Are you ready to proceed?", _
            MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) = MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' Asks before the soils layer is labelled; a layer with many soils labels slowly and crowds
    ''' the map.
    ''' </summary>
    Private Function ConfirmSoilsLabeling() As Boolean
        Dim NumSoils As Integer = 0
        If GetSoilsHandle() >= 0 Then NumSoils = MapWinIntf.Layers.Item(GetSoilsHandle()).Shapes.NumShapes
        ConfirmSoilsLabeling = MsgBox("Do you want to label the soils layer with its map unit symbols?" & vbCrLf & vbCrLf & _
            "The soils layer has " & NumSoils & " soil polygons; labelling many soils may take a while and crowd the map.", _
            MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) = MsgBoxResult.Yes
    End Function

End Class
