' Implements the plugin's menu commands that create farm projects and add layers to the open
' project. Project-creation commands refuse to run while the current project has unsaved changes.
' They collect a source file and a new folder name through dialogs, confirm the folder with
' ConfirmNewProject, and only then call a Create* helper, so nothing is written until every prompt
' has passed. Layer commands first check FarmProjectOpen, build or copy files inside the project's
' folder, add the layer through MapWinIntf, and save the project file. Results and errors are
' reported through message boxes titled with MmpMenu.
Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    Private Function PromptForState() As String
        Dim MMPObj As MMP.Application
        Dim ProjState As String = ""

        'Get the 2-letter state abbreviation...
        Dim StateAbbr As String = UCase(Mid(InputBox("Enter the state's 2-letter abbreviation.", _
            "State Abbreviation"), 1, 2))
        ' An empty ProjState is the single signal to callers that no state was chosen, whether the
        ' user cancelled, gave an invalid abbreviation or declined a warning.
        If StateAbbr = "" Then
            'Cancelled.
            Return ProjState
        End If

        'Must be valid...
        If StateAbbrToFips(StateAbbr) = "" Then
            MsgBox("Invalid state abbreviation.", MsgBoxStyle.Critical, MmpMenu)
            Return ProjState
        End If

        ' A COMException here means the COM application could not be created or queried. In that
        ' case the user may still continue without the region check.
        Try
            MMPObj = New MMP.Application
            Dim RegionName As String = GetRegionName(MMPObj, StateAbbr)
            ' The COM reference is dropped and a collection is forced, so its wrapper is released
            ' now instead of at some later collection.
            MMPObj = Nothing
            Call GC.Collect()
            ' Only Yes goes on. No and Cancel both abort.
            If RegionName = "" AndAlso MsgBox("That state (" & StateAbbr & _
                ") is not installed with MMP." & vbCrLf & vbCrLf & "Are you sure you want to proceed?", _
                MsgBoxStyle.YesNoCancel Or _
                MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Return ProjState
            End If
        Catch ex As Runtime.InteropServices.COMException
            If MsgBox("MMP is not installed and can't check if state (" & StateAbbr & _
                ") is supported." & vbCrLf & vbCrLf & "Are you sure you want to proceed?", _
                MsgBoxStyle.YesNoCancel Or _
                MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Return ProjState
            End If
        End Try

        ' Reached only when the abbreviation maps to a FIPS code and the region check passed or
        ' the user said Yes to a warning.
        ProjState = StateAbbr
        Return ProjState
    End Function


    ''' <summary>
    ''' Treats the chosen path as the new project folder and names the project file after that
    ''' folder, so "C:\Farms\North" gives "C:\Farms\North\North.mwprj". Returns True only for Yes;
    ''' No and Cancel both give False.
    ''' </summary>
    Private Function ConfirmNewProject(ByVal ProjDir As String) As Boolean
        Dim ProjFileName As String = ProjDir & System.IO.Path.DirectorySeparatorChar & _
            System.IO.Path.GetFileName(ProjDir) & ".mwprj"
        ConfirmNewProject = MsgBox("A new project file named " & System.IO.Path.GetFileName(ProjFileName) & _
            vbCrLf & vbCrLf & _
            "will be created in this new folder:" & vbCrLf & vbCrLf & _
            "  " & System.IO.Path.GetDirectoryName(ProjFileName) & vbCrLf & vbCrLf & _
            "Is that what you want?", MsgBoxStyle.YesNoCancel Or _
            MsgBoxStyle.Question, MmpMenu) = MsgBoxResult.Yes
    End Function

    ''' <summary>
    ''' Opens the site for downloading clipper layers through ShellOpen.
    ''' </summary>
    Private Sub DoClipperLayersCmd()
        Call ShellOpen("http://clipper.missouri.edu")
    End Sub

    ''' <summary>
    ''' Builds a map request framed on the project photo. The photo's extent corners are converted
    ''' from the project projection to LongLatProjection, so the photo must exist and the project
    ''' must have a projection, or the conversion has no source system.
    ''' </summary>
    Private Sub DoClipperGoToFarmCmd()
        Dim Pnt1X As Double, Pnt1Y As Double, Pnt2X As Double, Pnt2Y As Double
        Dim PhotoHandle As Integer = GetPhotoHandle()
        If PhotoHandle < 0 Then
            MsgBox("Can't find project's photo.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        ElseIf MapWinIntf.Project.ProjectProjection = "" Then
            MsgBox("Project does not have a projection (see File | Settings).", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If
        With MapWinIntf.Layers(PhotoHandle)
            Pnt1X = .Extents.xMin : Pnt1Y = .Extents.yMin
            Pnt2X = .Extents.xMax : Pnt2Y = .Extents.yMax
        End With
        Call MapWinGeoProc.SpatialReference.ProjectPoint(Pnt1X, Pnt1Y, MapWinIntf.Project.ProjectProjection, LongLatProjection)
        Call MapWinGeoProc.SpatialReference.ProjectPoint(Pnt2X, Pnt2Y, MapWinIntf.Project.ProjectProjection, LongLatProjection)
        ' The bbox is written corner by corner, Y before X: minimum Y, minimum X, maximum Y,
        ' maximum X. ProjState here is the class-level value, not the local returned by
        ' PromptForState.
        Call ShellOpen("http://clipper.missouri.edu/nrcsdata/interactivemaponly.asp?t=state" & _
            "&state=" & StateAbbrToName(ProjState) & "&bbox=" & Pnt1Y & "," & Pnt1X & "," & _
            Pnt2Y & "," & Pnt2X)
    End Sub

    ''' <summary>
    ''' Creates an empty farm project. The SaveFileDialog is used only to pick a path, which becomes
    ''' the new project folder, not a file.
    ''' </summary>
    Private Sub DoBlankProjCmd()
        Dim NewProjDialog As New System.Windows.Forms.SaveFileDialog
        Dim ResultMsg As String = ""

        ' Creating a project replaces the open one, so unsaved changes must be handled first.
        If MapWinIntf.Project.Modified Then
            MsgBox("First save or close the current project.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        NewProjDialog.Title = "Select Location and Enter Name for New Project's Folder"

        ' Mid takes characters 4 to 16. For "C:\Program Files\MapWindow" that is "Program Files",
        ' so the dialog starts at C:\ rather than under the install folder. The same applies when
        ' the default folder is missing, but only when C:\ exists.
        If (LCase(Mid(MapWinIntf.ApplicationInfo.DefaultDir, 4, 13)) = "program files" Or _
                Not System.IO.Directory.Exists(MapWinIntf.ApplicationInfo.DefaultDir)) And _
                System.IO.Directory.Exists("C:\") Then
            NewProjDialog.InitialDirectory = "C:\"
        End If

        If NewProjDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ' The folder is confirmed before the state is asked for, so cancelling either prompt
        ' leaves nothing created.
        If Not ConfirmNewProject(NewProjDialog.FileName) Then
            Exit Sub
        End If

        Dim ProjState As String = PromptForState()
        If ProjState = "" Then Exit Sub

        ' CreateFarmProject fills ResultMsg with the reason it failed, and that reason is shown
        ' under the generic message.
        If Not CreateFarmProject(NewProjDialog.FileName, ProjState, ResultMsg) Then
            MsgBox("Unable to create new farm project." & vbCrLf & vbCrLf & ResultMsg, MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        MsgBox("Your farm project was successfully created. " & _
            "The next step is:" & vbCrLf & vbCrLf & MmpMenu & " | Add Layer | Aerial Photo" & _
            " and add your aerial photo to the project.", MsgBoxStyle.Information, MmpMenu)
    End Sub

    ''' <summary>
    ''' Creates a farm project from a Clipper zip. The zip is chosen first, so its name can seed the
    ''' folder name.
    ''' </summary>
    Private Sub DoClipZipProjCmd()
        Dim OpenZipDialog As New System.Windows.Forms.OpenFileDialog
        Dim NewProjDialog As New System.Windows.Forms.SaveFileDialog
        Dim ResultMsg As String = ""

        If MapWinIntf.Project.Modified Then
            MsgBox("First save or close the current project.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        OpenZipDialog.Title = "Select Clipper Zip File"
        OpenZipDialog.Filter = "Clipper Zip File (*.zip)|*.zip"

        If OpenZipDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        NewProjDialog.Title = "Select Location and Enter Name for New Project's Folder"

        If (LCase(Mid(MapWinIntf.ApplicationInfo.DefaultDir, 4, 13)) = "program files" Or _
                Not System.IO.Directory.Exists(MapWinIntf.ApplicationInfo.DefaultDir)) And _
                System.IO.Directory.Exists("C:\") Then
            NewProjDialog.InitialDirectory = "C:\"
        End If

        ' Proposes a folder named after the zip, so "farm1.zip" suggests "farm1".
        NewProjDialog.FileName = System.IO.Path.GetFileNameWithoutExtension(OpenZipDialog.FileName)

        If NewProjDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If Not ConfirmNewProject(NewProjDialog.FileName) Then
            Exit Sub
        End If

        If Not CreateProjectFromClipZip(OpenZipDialog.FileName, NewProjDialog.FileName, ResultMsg) Then
            MsgBox("Unable to create farm project from .zip file." & vbCrLf & vbCrLf & ResultMsg, MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ' The helper may or may not produce a soils layer. Labels are generated only when one
        ' exists after creation.
        If GetSoilsHandle() >= 0 Then
            Call GenerateLabels(GetSoilsHandle(), False)
        End If
    End Sub

    ''' <summary>
    ''' Creates a farm project from an SNMP operation's folder. The filter accepts only a file named
    ''' snmp.apr, and fields.shp must sit in the same folder.
    ''' </summary>
    Private Sub DoSnmpProjCmd()
        Dim OpenProjDialog As New System.Windows.Forms.OpenFileDialog
        Dim NewProjDialog As New System.Windows.Forms.SaveFileDialog
        Dim ResultMsg As String = ""

        If MapWinIntf.Project.Modified Then
            MsgBox("First save or close the current project.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        OpenProjDialog.Title = "Select SNMP Operation's Project File"
        OpenProjDialog.Filter = "SNMP Project File (snmp.apr)|snmp.apr"

        If OpenProjDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        Dim SnmpFieldsFilename As String = System.IO.Path.GetDirectoryName(OpenProjDialog.FileName) & _
            System.IO.Path.DirectorySeparatorChar & "fields.shp"
        If Not System.IO.File.Exists(SnmpFieldsFilename) Then
            MsgBox(SnmpFieldsFilename & vbCrLf & vbCrLf & _
                "SNMP operation does not have fields layer.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        NewProjDialog.Title = "Select Location and Enter Name for New Project's Folder"

        If (LCase(Mid(MapWinIntf.ApplicationInfo.DefaultDir, 4, 13)) = "program files" Or _
                Not System.IO.Directory.Exists(MapWinIntf.ApplicationInfo.DefaultDir)) And _
                System.IO.Directory.Exists("C:\") Then
            NewProjDialog.InitialDirectory = "C:\"
        End If

        ' Proposes the name of the folder that holds snmp.apr, so "D:\Ops\East\snmp.apr" suggests
        ' "East".
        NewProjDialog.FileName = System.IO.Path.GetFileName(System.IO.Path.GetDirectoryName(OpenProjDialog.FileName))

        If NewProjDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If Not ConfirmNewProject(NewProjDialog.FileName) Then
            Exit Sub
        End If

        If Not CreateProjectFromSnmp(SnmpFieldsFilename, NewProjDialog.FileName, ResultMsg) Then
            MsgBox("Unable to create farm project from SNMP operation." & vbCrLf & vbCrLf & ResultMsg, MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ' Fields are recalculated with soils always computed and then labelled, so the imported
        ' fields show their values right away.
        CalcAndLabelFields(CalcSoilsAlways, True, False)

    End Sub


    'DoAddPhotoCmd
    'This routine adds the selected photo layer to the current project.  The file name
    'can either be a jpeg or geotiff or a USGSphotos zip file containing a jpeg or geotiff.
    Private Sub DoAddPhotoCmd()
        ' Needs an open farm project, because the project file's folder is the destination for
        ' copied photos.
        If Not FarmProjectOpen() Then Exit Sub

        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)

        Dim OpenPhotoDialog As New System.Windows.Forms.OpenFileDialog
        OpenPhotoDialog.Title = "Select Aerial Photo"
        OpenPhotoDialog.InitialDirectory = ProjDir
        OpenPhotoDialog.Filter = "Common Image Formats" & _
                "|*.jpg;*.tif;*.sid;*.zip" & _
                "|JPEG Image (*.jpg)|*.jpg" & _
                "|GeoTIFF Image (*.tif)|*.tif" & _
                "|MrSID Image (*.sid)|*.sid" & _
                "|Image from USGS Zip File (*.zip)|*.zip"
        If OpenPhotoDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If
        'Does the user want to copy the photo to project's folder?
        Dim PhotoFile As String = ""

        Dim FZip As New ICSharpCode.SharpZipLib.Zip.FastZip
        Dim UsgsSrcLayerFile As String

        ' Non-zip images may be used where they are or copied. Zip files are always unpacked and
        ' copied into the project folder.
        If LCase(System.IO.Path.GetExtension(OpenPhotoDialog.FileName)) <> ".zip" Then
            PhotoFile = OpenPhotoDialog.FileName

            ' A photo already inside the project folder is used as is. Otherwise Yes copies it, No
            ' adds it from its current location, and Cancel aborts.
            If System.IO.Path.GetDirectoryName(OpenPhotoDialog.FileName) <> ProjDir Then
                Dim QueryResponse As MsgBoxResult = MsgBox("Okay to copy photo into project folder?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu)
                If QueryResponse = MsgBoxResult.Cancel Then
                    Exit Sub
                ElseIf QueryResponse = MsgBoxResult.Yes Then
                    PhotoFile = ProjDir & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(OpenPhotoDialog.FileName)
                    ' An existing file of the same name is never overwritten, and the command
                    ' stops instead.
                    If System.IO.File.Exists(PhotoFile) Then
                        MsgBox(PhotoFile & vbCrLf & vbCrLf & "File already exists in project folder.", MsgBoxStyle.Critical, MmpMenu)
                        Exit Sub
                    Else
                        CopyLayerFiles(OpenPhotoDialog.FileName, PhotoFile)
                    End If
                End If
            End If
        Else
            ' GetTempFileName creates a uniquely named empty file. Deleting it and creating a
            ' folder with the same path yields a unique temporary folder.
            Dim TempFolder As String = System.IO.Path.GetTempFileName
            System.IO.File.Delete(TempFolder)
            System.IO.Directory.CreateDirectory(TempFolder)
            FZip.RestoreDateTimeOnExtract = True
            Try
                ' If extraction fails, the temporary folder is removed before the exception is
                ' rethrown to the caller.
                FZip.ExtractZip(OpenPhotoDialog.FileName, TempFolder, "")
            Catch
                System.IO.Directory.Delete(TempFolder, True)
                Throw
            End Try

            Dim UsgsZipSubDirs() As String = System.IO.Directory.GetDirectories(TempFolder)
            Dim PhotoCounter As Integer
            Dim UsgsPhotoFilenames() As String
            Dim ValidUsgs As Boolean = False
            ' The expected layout is exactly one subfolder holding the image. Any other layout
            ' leaves ValidUsgs False.
            If UsgsZipSubDirs.Length = 1 Then
                UsgsPhotoFilenames = System.IO.Directory.GetFiles(UsgsZipSubDirs(0))

                For Each UsgsSrcLayerFile In UsgsPhotoFilenames
                    ' The first .tif or .jpg found, in the order GetFiles returns them, is used
                    ' and the loop ends. This extension comparison is case-sensitive, so ".TIF" is
                    ' not matched.
                    If System.IO.Path.GetExtension(UsgsSrcLayerFile) = ".tif" Then
                        PhotoFile = ProjDir & System.IO.Path.DirectorySeparatorChar & "photo_usgs.tif"
                        PhotoCounter = 1
                        ' Picks the first unused name: photo_usgs.tif, then photo_usgs_2.tif,
                        ' photo_usgs_3.tif and so on, so earlier USGS photos are kept.
                        Do While System.IO.File.Exists(PhotoFile)
                            PhotoCounter = PhotoCounter + 1
                            PhotoFile = ProjDir & System.IO.Path.DirectorySeparatorChar & "photo_usgs_" & PhotoCounter & ".tif"
                        Loop
                        CopyLayerFiles(UsgsSrcLayerFile, PhotoFile)
                        ValidUsgs = True
                        Exit For
                    ElseIf System.IO.Path.GetExtension(UsgsSrcLayerFile) = ".jpg" Then
                        PhotoFile = ProjDir & System.IO.Path.DirectorySeparatorChar & "photo_usgs.jpg"
                        PhotoCounter = 1
                        Do While System.IO.File.Exists(PhotoFile)
                            PhotoCounter = PhotoCounter + 1
                            PhotoFile = ProjDir & System.IO.Path.DirectorySeparatorChar & "photo_usgs_" & PhotoCounter & ".jpg"
                        Loop
                        CopyLayerFiles(UsgsSrcLayerFile, PhotoFile)
                        ValidUsgs = True
                        Exit For
                    End If
                Next
            End If

            ' The temporary folder is removed before the validity check, so it is cleaned up on
            ' both outcomes.
            System.IO.Directory.Delete(TempFolder, True)
            If Not ValidUsgs Then
                MsgBox(OpenPhotoDialog.FileName & vbCrLf & vbCrLf & "Does not appear to be a USGS zip file.", MsgBoxStyle.Critical, MmpMenu)
                Exit Sub
            End If
        End If

        ' Add photo
        Dim HavePhoto As Boolean = (GetPhotoHandle() >= 0)

        ' HavePhoto is read before the new layer is added, so it tells whether an earlier photo
        ' existed.
        Dim AddedPhoto As MapWindow.Interfaces.Layer = MapWinIntf.Layers.Add(PhotoFile)
        ' Moves the new layer to position 0 of group 0.
        AddedPhoto.MoveTo(0, 0)

        ' An extra photo is only saved. The first photo also sets the view and selects the fields
        ' layer for drawing.
        If HavePhoto Then
            ' ... just save
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        Else
            ' ... zoom to
            AddedPhoto.ZoomTo()

            ' select Fields
            If GetFieldsHandle() >= 0 Then
                MapWinIntf.Layers.CurrentLayer = GetFieldsHandle()
            End If

            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
            ' The hint about drawing fields is shown only when the project has no fields yet.
            If GetNumFields() = 0 Then
                MsgBox("To draw the first field, click the Add New Shape button (+shp) on the toolbar.", MsgBoxStyle.Information, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clips a soil shapefile to a buffer around the outer field boundaries and adds it as the
    ''' project's single soils layer.
    ''' </summary>
    Private Sub DoClipAndAddSoilsLayerCmd()
        Dim OpenSoilsDialog As New System.Windows.Forms.OpenFileDialog
        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim SaveSoilsDialog As New System.Windows.Forms.SaveFileDialog
        Dim BufferDist As String

        If Not FarmProjectOpen() Then Exit Sub

        ' Clipping is measured from the fields, so at least one field must exist.
        If GetNumFields() = 0 Then
            MsgBox("Clipping is relative to the outer field boundaries." & _
                " Add at least one field before clipping and adding soils.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ' A project holds one soils layer. A second one is refused rather than replacing the
        ' first.
        If GetSoilsHandle() >= 0 Then
            MsgBox("Project already has a soils layer.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        OpenSoilsDialog.Title = "Select Soil Data Mart Shapefile"
        OpenSoilsDialog.Filter = "Shapefile (soilmu_a*.shp)|soilmu_a*.shp"

        If OpenSoilsDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ' Passing False marks the source as unclipped, unlike the add-clipped command, which
        ' passes True.
        If Not ConfirmSoilsAdd(OpenSoilsDialog.FileName, False) Then
            Exit Sub
        End If

        SaveSoilsDialog.Title = "Enter Name for New Clipped Soil Layer"
        SaveSoilsDialog.InitialDirectory = ProjDir
        SaveSoilsDialog.FileName = "soils.shp"
        SaveSoilsDialog.Filter = "Shapefile (*.shp)|*.shp"
        SaveSoilsDialog.OverwritePrompt = True

        If SaveSoilsDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        ' The prompt repeats while the value is negative. An empty answer, including Cancel, ends
        ' the command.
        Do
            BufferDist = InputBox("How many feet beyond outermost field boundaries should soils be clipped?", _
                "Soils Clipping", "2500")
            If BufferDist = "" Then Exit Sub
        Loop While StrToInt(BufferDist) < 0

        ' A zero buffer is raised to 1 foot, so an entry of "0" clips at 1 foot.
        If StrToInt(BufferDist) = 0 Then
            BufferDist = "1"
        End If

        If Not ClipAndAddSoils(OpenSoilsDialog.FileName, SaveSoilsDialog.FileName, StrToInt(BufferDist)) Then
            MsgBox("Unable to clip soils.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ' Soil values for every field are recalculated once the layer exists. Labelling is then
        ' optional.
        CalcSoilsAllFields()

        If ConfirmSoilsLabeling() Then
            Call GenerateLabels(GetSoilsHandle(), False)
        End If
    End Sub

    ''' <summary>
    ''' Adds a soils shapefile that is already clipped, without checking fields, because no clipping
    ''' is done here.
    ''' </summary>
    Private Sub DoAddClippedSoilsLayerCmd()
        Dim OpenSoilsDialog As New System.Windows.Forms.OpenFileDialog

        If Not FarmProjectOpen() Then Exit Sub

        If GetSoilsHandle() >= 0 Then
            MsgBox("Project already has a soils layer.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        OpenSoilsDialog.Title = "Select Soils Shapefile"
        OpenSoilsDialog.Filter = "Shapefile (*.shp)|*.shp"

        If OpenSoilsDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If Not ConfirmSoilsAdd(OpenSoilsDialog.FileName, True) Then
            Exit Sub
        End If

        If Not AddSoilsLayer(OpenSoilsDialog.FileName) Then
            MsgBox("Unable to add soils.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        CalcSoilsAllFields()

        If ConfirmSoilsLabeling() Then
            Call GenerateLabels(GetSoilsHandle(), False)
        End If
    End Sub


    ''' <summary>
    ''' ItemName serves as the InputBox title and as the selector for the shapefile type.
    ''' </summary>
    Private Sub DoAddFeatLayerCmd(ByVal ItemName As String)
        Dim AddLayerName As String
        Dim ShpFile As String

        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)

        If Not FarmProjectOpen() Then
            Exit Sub
        End If

        AddLayerName = InputBox("Enter the name to use for the new feature layer.", ItemName)
        If AddLayerName = "" Then
            Exit Sub
        End If

        ' The layer name becomes the shapefile's base name, so it must be a valid file name and
        ' must not collide with an existing file.
        If Not IsValidFileName(AddLayerName) Then
            MsgBox(AddLayerName & vbCrLf & vbCrLf & "That layer name is not a valid file name.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ShpFile = ProjDir & System.IO.Path.DirectorySeparatorChar & AddLayerName & ".shp"
        If System.IO.File.Exists(ShpFile) Then
            MsgBox(AddLayerName & vbCrLf & vbCrLf & "That layer name is already used by another file in project folder.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        Dim LayerShpType As MapWinGIS.ShpfileType

        ' Any ItemName other than the point or line command constants produces a polygon layer.
        If ItemName = MmpAddPointFeatLayerCmd Then
            LayerShpType = MapWinGIS.ShpfileType.SHP_POINT
        ElseIf ItemName = MmpAddLineFeatLayerCmd Then
            LayerShpType = MapWinGIS.ShpfileType.SHP_POLYLINE
        Else
            LayerShpType = MapWinGIS.ShpfileType.SHP_POLYGON
        End If

        Call CreateAndAddFeatureLayer(ShpFile, LayerShpType, True)
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
    End Sub

    ''' <summary>
    ''' Adds a feature layer built from soil flooding attributes, which requires a soils layer that
    ''' has both FLODFREQDC and FLODFREQMA columns.
    ''' </summary>
    Private Sub DoAddSoilFloodFeatLayerCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then Exit Sub

        Dim SoilsHandle As Integer = GetSoilsHandle()
        If SoilsHandle < 0 Then
            MsgBox("Project does not have a soils layer.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If
        Dim SoilsShapeObj As MapWinGIS.Shapefile = MapWinIntf.Layers(SoilsHandle).GetObject
        ' Or evaluates both lookups. A missing column of either kind stops the command.
        If FindShpCol(SoilsShapeObj, "FLODFREQDC") < 0 Or FindShpCol(SoilsShapeObj, "FLODFREQMA") < 0 Then
            MsgBox("Soils layer does not have FLODFREQDC/FLODFREQMA columns.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        Dim SoilsFeaturesForm As New SoilFeaturesForm
        Dim UseFreq As Boolean, SourceDcd As Boolean, UseNonSpread As Boolean
        ' The radio-button choices are copied before the form is disposed. Finally disposes it
        ' even when the dialog is cancelled and Exit Sub leaves from inside Try.
        Try
            With SoilsFeaturesForm
                If .ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

                UseFreq = .FreqRadioBtn.Checked
                SourceDcd = .DcdSrcRadioBtn.Checked
                UseNonSpread = .NonSpreadRadioBtn.Checked
            End With
        Finally
            SoilsFeaturesForm.Dispose()
        End Try
        Dim NumAdded As Integer

        If Not AddSoilFeatureLayer(UseFreq, SourceDcd, UseNonSpread, NumAdded, ErrMsg) Then
            MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ' When the non-spread option is used, fields are recalculated without computing soils. The
        ' layer at the last index (NumLayers - 1) is then labelled.
        If NumAdded > 0 Then
            If UseNonSpread Then
                Call CalcAndLabelFields(CalcSoilsNever, False, False)
            End If
            Call GenerateLabels(MapWinIntf.Layers.GetHandle(MapWinIntf.Layers.NumLayers - 1), False)
        End If

        ' The project is saved and the count reported even when zero soils were added.
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        MsgBox(NumAdded & " soils added as features.", MsgBoxStyle.Information, MmpMenu)
    End Sub


    ''' <summary>
    ''' Mirrors DoAddFeatLayerCmd but creates a practice layer. Any ItemName other than the point or
    ''' line practice constants gives polygons.
    ''' </summary>
    Private Sub DoAddPracLayerCmd(ByVal ItemName As String)
        Dim AddLayerName As String
        Dim ShpFile As String

        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)

        If Not FarmProjectOpen() Then Exit Sub

        AddLayerName = InputBox("Enter the name to use for the new practice layer.", ItemName)
        If AddLayerName = "" Then
            Exit Sub
        End If

        If Not IsValidFileName(AddLayerName) Then
            MsgBox(AddLayerName & vbCrLf & vbCrLf & "That layer name is not a valid file name.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        ShpFile = ProjDir & System.IO.Path.DirectorySeparatorChar & AddLayerName & ".shp"
        If System.IO.File.Exists(ShpFile) Then
            MsgBox(AddLayerName & vbCrLf & vbCrLf & "That layer name is already used by another file in project folder.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        Dim LayerShpType As MapWinGIS.ShpfileType

        If ItemName = MmpAddPointPracLayerCmd Then
            LayerShpType = MapWinGIS.ShpfileType.SHP_POINT
        ElseIf ItemName = MmpAddLinePracLayerCmd Then
            LayerShpType = MapWinGIS.ShpfileType.SHP_POLYLINE
        Else
            LayerShpType = MapWinGIS.ShpfileType.SHP_POLYGON
        End If

        Call CreateAndAddPracticeLayer(ShpFile, LayerShpType)
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
    End Sub

    ''' <summary>
    ''' The file name is fixed by the command, so each kind of distance layer can exist only once
    ''' per project folder. Any ItemName other than the water or storage command gives slope_length.
    ''' </summary>
    Private Sub DoAddDistanceLayerCmd(ByVal ItemName As String)
        Dim LayerFileBase As String
        Dim ShpFile As String
        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)

        If Not FarmProjectOpen() Then Exit Sub

        If ItemName = MmpAddDistanceWaterLayerCmd Then
            LayerFileBase = "distance_to_water"
        ElseIf ItemName = MmpAddDistanceStorLayerCmd Then
            LayerFileBase = "distance_to_storage"
        Else
            LayerFileBase = "slope_length"
        End If

        ShpFile = ProjDir & System.IO.Path.DirectorySeparatorChar & LayerFileBase & ".shp"

        If System.IO.File.Exists(ShpFile) Then
            MsgBox(LayerFileBase & vbCrLf & vbCrLf & "That layer name is already used by another file in project folder.", MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        Call CreateAndAddDistanceLayer(ShpFile, ItemName)
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
    End Sub

    ''' <summary>
    ''' Builds contours from a USGS elevation zip and adds them as a layer.
    ''' GenerateAndAddContourLayer reports failures through ErrMsg, and the project is saved only on
    ''' success.
    ''' </summary>
    Private Sub DoAddContourLayerCmd()

        Dim ErrMsg As String = ""
        Dim OpenLyrDialog As New System.Windows.Forms.OpenFileDialog
        Dim ProjDir As String = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)

        If Not FarmProjectOpen() Then Exit Sub

        OpenLyrDialog.Title = "Select USGS Zip File with Elevation Data"
        OpenLyrDialog.InitialDirectory = ProjDir
        OpenLyrDialog.Filter = "USGS Elevation Data Zip File (*.zip)|*.zip"

        If OpenLyrDialog.ShowDialog() <> Windows.Forms.DialogResult.OK Then
            Exit Sub
        End If

        If Not GenerateAndAddContourLayer(OpenLyrDialog.FileName, True, ErrMsg) Then
            MsgBox(OpenLyrDialog.FileName & vbCrLf & vbCrLf & ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            Exit Sub
        End If

        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
    End Sub


End Class
