' Tests of the farm project jobs: blank and clipper-zip projects, properties, layer removal and the Manage Project commands.
Imports System.Drawing
Imports System.Xml
Imports ICSharpCode.SharpZipLib.Zip

Public Class ProjectTests
    ''' <summary>
    ''' NAD83 UTM zone 16 in metres, used for every shapefile these tests make and expected as the
    ''' project's projection.
    ''' </summary>
    Private Const Utm As String = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

    ' The text of a node of the project's .mwmmp file.
    Private Shared Function Mmp(ByVal PrjFile As String, ByVal Node As String) As String
        ' The .mwmmp file sits beside the .mwprj under the same name; DocumentElement(Node) takes
        ' the first child element of that name.
        Dim Doc As New XmlDocument
        Doc.Load(Path.ChangeExtension(PrjFile, ".mwmmp"))
        Return Doc.DocumentElement(Node).InnerText
    End Function

    ' A small jpg with its world file.
    Private Shared Sub MakeJpg(ByVal FileName As String)
        Using Bmp As New Bitmap(20, 20)
            Bmp.Save(FileName, Imaging.ImageFormat.Jpeg)
        End Using
        ' World file lines: 10 m pixel width, two zero rotations, -10 m pixel height, then the
        ' centre of the top-left pixel. That centre, 500005, 4400195, minus half a pixel puts the
        ' 20 by 20 image over 500000-500200 and 4400000-4400200, the same box as the shapefiles.
        File.WriteAllText(Path.ChangeExtension(FileName, ".jgw"), "10" & vbLf & "0" & vbLf & "0" & vbLf & "-10" & vbLf & "500005" & vbLf & "4400195" & vbLf)
    End Sub

    ' A blank farm project, closed so the Manage Project commands may work on it.
    Private Shared Function ClosedProject(ByVal F As Farm) As String
        ' Project name North makes the folder F.Dir\North, which the Manage Project tests look
        ' for.
        Dim Prj As String = F.NewProject("North")
        ' The Manage Project commands refuse an open project, so it is closed first.
        F.Click("mnuClose")
        Return Prj
    End Function

    <Fact>
    Public Sub BlankProject()
        Using F As New Farm
            Dim Prj As String = F.NewProject("North", "IN")
            Dim Dir As String = Path.GetDirectoryName(Prj)
            Assert.Empty(Ui.Unanswered)
            Assert.Contains(Ui.Seen, Function(s) s.Contains("successfully created"))
            Assert.Equal("IN", Mmp(Prj, "State"))
            ' A blank project gets both required layers, each with its label file.
            For Each Name In {"fields.shp", "fields.lbl", "setbacks.shp", "setbacks.lbl"}
                Assert.True(File.Exists(Path.Combine(Dir, Name)), Name)
            Next
            Assert.Equal(F.Handle("fields"), F.Host.Layers.CurrentLayer)
            Assert.True(F.Handle("setbacks") >= 0)
            ' More than 20 attribute fields shows the fields layer was made with the full farm
            ' field schema, not a bare shapefile.
            Assert.True(F.Shapes("fields").NumFields > 20)
            Assert.Equal(Prj, F.Host.Project.FileName)
            Assert.True(F.Host.Menus("View and Set Properties").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub BlankProjectStateChecks()
        Using F As New Farm
            ' A bad abbreviation is refused and nothing is made.
            Ui.File(Path.Combine(F.Dir, "Bad")) : Ui.Button("Yes") : Ui.Input("ZZ") : Ui.Button("OK")
            F.Click("Blank Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Invalid state abbreviation"))
            Assert.False(Directory.Exists(Path.Combine(F.Dir, "Bad")))
            ' A state the planner lacks asks first; No stops, Yes goes on.
            Ui.File(Path.Combine(F.Dir, "Tex")) : Ui.Button("Yes") : Ui.Input("tx") : Ui.Button("No")
            F.Click("Blank Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("(TX) is not installed with MMP"))
            Assert.False(Directory.Exists(Path.Combine(F.Dir, "Tex")))
            ' Lower-case input is accepted and stored upper-case, as the State node shows.
            Ui.File(Path.Combine(F.Dir, "Tex")) : Ui.Button("Yes") : Ui.Input("tx") : Ui.Button("Yes") : Ui.Button("OK")
            F.Click("Blank Project")
            Assert.Empty(Ui.Unanswered)
            Assert.Equal("TX", Mmp(Path.Combine(F.Dir, "Tex", "Tex.mwprj"), "State"))
            ' An unsaved project must be saved or closed first.
            F.Host.Project.Modified = True
            F.Click("Blank Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("First save or close"))
        End Using
    End Sub

    <Fact>
    Public Sub ProjectFromClipperZip()
        Using F As New Farm
            ' Clipper files share the 12345678 prefix followed by a suffix that tells the command
            ' what each file is.
            Dim Src As String = Path.Combine(F.Dir, "zipsrc"), Base As String = Path.Combine(F.Dir, "zipsrc", "12345678")
            Directory.CreateDirectory(Src)
            MakeJpg(Base & "_doqq.jpg")
            MakeJpg(Base & "_drg.jpg")
            ' Soils carry AREASYMBOL IN001, the state the project is expected to take.
            MakeShp(Base & "_soils.shp", MapWinGIS.ShpfileType.SHP_POLYGON, Utm, "MUSYM,AREASYMBOL", Box(500000, 4400000, 500200, 4400200) & "|AbC|IN001")
            MakeShp(Base & "_wbd.shp", MapWinGIS.ShpfileType.SHP_POLYGON, Utm, "HUC_12,HU_12_NAME", Box(500000, 4400000, 500200, 4400200) & "|051201110101|Big Creek")
            ' A 5 by 5 ASCII grid at 50 m cells covering the same 250 m square from 500000,
            ' 4400000.
            Dim Asc As New System.Text.StringBuilder("ncols 5" & vbLf & "nrows 5" & vbLf & "xllcorner 500000" & vbLf & "yllcorner 4400000" & vbLf & "cellsize 50" & vbLf & "NODATA_value -9999" & vbLf)
            For r As Integer = 0 To 4
                ' Each value is 200 + 6 times the column + the row, so heights run from 200 m to
                ' 228 m, about 656 to 748 ft; contours every 10 ft from 660 to 740 give nine
                ' lines.
                Asc.AppendLine(String.Join(" ", Enumerable.Range(0, 5).Select(Function(c) CStr(200 + 6 * c + r))))
            Next
            File.WriteAllText(Base & "_dem.asc", Asc.ToString)
            ' The DEM takes the soils projection file so it reads as the same UTM zone.
            File.Copy(Base & "_soils.prj", Base & "_dem.prj")
            File.WriteAllText(Base & "_RUSLE2mosesdb.gdb", "db")
            File.WriteAllText(Base & "_README.txt", "readme")
            Dim Zip As String = Path.Combine(F.Dir, "Dairy.zip")
            ' Recurse False and an empty filter zip every file at the top of zipsrc.
            Call New FastZip().CreateZip(Zip, Src, False, "")
            Dim Dir As String = Path.Combine(F.Dir, "Dairy")
            ' Queued answers: the zip to read, the folder to make, then Yes to go on.
            Ui.File(Zip) : Ui.File(Dir) : Ui.Button("Yes")
            F.Click("From Clipper Zip File")
            Assert.Empty(Ui.Unanswered)
            ' Files are renamed by suffix: doqq to photo, drg to topo, wbd to watershed, the
            ' RUSLE2 database to the project's .gdb and the readme to clipper_readme.txt.
            For Each Name In {"Dairy.mwprj", "Dairy.mwmmp", "Dairy.gdb", "photo.jpg", "photo.jgw", "topo.jpg", "soils.shp", "soils.lbl", "watershed.shp", "dem.asc", "contours.shp", "clipper_readme.txt"}
                Assert.True(File.Exists(Path.Combine(Dir, Name)), Name)
            Next
            Assert.Equal("IN", Mmp(Path.Combine(Dir, "Dairy.mwprj"), "State"))
            For Each Name In {"photo", "topo", "soils", "watershed", "contours", "setbacks"}
                Assert.True(F.Handle(Name) >= 0, Name)
            Next
            Assert.Equal(9, F.Shapes("contours").NumShapes) ' one line a level, 660 to 740 ft
            Assert.False(F.Host.Layers(F.Handle("contours")).Visible)
            ' The photo is the bottom layer, index 0, so it does not hide the others.
            Assert.Equal(F.Handle("photo"), F.Host.Layers.GetHandle(0))
            Assert.Equal(F.Handle("fields"), F.Host.Layers.CurrentLayer)
            Assert.Equal(Utm, F.Host.Project.ProjectProjection)
            ' The soils layer gets a relabel message after loading so its labels are redrawn.
            Assert.Contains("LABEL_RELABEL " & F.Handle("soils"), F.Host.MessageLog)
            Assert.False(F.Host.Project.Modified)
        End Using
    End Sub

    <Fact>
    Public Sub ViewAndSetProperties()
        Using F As New Farm
            Dim Prj As String = F.NewProject()
            Dim Other As String = Path.Combine(F.Dir, "plan.mmp")
            ' Ui.Fill sets the form's edits when the command shows it; pointing MmpFileName at
            ' another file stores that path.
            Ui.Fill(Of PreferencesForm)(Sub(p)
                                            p.ProjTitleEdit.Text = "Home farm"
                                            p.ProjAuthorEdit.Text = "Ann"
                                            p.ProjCompanyEdit.Text = "Ag Co"
                                            p.ProjCommentsEdit.Text = "none"
                                            p.MmpFileName = Other
                                        End Sub)
            F.Click("View and Set Properties")
            Assert.Equal("Home farm", Mmp(Prj, "Title"))
            Assert.Equal("Ag Co", Mmp(Prj, "Company"))
            Assert.Equal(Other, Mmp(Prj, "PlanFile"))
            ' Shown again on the next opening; the project's own plan file is stored as empty.
            Dim Shown As String = ""
            ' The second showing first reads back what the form displays, then points the plan at
            ' the project's own .mmp.
            Ui.Fill(Of PreferencesForm)(Sub(p)
                                            Shown = p.ProjAuthorEdit.Text & "|" & p.MmpFile.Text & "|" & p.StateName.Text
                                            p.MmpFileName = Path.ChangeExtension(Prj, ".mmp")
                                        End Sub)
            F.Click("View and Set Properties")
            Assert.Equal("Ann|" & Other & "|Indiana", Shown)
            ' A plan at the project's default .mmp path is stored as empty, while the earlier
            ' other path was stored in full.
            Assert.Equal("", Mmp(Prj, "PlanFile"))
            Assert.Equal("none", Mmp(Prj, "Comments"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveLayerAndFiles()
        Using F As New Farm
            Dim Prj As String = F.NewProject()
            Dim Ponds As String = Path.Combine(Path.GetDirectoryName(Prj), "ponds.shp")
            MakeShp(Ponds, MapWinGIS.ShpfileType.SHP_POLYGON, Utm, "NAME", Box(500000, 4400000, 500200, 4400200) & "|P1")
            ' The label file must go too, since every ponds.* file is checked.
            File.WriteAllText(Path.ChangeExtension(Ponds, ".lbl"), "<MapWindow />")
            F.Host.Layers.Add(Ponds)
            ' Saving puts ponds into the .mwprj, so the test can show removal also rewrites the
            ' project file.
            F.Host.Project.Save(Prj)
            Ui.Button("Yes")
            F.Click("Remove Layer and Delete its Files")
            Assert.Equal(-1, F.Handle("ponds"))
            Assert.Empty(Directory.GetFiles(Path.GetDirectoryName(Prj), "ponds.*"))
            Assert.DoesNotContain("ponds", File.ReadAllText(Prj))
            ' The fields and setbacks layers are refused.
            For Each Name In {"fields", "setbacks"}
                ' Each required layer is made current in turn; its .shp must survive the refusal.
                F.Host.ChooseLayer(F.Handle(Name))
                F.Click("Remove Layer and Delete its Files")
                Assert.Contains(Ui.Seen, Function(s) s.Contains("'" & Name & "' layer is required"))
                Assert.True(File.Exists(Path.Combine(Path.GetDirectoryName(Prj), Name & ".shp")))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DuplicateProject()
        Using F As New Farm
            Dim Prj As String = ClosedProject(F)
            Dim Copy As String = Path.Combine(F.Dir, "Copy")
            Ui.File(Prj) : Ui.File(Copy) : Ui.Button("Yes")
            F.Click("Duplicate a Project")
            Assert.Empty(Ui.Unanswered)
            ' The copied project file is identical, so only the folder changes and the layers'
            ' paths stay inside it.
            Assert.Equal(File.ReadAllText(Prj), File.ReadAllText(Path.Combine(Copy, "North.mwprj")))
            Assert.Equal("IN", Mmp(Path.Combine(Copy, "North.mwprj"), "State"))
            Assert.True(File.Exists(Path.Combine(Copy, "fields.shp")))
            ' The copy must not leave its working zip in the new folder.
            Assert.False(File.Exists(Path.Combine(Copy, "temp.zip")))
            ' A project file that cannot be read stops the copy with a message, and no half-made folder is left.
            Process.Start("ln", "-s " & Path.Combine(F.Dir, "gone.jpg") & " " & Path.Combine(F.Dir, "North", "photo.jpg")).WaitForExit()
            Ui.File(Prj) : Ui.File(Path.Combine(F.Dir, "Copy2")) : Ui.Button("Yes") : Ui.Button("OK")
            F.Click("Duplicate a Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Unable to duplicate project."))
            ' The failed copy must remove the Copy2 folder it began.
            Assert.False(Directory.Exists(Path.Combine(F.Dir, "Copy2")))
        End Using
    End Sub

    <Fact>
    Public Sub ManageCommandsRefuseOpenOrPlainProjects()
        Using F As New Farm
            Dim Prj As String = F.NewProject("North")
            Ui.File(Prj)
            ' Archive refuses the project that is still open.
            F.Click("Archive a Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("That project is open"))
            Dim Plain As String = Path.Combine(F.Dir, "plain.mwprj")
            File.WriteAllText(Plain, "<Mapwin />")
            Ui.File(Plain)
            F.Click("Duplicate a Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Not a farm project"))
            ' Only the North folder exists, so neither refused command made a folder.
            Assert.Single(Directory.GetDirectories(F.Dir))
        End Using
    End Sub

    <Fact>
    Public Sub RenameProject()
        Using F As New Farm
            Dim Prj As String = ClosedProject(F)
            File.WriteAllText(Path.ChangeExtension(Prj, ".mmp"), "plan")
            File.WriteAllText(Path.ChangeExtension(Prj, ".gdb"), "db")
            ' Refused while the planner has the plan open.
            Using Planner As New Form With {.Text = "Manure Management Planner - North.mmp"}
                Planner.Show()
                Application.DoEvents()
                Ui.File(Prj) : Ui.File(Path.Combine(F.Dir, "North", "South.mwprj"))
                F.Click("Rename a Project")
                Assert.Contains(Ui.Seen, Function(s) s.Contains("File is in use by MMP"))
                Assert.True(File.Exists(Prj))
            End Using
            Dim Cwd As String = Directory.GetCurrentDirectory()
            Ui.File(Prj) : Ui.File(Path.Combine(F.Dir, "North", "South.mwprj"))
            F.Click("Rename a Project")
            Directory.SetCurrentDirectory(Cwd) ' the command moves into the renamed folder, which the Farm deletes
            Assert.Empty(Ui.Unanswered)
            Assert.False(Directory.Exists(Path.Combine(F.Dir, "North")))
            ' The folder and the files named after the project take the new name; layer files such
            ' as fields.shp keep theirs.
            For Each Name In {"South.mwprj", "South.mwmmp", "South.mmp", "South.gdb", "fields.shp"}
                Assert.True(File.Exists(Path.Combine(F.Dir, "South", Name)), Name)
            Next
            ' The renamed project opens as a farm project.
            Assert.True(F.Host.Project.Load(Path.Combine(F.Dir, "South", "South.mwprj")))
            Assert.True(F.Handle("fields") >= 0)
            Assert.True(F.Host.Menus("View and Set Properties").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub FixLabelFiles()
        Using F As New Farm
            Dim Prj As String = ClosedProject(F)
            Dim Dir As String = Path.GetDirectoryName(Prj)
            ' Only the label file written by the newer version is rewritten; the 4.7.0909 file and
            ' fields.lbl stay byte for byte.
            Dim Newer As String = "<MapWindow version=""4.8""><Labels Field=""3"" /></MapWindow>"
            Dim Current As String = "<MapWindow version=""4.7.0909""><Labels Field=""3"" /></MapWindow>"
            File.WriteAllText(Path.Combine(Dir, "newer.lbl"), Newer)
            File.WriteAllText(Path.Combine(Dir, "current.lbl"), Current)
            Dim Fields As String = File.ReadAllText(Path.Combine(Dir, "fields.lbl"))
            Ui.Button("Yes") : Ui.File(Prj)
            F.Click("Fix Project Label Files")
            Assert.Empty(Ui.Unanswered)
            Dim Doc As New XmlDocument
            Doc.Load(Path.Combine(Dir, "newer.lbl"))
            For Each A In {"xMin", "yMin", "xMax", "yMax"}
                ' The rewritten file gets zero extents while keeping its Field attribute.
                Assert.Equal("0", Doc.DocumentElement("Labels").GetAttribute(A))
            Next
            Assert.Equal("3", Doc.DocumentElement("Labels").GetAttribute("Field"))
            Assert.Equal(Current, File.ReadAllText(Path.Combine(Dir, "current.lbl")))
            Assert.Equal(Fields, File.ReadAllText(Path.Combine(Dir, "fields.lbl")))
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveProject()
        Using F As New Farm
            Dim Prj As String = ClosedProject(F)
            ' Entries are checked at the zip root by name, ignoring case.
            Dim Zip As String = Path.Combine(F.Dir, "North.mwmmp.zip")
            Ui.File(Prj) : Ui.File(Zip)
            F.Click("Archive a Project")
            Assert.Empty(Ui.Unanswered)
            Using Z As New ZipFile(Zip)
                For Each Name In {"North.mwprj", "North.mwmmp", "fields.shp", "fields.dbf", "setbacks.lbl"}
                    Assert.True(Z.FindEntry(Name, True) >= 0, Name)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RestoreArchive()
        Using F As New Farm
            Dim Prj As String = ClosedProject(F)
            Dim Zip As String = Path.Combine(F.Dir, "North.mwmmp.zip")
            ' Recurse True archives the whole project folder, the form Restore expects.
            Call New FastZip().CreateZip(Zip, Path.GetDirectoryName(Prj), True, "")
            Dim Dest As String = Path.Combine(F.Dir, "Back")
            Ui.File(Zip) : Ui.File(Dest) : Ui.Button("Yes")
            F.Click("Restore an Archived Project")
            Assert.Empty(Ui.Unanswered)
            Assert.Equal(Path.Combine(Dest, "North.mwprj"), F.Host.Project.FileName)
            Assert.True(F.Handle("fields") >= 0)
            Assert.True(F.Host.Menus("View and Set Properties").Enabled)
            ' An archive without a project file says so.
            F.Click("mnuClose")
            Dim Bad As String = Path.Combine(F.Dir, "Bad.mwmmp.zip")
            ' The filter "\.dbf$" keeps only .dbf files, so this archive has no .mwprj.
            Call New FastZip().CreateZip(Bad, Dest, False, "\.dbf$")
            Ui.File(Bad) : Ui.File(Path.Combine(F.Dir, "Bad")) : Ui.Button("Yes")
            F.Click("Restore an Archived Project")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Can't find project file"))
            ' An empty file name shows no project was opened by the failed restore.
            Assert.Equal("", F.Host.Project.FileName)
        End Using
    End Sub
End Class
