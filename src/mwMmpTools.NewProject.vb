' Builds a new farm map project on disk and opens it in the host map application, either empty or
' filled from a clipped-data .zip. CreateFarmProject writes a project XML with a fixed plugin
' list, has the host load it, creates empty setbacks and fields polygon shapefiles with label
' files, and adds them as layers. It then saves the project and writes a sidecar XML that records
' the state, and it sets ProjState and enables the menus. CreateProjectFromClipZip extracts the
' .zip to a temporary folder, finds the aerial photo under either naming convention, and derives
' the companion file names from it. It takes the state from the soils data or from the user and
' calls CreateFarmProject. Only after that succeeds does it move whichever companion files exist
' into the project folder, add their layers, delete the temporary folder and save.
Imports System.Drawing
Imports System.Xml

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

#Region "Project/shapefile handling"
    ''' <summary>
    ''' Returns True only after every step below has run. ErrMsg is set only when the host cannot
    ''' load the new project file, and exceptions from file or XML calls propagate to the caller.
    ''' ProjState and the menus change only on success.
    ''' </summary>
    Private Function CreateFarmProject(ByVal ProjDir As String, ByVal StateAbbr As String, ByRef ErrMsg As String) As Boolean
        CreateFarmProject = False
        Dim NewLayer As MapWindow.Interfaces.Layer
        Dim ProjName As String
        Dim NewShpfile As New MapWinGIS.Shapefile

        ' Directory.CreateDirectory also creates missing parent folders and does not fail if the
        ' folder already exists, so an existing folder is reused.
        System.IO.Directory.CreateDirectory(ProjDir)

        'Projects are given the same name as directory they are created in
        ProjName = ProjDir & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(ProjDir) & ".mwprj"

        ' ProjName, built above, takes the folder's last name, so ProjDir "C:\Farms\North" gives
        ' "C:\Farms\North\North.mwprj". If ProjDir ends with a separator, GetFileName returns an
        ' empty name and the file becomes ".mwprj". The root element and its display settings come
        ' from the fixed template loaded next, and the child elements are appended after it.
        Dim ProjDoc As XmlDocument = New XmlDocument
        'Load the default project settings
        ProjDoc.LoadXml("<Mapwin name='MapWindow GIS - mwMmpTools' type='projectfile' version='4.5' ConfigurationPath='' ProjectProjection='' MapUnits='Meters' StatusBarAlternateCoordsNumDecimals='0' StatusBarCoordsNumDecimals='0' StatusBarAlternateCoordsUseCommas='True' StatusBarCoordsUseCommas='True' ShowFloatingScaleBar='True' FloatingScaleBarPosition='LowerLeft' FloatingScaleBarUnit='Feet' FloatingScaleBarForecolor='-16777216' FloatingScaleBarBackcolor='-1' MapResizeBehavior='0' ShowStatusBarCoords_Projected='False' ShowStatusBarCoords_Alternate='Feet' SaveShapeSettings='False'></Mapwin>")

        ' RootNode is reassigned later to the root of the sidecar document, so each append must
        ' follow the document it belongs to.
        Dim RootNode As XmlElement = ProjDoc.DocumentElement
        Dim NewElement As XmlElement
        Dim MWpluginElement As XmlElement
        Dim NewAttr As XmlAttribute

        'Plugins to load with the project
        NewElement = ProjDoc.CreateElement("Plugins")
        ' The Plugins element gets two entries: this plugin, keyed by PluginName, and the
        ' shapefile editor. Each entry gets an empty SettingsString attribute before its Key
        ' attribute.
        MWpluginElement = ProjDoc.CreateElement("Plugin")
        NewAttr = ProjDoc.CreateAttribute("SettingsString")
        NewAttr.InnerText = ""
        MWpluginElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("Key")
        NewAttr.InnerText = PluginName
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        MWpluginElement = ProjDoc.CreateElement("Plugin")
        NewAttr = ProjDoc.CreateAttribute("SettingsString")
        NewAttr.InnerText = ""
        MWpluginElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("Key")
        NewAttr.InnerText = "ShapefileEditor_ShapefileEditorClass"
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        RootNode.AppendChild(NewElement)

        'Application plugins to load with the project: labeler, identifier and table editor
        NewElement = ProjDoc.CreateElement("ApplicationPlugins")
        ' The ApplicationPlugins element carries a PluginDir attribute and three entries. Only the
        ' identifier entry gets a non-empty SettingsString, "Editable=False".
        NewAttr = ProjDoc.CreateAttribute("PluginDir")
        NewAttr.InnerText = "ApplicationPlugins"
        NewElement.Attributes.Append(NewAttr)
        MWpluginElement = ProjDoc.CreateElement("Plugin")
        NewAttr = ProjDoc.CreateAttribute("SettingsString")
        NewAttr.InnerText = ""
        MWpluginElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("Key")
        NewAttr.InnerText = "mwLabeler_mwLabeler"
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        MWpluginElement = ProjDoc.CreateElement("Plugin")
        NewAttr = ProjDoc.CreateAttribute("SettingsString")
        NewAttr.InnerText = "Editable=False"
        MWpluginElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("Key")
        NewAttr.InnerText = "mwIdentifier_mwIdentPlugin"
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        MWpluginElement = ProjDoc.CreateElement("Plugin")
        NewAttr = ProjDoc.CreateAttribute("SettingsString")
        NewAttr.InnerText = ""
        MWpluginElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("Key")
        NewAttr.InnerText = "mwTableEditor_mwTableEditorClass"
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        RootNode.AppendChild(NewElement)

        ' Extents are written as all zeros, so the file as first loaded names no view area.
        NewElement = ProjDoc.CreateElement("Extents")
        NewAttr = ProjDoc.CreateAttribute("xMax")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("yMax")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("xMin")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("yMin")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        RootNode.AppendChild(NewElement)

        ' Groups and Bookmarks are written as empty elements.
        NewElement = ProjDoc.CreateElement("Groups")
        RootNode.AppendChild(NewElement)

        NewElement = ProjDoc.CreateElement("Bookmarks")
        RootNode.AppendChild(NewElement)

        ' PreviewMap gets zero offsets and cell sizes and one Image child with an empty Type.
        ' MWpluginElement is reused here for a non-plugin element.
        NewElement = ProjDoc.CreateElement("PreviewMap")
        NewAttr = ProjDoc.CreateAttribute("dx")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("dy")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("xllcenter")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        NewAttr = ProjDoc.CreateAttribute("yllcenter")
        NewAttr.InnerText = "0"
        NewElement.Attributes.Append(NewAttr)
        MWpluginElement = ProjDoc.CreateElement("Image")
        NewAttr = ProjDoc.CreateAttribute("Type")
        NewAttr.InnerText = ""
        MWpluginElement.Attributes.Append(NewAttr)
        NewElement.AppendChild(MWpluginElement)
        RootNode.AppendChild(NewElement)

        ' XmlDocument.Save overwrites any existing file at ProjName. If the host then fails to
        ' load it, the function returns False before any shapefile is made, and the folder and
        ' project file stay on disk.
        ProjDoc.Save(ProjName)
        If MapWinIntf.Project.Load(ProjName) = False Then
            ErrMsg = "Unable to open new project file."
            Exit Function
        End If

        'Create the empty setbacks and fields shapefiles
        NewShpfile.CreateNew(ProjDir & System.IO.Path.DirectorySeparatorChar & "setbacks.shp", MapWinGIS.ShpfileType.SHP_POLYGON)
        ' The same Shapefile object is used again for fields.shp, so here it is saved with
        ' StopEditingShapes and closed before that reuse. The MWShapeID integer column has width
        ' 10, and the width of SB_LBL comes from MaxSbNameLen.
        AddShpCol(NewShpfile, "MWShapeID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)
        AddShpCol(NewShpfile, "SB_LBL", MapWinGIS.FieldType.STRING_FIELD, MaxSbNameLen, 0)
        NewShpfile.StopEditingShapes(True, True)
        NewShpfile.Close()
        ' The label file takes the shapefile's base name in the same folder, and it is written in
        ' red to match the layer styling set just below.
        CreateLabelFile(ProjDir & System.IO.Path.DirectorySeparatorChar & "setbacks.lbl", 2, 0, "Arial", "11.25", Color.Red, 1)
        ' Setbacks are drawn filled and outlined in red with a fill transparency of 0.2 (a Single
        ' literal), so features beneath stay partly visible.
        NewLayer = MapWinIntf.Layers.Add(ProjDir & System.IO.Path.DirectorySeparatorChar & "setbacks.shp")
        NewLayer.Color = Color.Red
        NewLayer.DrawFill = True
        NewLayer.LineOrPointSize = 1
        NewLayer.OutlineColor = Color.Red
        NewLayer.ShapeLayerFillTransparency = 0.2!
        NewShpfile.CreateNew(ProjDir & System.IO.Path.DirectorySeparatorChar & "fields.shp", MapWinGIS.ShpfileType.SHP_POLYGON)
        AddShpCol(NewShpfile, "MWShapeID", MapWinGIS.FieldType.INTEGER_FIELD, 10, 0)     'shape ID used by label file
        AddShpCol(NewShpfile, "FIELD_NAME", MapWinGIS.FieldType.STRING_FIELD, MaxFieldNameLen, 0)
        AddShpCol(NewShpfile, "SUBFLD_NAM", MapWinGIS.FieldType.STRING_FIELD, MaxFieldSubnameLen, 0)
        AddShpCol(NewShpfile, "FIELD_LBL", MapWinGIS.FieldType.STRING_FIELD, 23, 0)     'label for the field polygon
        AddShpCol(NewShpfile, "COUNTY", MapWinGIS.FieldType.STRING_FIELD, 5, 0)
        ' In a dBase numeric column the width counts the decimal point, so width 7 with 2 decimals
        ' holds up to 9999.99. SPRD_ACRE below has the same limit.
        AddShpCol(NewShpfile, "ACRES", MapWinGIS.FieldType.DOUBLE_FIELD, 7, 2)
        AddShpCol(NewShpfile, "ACRES_LBL", MapWinGIS.FieldType.STRING_FIELD, 10, 0)
        AddShpCol(NewShpfile, "SPRD_ACRE", MapWinGIS.FieldType.DOUBLE_FIELD, 7, 2)
        AddShpCol(NewShpfile, "SPRD_LBL", MapWinGIS.FieldType.STRING_FIELD, 10, 0)
        AddShpCol(NewShpfile, "DIST_STOR", MapWinGIS.FieldType.STRING_FIELD, 5, 0)
        AddShpCol(NewShpfile, "DIST_WATER", MapWinGIS.FieldType.STRING_FIELD, 4, 0)
        AddShpCol(NewShpfile, "SLOPE_LEN", MapWinGIS.FieldType.STRING_FIELD, 4, 0)
        AddShpCol(NewShpfile, "SOIL1", MapWinGIS.FieldType.STRING_FIELD, 9, 0)
        ' Width 5 with 1 decimal holds up to 100.0, which fits a percentage. The same layout is
        ' repeated for SOIL2_PCT and SOIL3_PCT.
        AddShpCol(NewShpfile, "SOIL1_PCT", MapWinGIS.FieldType.DOUBLE_FIELD, 5, 1)
        AddShpCol(NewShpfile, "SOIL2", MapWinGIS.FieldType.STRING_FIELD, 9, 0)
        AddShpCol(NewShpfile, "SOIL2_PCT", MapWinGIS.FieldType.DOUBLE_FIELD, 5, 1)
        AddShpCol(NewShpfile, "SOIL3", MapWinGIS.FieldType.STRING_FIELD, 9, 0)
        AddShpCol(NewShpfile, "SOIL3_PCT", MapWinGIS.FieldType.DOUBLE_FIELD, 5, 1)
        AddShpCol(NewShpfile, "WTRSHD_HUC", MapWinGIS.FieldType.STRING_FIELD, MaxWatershedHucLen, 0)
        AddShpCol(NewShpfile, "FARM_NAME", MapWinGIS.FieldType.STRING_FIELD, MaxFarmNameLen, 0)
        AddShpCol(NewShpfile, "FSA_FARM", MapWinGIS.FieldType.STRING_FIELD, MaxFsaFarmLen, 0)
        AddShpCol(NewShpfile, "FSA_TRACT", MapWinGIS.FieldType.STRING_FIELD, MaxFsaTractLen, 0)
        AddShpCol(NewShpfile, "FSA_FIELD", MapWinGIS.FieldType.STRING_FIELD, MaxFsaFieldLen, 0)
        AddShpCol(NewShpfile, "NOTES", MapWinGIS.FieldType.STRING_FIELD, MaxNotesLen, 0)
        NewShpfile.StopEditingShapes(True, True)
        NewShpfile.Close()
        ' Fields are drawn as yellow outlines with no fill, so the layers beneath show through
        ' each polygon.
        CreateLabelFile(ProjDir & System.IO.Path.DirectorySeparatorChar & "fields.lbl", 4, 7, "Arial", "11.25", Color.Yellow, 1)
        NewLayer = MapWinIntf.Layers.Add(ProjDir & System.IO.Path.DirectorySeparatorChar & "fields.shp")
        NewLayer.DrawFill = False
        NewLayer.LineOrPointSize = 1
        NewLayer.OutlineColor = Color.Yellow

        'Move the layer to the top of the stack
        NewLayer.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)
        ' After the move above puts the fields layer at the top of the stack, it is made the
        ' current layer. CreateProjectFromClipZip selects it again once it has added its own
        ' layers.
        MapWinIntf.Layers.CurrentLayer = NewLayer.Handle

        ' The project is saved after both layers are added, so the saved project file includes
        ' them.
        MapWinIntf.Project.Save(ProjName)

        'Write mmp state information in an xml format
        ProjDoc = New XmlDocument
        ' A second XmlDocument builds the sidecar file, which gets the project's path with its
        ' extension replaced by PluginExt, so "North.mwprj" becomes "North" plus that extension.
        ' Source holds the plugin's name and version, State holds the abbreviation, and the
        ' remaining elements are written empty.
        ProjDoc.LoadXml("<mwMmpTools></mwMmpTools>")
        RootNode = ProjDoc.DocumentElement
        NewElement = ProjDoc.CreateElement("Source")
        NewElement.InnerText = Me.Name & " " & Me.Version
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("State")
        NewElement.InnerText = StateAbbr
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("PlanFile")
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("Title")
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("Author")
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("Company")
        RootNode.AppendChild(NewElement)
        NewElement = ProjDoc.CreateElement("Comments")
        RootNode.AppendChild(NewElement)
        ProjDoc.Save(System.IO.Path.ChangeExtension(ProjName, PluginExt))
        ' ProjState and the menu commands change only here, once both files exist, so any earlier
        ' exit leaves them as they were.
        ProjState = StateAbbr
        Call SetMenuCmds(True)

        CreateFarmProject = True
    End Function

    ''' <summary>
    ''' Returns True only at the end. ErrMsg is set here when no photo is found or the soils table
    ''' lacks AREASYMBOL. If the user cancels the state prompt, it returns False and leaves ErrMsg
    ''' unchanged. Each of these handled exits deletes the temporary folder first.
    ''' </summary>
    Private Function CreateProjectFromClipZip(ByVal ClipZipName As String, ByVal ProjDir As String, ByRef ErrMsg As String) As Boolean
        Dim AreaSymCol As Integer, FileNames() As String, FileName As String
        Dim JpgFileName As String, BaseFileName As String
        Dim SoilFileName As String, WbdFileName As String, StateAbbr As String
        Dim DsvFileName As String, DemFileName As String, ReadmeFileName As String
        Dim TempFolder As String
        Dim TopoFileName As String                              'in metric, 1:250k topo
        Dim NewLayer As MapWindow.Interfaces.Layer
        Dim NewShpfile As New MapWinGIS.Shapefile

        CreateProjectFromClipZip = False

        'Unzip into a temporary folder
        Dim zipper As New ICSharpCode.SharpZipLib.Zip.FastZip
        TempFolder = System.IO.Path.GetTempFileName
        System.IO.File.Delete(TempFolder)              'This is so just "uniqueness" is tested when creating the temp directory
        System.IO.Directory.CreateDirectory(TempFolder)
        zipper.RestoreDateTimeOnExtract = True
        ' An empty filter extracts every entry. Only the folder's top level is listed afterwards,
        ' so files inside sub-folders of the .zip are never found.
        zipper.ExtractZip(ClipZipName, TempFolder, "")
        FileNames = System.IO.Directory.GetFiles(TempFolder)
        'Scan for the jpg file that the .zip should be based on
        JpgFileName = ""
        For Each FileName In FileNames
            ' Mid is 1-based, so a start of Length - 8 with length 9 takes the last nine
            ' characters. For example, "...\12345678_doqq.jpg" yields "_doqq.jpg". The length
            ' check keeps that start at 1 or more.
            If FileName.Length > 9 Then
                If LCase(Mid(FileName, FileName.Length - 8, 9)) = "_doqq.jpg" Then
                    JpgFileName = FileName
                    Exit For
                End If
            End If
        Next FileName
        'Because different versions might be in use, scan even deeper for the DOQ jpg filename
        If JpgFileName = "" Then
            For Each FileName In FileNames
                ' The second pass matches on the file name alone: it must start with "doqq" and
                ' end in ".jpg", with case ignored through LCase, as in "DOQQxxxx.jpg". The first
                ' match found wins.
                If LCase(Mid(System.IO.Path.GetFileName(FileName), 1, 4)) = "doqq" And _
                LCase(System.IO.Path.GetExtension(FileName)) = ".jpg" Then
                    JpgFileName = FileName
                    Exit For
                End If
            Next FileName
        End If
        ' Neither pass matched, so the archive is rejected and its extracted files are removed.
        If JpgFileName = "" Then
            ErrMsg = "Does not appear to be a clipper .zip file."
            System.IO.Directory.Delete(TempFolder, True)
            Exit Function
        End If

        'There are two conventions for what the various files are called inside the .zip.
        'Set the file names to handle both the old convention naming
        '"nnnnnnnn_doqq.jpg" and the newer convention naming "DOQQyyyymmdd_iii_at_wwwxxx.jpg"
        If JpgFileName.Length > 9 AndAlso LCase(Mid(JpgFileName, JpgFileName.Length - 8, 9)) = "_doqq.jpg" Then
            'This is the old naming convention standard
            BaseFileName = Mid(JpgFileName, 1, JpgFileName.Length - 9)
            ' BaseFileName still holds the temp folder path here, so these are full paths;
            ' "...\12345678_doqq.jpg" gives "...\12345678_drg.jpg".
            TopoFileName = BaseFileName & "_drg.jpg"
            SoilFileName = BaseFileName & "_soils.shp"
            WbdFileName = BaseFileName & "_wbd.shp"
            DemFileName = BaseFileName & "_dem.asc"
            DsvFileName = BaseFileName & "_RUSLE2mosesdb.gdb"
            ReadmeFileName = BaseFileName & "_README.txt"
        Else
            ' Mid from position 5 drops the four-character prefix of the name without its
            ' extension. Each companion file then swaps in its own prefix in the same folder, so
            ' "DOQQ_ab_12.jpg" gives "drg_ab_12.jpg", "soils_ab_12.shp" and
            ' "RUSLE2_ab_12_mosesdb.gdb".
            BaseFileName = Mid(System.IO.Path.GetFileNameWithoutExtension(JpgFileName), 5)
            'This is the new naming convention
            TopoFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "drg" & BaseFileName & ".jpg"
            SoilFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "soils" & BaseFileName & ".shp"
            WbdFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "wbd" & BaseFileName & ".shp"
            DemFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "dem" & BaseFileName & ".asc"
            DsvFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "RUSLE2" & BaseFileName & "_mosesdb.gdb"
            ReadmeFileName = System.IO.Path.GetDirectoryName(JpgFileName) & _
            System.IO.Path.DirectorySeparatorChar & "README" & BaseFileName & ".txt"
        End If
        'I need to know state Abbr in order to call Create Project.  This predates
        'having the state in the zip file name.  Check to see if there is a soils name,
        'and if so pull state out of that.
        If System.IO.File.Exists(SoilFileName) Then
            ' The state is taken from the first two characters of AREASYMBOL in record 0, so
            ' "AB123" gives "AB". FindShpCol returning a negative value means the column is
            ' missing.
            NewShpfile.Open(SoilFileName)
            AreaSymCol = FindShpCol(NewShpfile, "AREASYMBOL")
            If AreaSymCol < 0 Then
                ErrMsg = "Soils shapfile is not in expected format."
                NewShpfile.Close()
                System.IO.Directory.Delete(TempFolder, True)
                Exit Function
            End If
            StateAbbr = Mid(CStr(NewShpfile.CellValue(AreaSymCol, 0)), 1, 2)
            NewShpfile.Close()
        Else
            'OK, we don't have a soils shapefile, it could have been deleted.  It should not
            'be necessary to reset the units to English, since we are creating the project.
            StateAbbr = PromptForState()
            ' An empty reply from PromptForState is treated as a cancel, and the function exits
            ' with ErrMsg untouched.
            If StateAbbr = "" Then
                System.IO.Directory.Delete(TempFolder, True)
                Exit Function
            End If
        End If

        ' The project must exist and be loaded before the files are moved, because the layers are
        ' added to it and the .gdb is named after its file name. On failure, ErrMsg already holds
        ' CreateFarmProject's message.
        If CreateFarmProject(ProjDir, StateAbbr, ErrMsg) = False Then
            System.IO.Directory.Delete(TempFolder, True)
            Exit Function
        End If
        ' The photo and its .jgw world file are both moved unconditionally, so File.Move throws if
        ' the .jgw is absent. Only the .aux.xml file is optional.
        System.IO.File.Move(JpgFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "photo.jpg")
        System.IO.File.Move(System.IO.Path.ChangeExtension(JpgFileName, ".jgw"), ProjDir & System.IO.Path.DirectorySeparatorChar & "photo.jgw")
        'If it exists, move GDAL auxiliary file
        If System.IO.File.Exists(JpgFileName & ".aux.xml") Then
            System.IO.File.Move(JpgFileName & ".aux.xml", ProjDir & System.IO.Path.DirectorySeparatorChar & "photo.jpg.aux.xml")
        End If
        ' MoveTo(0, 0) puts the photo at the bottom of the stack, and the map zooms to its extent.
        NewLayer = MapWinIntf.Layers.Add(ProjDir & System.IO.Path.DirectorySeparatorChar & "photo.jpg")
        NewLayer.MoveTo(0, 0)
        NewLayer.ZoomTo()
        If System.IO.File.Exists(TopoFileName) Then
            System.IO.File.Move(TopoFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "topo.jpg")
            System.IO.File.Move(System.IO.Path.ChangeExtension(TopoFileName, ".jgw"), ProjDir & System.IO.Path.DirectorySeparatorChar & "topo.jgw")
            'If it exists, move GDAL auxiliary file
            If System.IO.File.Exists(TopoFileName & ".aux.xml") Then
                System.IO.File.Move(TopoFileName & ".aux.xml", ProjDir & System.IO.Path.DirectorySeparatorChar & "topo.jpg.aux.xml")
            End If
            ' The topo layer starts hidden and goes to position 1, directly above the photo.
            NewLayer = MapWinIntf.Layers.Add(ProjDir & System.IO.Path.DirectorySeparatorChar & "topo.jpg")
            NewLayer.Visible = False
            NewLayer.MoveTo(1, 0)
        End If
        If System.IO.File.Exists(SoilFileName) Then
            ' The .shx, .dbf and .prj companions are moved without existence checks, so a missing
            ' one raises an exception from File.Move.
            System.IO.File.Move(SoilFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "soils.shp")
            System.IO.File.Move(System.IO.Path.ChangeExtension(SoilFileName, ".shx"), ProjDir & System.IO.Path.DirectorySeparatorChar & "soils.shx")
            System.IO.File.Move(System.IO.Path.ChangeExtension(SoilFileName, ".dbf"), ProjDir & System.IO.Path.DirectorySeparatorChar & "soils.dbf")
            System.IO.File.Move(System.IO.Path.ChangeExtension(SoilFileName, ".prj"), ProjDir & System.IO.Path.DirectorySeparatorChar & "soils.prj")
            AddSoilsLayer(ProjDir & System.IO.Path.DirectorySeparatorChar & "soils.shp")
        End If
        If System.IO.File.Exists(WbdFileName) Then
            System.IO.File.Move(WbdFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "watershed.shp")
            System.IO.File.Move(System.IO.Path.ChangeExtension(WbdFileName, ".shx"), ProjDir & System.IO.Path.DirectorySeparatorChar & "watershed.shx")
            System.IO.File.Move(System.IO.Path.ChangeExtension(WbdFileName, ".dbf"), ProjDir & System.IO.Path.DirectorySeparatorChar & "watershed.dbf")
            System.IO.File.Move(System.IO.Path.ChangeExtension(WbdFileName, ".prj"), ProjDir & System.IO.Path.DirectorySeparatorChar & "watershed.prj")
            AddWatershedLayer(ProjDir & System.IO.Path.DirectorySeparatorChar & "watershed.shp", False)
        End If
        ' The DEM and its .prj are moved, and then contours are generated from the DEM in the
        ' project folder. ErrMsg is passed on to that call, and the result of the call is not
        ' checked, so the function still returns True.
        If System.IO.File.Exists(DemFileName) Then
            System.IO.File.Move(DemFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "dem.asc")
            System.IO.File.Move(System.IO.Path.ChangeExtension(DemFileName, ".prj"), ProjDir & System.IO.Path.DirectorySeparatorChar & "dem.prj")
            GenerateAndAddContourLayer(ProjDir & System.IO.Path.DirectorySeparatorChar & "dem.asc", False, ErrMsg)
        End If
        If System.IO.File.Exists(DsvFileName) Then
            ' The database is placed beside the project file under the project's base name with a
            ' .gdb extension.
            System.IO.File.Move(DsvFileName, System.IO.Path.ChangeExtension(MapWinIntf.Project.FileName, ".gdb"))
        End If
        If System.IO.File.Exists(ReadmeFileName) Then
            System.IO.File.Move(ReadmeFileName, ProjDir & System.IO.Path.DirectorySeparatorChar & "clipper_readme.txt")
        End If
        ' The recursive delete also removes anything from the archive that was not moved.
        System.IO.Directory.Delete(TempFolder, True)
        'Make sure we make fields the current layer
        If GetFieldsHandle() >= 0 Then
            MapWinIntf.Layers.CurrentLayer = GetFieldsHandle()
        End If
        ' The project is saved again so that it includes every layer added from the archive.
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        CreateProjectFromClipZip = True
    End Function

#End Region      'Project/shapefile handling

End Class
