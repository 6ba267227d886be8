' Implements the MapWindow plugin interface for the MMP Tools menu and the Field Tools toolbar.
' Initialize stores the host interface in MapWinIntf, builds the menu tree and the toolbar, and
' turns the commands off; it must run before any other callback, since they all use MapWinIntf.
' ItemClicked maps each clicked caption to its Do...Cmd handler, and it also screens some of
' MapWindow's own commands. ProjectLoading sets ProjState from the project's sidecar XML and turns
' commands on only for a valid state. LayerSelected and ShapesSelected then switch the
' single-field commands on and off, depending on whether exactly one fields-layer shape is
' selected.
Imports System.Drawing
Imports MapWinGIS
Imports MapWindow.Interfaces
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Xml
Imports MapWinGeoProc

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    'This just implements the functions required by the IPlugin interface
    'All the interesting stuff happens in other files. By grouping them
    'with like commands, it makes things easier to find.


    'MapWindow menu names

    Private Const MmpClipperCmd As String = "Clipper Web App"
    ''' <summary>
    ''' Each caption is both the text the user sees and the key that identifies the item. Initialize
    ''' registers items under these strings and ItemClicked matches them in Select Case, so editing
    ''' a constant changes both places together. Two constants with the same text would send both
    ''' clicks to whichever Case comes first.
    ''' </summary>
    Private Const MmpClipperLayersCmd As String = "Get Base Layers for New Project"
    Private Const MmpClipperGoToFarmCmd As String = "Go to Current Project's Farm"
    Private Const MmpNewProjCmd As String = "New Farm Project"
    Private Const MmpBlankProjCmd As String = "Blank Project"
    Private Const MmpClipZipProjCmd As String = "From Clipper Zip File"
    Private Const MmpSnmpProjCmd As String = "From SNMP 1.1 Operation"

    ''' <summary>
    ''' The point, line and polygon variants in the feature group and in the practice group each
    ''' share one handler, which receives the clicked caption. The handler therefore tells the
    ''' geometry type apart by this exact text.
    ''' </summary>
    Private Const MmpAddLayerCmd As String = "Add Layer"
    Private Const MmpAddPhotoCmd As String = "Aerial Photo"
    Private Const MmpClipAndAddSoilsLayerCmd As String = "Soils Layer - Clip Before Adding"
    Private Const MmpAddClippedSoilsLayerCmd As String = "Soils Layer - Already Clipped"
    Private Const MmpAddPointFeatLayerCmd As String = "Feature Layer - Point"
    Private Const MmpAddLineFeatLayerCmd As String = "Feature Layer - Line"
    Private Const MmpAddPolyFeatLayerCmd As String = "Feature Layer - Polygon"
    Private Const MmpAddSoilFloodFeatLayerCmd As String = "Feature Layer - Soil Flooding Frequency"
    Private Const MmpAddPointPracLayerCmd As String = "Practice Layer - Point"
    Private Const MmpAddLinePracLayerCmd As String = "Practice Layer - Line"
    Private Const MmpAddPolyPracLayerCmd As String = "Practice Layer - Polygon"
    Private Const MmpAddDistanceWaterLayerCmd As String = "Distance to Water Layer"
    Private Const MmpAddDistanceStorLayerCmd As String = "Distance to Manure Storage Layer"
    Private Const MmpAddSlopeLengthLayerCmd As String = "Slope Length Layer"
    Private Const MmpAddContourLayerCmd As String = "Contour Lines Layer"
    Private Const MmpAddWaterLayerCmd As String = "Water Layer from Topo Blue Lines"

    Private Const MmpRenameFieldCmd As String = "Rename Field"
    ''' <summary>
    ''' Subdivide, Split and Grid are added only as toolbar buttons, never as menu items. Rename
    ''' Field is added both ways, so enabling code has to touch both its menu item and its button.
    ''' </summary>
    Private Const MmpSubdivideFieldCmd As String = "Subdivide Field by Soil"
    Private Const MmpSplitFieldCmd As String = "Split Field with Line"
    Private Const MmpGridFieldCmd As String = "Subdivide Field into Grid"
    Private Const MmpRecalcFieldLayerCmd As String = "Recalc and Relabel Fields"
    Private Const MmpRelabelLayerCmd As String = "Relabel Layer"

    ''' <summary>
    ''' These short generic captions are still full item keys, matched in ItemClicked exactly like
    ''' the longer ones.
    ''' </summary>
    Private Const MmpZoomToCmd As String = "Zoom To"
    Private Const MmpZoomToFieldsCmd As String = "Fields"
    Private Const MmpZoomToSoilsCmd As String = "Soils"
    Private Const MmpZoomToWatershedCmd As String = "Watershed"
    Private Const MmpZoomToPhotoCmd As String = "Photo"

    Private Const MmpImportCmd As String = "Import"
    Private Const MmpImportShpFieldsCmd As String = "Fields from Shapefile"
    Private Const MmpImportXmlFileCmd As String = "Fields from Toolkit XML File"
    Private Const MmpImportShpFeaturesCmd As String = "Features from Shapefile"
    Private Const MmpImportShpPracticesCmd As String = "Practices from Shapefile"

    Private Const MmpExportCmd As String = "Export"
    ''' <summary>
    ''' Create and Update are routed to one handler, DoExportMmpCmd, which receives the caption to
    ''' tell which action was requested.
    ''' </summary>
    Private Const MmpExportCreateMmpCmd As String = "Create MMP Plan"
    Private Const MmpExportUpdateMmpCmd As String = "Update MMP Plan"
    Private Const MmpExportPracticesCmd As String = "Conservation Plan to XML File"
    Private Const MmpExportSubmitCmd As String = "GIS Data to XML File"
    Private Const MmpExportiGISCmd As String = "Layers to iGIS Zip File"
    Private Const MmpExportGISRoamCmd As String = "Layers to GISRoam Files"
    Private Const MmpExportIrrisCmd As String = "Irris Scheduler File for Field"

    Private Const MmpManageCmd As String = "Manage Project"
    Private Const MmpManageSetPropsCmd As String = "View and Set Properties"
    Private Const MmpManageDeleteLayerCmd As String = "Remove Layer and Delete its Files"
    Private Const MmpManageDupCmd As String = "Duplicate a Project"
    Private Const MmpManageRenameCmd As String = "Rename a Project"
    Private Const MmpManageFixLabelsCmd As String = "Fix Project Label Files"
    Private Const MmpManageArchiveCmd As String = "Archive a Project"
    Private Const MmpManageRestoreCmd As String = "Restore an Archived Project"

    ''' <summary>
    ''' The four MMP layer commands in the Advanced group each have their own handler, unlike the
    ''' grouped Add Layer commands.
    ''' </summary>
    Private Const MmpAdvancedCmd As String = "Advanced"
    Private Const MmpAdvancedAddCropLayersCmd As String = "Add MMP Crop Layers"
    Private Const MmpAdvancedAddManureLayersCmd As String = "Add MMP Annual Manure App Layers"
    Private Const MmpAdvancedMmpR2LayersCmd As String = "Add MMP Annual Soil Loss Layers"
    Private Const MmpAdvancedMmpPratLayersCmd As String = "Add MMP Annual P Risk Layers"
    Private Const MmpAdvancedResearchPlotsCmd As String = "Design Research Plots"

    Private Const MmpHelpCmd As String = "Help for MMP Tools"
    Private Const MmpUpdateCmd As String = "Check for MMP Tools Updates"
    Private Const MmpAboutCmd As String = "About MMP Tools"

    ''' <summary>
    ''' This command is not registered in Initialize. ItemClicked treats it as a toolbar button and
    ''' removes that button once the user confirms.
    ''' </summary>
    Private Const MmpStopMmpCmd As String = "Stop MMP Layers"

    'Custom toolbar names
    Private Const MmpFieldToolbar As String = "Field Tools"

    'Initialize plugin
    Public Sub Initialize(ByVal MapWin As MapWindow.Interfaces.IMapWin, ByVal ParentHandle As Integer) Implements MapWindow.Interfaces.IPlugin.Initialize

        'Initialize MapWindow interface
        MapWinIntf = MapWin

        'Initialize MapWindow MMP menu
        Dim mnu As MapWindow.Interfaces.MenuItem
        ' AddMenu(name, parent) nests an item under an existing item with that name, so each
        ' parent must be added before its children. The call order here is also the display order.
        With MapWinIntf.Menus
            .AddMenu(MmpMenu)
            mnu = .AddMenu(MmpClipperCmd, MmpMenu)
            mnu = .AddMenu(MmpClipperLayersCmd, MmpClipperCmd)
            mnu = .AddMenu(MmpClipperGoToFarmCmd, MmpClipperCmd)
            mnu = .AddMenu(MmpNewProjCmd, MmpMenu)
            mnu = .AddMenu(MmpBlankProjCmd, MmpNewProjCmd)
            mnu = .AddMenu(MmpClipZipProjCmd, MmpNewProjCmd)
            mnu = .AddMenu(MmpSnmpProjCmd, MmpNewProjCmd)
            mnu = .AddMenu(MmpAddLayerCmd, MmpMenu)
            mnu = .AddMenu(MmpAddPhotoCmd, MmpAddLayerCmd)
            ' A caption of "-" makes a separator line. Each separator still needs its own unique
            ' name, such as LayerSeparator1 and LayerSeparator2, because items are keyed by name.
            mnu = .AddMenu("LayerSeparator1", MmpAddLayerCmd, Nothing, "-")
            mnu = .AddMenu(MmpClipAndAddSoilsLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddClippedSoilsLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu("LayerSeparator2", MmpAddLayerCmd, Nothing, "-")
            mnu = .AddMenu(MmpAddPointFeatLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddLineFeatLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddPolyFeatLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddSoilFloodFeatLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu("LayerSeparator3", MmpAddLayerCmd, Nothing, "-")
            mnu = .AddMenu(MmpAddPointPracLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddLinePracLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddPolyPracLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu("LayerSeparator4", MmpAddLayerCmd, Nothing, "-")
            mnu = .AddMenu(MmpAddDistanceWaterLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddDistanceStorLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddSlopeLengthLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu("LayerSeparator5", MmpAddLayerCmd, Nothing, "-")
            mnu = .AddMenu(MmpAddContourLayerCmd, MmpAddLayerCmd)
            mnu = .AddMenu(MmpAddWaterLayerCmd, MmpAddLayerCmd)
            ' Main separators divide the top-level MMP menu into groups: project creation and
            ' layers, field and zoom commands, import/export/manage, advanced, and help.
            mnu = .AddMenu("MainSeparator1", MmpMenu, Nothing, "-")
            mnu = .AddMenu(MmpRenameFieldCmd, MmpMenu)
            mnu = .AddMenu(MmpRecalcFieldLayerCmd, MmpMenu)
            mnu = .AddMenu(MmpRelabelLayerCmd, MmpMenu)
            mnu = .AddMenu(MmpZoomToCmd, MmpMenu)
            mnu = .AddMenu(MmpZoomToFieldsCmd, MmpZoomToCmd)
            mnu = .AddMenu(MmpZoomToSoilsCmd, MmpZoomToCmd)
            mnu = .AddMenu(MmpZoomToWatershedCmd, MmpZoomToCmd)
            mnu = .AddMenu(MmpZoomToPhotoCmd, MmpZoomToCmd)
            mnu = .AddMenu("MainSeparator2", MmpMenu, Nothing, "-")
            ' The Import and Export submenus use the same parent-then-children pattern, with
            ' separators that split shapefile, XML and device exports into groups.
            mnu = .AddMenu(MmpImportCmd, MmpMenu)
            mnu = .AddMenu(MmpImportShpFieldsCmd, MmpImportCmd)
            mnu = .AddMenu(MmpImportXmlFileCmd, MmpImportCmd)
            mnu = .AddMenu("ImportSeparator1", MmpImportCmd, Nothing, "-")
            mnu = .AddMenu(MmpImportShpFeaturesCmd, MmpImportCmd)
            mnu = .AddMenu(MmpImportShpPracticesCmd, MmpImportCmd)
            mnu = .AddMenu(MmpExportCmd, MmpMenu)
            mnu = .AddMenu(MmpExportCreateMmpCmd, MmpExportCmd)
            mnu = .AddMenu(MmpExportUpdateMmpCmd, MmpExportCmd)
            mnu = .AddMenu("ExportSeparator1", MmpExportCmd, Nothing, "-")
            mnu = .AddMenu(MmpExportPracticesCmd, MmpExportCmd)
            mnu = .AddMenu("ExportSeparator2", MmpExportCmd, Nothing, "-")
            mnu = .AddMenu(MmpExportSubmitCmd, MmpExportCmd)
            mnu = .AddMenu("ExportSeparator3", MmpExportCmd, Nothing, "-")
            mnu = .AddMenu(MmpExportiGISCmd, MmpExportCmd)
            mnu = .AddMenu(MmpExportGISRoamCmd, MmpExportCmd)
            mnu = .AddMenu("ExportSeparator4", MmpExportCmd, Nothing, "-")
            mnu = .AddMenu(MmpExportIrrisCmd, MmpExportCmd)
            mnu = .AddMenu(MmpManageCmd, MmpMenu)
            mnu = .AddMenu(MmpManageSetPropsCmd, MmpManageCmd)
            mnu = .AddMenu("ManageSeparator1", MmpManageCmd, Nothing, "-")
            mnu = .AddMenu(MmpManageDeleteLayerCmd, MmpManageCmd)
            mnu = .AddMenu("ManageSeparator2", MmpManageCmd, Nothing, "-")
            mnu = .AddMenu(MmpManageDupCmd, MmpManageCmd)
            mnu = .AddMenu(MmpManageRenameCmd, MmpManageCmd)
            mnu = .AddMenu(MmpManageFixLabelsCmd, MmpManageCmd)
            mnu = .AddMenu("ManageSeparator3", MmpManageCmd, Nothing, "-")
            mnu = .AddMenu(MmpManageArchiveCmd, MmpManageCmd)
            mnu = .AddMenu(MmpManageRestoreCmd, MmpManageCmd)
            mnu = .AddMenu("MainSeparator3", MmpMenu, Nothing, "-")
            ' The Advanced group ends with the research-plots command after its own separator.
            mnu = .AddMenu(MmpAdvancedCmd, MmpMenu)
            mnu = .AddMenu(MmpAdvancedAddCropLayersCmd, MmpAdvancedCmd)
            mnu = .AddMenu(MmpAdvancedAddManureLayersCmd, MmpAdvancedCmd)
            mnu = .AddMenu(MmpAdvancedMmpR2LayersCmd, MmpAdvancedCmd)
            mnu = .AddMenu(MmpAdvancedMmpPratLayersCmd, MmpAdvancedCmd)
            mnu = .AddMenu("AdvancedSeparator3", MmpAdvancedCmd, Nothing, "-")
            mnu = .AddMenu(MmpAdvancedResearchPlotsCmd, MmpAdvancedCmd)
            mnu = .AddMenu("MainSeparator4", MmpMenu, Nothing, "-")
            ' Help, Update and About sit last under the top-level menu and stay reachable through
            ' ItemClicked like every other item.
            mnu = .AddMenu(MmpHelpCmd, MmpMenu)
            mnu = .AddMenu(MmpUpdateCmd, MmpMenu)
            mnu = .AddMenu(MmpAboutCmd, MmpMenu)

            'Initialize Field Tools toolbar
            MapWinIntf.Toolbar.AddToolbar(MmpFieldToolbar)
            ' Buttons are created with empty text, so the caption is copied into the Tooltip to
            ' give the user a label. The button name, not its text, is the key that ItemClicked
            ' receives.
            MapWinIntf.Toolbar.AddButton(MmpRenameFieldCmd, MmpFieldToolbar, "", "").Tooltip = MmpRenameFieldCmd
            ' Icon(Type, name) loads an icon embedded as a manifest resource, with the name
            ' resolved against the namespace of the given type. If the resource is missing, the
            ' constructor throws and Initialize stops partway.
            MapWinIntf.Toolbar.ButtonItem(MmpRenameFieldCmd).Picture = New System.Drawing.Icon(Me.GetType, "renamefield.ico")
            MapWinIntf.Toolbar.AddButton(MmpSubdivideFieldCmd, MmpFieldToolbar, "", "").Tooltip = MmpSubdivideFieldCmd
            MapWinIntf.Toolbar.ButtonItem(MmpSubdivideFieldCmd).Picture = New System.Drawing.Icon(Me.GetType, "subdividefield.ico")
            MapWinIntf.Toolbar.AddButton(MmpSplitFieldCmd, MmpFieldToolbar, "", "").Tooltip = MmpSplitFieldCmd
            MapWinIntf.Toolbar.ButtonItem(MmpSplitFieldCmd).Picture = New System.Drawing.Icon(Me.GetType, "splitfield.ico")
            MapWinIntf.Toolbar.AddButton(MmpGridFieldCmd, MmpFieldToolbar, "", "").Tooltip = MmpGridFieldCmd
            MapWinIntf.Toolbar.ButtonItem(MmpGridFieldCmd).Picture = New System.Drawing.Icon(Me.GetType, "gridfield.ico")
        End With

        'Disable MMP menu commands until a real project is loaded
        SetMenuCmds(False)

        'Get the plugin directory
        PluginDir = Path.GetDirectoryName(Me.GetType.Assembly.Location)

    End Sub


    'Terminate plugin
    Public Sub Terminate() Implements MapWindow.Interfaces.IPlugin.Terminate

        'Remove MMP Tools menu (all submenus are removed as well)
        MapWinIntf.Menus.Remove(MmpMenu)

        'Remove custom toolbar buttons
        MapWinIntf.Toolbar.RemoveButton(MmpRenameFieldCmd)
        ' Each button is removed by name before its toolbar is removed, which mirrors the order
        ' used in Initialize to add them.
        MapWinIntf.Toolbar.RemoveButton(MmpSubdivideFieldCmd)
        MapWinIntf.Toolbar.RemoveButton(MmpSplitFieldCmd)
        MapWinIntf.Toolbar.RemoveButton(MmpGridFieldCmd)
        MapWinIntf.Toolbar.RemoveToolbar(MmpFieldToolbar)

    End Sub


    'A plugin menu or toolbar item was clicked
    Public Sub ItemClicked(ByVal ItemName As String, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.ItemClicked

        Select ItemName

            'MMP Tools submenus

            Case MmpClipperLayersCmd
                ' Handled is set to True before the handler runs, which tells MapWindow the click
                ' belongs to the plugin. It stays recorded even when the handler returns early.
                Handled = True
                DoClipperLayersCmd()

            Case MmpClipperGoToFarmCmd
                Handled = True
                DoClipperGoToFarmCmd()

            Case MmpBlankProjCmd
                Handled = True
                DoBlankProjCmd()

            Case MmpClipZipProjCmd
                Handled = True
                DoClipZipProjCmd()

            Case MmpSnmpProjCmd
                Handled = True
                DoSnmpProjCmd()

            Case MmpAddPhotoCmd
                Handled = True
                DoAddPhotoCmd()

            Case MmpClipAndAddSoilsLayerCmd
                Handled = True
                DoClipAndAddSoilsLayerCmd()

            Case MmpAddClippedSoilsLayerCmd
                Handled = True
                DoAddClippedSoilsLayerCmd()

            ' All three feature-layer captions go to one handler, and ItemName tells it which
            ' geometry to create.
            Case MmpAddPointFeatLayerCmd, MmpAddLineFeatLayerCmd, MmpAddPolyFeatLayerCmd
                Handled = True
                DoAddFeatLayerCmd(ItemName)

            Case MmpAddSoilFloodFeatLayerCmd
                Handled = True
                DoAddSoilFloodFeatLayerCmd()

            ' The practice-layer captions are grouped in the same way as the feature-layer
            ' captions and pass ItemName.
            Case MmpAddPointPracLayerCmd, MmpAddLinePracLayerCmd, MmpAddPolyPracLayerCmd
                Handled = True
                DoAddPracLayerCmd(ItemName)

            ' Both distance layers and the slope-length layer share one handler, which is selected
            ' by the caption passed in.
            Case MmpAddDistanceWaterLayerCmd, MmpAddDistanceStorLayerCmd, MmpAddSlopeLengthLayerCmd
                Handled = True
                DoAddDistanceLayerCmd(ItemName)

            Case MmpAddContourLayerCmd
                Handled = True
                DoAddContourLayerCmd()

            Case MmpAddWaterLayerCmd
                Handled = True
                DoAddWaterLayerCmd()

            Case MmpRenameFieldCmd
                Handled = True
                DoRenameFieldCmd()

            Case MmpSubdivideFieldCmd
                Handled = True
                DoSubdivideFieldCmd()

            Case MmpSplitFieldCmd
                Handled = True
                DoSplitFieldCmd()

            Case MmpGridFieldCmd
                Handled = True
                DoGridFieldCmd()

            Case MmpRecalcFieldLayerCmd
                Handled = True
                DoRecalcFieldLayerCmd()

            Case MmpRelabelLayerCmd
                Handled = True
                DoRelabelLayerCmd()

            Case MmpZoomToFieldsCmd
                Handled = True
                DoZoomToFieldsCmd()

            Case MmpZoomToSoilsCmd
                Handled = True
                DoZoomToSoilsCmd()

            Case MmpZoomToWatershedCmd
                Handled = True
                DoZoomToWatershedCmd()

            Case MmpZoomToPhotoCmd
                Handled = True
                DoZoomToPhotoCmd()

            Case MmpImportShpFieldsCmd
                Handled = True
                DoImportShpFieldsCmd()

            Case MmpImportXmlFileCmd
                Handled = True
                DoImportXmlFileCmd()

            Case MmpImportShpFeaturesCmd
                Handled = True
                DoImportShpFeaturesCmd()

            Case MmpImportShpPracticesCmd
                Handled = True
                DoImportShpPracticesCmd()

            ' Both MMP plan commands go to one handler, and the caption decides whether a plan is
            ' created or updated.
            Case MmpExportCreateMmpCmd, MmpExportUpdateMmpCmd
                Handled = True
                DoExportMmpCmd(ItemName)

            Case MmpExportPracticesCmd
                Handled = True
                DoExportPracticesCmd()

            Case MmpExportSubmitCmd
                Handled = True
                DoExportSubmitCmd()

            Case MmpExportiGISCmd
                Handled = True
                DoExportiGISCmd()

            Case MmpExportGISRoamCmd
                Handled = True
                DoExportGISRoamCmd()

            Case MmpExportIrrisCmd
                Handled = True
                DoExportIrrisCmd()

            Case MmpManageSetPropsCmd
                Handled = True
                DoManageSetPropsCmd()

            Case MmpManageDeleteLayerCmd
                Handled = True
                DoManageDeleteLayerCmd()

            Case MmpManageDupCmd
                Handled = True
                DoManageDupCmd()

            Case MmpManageRenameCmd
                Handled = True
                DoManageRenameCmd()

            Case MmpManageFixLabelsCmd
                Handled = True
                DoManageFixLabelsCmd()

            Case MmpManageArchiveCmd
                Handled = True
                DoManageArchiveCmd()

            Case MmpManageRestoreCmd
                Handled = True
                DoManageRestoreCmd()

            Case MmpAdvancedAddCropLayersCmd
                Handled = True
                DoAddMmpCropLayersCmd()

            Case MmpAdvancedAddManureLayersCmd
                Handled = True
                DoAddMmpManureAppLayersCmd()

            Case MmpAdvancedMmpR2LayersCmd
                Handled = True
                DoAssessMmpR2LayersCmd()

            Case MmpAdvancedMmpPratLayersCmd
                Handled = True
                DoAssessMmpPratLayersCmd()

            Case MmpAdvancedResearchPlotsCmd
                Handled = True
                DoResearchPlotsLayerCmd()

            Case MmpStopMmpCmd
                Handled = True
                ' Only a Yes answer removes the stop button. No and Cancel leave it in place, and
                ' the click is still marked as handled.
                If MsgBox("Are you sure you want to cancel generation of layers?", vbYesNoCancel + vbQuestion, MmpMenu) = vbYes Then
                    MapWinIntf.Toolbar.RemoveButton(MmpStopMmpCmd)
                End If

            Case MmpHelpCmd
                Handled = True
                DoHelpCmd()

            Case MmpUpdateCmd
                Handled = True
                DoUpdateCmd()

            Case MmpAboutCmd
                Handled = True
                DoAboutCmd()

                'Other MapWindow commands

            Case "mnuSaveAs"
                ' For MapWindow's built-in commands, Handled stays False unless the user declines,
                ' so MapWindow goes on to run its normal action. An empty ProjState means the
                ' project is not an MMP project, so no warning is shown.
                If ProjState = "" Then Exit Sub
                If MsgBox("Caution!  File | Save As only creates a copy of the project file (.mwprj extension). Consider using the MMP Tools | Manage Project commands to duplicate or rename a project." & vbCrLf & vbCrLf & "Are you sure you want to proceed?", vbYesNoCancel + vbQuestion, "Save As") <> vbYes Then
                    ' Setting Handled to True when the answer is No or Cancel stops MapWindow's
                    ' own Save As from running.
                    Handled = True
                    Exit Sub
                End If

            ' Handled is not set here, so MapWindow still closes the project; the plugin only
            ' turns its commands off. ProjState is reset later, by ProjectLoading.
            Case "mnuClose"
                'Disable menu commands
                SetMenuCmds(False)

            ' Just as with Save As, the prompt appears only for MMP projects. Any answer other
            ' than Yes marks the click handled, which cancels the removal.
            Case "mnuRemoveLayer"
                If ProjState = "" Then Exit Sub
                ' The layer name comes from the layer whose handle is Layers.CurrentLayer, which
                ' is the layer MapWindow is about to remove.
                If MsgBox("Are you sure you want to remove the '" & MapWinIntf.Layers(MapWinIntf.Layers.CurrentLayer).Name & "' layer from the farm project?" & vbCrLf & vbCrLf & "- Note: You should never remove the 'fields' or 'soils' layers. If you're working with MMP, you should never remove the 'setbacks' layer either." & vbCrLf & vbCrLf & "- Tip: This only removes the layer from the map. To remove the layer and delete its files, use MMP Tools | Manage Project | Remove Layer and Delete its Files.", vbYesNoCancel + vbQuestion, "Remove Layer") <> vbYes Then
                    Handled = True
                    Exit Sub
                End If

        End Select

    End Sub


    'Layer(s) removed from the map legend
    Public Sub LayerRemoved(ByVal Handle As Integer) Implements MapWindow.Interfaces.IPlugin.LayerRemoved
    End Sub


    'Layer(s) added to the map legend
    Public Sub LayersAdded(ByVal Layers() As MapWindow.Interfaces.Layer) Implements MapWindow.Interfaces.IPlugin.LayersAdded
    End Sub


    'All layers removed from the map legend
    Public Sub LayersCleared() Implements MapWindow.Interfaces.IPlugin.LayersCleared
    End Sub


    'Layer selected in the map legend
    Public Sub LayerSelected(ByVal Handle As Integer) Implements MapWindow.Interfaces.IPlugin.LayerSelected

        'Disable field commands
        MapWinIntf.Menus(MmpExportIrrisCmd).Enabled = False
        ' Every legend selection turns off all single-field commands, whatever layer was picked.
        ' They come back only through ShapesSelected, when exactly one field shape is selected.
        MapWinIntf.Menus(MmpRenameFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpRenameFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpSubdivideFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpSplitFieldCmd).Enabled = False
        MapWinIntf.Toolbar.ButtonItem(MmpGridFieldCmd).Enabled = False

    End Sub


    'Legend double click
    Public Sub LegendDoubleClick(ByVal Handle As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendDoubleClick
    End Sub


    'Legend mouse down
    Public Sub LegendMouseDown(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendMouseDown
    End Sub


    'Legend mouse up
    Public Sub LegendMouseUp(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As MapWindow.Interfaces.ClickLocation, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.LegendMouseUp
    End Sub


    'Drag on map
    Public Sub MapDragFinished(ByVal Bounds As System.Drawing.Rectangle, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapDragFinished
    End Sub


    'Map extents changed
    Public Sub MapExtentsChanged() Implements MapWindow.Interfaces.IPlugin.MapExtentsChanged
    End Sub


    'Mouse down on map
    Public Sub MapMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseDown
    End Sub


    'Mouse move on map
    Public Sub MapMouseMove(ByVal ScreenX As Integer, ByVal ScreenY As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseMove
    End Sub


    'Mouse up on map
    Public Sub MapMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.MapMouseUp
    End Sub


    'Message sent to Message Window
    Public Sub Message(ByVal msg As String, ByRef Handled As Boolean) Implements MapWindow.Interfaces.IPlugin.Message

        'Process the message
        DoMessage(msg)

    End Sub


    'MapWindow project loading
    Public Sub ProjectLoading(ByVal ProjectFile As String, ByVal SettingsString As String) Implements MapWindow.Interfaces.IPlugin.ProjectLoading

        'Initialize project state
        ProjState = ""

        'Just return if MMP project info doesn't exist
        If Not File.Exists(Path.ChangeExtension(ProjectFile, PluginExt)) Then
            ' The sidecar file sits next to the project file and takes the plugin's extension; for
            ' example, farm.mwprj maps to farm plus PluginExt. If it does not exist, ProjState
            ' stays "" from the reset above.
            SetMenuCmds(False)
            Exit Sub
        End If

        'Get project state info for this project
        Dim StateNode As XmlNode = GetExtraXmlNode("State")
        ' With no State node in the sidecar XML, commands stay off and ProjState stays empty, so
        ' the project is treated as a non-MMP project.
        If StateNode Is Nothing Then
            SetMenuCmds(False)
            Exit Sub
        End If
        ' The node's text is taken as a state abbreviation and is checked on the next step before
        ' it is trusted.
        ProjState = StateNode.InnerText

        'Make sure project state info is valid
        If StateAbbrToFips(ProjState) = "" Then
            ' An abbreviation that maps to no FIPS code is rejected. ProjState is cleared again so
            ' that the Save As, Remove Layer and ShapesSelected checks treat the project as
            ' non-MMP.
            SetMenuCmds(False)
            ProjState = ""
            Exit Sub
        End If

        'OK, enable menu commands
        SetMenuCmds(True)

    End Sub


    'MapWindow project saving
    Public Sub ProjectSaving(ByVal ProjectFile As String, ByRef SettingsString As String) Implements MapWindow.Interfaces.IPlugin.ProjectSaving
    End Sub


    'Shapes were selected
    Public Sub ShapesSelected(ByVal Handle As Integer, ByVal SelectInfo As MapWindow.Interfaces.SelectInfo) Implements MapWindow.Interfaces.IPlugin.ShapesSelected

        'Enable commands for a selected field
        Dim SelField As Boolean = False
        ' All three tests must hold: an MMP project is loaded, the selection is on the fields
        ' layer, and exactly one shape is selected. Because And does not short-circuit,
        ' GetFieldsHandle is called even when ProjState is empty. For example, two selected fields
        ' give NumSelected = 2, so SelField stays False and every field command is disabled.
        If ProjState <> "" And Handle = GetFieldsHandle() And SelectInfo.NumSelected = 1 Then
            SelField = True
        End If
        ' One flag drives the same six items that LayerSelected turns off: the Rename and Irris
        ' menu items plus the four field buttons. Subdivide, Split and Grid have no menu entries
        ' to update.
        MapWinIntf.Menus(MmpRenameFieldCmd).Enabled = SelField
        MapWinIntf.Menus(MmpExportIrrisCmd).Enabled = SelField
        MapWinIntf.Toolbar.ButtonItem(MmpRenameFieldCmd).Enabled = SelField
        MapWinIntf.Toolbar.ButtonItem(MmpSubdivideFieldCmd).Enabled = SelField
        MapWinIntf.Toolbar.ButtonItem(MmpSplitFieldCmd).Enabled = SelField
        MapWinIntf.Toolbar.ButtonItem(MmpGridFieldCmd).Enabled = SelField

    End Sub


End Class
