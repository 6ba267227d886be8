' Tests of the plug-in in the host: loading, opening projects, menu states, host commands, zoom, labels, browser jobs.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class HostTests
    ''' <summary>
    ''' The same UTM zone 16 string is used to give the project a projection for the go-to-farm
    ''' tests.
    ''' </summary>
    Private Const Utm16 As String = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

    ''' <summary>Runs Act with a fake xdg-open first on PATH; returns the address it was given ("" if none).</summary>
    Friend Shared Function Opened(ByVal Act As Action) As String
        ' A random eight-character folder name keeps runs apart in the shared temp folder.
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "t1xdg_" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Dim OutFile As String = Path.Combine(Dir, "out.txt"), OldPath As String = Environment.GetEnvironmentVariable("PATH")
        Directory.CreateDirectory(Dir)
        ' The script writes its first argument to a .tmp file and then renames it, so the poll
        ' below never reads a half-written address.
        File.WriteAllText(Path.Combine(Dir, "xdg-open"), "#!/bin/sh" & vbLf & "printf '%s' ""$1"" > """ & OutFile & ".tmp"" && mv """ & OutFile & ".tmp"" """ & OutFile & """" & vbLf)
        ' The script must be executable to be found on PATH. WaitForExit ensures chmod has
        ' finished before Act runs.
        Process.Start(New ProcessStartInfo("chmod", "+x """ & Path.Combine(Dir, "xdg-open") & """") With {.UseShellExecute = False}).WaitForExit()
        ' Prepending Dir puts this script ahead of any other xdg-open; ":" is the Unix PATH
        ' separator.
        Environment.SetEnvironmentVariable("PATH", Dir & ":" & OldPath)
        Try
            Act()
            ' Polls up to 100 times at 50 ms, about five seconds, because the opener runs as a
            ' separate process that may finish after Act returns.
            For i As Integer = 1 To 100
                If File.Exists(OutFile) Then Return File.ReadAllText(OutFile)
                Threading.Thread.Sleep(50)
            Next
            Return ""
        Finally
            Environment.SetEnvironmentVariable("PATH", OldPath)
            Directory.Delete(Dir, True)
        End Try
    End Function

    ''' <summary>A 100 x 50 pixel jpg with a world file, 10 m pixels, upper left corner at 500000 4401000.</summary>
    Private Shared Function AddPhoto(ByVal F As Farm) As Integer
        Dim Jpg As String = Path.Combine(Path.GetDirectoryName(F.ProjFile), "photo.jpg")
        Using Bmp As New Bitmap(100, 50)
            Bmp.Save(Jpg, ImageFormat.Jpeg)
        End Using
        ' World file: 10 m pixels with the upper-left pixel centre at 500005 4400995. The picture
        ' therefore covers 500000 to 501000 east and 4400500 to 4401000 north.
        File.WriteAllLines(Path.ChangeExtension(Jpg, ".jgw"), {"10", "0", "0", "-10", "500005", "4400995"})
        F.Host.Layers.Add(Jpg)
        ' The layer takes its name from the file, so it is found as "photo".
        Return F.Handle("photo")
    End Function

    Private Shared Function Enabled(ByVal F As Farm, ByVal Key As String) As Boolean
        Return F.Host.Menus(Key).Enabled
    End Function

    <Fact>
    Public Sub LoadShowsMenusWithProjectCommandsDisabled()
        Using F As New Farm
            ' The plugin adds its tool strip and buttons on load, before any project is open.
            Assert.True(F.Host.ToolStrips.ContainsKey("Field Tools"))
            For Each B In {"Rename Field", "Subdivide Field by Soil", "Split Field with Line", "Subdivide Field into Grid"}
                ' Each button already has its picture but stays disabled while no field can be
                ' chosen.
                Assert.NotNull(F.Host.Toolbar.ButtonItem(B).Picture)
                Assert.False(F.Host.Toolbar.ButtonItem(B).Enabled)
            Next
            ' Commands that need no project must be enabled immediately after load.
            For Each K In {"Blank Project", "From SNMP 1.1 Operation", "Get Base Layers for New Project", "Fix Project Label Files", "Restore an Archived Project", "Help for MMP Tools", "About MMP Tools"}
                Assert.True(Enabled(F, K), K)
            Next
            For Each K In {"Go to Current Project's Farm", "Aerial Photo", "Create MMP Plan", "Recalc and Relabel Fields", "Rename Field", "Irris Scheduler File for Field", "Add MMP Crop Layers"}
                Assert.False(Enabled(F, K), K)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub OpenFarmProjectEnablesCommands()
        Using F As New Farm
            Dim Prj As String = F.NewProject()
            ' Closing must clear the project file name and turn the project commands off.
            F.Click("mnuClose")
            Assert.Equal("", F.Host.Project.FileName)
            Assert.False(Enabled(F, "Create MMP Plan"))
            Ui.File(Prj)
            F.Click("mnuOpen")
            Assert.Equal(Prj, F.Host.Project.FileName)
            Assert.True(Enabled(F, "Create MMP Plan"))
            Assert.True(Enabled(F, "Zoom To"))
            ' Project commands turn on, but Rename Field waits for a single selected field.
            Assert.False(Enabled(F, "Rename Field"))
            Assert.True(F.Handle("fields") >= 0)
        End Using
    End Sub

    <Fact>
    Public Sub OpenProjectWithoutValidStateLeavesCommandsDisabled()
        Using F As New Farm
            Dim Prj As String = F.NewProject()
            Dim Mmp As String = Path.ChangeExtension(Prj, ".mwmmp")
            ' Three cases, none of which counts as a farm project: an unknown State, a missing
            ' State element, and no .mwmmp file at all.
            For Each Content In {"<mwMmpTools><State>ZZ</State></mwMmpTools>", "<mwMmpTools></mwMmpTools>", Nothing}
                If Content Is Nothing Then File.Delete(Mmp) Else File.WriteAllText(Mmp, Content)
                F.Host.Project.Load(Prj)
                Assert.False(Enabled(F, "Create MMP Plan"), Content)
                ' The command is invoked anyway and must refuse on its own with the farm-project
                ' message.
                F.Click("Recalc and Relabel Fields")
                Assert.Contains(Ui.Seen, Function(s) s.Contains("This command needs a farm project"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FieldCommandsFollowTheSelection()
        Using F As New Farm
            F.NewProject()
            ' The number is the west x of a 200 m square field, so F1 and F2 lie 100 m apart.
            F.DrawField("F1", 500000)
            F.DrawField("F2", 500300)
            Dim Fields As Integer = F.Handle("fields")
            F.Host.ChooseLayer(Fields)
            ' Exactly one selected field turns the single-field menus and buttons on.
            F.Host.ChooseShapes(1)
            Assert.True(Enabled(F, "Rename Field"))
            Assert.True(Enabled(F, "Irris Scheduler File for Field"))
            Assert.True(F.Host.Toolbar.ButtonItem("Split Field with Line").Enabled)
            ' Two selected fields turn them off again.
            F.Host.ChooseShapes(0, 1)
            Assert.False(Enabled(F, "Rename Field"))
            Assert.False(F.Host.Toolbar.ButtonItem("Subdivide Field into Grid").Enabled)
            F.Host.ChooseShapes(0)
            ' After one field is reselected, choosing the setbacks layer must turn the field
            ' commands off. A selection on that layer must not turn them back on.
            F.Host.ChooseLayer(F.Handle("setbacks"))
            Assert.False(Enabled(F, "Irris Scheduler File for Field"))
            Assert.False(F.Host.Toolbar.ButtonItem("Rename Field").Enabled)
            F.Host.ChooseShapes(0)
            Assert.False(Enabled(F, "Rename Field"))
        End Using
    End Sub

    <Fact>
    Public Sub RelabelLayerSendsLabelMessage()
        Using F As New Farm
            F.NewProject()
            Dim Fields As Integer = F.Handle("fields")
            F.Host.ChooseLayer(Fields)
            F.Click("Relabel Layer")
            ' The host must log LABEL_EDIT followed by the chosen layer's handle.
            Assert.Contains("LABEL_EDIT " & Fields, F.Host.MessageLog)
            F.Host.ChooseLayer(AddPhoto(F))
            F.Click("Relabel Layer")
            ' An image layer is refused with a message instead of a label request.
            Assert.Contains(Ui.Seen, Function(s) s.EndsWith("Layer cannot be labeled."))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToSetsViewExtents()
        Using F As New Farm
            F.NewProject()
            AddPhoto(F)
            F.Click("Photo")
            ' The view must match the photo's extent exactly as derived from its world file.
            Assert.Equal({500000.0, 4400500.0, 501000.0, 4401000.0}, {F.Host.ViewXMin, F.Host.ViewYMin, F.Host.ViewXMax, F.Host.ViewYMax})
            F.Click("Fields")
            ' The view stays where Photo put it when there are no fields to zoom to.
            Assert.Equal(500000.0, F.Host.ViewXMin) ' no fields yet: the view stays
            F.DrawField("F1", 500200)
            F.Click("Fields")
            ' Field at 500200 gives a 200 m square view.
            Assert.Equal({500200.0, 4400000.0, 500400.0, 4400200.0}, {F.Host.ViewXMin, F.Host.ViewYMin, F.Host.ViewXMax, F.Host.ViewYMax})
        End Using
    End Sub

    <Fact>
    Public Sub HostCommandsAreGuardedInFarmProject()
        Using F As New Farm
            F.NewProject()
            Dim Asked As Integer = 0
            ' The fake save dialog counts its calls and returns "", as a cancelled dialog would.
            F.Host.AskFile = Function(s, t, fl)
                                 Asked += 1
                                 Return ""
                             End Function
            Ui.Button("No")
            ' No to the caution box means the save dialog is never shown.
            F.Click("mnuSaveAs")
            Assert.Equal(0, Asked)
            Assert.Contains(Ui.Seen, Function(s) s.StartsWith("Save As: Caution!"))
            Ui.Button("Yes")
            F.Click("mnuSaveAs")
            Assert.Equal(1, Asked)
            F.Host.ChooseLayer(F.Handle("setbacks"))
            Ui.Button("Cancel")
            ' Cancel must leave the layer in place after the question names it.
            F.Click("mnuRemoveLayer")
            Assert.True(F.Handle("setbacks") >= 0)
            Assert.Contains(Ui.Seen, Function(s) s.Contains("remove the 'setbacks' layer"))
            Ui.Button("Yes")
            F.Click("mnuRemoveLayer")
            Assert.Equal(-1, F.Handle("setbacks"))
            Ui.Button("No")
            ' With No queued, the close still goes ahead: every layer is removed and the project
            ' commands turn off.
            F.Click("mnuClose")
            Assert.Equal(0, F.Host.Layers.NumLayers)
            Assert.False(Enabled(F, "Create MMP Plan"))
        End Using
    End Sub

    <Fact>
    Public Sub HostCommandsRunUnaskedOutsideFarmProject()
        Using F As New Farm
            Dim Prj As String = F.NewProject()
            ' Without .mwmmp the project loads as an ordinary one, so removing a layer must show
            ' no box at all.
            File.Delete(Path.ChangeExtension(Prj, ".mwmmp"))
            F.Host.Project.Load(Prj)
            F.Host.ChooseLayer(F.Handle("setbacks"))
            F.Click("mnuRemoveLayer")
            Assert.Empty(Ui.Seen)
            Assert.Equal(-1, F.Handle("setbacks"))
        End Using
    End Sub

    <Fact>
    Public Sub UnloadRemovesMenusAndToolbar()
        Using F As New Farm
            ' Unloading removes every menu, button and tool strip the plugin added, but the host's
            ' own menus stay.
            F.Host.UnloadPlugins()
            Assert.Null(F.Host.Menus("MMP Tools"))
            Assert.Null(F.Host.Menus("Blank Project"))
            Assert.Null(F.Host.Toolbar.ButtonItem("Rename Field"))
            Assert.Null(F.Host.Toolbar.ButtonItem("Subdivide Field into Grid"))
            Assert.False(F.Host.ToolStrips.ContainsKey("Field Tools"))
            Assert.NotNull(F.Host.Menus("mnuOpen"))
        End Using
    End Sub

    <Fact>
    Public Sub HelpOpensPageBesideDll()
        Using F As New Farm
            Dim Page As String = Opened(Sub() F.Click("Help for MMP Tools"))
            ' The help page must sit beside the plugin assembly, and its text must mention a
            ' command, so it is the real page.
            Assert.Equal(Path.Combine(Path.GetDirectoryName(GetType(mwMmpTools).Assembly.Location), "mwMmpTools.html"), Page)
            Assert.Contains("Blank Project", File.ReadAllText(Page))
        End Using
    End Sub

    <Fact>
    Public Sub CheckForUpdatesOpensUpdatePage()
        Using F As New Farm
            ' The address ends with the plugin version. The next line checks that version is not
            ' empty, so the query carries a value.
            Assert.Equal("http://www.agsoftware.example/mapwindow/CheckForUpdates.html?InternalName=MMP Tools&FileVersion=" & F.Plugin.Version,
                         Opened(Sub() F.Click("Check for MMP Tools Updates")))
            Assert.NotEqual("", F.Plugin.Version)
        End Using
    End Sub

    <Fact>
    Public Sub AboutShowsVersions()
        Using F As New Farm
            F.Click("About MMP Tools")
            ' Single fails unless the About command shows exactly one box.
            Dim Box As String = Assert.Single(Ui.Seen)
            Assert.StartsWith("MMP Tools: ", Box)
            Assert.Contains("plugin version:  " & F.Plugin.Version, Box)
            Assert.Contains("MMP version", Box)
            Assert.Contains("Irris Scheduler is not installed", Box)
        End Using
    End Sub

    <Fact>
    Public Sub ClipperWebAppOpensBrowser()
        Using F As New Farm
            ' The base-layer command opens its fixed address without needing a project.
            Assert.Equal("http://clipper.missouri.edu", Opened(Sub() F.Click("Get Base Layers for New Project")))
        End Using
    End Sub

    <Fact>
    Public Sub GoToFarmOpensPhotoBoxInLongLat()
        Using F As New Farm
            F.NewProject()
            AddPhoto(F)
            ' The projection is needed to turn the photo's UTM extent into degrees.
            F.Host.Project.ProjectProjection = Utm16
            Dim Url As String = Opened(Sub() F.Click("Go to Current Project's Farm"))
            Assert.StartsWith("http://clipper.missouri.edu/nrcsdata/interactivemaponly.asp?t=state&state=Indiana&bbox=", Url)
            ' Four numbers after bbox=, parsed with the invariant culture. The asserts read them
            ' as south, west, north, east.
            Dim B = Url.Substring(Url.IndexOf("bbox=") + 5).Split(","c).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
            ' The photo's west edge at 500000 is the zone's central meridian, so its longitude is
            ' exactly -87.
            Assert.Equal(-87.0, B(1), 6)
            ' The southern edge, at northing 4400500, falls near latitude 39.75.
            Assert.InRange(B(0), 39.74, 39.76)
            Assert.InRange(B(2) - B(0), 0.0044, 0.0046) ' 500 m north
            Assert.InRange(B(3) - B(1), 0.0115, 0.0119) ' 1000 m east
        End Using
    End Sub

    <Fact>
    Public Sub GoToFarmNeedsPhotoAndProjection()
        Using F As New Farm
            F.NewProject()
            F.Click("Go to Current Project's Farm")
            ' With no photo loaded, the command refuses before looking at the projection.
            Assert.Contains(Ui.Seen, Function(s) s.EndsWith("Can't find project's photo."))
            AddPhoto(F)
            F.Host.Project.ProjectProjection = ""
            ' Opened returns "" after polling only if nothing was sent to the browser.
            Assert.Equal("", Opened(Sub() F.Click("Go to Current Project's Farm")))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Project does not have a projection"))
        End Using
    End Sub
End Class
