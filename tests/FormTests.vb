' Tests of the forms refusing a bad entry in their OK click, staying open, and taking the corrected one.
Imports MapWinGIS

Public Class FormTests
    ''' <summary>
    ''' Holds the Name of each form that was still visible with no DialogResult just after its bad
    ''' OK. It is shared across tests, so FieldFarm clears it, and each test compares it in order
    ''' with the forms it corrected.
    ''' </summary>
    Private Shared KeptOpen As New List(Of String)

    ' Gives the next form of type T the Bad entry and OK (posted to the form's loop: the refusal box, modal inside the click,
    ' needs the Ui timer free), OK to the box, then, the form still open, the Good entry and OK.
    Private Shared Sub Correct(Of T As Form)(ByVal Bad As Action(Of T), ByVal Good As Action(Of T))
        Ui.Answers.Enqueue(Function(X)
                               ' A form of any other type makes the function return False and is
                               ' left untouched.
                               If Not TypeOf X Is T Then Return False
                               Dim Frm As T = DirectCast(X, T)
                               Bad(Frm)
                               Frm.BeginInvoke(Sub()
                                                   Ui.Click(Frm, "OK")
                                                   ' This check runs between the two clicks, so it
                                                   ' records whether the refusal kept the form open. A
                                                   ' form that closed on the bad entry is left out, and
                                                   ' the test's KeptOpen comparison then fails.
                                                   If Frm.Visible AndAlso Frm.DialogResult = DialogResult.None Then KeptOpen.Add(Frm.Name)
                                                   Good(Frm)
                                                   Ui.Click(Frm, "OK")
                                               End Sub)
                               Return True
                           End Function)
        ' This OK answers the refusal box raised by the first click.
        Ui.Button("OK")
    End Sub

    Private Shared Function Refused(ByVal Msg As String) As Boolean
        ' The message is matched with its "MMP Tools: " prefix, as the form shows it.
        Return Ui.Seen.Contains("MMP Tools: " & Msg) AndAlso Ui.Unanswered.Count = 0
    End Function

    Private Shared Function FieldFarm() As Farm
        Dim F As New Farm
        F.NewProject()
        KeptOpen.Clear()
        ' A single space counts as no field name. Because every test starts here, NewFieldForm is
        ' always the first KeptOpen entry.
        Correct(Of NewFieldForm)(Sub(d) d.FldNameEdit.Text = " ", Sub(d) d.FldNameEdit.Text = "F1")
        F.Draw("fields", "500000 4400000, 500400 4400000, 500400 4400200, 500000 4400200")
        Assert.True(Refused("Enter a field name."))
        Return F
    End Function

    <Fact>
    Public Sub DrawingFormsRefuseBadEntries()
        Using F As Farm = FieldFarm()
            Assert.Equal({"F1"}, Cells(F.Shapes("fields"), "FIELD_LBL"))
            Ui.Input("wells")
            F.Click("Feature Layer - Point")
            Correct(Of NewFeatureForm)(Sub(d)
                                           d.FeatNameEdit.Text = "Well"
                                           ' −5 breaks the rule of a whole number of feet, 0 or
                                           ' more. The corrected 100 then gives the label "100'".
                                           d.SetbackEdit.Text = "-5"
                                       End Sub, Sub(d) d.SetbackEdit.Text = "100")
            F.Draw("wells", "500100 4400100")
            Assert.True(Refused("The setback must be a whole number of feet, 0 or more."))
            Assert.Equal({"100'"}, Cells(F.Shapes("wells"), "SB_DST_LBL"))
            Ui.Input("buffers")
            F.Click("Practice Layer - Polygon")
            ' The bad step leaves the practice code blank. The good step only adds 393 and keeps
            ' the name Strip from the bad step, giving "Strip (393)".
            Correct(Of NewPracticeForm)(Sub(d) d.PracNameEdit.Text = "Strip", Sub(d) d.PracCodeEdit.Text = "393")
            F.Draw("buffers", "500000 4400000, 500200 4400000, 500200 4400050, 500000 4400050")
            Assert.True(Refused("Enter a practice code."))
            Assert.Equal({"Strip (393)"}, Cells(F.Shapes("buffers"), "PRAC_LBL"))
            Assert.Equal({"NewFieldForm", "NewFeatureForm", "NewPracticeForm"}, KeptOpen)
        End Using
    End Sub

    <Fact>
    Public Sub PlotsAndGridFormsRefuseBadEntries()
        Using F As Farm = FieldFarm()
            F.Host.ChooseLayer(F.Handle("fields"))
            F.Host.ChooseShapes(0)
            ' A width of 0 is refused as not more than 0.
            Correct(Of PlotsDrawingForm)(Sub(d) d.PlotWidthEdit.Text = "0", Sub(d) d.PlotWidthEdit.Text = "100")
            Ui.Fill(Of PlotsDrawEdgeForm)(Sub(d) F.Host.AddShape("500000 4400000, 500400 4400000"), "Next")
            ' 101 is outside the allowed range of 1 to 100.
            Correct(Of PlotsClippingForm)(Sub(d)
                                              d.DeleteCheckBox.Checked = True
                                              d.PlotPercentEdit.Text = "101"
                                          End Sub, Sub(d) d.PlotPercentEdit.Text = "60")
            Ui.Fill(Of PlotsExcludeForm)(Sub(d) Exit Sub, "Next")
            ' With no strip excluded the field yields 6 plots: six whole 30.48 m strips, with the
            ' 17.12 m strip at 56 percent under 60 and deleted. So 4 reps × 2 treatments = 8 is
            ' refused, while 3 × 2 = 6 fits.
            Correct(Of PlotsDesignForm)(Sub(d)
                                            d.RepsEdit.Text = "4"
                                            d.TreatsEdit.Text = "2"
                                        End Sub, Sub(d) d.RepsEdit.Text = "3")
            Ui.Fill(Of PlotsTreatmentsForm)(Sub(d) Exit Sub)
            F.Click("Design Research Plots")
            Assert.True(Refused("The plot width must be a whole number of feet, more than 0."))
            ' And, unlike AndAlso, evaluates both Refused calls.
            Assert.True(Refused("The percent must be a whole number from 1 to 100.") And Refused("Reps times treatments (8) is more than the 6 plots available."))
            ' Six 30.5 m strips kept (the 17 m one deleted), three reps of two.
            Assert.Equal({"1", "1", "2", "2", "3", "3"}, Cells(F.Shapes("plots"), "REP_NUM"))
            F.Host.ChooseLayer(F.Handle("fields"))
            F.Host.ChooseShapes(0)
            Ui.Button("Yes")
            ' 0 acres is refused. 5 acres is 20,234.3 m², a side of about 142.2 m. The 400 m width
            ' needs 3 columns (2.81 cells) and the 200 m height needs 2 rows (1.41).
            Correct(Of GridCellSizeForm)(Sub(d) d.CellSizeEdit.Text = "0", Sub(d) d.CellSizeEdit.Text = "5")
            Ui.Fill(Of GridCellsMoveForm)(Sub(d) Exit Sub, "Done")
            F.Click("Subdivide Field into Grid")
            Assert.True(Refused("The cell size must be a positive number of acres."))
            ' 142 m cells over the 400 m x 200 m field: three columns in two rows.
            Assert.Equal(6, F.Shapes("fields").NumShapes)
            Assert.Equal({"NewFieldForm", "PlotsDrawingForm", "PlotsClippingForm", "PlotsDesignForm", "GridCellSizeForm"}, KeptOpen)
        End Using
    End Sub

    <Fact>
    Public Sub ListFormsRefuseAnEmptyChoice()
        Using F As Farm = FieldFarm()
            ' The shapefile built below is given this same projection, so it matches the
            ' project's.
            F.Host.Project.ProjectProjection = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"
            Ui.Input("Waterways")
            F.Click("Practice Layer - Line")
            Dim Src As String = Path.Combine(F.Dir, "ways.shp"), Sf As New Shapefile, Line As New Shape
            ' Builds a polyline shapefile with one line from 500010 4400010 to 500090 4400090,
            ' inside F1. Column 0 holds the practice name Terrace and column 1 the code 600.
            ' EditCellValue takes the column index before the shape index.
            Sf.CreateNew(Src, ShpfileType.SHP_POLYLINE)
            Sf.EditInsertField(New Field With {.Name = "PRACTICE_7", .Width = 20}, 0)
            Sf.EditInsertField(New Field With {.Name = "PRACTICE_C", .Width = 20}, 1)
            Line.Create(ShpfileType.SHP_POLYLINE)
            Line.InsertPoint(New MapWinGIS.Point(500010, 4400010), 0)
            Line.InsertPoint(New MapWinGIS.Point(500090, 4400090), 1)
            Sf.EditInsertShape(Line, 0)
            Sf.EditCellValue(0, 0, "Terrace")
            Sf.EditCellValue(1, 0, "600")
            Sf.Projection = F.Host.Project.ProjectProjection
            ' The first True keeps the shape edits and the second also ends table editing, so the
            ' file holds both before Close.
            Sf.StopEditingShapes(True, True)
            Sf.Close()
            Ui.File(Src)
            ' Clearing the selection is refused. Selecting item 0 then imports Terrace into
            ' Waterways.
            Correct(Of ImportPracticesForm)(Sub(d) d.PracListBox.ClearSelected(), Sub(d) d.PracListBox.SetSelected(0, True))
            F.Click("Practices from Shapefile")
            Assert.True(Refused("Select one or more practices to import."))
            Assert.Equal({"Terrace"}, Cells(F.Shapes("Waterways"), "PRAC_NAME"))
            Dim Zip As String = Path.Combine(F.Dir, "North.igis.zip")
            ' Unchecking every layer is refused. Checking only Waterways then exports that layer
            ' alone.
            Correct(Of ExportiGISForm)(Sub(d)
                                           For i As Integer = 0 To d.LayerListBox.Items.Count - 1
                                               d.LayerListBox.SetItemChecked(i, False)
                                           Next
                                       End Sub, Sub(d) d.LayerListBox.SetItemChecked(d.LayerListBox.Items.IndexOf("Waterways"), True))
            Ui.File(Zip)
            Ui.Button("OK")
            F.Click("Layers to iGIS Zip File")
            Assert.True(Refused("Select one or more layers to export."))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("File successfully created."))
            Using Z As New ICSharpCode.SharpZipLib.Zip.ZipFile(Zip) ' the checked layer alone
                ' Distinct collapses entries that differ only in extension, so the assertion sees
                ' one base name per exported layer.
                Assert.Equal({"North_Waterways"}, Z.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry).Select(Function(e) Path.GetFileNameWithoutExtension(e.Name)).Distinct())
            End Using
            Assert.Equal({"NewFieldForm", "ImportPracticesForm", "ExportiGISForm"}, KeptOpen)
        End Using
    End Sub
End Class
