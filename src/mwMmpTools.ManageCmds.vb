' Implements the plugin's menu commands for exporting, managing, archiving and analysing farm
' projects. Most handlers follow one pattern: check that a farm project is open with
' FarmProjectOpen, gather choices through dialogs and Yes/No/Cancel boxes, then pass the work to a
' helper such as CreateGISRoamFiles, ExportIrrisFile or a GenerateAndAdd method. Those helpers
' report failure by returning False and filling an ErrMsg string, which is then shown with MmpMenu
' as the title. The project-file commands (duplicate, rename, fix labels, archive) instead pick a
' .mwprj through an OpenFileDialog and validate it with CheckManageProject. Duplicate, archive and
' restore use SharpZipLib's FastZip to copy whole project folders.
Imports System
Imports System.IO
Imports System.Xml
Imports System.Diagnostics
Imports System.Environment
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports MapWindow.Interfaces
Imports MapWinGIS
Imports MODRUSLE2
Imports System.Runtime.InteropServices

Partial Public Class mwMmpTools
    Implements IPlugin

    ''' <summary>
    ''' Lists the shapefile layers in a checklist, collects the handles of the checked ones, asks
    ''' for confirmation, then passes the handles to CreateGISRoamFiles.
    ''' </summary>
    Private Sub DoExportGISRoamCmd()
        Dim ErrMsg As String
        Dim ExportForm As ExportiGISForm
        Dim ItemIndex As Integer
        Dim LayerHandles() As Integer = Nothing
        ErrMsg = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        ElseIf MapWinIntf.Project.ProjectProjection = "" Then
            MsgBox("Project does not have a projection.", MsgBoxStyle.Critical, MmpMenu)
        Else
            ExportForm = New ExportiGISForm
            Dim LayerNum, HandleCount As Integer
            Try
                ExportForm.MsgTitle = MmpMenu
                ExportForm.Text = "Export Layers to GISRoam"
                ExportForm.LayerListLbl.Text = "Select one or more layers that you want to use with GISRoam."
                ' Walks layer positions from the top down, so the topmost layer is listed first.
                ' Only shapefile layers are added, and each starts checked if the layer is
                ' currently visible.
                For LayerNum = MapWinIntf.Layers.NumLayers - 1 To 0 Step -1
                    If LayerIsShapefile(MapWinIntf.Layers.GetHandle(LayerNum)) Then
                        ExportForm.LayerListBox.Items.Add(MapWinIntf.Layers(MapWinIntf.Layers.GetHandle(LayerNum)).Name, MapWinIntf.Layers(MapWinIntf.Layers.GetHandle(LayerNum)).Visible)
                    End If
                Next
                If ExportForm.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
                ' The array is sized to the checked count before the second walk. That walk must
                ' visit the same shapefile layers in the same order as the first, so ItemIndex,
                ' which counts only shapefile layers, matches list positions. Example: positions 3
                ' (shapefile), 2 (image), 1 (shapefile) give list items 0 and 1, which map back to
                ' positions 3 and 1.
                Array.Resize(LayerHandles, ExportForm.LayerListBox.CheckedIndices.Count)
                ItemIndex = 0
                HandleCount = 0
                For LayerNum = MapWinIntf.Layers.NumLayers - 1 To 0 Step -1
                    If LayerIsShapefile(MapWinIntf.Layers.GetHandle(LayerNum)) Then
                        ' HandleCount advances only for checked items, so at most
                        ' CheckedIndices.Count slots are filled and the resized array is never
                        ' overrun.
                        If ExportForm.LayerListBox.GetItemChecked(ItemIndex) Then
                            LayerHandles(HandleCount) = MapWinIntf.Layers.GetHandle(LayerNum)
                            HandleCount = HandleCount + 1
                        End If
                        ItemIndex = ItemIndex + 1
                    End If
                Next
            Finally
                ' The form is disposed in Finally, so it is also released on the early Exit Sub
                ' after Cancel. The handles are copied out before disposal.
                ExportForm.Dispose()
            End Try
            ' HandleCount equals the number of checked layers, so checking none gives an empty
            ' array and a prompt for 0 files. Only Yes continues; No and Cancel both exit.
            If MsgBox("Exporting will create " & HandleCount & " GISRoam file(s) in the farm project folder. These files will have .poly, .line or .point file extensions." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            If Not CreateGISRoamFiles(LayerHandles, ErrMsg) Then
                MsgBox("Unable to create GISRoam file(s)." & vbCrLf & vbCrLf & ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            Else
                MsgBox("GISRoam file(s) successfully created.", MsgBoxStyle.Information, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exports the one selected field of the fields layer to an .irr file chosen by the user, then
    ''' opens the file through ShellOpen.
    ''' </summary>
    Private Sub DoExportIrrisCmd()
        Dim ErrMsg As String
        Dim LabelCol As Integer
        Dim FieldsShp As MapWinGIS.Shapefile
        Dim ShapeIdx As Integer
        Dim ProjDir As String
        Dim SaveDlg As New SaveFileDialog
        ErrMsg = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        ElseIf MapWinIntf.Layers.CurrentLayer <> GetFieldsHandle() OrElse MapWinIntf.View.SelectedShapes.NumSelected <> 1 Then
            MsgBox("Select a field on the fields layer.", MsgBoxStyle.Critical, MmpMenu)
        Else
            ' The selected shape's index is used both for the default file name and for
            ' ExportIrrisFile, so both refer to the same field.
            ShapeIdx = MapWinIntf.View.SelectedShapes(0).ShapeIndex
            FieldsShp = CType(MapWinIntf.Layers(GetFieldsHandle()).GetObject(), MapWinGIS.Shapefile)
            ' A negative column index means the fields shapefile has no FIELD_LBL column.
            LabelCol = FindShpCol(FieldsShp, "FIELD_LBL")
            If LabelCol < 0 Then
                MsgBox("Project does not have a valid fields layer.", MsgBoxStyle.Critical, MmpMenu)
            Else
                ' The question only appears when the registry key's default value is absent,
                ' because AndAlso skips the MsgBox otherwise. Only Yes lets the export continue.
                If My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Brinoria Agronomy\Irris Scheduler", "", Nothing) Is Nothing AndAlso MsgBox("Irris Scheduler does not appear to be installed." & vbCrLf & vbCrLf & "Do you still want to export the file?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                    Exit Sub
                End If
                ProjDir = Path.GetDirectoryName(MapWinIntf.Project.FileName)
                SaveDlg.Title = "Enter Name for Irris Scheduler File"
                SaveDlg.InitialDirectory = ProjDir
                ' The default file name is the field's label plus .irr; for example, a label of
                ' North40 gives North40.irr in the project folder.
                SaveDlg.FileName = FieldsShp.CellValue(LabelCol, ShapeIdx) & ".irr"
                SaveDlg.Filter = "Irris Scheduler Data (*.irr)|*.irr"
                SaveDlg.OverwritePrompt = True
                If SaveDlg.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
                If Not ExportIrrisFile(SaveDlg.FileName, ShapeIdx, ErrMsg) Then
                    MsgBox("Unable to create file." & vbCrLf & vbCrLf & ErrMsg, MsgBoxStyle.Critical, MmpMenu)
                Else
                    ' After a successful export, the file is handed to ShellOpen.
                    ShellOpen(SaveDlg.FileName)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the preferences form filled from the project path, state, plan file and four extra XML
    ''' values (Title, Author, Company, Comments). The values are written back only after OK and
    ''' only when at least one of them changed.
    ''' </summary>
    Private Sub DoManageSetPropsCmd()
        If Not FarmProjectOpen() Then
            Exit Sub
        Else
            Dim PlanFile As String
            Dim PrefsForm As New PreferencesForm
            Try
                PrefsForm.ProjName.Text = Path.GetFileNameWithoutExtension(MapWinIntf.Project.FileName)
                PrefsForm.ProjFolder.Text = Path.GetDirectoryName(MapWinIntf.Project.FileName)
                PrefsForm.StateName.Text = StateAbbrToName(ProjState)
                PlanFile = GetMmpPlanFile()
                ' A plan file in the project's own folder is shown as a bare file name; any other
                ' plan file is shown as a full path.
                If PlanFile <> "" AndAlso Path.GetDirectoryName(MapWinIntf.Project.FileName) = Path.GetDirectoryName(PlanFile) Then
                    PrefsForm.MmpFile.Text = Path.GetFileName(PlanFile)
                Else
                    PrefsForm.MmpFile.Text = PlanFile
                End If
                Dim ProjAuthor, ProjComments, ProjCompany As String
                Dim ProjTitle As String = GetXmlNodeText(GetExtraXmlNode("Title"))
                PrefsForm.ProjTitleEdit.Text = ProjTitle
                ProjAuthor = GetXmlNodeText(GetExtraXmlNode("Author"))
                PrefsForm.ProjAuthorEdit.Text = ProjAuthor
                ProjCompany = GetXmlNodeText(GetExtraXmlNode("Company"))
                PrefsForm.ProjCompanyEdit.Text = ProjCompany
                ProjComments = GetXmlNodeText(GetExtraXmlNode("Comments"))
                PrefsForm.ProjCommentsEdit.Text = ProjComments
                PrefsForm.MmpFileName = PlanFile
                PrefsForm.MsgTitle = MmpMenu
                If PrefsForm.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
                ' Compares each original value with the form's result. If nothing differs, no
                ' SetExtraXmlNode call is made and the stored values stay as they were.
                If PlanFile <> PrefsForm.MmpFileName Or ProjTitle <> PrefsForm.ProjTitleEdit.Text Or ProjAuthor <> PrefsForm.ProjAuthorEdit.Text Or ProjCompany <> PrefsForm.ProjCompanyEdit.Text Or ProjComments <> PrefsForm.ProjCommentsEdit.Text Then
                    PlanFile = PrefsForm.MmpFileName
                    ' A plan file whose path equals the project path with an .mmp extension is
                    ' stored as empty. Example: project C:\Farms\A\A.mwprj with plan
                    ' C:\Farms\A\A.mmp stores an empty PlanFile, while C:\Plans\B.mmp is stored as
                    ' given.
                    If PlanFile <> "" AndAlso PlanFile = Path.ChangeExtension(MapWinIntf.Project.FileName, ".mmp") Then
                        PlanFile = ""
                    End If
                    ' All five values are written together once any one of them differs, not just
                    ' the changed ones.
                    SetExtraXmlNode("PlanFile", PlanFile)
                    SetExtraXmlNode("Title", PrefsForm.ProjTitleEdit.Text)
                    SetExtraXmlNode("Author", PrefsForm.ProjAuthorEdit.Text)
                    SetExtraXmlNode("Company", PrefsForm.ProjCompanyEdit.Text)
                    SetExtraXmlNode("Comments", PrefsForm.ProjCommentsEdit.Text)
                End If
            Finally
                PrefsForm.Dispose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Removes the current layer and its files through DeleteLayer, refusing the fields and
    ''' setbacks layers, and saves the project to its existing file right after.
    ''' </summary>
    Private Sub DoManageDeleteLayerCmd()
        Dim LayerHandle As Integer = MapWinIntf.Layers.CurrentLayer
        ' Checks both handles so that neither required layer can be deleted through this command.
        If LayerHandle = GetFieldsHandle() Or LayerHandle = GetSetbacksHandle() Then
            MsgBox("The '" & MapWinIntf.Layers(LayerHandle).Name & "' layer is required for the farm project.", MsgBoxStyle.Critical, MmpMenu)
        Else
            If MsgBox("Are you sure you want to remove the '" & MapWinIntf.Layers(LayerHandle).Name & "' layer and delete its underlying files?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            DeleteLayer(LayerHandle)
            ' Saving immediately keeps the project file in step with the layer just removed.
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Copies an entire project folder by zipping it into a temporary file inside the chosen
    ''' destination folder and then extracting it there.
    ''' </summary>
    Private Sub DoManageDupCmd()
        Dim Zipper As FastZip
        Dim OpenDlg As New OpenFileDialog
        Dim SaveDlg As New SaveFileDialog
        Zipper = New FastZip
        OpenDlg.Title = "Select Project to Duplicate"
        OpenDlg.Filter = "MapWindow Project (*.mwprj)|*.mwprj"
        If OpenDlg.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        Else
            If Not CheckManageProject(OpenDlg.FileName) Then
                Exit Sub
            End If
            SaveDlg.Title = "Select Location and Enter Name for Duplicate Project's Folder"
            ' C:\ is offered as the starting folder only when it exists; otherwise the dialog's
            ' default is used.
            If Directory.Exists("C:\") Then
                SaveDlg.InitialDirectory = "C:\"
            End If
            ' The save dialog only picks a path. The name typed becomes the new folder's name,
            ' defaulting to the project's base name.
            SaveDlg.FileName = Path.GetFileNameWithoutExtension(OpenDlg.FileName)
            If SaveDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            If MsgBox("This project folder will be created:" & vbCrLf & vbCrLf & "  " & SaveDlg.FileName & vbCrLf & vbCrLf & "Is that what you want?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            ' Whether the folder existed is recorded before CreateDirectory, so the cleanup below
            ' deletes only a folder this command created.
            Dim NewFolderMade As Boolean = Not Directory.Exists(SaveDlg.FileName)
            Directory.CreateDirectory(SaveDlg.FileName)
            ' The temporary zip is written inside the new folder and deleted once extraction ends,
            ' or fails. Because it is built from the source folder, it is not part of its own
            ' contents.
            Dim TempZip As String = SaveDlg.FileName & Path.DirectorySeparatorChar & "temp.zip"
            Zipper.CreateEmptyDirectories = True
            Try
                ' Zips the source project's folder recursively, including subfolders.
                ' CreateEmptyDirectories keeps empty subfolders in both the zip and the extracted
                ' copy.
                Zipper.CreateZip(TempZip, Path.GetDirectoryName(OpenDlg.FileName), True, "")
                ' Extracted files keep the timestamps stored in the zip rather than getting the
                ' time of the copy.
                Zipper.RestoreDateTimeOnExtract = True
                Zipper.ExtractZip(TempZip, SaveDlg.FileName, "")
                File.Delete(TempZip)
            Catch ex As Exception
                File.Delete(TempZip)
                ' A folder made here is removed again, so no half-made copy is left.
                If NewFolderMade Then Directory.Delete(SaveDlg.FileName, True)
                MsgBox("Unable to duplicate project. Make sure none of the files in project folder are in use by other software." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, MmpMenu)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Renames a project's .mwprj, its plugin file and any .mmp and .gdb files. It also renames the
    ''' containing folder when that folder has the same name as the project.
    ''' </summary>
    Private Sub DoManageRenameCmd()
        Dim MmpFile, NewDir, NewPrjFile, OldPrjFile As String
        Dim OpenDlg As New OpenFileDialog
        Dim ParentDir As String
        Dim SaveDlg As New SaveFileDialog
        OpenDlg.Title = "Select Project to Rename"
        OpenDlg.Filter = "MapWindow Project (*.mwprj)|*.mwprj"
        If OpenDlg.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        Else
            If Not CheckManageProject(OpenDlg.FileName) Then
                Exit Sub
            End If
            SaveDlg.Title = "Enter New Name for Project"
            SaveDlg.InitialDirectory = Path.GetDirectoryName(OpenDlg.FileName)
            SaveDlg.FileName = OpenDlg.FileName
            If SaveDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            MmpFile = Path.ChangeExtension(OpenDlg.FileName, ".mmp")
            If File.Exists(MmpFile) Then
                ' Refuses to rename when a window titled with MmpProgName, " - " and the .mmp file
                ' name is open. Example: with A.mmp, the exact title looked for is "<MmpProgName>
                ' - A.mmp".
                If FindWindow(Nothing, MmpProgName & " - " & Path.GetFileName(MmpFile)) <> IntPtr.Zero Then
                    MsgBox(MmpFile & vbCrLf & vbCrLf & "File is in use by MMP - close it and try again.", MsgBoxStyle.Critical, MmpMenu)
                    Exit Sub
                End If
            End If
            ' The folder is renamed only when its name equals the project's base name, ignoring
            ' case. For example, ...\Farm1\farm1.mwprj renames the folder, while
            ' ...\Data\farm1.mwprj keeps it.
            If LCase(Path.GetFileName(Path.GetDirectoryName(OpenDlg.FileName))) = LCase(Path.GetFileNameWithoutExtension(OpenDlg.FileName)) Then
                Try
                    ParentDir = Directory.GetParent(Path.GetDirectoryName(OpenDlg.FileName)).FullName
                    NewDir = ParentDir & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(SaveDlg.FileName)
                    ' The working directory is moved to the parent first, so the process is not
                    ' inside the folder being moved. It then enters the renamed folder.
                    Directory.SetCurrentDirectory(ParentDir)
                    Directory.Move(Path.GetDirectoryName(OpenDlg.FileName), NewDir)
                    Directory.SetCurrentDirectory(NewDir)
                Catch ex As Exception
                    MsgBox("Unable to rename project folder." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, MmpMenu)
                    Exit Sub
                End Try
            Else
                ' When the folder is not renamed, the project files are renamed in their current
                ' folder.
                NewDir = Path.GetDirectoryName(OpenDlg.FileName)
            End If
            ' The old file path is rebuilt under NewDir because, after a folder rename, the
            ' project file sits in the new folder under its old name.
            OldPrjFile = NewDir & Path.DirectorySeparatorChar & Path.GetFileName(OpenDlg.FileName)
            NewPrjFile = NewDir & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(SaveDlg.FileName) & ".mwprj"
            Try
                File.Move(OldPrjFile, NewPrjFile)
                ' The plugin file with extension PluginExt is moved unconditionally, so if it is
                ' missing the Catch reports an error. The .mmp and .gdb files are moved only if
                ' they exist.
                File.Move(Path.ChangeExtension(OldPrjFile, PluginExt), Path.ChangeExtension(NewPrjFile, PluginExt))
                If File.Exists(Path.ChangeExtension(OldPrjFile, ".mmp")) Then
                    File.Move(Path.ChangeExtension(OldPrjFile, ".mmp"), Path.ChangeExtension(NewPrjFile, ".mmp"))
                End If
                If File.Exists(Path.ChangeExtension(OldPrjFile, ".gdb")) Then
                    File.Move(Path.ChangeExtension(OldPrjFile, ".gdb"), Path.ChangeExtension(NewPrjFile, ".gdb"))
                End If
            Catch ex As Exception
                MsgBox("Unable to rename one or more files." & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, MmpMenu)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Adds xMin, yMin, xMax and yMax attributes, each set to 0, to the Labels element of .lbl
    ''' files in the chosen project's folder. Files that do not match are left untouched.
    ''' </summary>
    Private Sub DoManageFixLabelsCmd()
        Dim FileList() As String
        Dim FileName As String
        Dim LabelsElem As XmlElement
        Dim OpenDlg As New OpenFileDialog
        If MsgBox("This command will fix a project's label files (.lbl) created by newer versions of MapWindow so they can be opened by the version of MapWindow included with MMP Tools. If the label files are already compatible, this command does nothing." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MMP Tools - Fix Project Label Files") <> MsgBoxResult.Yes Then
            Exit Sub
        Else
            OpenDlg.Title = "Select Project to Fix Label Files"
            OpenDlg.Filter = "MapWindow Project (*.mwprj)|*.mwprj"
            If OpenDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            If Not CheckManageProject(OpenDlg.FileName) Then
                Exit Sub
            End If
            ' Only files directly in the project folder are examined; subfolders are not searched.
            FileList = Directory.GetFiles(Path.GetDirectoryName(OpenDlg.FileName))
            Dim VersionAttr, XMaxAttr, XMinAttr As XmlAttribute
            Dim LabelDoc As XmlDocument
            Dim YMaxAttr, YMinAttr As XmlAttribute
            For Each FileName In FileList
                If LCase(Path.GetExtension(FileName)) <> ".lbl" Then
                    Continue For
                End If
                LabelDoc = New XmlDocument
                ' With no resolver, external DTDs or entities are not fetched while loading.
                LabelDoc.XmlResolver = Nothing
                Try
                    ' A file that cannot be parsed as XML is silently skipped.
                    LabelDoc.Load(FileName)
                Catch ex As Exception
                    Continue For
                End Try
                ' Each check below skips the file unchanged: the root is not MapWindow, there is
                ' no version attribute, the version equals this literal, there is no Labels node,
                ' or xMin is already present.
                If LabelDoc.DocumentElement.Name <> "MapWindow" Then
                    Continue For
                End If
                VersionAttr = LabelDoc.DocumentElement.Attributes("version")
                If VersionAttr Is Nothing Then
                    Continue For
                End If
                If VersionAttr.InnerText = "4.7.0909" Then
                    Continue For
                End If
                LabelsElem = CType(FindXmlNode(LabelDoc.DocumentElement, "Labels"), XmlElement)
                If LabelsElem Is Nothing Then
                    Continue For
                End If
                ' Only xMin is tested, so a file already handled is skipped. Running the command
                ' again leaves the files as they are.
                If LabelsElem.Attributes("xMin") IsNot Nothing Then
                    Continue For
                End If
                XMinAttr = LabelDoc.CreateAttribute("xMin")
                YMinAttr = LabelDoc.CreateAttribute("yMin")
                XMaxAttr = LabelDoc.CreateAttribute("xMax")
                YMaxAttr = LabelDoc.CreateAttribute("yMax")
                XMinAttr.InnerText = "0"
                YMinAttr.InnerText = "0"
                XMaxAttr.InnerText = "0"
                YMaxAttr.InnerText = "0"
                LabelsElem.Attributes.Append(XMinAttr)
                LabelsElem.Attributes.Append(YMinAttr)
                LabelsElem.Attributes.Append(XMaxAttr)
                LabelsElem.Attributes.Append(YMaxAttr)
                ' The file is overwritten in place, with no backup copy.
                LabelDoc.Save(FileName)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Zips the whole folder of the chosen project, recursively and including empty subfolders,
    ''' into a .mwmmp.zip archive.
    ''' </summary>
    Private Sub DoManageArchiveCmd()
        Dim Zipper As FastZip
        Dim OpenDlg As New OpenFileDialog
        Dim SaveDlg As New SaveFileDialog
        Zipper = New FastZip
        OpenDlg.Title = "Select Project to Archive"
        OpenDlg.Filter = "MapWindow Project (*.mwprj)|*.mwprj"
        If OpenDlg.ShowDialog() <> DialogResult.OK Then
            Exit Sub
        Else
            If Not CheckManageProject(OpenDlg.FileName) Then
                Exit Sub
            End If
            SaveDlg.Title = "Enter Name for Project's Archive File"
            If Directory.Exists("C:\") Then
                SaveDlg.InitialDirectory = "C:\"
            End If
            ' The default archive name is the project's base name plus .mwmmp.zip; for example,
            ' A.mwprj suggests A.mwmmp.zip.
            SaveDlg.FileName = Path.GetFileNameWithoutExtension(OpenDlg.FileName) & ".mwmmp.zip"
            SaveDlg.Filter = "MMP Tools Archive (*.mwmmp.zip)|*.mwmmp.zip"
            SaveDlg.OverwritePrompt = True
            If SaveDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            Zipper.CreateEmptyDirectories = True
            Try
                Zipper.CreateZip(SaveDlg.FileName, Path.GetDirectoryName(OpenDlg.FileName), True, "")
            Catch ex As Exception
                ' Failure is reported without the exception's message. Possible causes are files
                ' locked by other software or an unwritable target.
                MsgBox("Unable to create archive .zip file. Make sure none of the files in project folder are in use by other software.", MsgBoxStyle.Critical, MmpMenu)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Extracts an .mwmmp.zip archive into a new folder and loads the first .mwprj found directly
    ''' in that folder.
    ''' </summary>
    Private Sub DoManageRestoreCmd()
        Dim FileList() As String
        Dim FileName As String
        Dim Zipper As FastZip
        Dim OpenDlg As New OpenFileDialog
        Dim SaveDlg As New SaveFileDialog
        Zipper = New FastZip
        ' Refuses while the open project has unsaved changes, because the command ends by loading
        ' another project.
        If MapWinIntf.Project.Modified Then
            MsgBox("First save or close the current project.", MsgBoxStyle.Critical, MmpMenu)
        Else
            OpenDlg.Title = "Select Project Archive File"
            OpenDlg.Filter = "MMP Tools Archive (*.mwmmp.zip)|*.mwmmp.zip"
            If OpenDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            SaveDlg.Title = "Select Location and Enter Name for Restored Project's Folder"
            If Directory.Exists("C:\") Then
                SaveDlg.InitialDirectory = "C:\"
            End If
            ' GetFileNameWithoutExtension is applied twice to strip both extensions: A.mwmmp.zip
            ' becomes A.mwmmp, then A, which is the suggested folder name.
            SaveDlg.FileName = Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(OpenDlg.FileName))
            If SaveDlg.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            If MsgBox("This project folder will be created:" & vbCrLf & vbCrLf & "  " & SaveDlg.FileName & vbCrLf & vbCrLf & "Is that what you want?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, MmpMenu) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            Directory.CreateDirectory(SaveDlg.FileName)
            Zipper.RestoreDateTimeOnExtract = True
            Zipper.ExtractZip(OpenDlg.FileName, SaveDlg.FileName, "")
            ' Only the top level of the extracted folder is searched. The first .mwprj returned is
            ' loaded and the method returns at once.
            FileList = Directory.GetFiles(SaveDlg.FileName)
            For Each FileName In FileList
                If LCase(Path.GetExtension(FileName)) = ".mwprj" Then
                    MapWinIntf.Project.Load(FileName)
                    Exit Sub
                End If
            Next
            ' Reached only when no .mwprj lies at the top level of the extracted folder. The
            ' extracted files stay in place.
            MsgBox("Can't find project file to open - may not be an MMP Tools archive.", MsgBoxStyle.Critical, MmpMenu)
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, builds crop layers with GenerateAndAddMmpCropLayers and shows ErrMsg if
    ''' it returns False.
    ''' </summary>
    Private Sub DoAddMmpCropLayersCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        Else
            If MsgBox("This command will generate crop layers using MMP's planned crops." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MMP Tools - Add MMP Crop Layers") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            If Not GenerateAndAddMmpCropLayers(ErrMsg) Then
                MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After confirmation, builds annual manure application layers with
    ''' GenerateAndAddMmpManureAppLayers and shows ErrMsg if it returns False.
    ''' </summary>
    Private Sub DoAddMmpManureAppLayersCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        Else
            If MsgBox("This command will generate annual manure app layers using MMP's planned manure applications." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MMP Tools - Add MMP Annual Manure App Layers") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            If Not GenerateAndAddMmpManureAppLayers(ErrMsg) Then
                MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls GenerateAndAddMmpRiskLayers with True, False, the opposite of the P risk command's
    ''' False, True. The confirmation text describes RUSLE2 soil loss for this call.
    ''' </summary>
    Private Sub DoAssessMmpR2LayersCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        Else
            If MsgBox("This command will generate annual soil loss layers using the MMP plan data for this project." & vbCrLf & vbCrLf & "RUSLE2 soil loss will be calculated for each soil in a field. The resulting soil loss layers will show soils that are above T." & vbCrLf & vbCrLf & "Calculation of soil loss may take a few minutes. To cancel, click the stop sign button on the toolbar." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MMP Tools - Add MMP Annual Soil Loss Layers") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            ' The time the calculation takes and cancelling it from the toolbar are left to
            ' GenerateAndAddMmpRiskLayers. This handler only shows the returned ErrMsg.
            If Not GenerateAndAddMmpRiskLayers(True, False, ErrMsg) Then
                MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls the same risk-layer helper as the soil loss command, with the flags reversed (False,
    ''' True). The confirmation text describes P loss risk.
    ''' </summary>
    Private Sub DoAssessMmpPratLayersCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        Else
            If MsgBox("This command will generate annual P loss risk layers using the MMP plan data for this project." & vbCrLf & vbCrLf & "Important! You must have all water features and practices identified before running this command." & vbCrLf & vbCrLf & "Calculation of P risk may take a few minutes. To cancel, click the stop sign button on the toolbar." & vbCrLf & vbCrLf & "Are you ready to proceed?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MMP Tools - Add MMP Annual P Risk Layers") <> MsgBoxResult.Yes Then
                Exit Sub
            End If
            If Not GenerateAndAddMmpRiskLayers(False, True, ErrMsg) Then
                MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Because And does not short-circuit, GenerateAndAddResearchPlotsLayer always runs. The error
    ''' box appears only when it returns False with a non-empty ErrMsg, so a False result with an
    ''' empty message ends without notice.
    ''' </summary>
    Private Sub DoResearchPlotsLayerCmd()
        Dim ErrMsg As String = ""
        If Not FarmProjectOpen() Then
            Exit Sub
        ElseIf Not GenerateAndAddResearchPlotsLayer(ErrMsg) And ErrMsg <> "" Then
            MsgBox(ErrMsg, MsgBoxStyle.Critical, MmpMenu)
        End If
    End Sub

    Private Sub DoHelpCmd()
        ' Opens mwMmpTools.html from PluginDir through ShellOpen.
        ShellOpen(PluginDir & Path.DirectorySeparatorChar & "mwMmpTools.html")
    End Sub

    Private Sub DoUpdateCmd()
        ' Opens an update-check page through ShellOpen, passing the plugin's Version as a query
        ' parameter.
        ShellOpen("http://www.agsoftware.example/mapwindow/CheckForUpdates.html?InternalName=MMP Tools&FileVersion=" & Version)
    End Sub

End Class
