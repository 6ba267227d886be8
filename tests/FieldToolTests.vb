' Tests of the field tools (subdivide by soil, split with line, grid) and the research plots design.
Public Class FieldToolTests

    ' A blank farm project with field F1 (400 m x 200 m) drawn and chosen.
    Private Shared Function FieldFarm() As Farm
        Dim F As New Farm
        F.NewProject()
        ' F1 spans 500000–500400 east and 4400000–4400200 north: 80,000 m², about 19.8 acres.
        F.DrawField("F1", "500000 4400000, 500400 4400000, 500400 4400200, 500000 4400200")
        ChooseField(F, 0)
        Return F
    End Function

    ''' <summary>
    ''' The layer is chosen before the shape index, so Idx counts shapes of the fields layer; index
    ''' 0 is F1.
    ''' </summary>
    Private Shared Sub ChooseField(ByVal F As Farm, ByVal Idx As Integer)
        F.Host.ChooseLayer(F.Handle("fields"))
        F.Host.ChooseShapes(Idx)
    End Sub

    ' Adds soils with the plug-in's Already Clipped command: each "MUSYM x1 x2 [x3 x4]" is one soil of strips (x1-x2, x3-x4) over the field.
    Private Shared Sub AddSoils(ByVal F As Farm, ByVal ParamArray Soils() As String)
        ' Each argument becomes one row: its strips as rings joined by ";", then "|" and the
        ' attributes in the order of the "MUSYM,AREASYMBOL,MUNAME" list. For example, "XyB 500050
        ' 500200" gives one ring followed by "XyB|IN001|XyB loam".
        Dim Rows As New List(Of String)
        For Each Soil In Soils
            Dim V = Soil.Split(" "c), Rings As New List(Of String)
            ' V(0) is the map unit symbol, and the later values pair up as x1, x2. For "AbC 499900
            ' 500050 500300 500500", p takes 1 and 3, giving strips 499900–500050 and
            ' 500300–500500.
            For p = 1 To V.Length - 1 Step 2
                ' Every strip runs from 4399900 to 4400300, 100 m past F1's south and north edges,
                ' so only the east-west bounds decide which part of the field a soil covers.
                Rings.Add(Box(V(p), 4399900, V(p + 1), 4400300))
            Next
            Rows.Add(String.Join(";", Rings) & "|" & V(0) & "|IN001|" & V(0) & " loam")
        Next
        Ui.File(MakeShp(Path.Combine(F.Dir, "soils.shp"), MapWinGIS.ShpfileType.SHP_POLYGON, "", "MUSYM,AREASYMBOL,MUNAME", Rows.ToArray()))
        Ui.Button("Yes")
        Ui.Button("No")
        F.Click("Soils Layer - Already Clipped")
        ' F1 is chosen again after the command, so the field tool clicked next finds it selected
        ' on the fields layer.
        ChooseField(F, 0)
    End Sub

    Private Shared Function Sorted(ByVal V As IEnumerable(Of String)) As String()
        ' Sorting keeps the assertions independent of shape order. String order puts "12.4" before
        ' "7.4".
        Return V.OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub SubdivideFieldBySoil()
        Using F As Farm = FieldFarm()
            ' Within F1 these soils give AbC on 500000–500050, 500200–500300 and 500300–500400,
            ' and XyB on 500050–500200. With Yes the AbC parts join: 250 m × 200 m = 50,000 m² ≈
            ' 12.4 acres. XyB is 150 m × 200 m = 30,000 m² ≈ 7.4 acres.
            AddSoils(F, "AbC 499900 500050 500300 500500", "XyB 500050 500200", "AbC 500200 500300")
            Ui.Button("Yes")
            F.Click("Subdivide Field by Soil")
            Assert.Empty(Ui.Unanswered)
            Dim Sf = F.Shapes("fields")
            Assert.Equal({"F1 (AbC)", "F1 (XyB)"}, Cells(Sf, "FIELD_LBL"))
            Assert.Equal({"12.4", "7.4"}, Cells(Sf, "ACRES"))
            Assert.Equal({"001AbC", "001XyB"}, Cells(Sf, "SOIL1"))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivideFieldBySoilKeepsEachAreaApart()
        Using F As Farm = FieldFarm()
            AddSoils(F, "AbC 499900 500050 500300 500500", "XyB 500050 500200", "AbC 500200 500300")
            ' With No each area stays apart. The 50 m AbC strip is 10,000 m² ≈ 2.5 acres, the 100
            ' m strips are 4.9 each, and XyB is 7.4 as the third subfield. The AbC strips
            ' 500200–500300 and 500300–500400 touch but still count as two subfields.
            Ui.Button("No")
            F.Click("Subdivide Field by Soil")
            Dim Sf = F.Shapes("fields")
            Assert.Equal({"1", "2", "3", "4"}, Cells(Sf, "SUBFLD_NAM"))
            Assert.Equal("7.4", Cells(Sf, "ACRES")(2))
            Assert.Equal({"001AbC", "001AbC", "001AbC", "001XyB"}, Sorted(Cells(Sf, "SOIL1")))
            Assert.Equal({"2.5", "4.9", "4.9", "7.4"}, Sorted(Cells(Sf, "ACRES")))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivideFieldBySoilRefusals()
        Using F As Farm = FieldFarm()
            ' A single AbC strip covers the whole field, so a Yes answer and a No answer both end
            ' in the at-least-2-soils refusal, each acknowledged with OK.
            AddSoils(F, "AbC 499900 500500")
            For Each Answer In {"Yes", "No"}
                Ui.Button(Answer)
                Ui.Button("OK")
                F.Click("Subdivide Field by Soil")
                Assert.Contains("MMP Tools: Field must have at least 2 soils.", Ui.Seen)
            Next
            Ui.Fill(Of NewFieldForm)(Sub(d)
                                         d.FldNameEdit.Text = "F2"
                                         d.FldSubNameEdit.Text = "A"
                                     End Sub)
            ' F2 is a triangle with subfield A. Choosing it as index 1 runs into the
            ' blank-subfield rule, and neither field's label changes.
            F.Draw("fields", "501000 4400000, 501100 4400000, 501100 4400100")
            ChooseField(F, 1)
            Ui.Button("Yes")
            Ui.Button("OK")
            F.Click("Subdivide Field by Soil")
            Assert.Contains("MMP Tools: Field's subfield name must be blank to subdivide by soil.", Ui.Seen)
            Assert.Equal({"F1", "F2 (A)"}, Cells(F.Shapes("fields"), "FIELD_LBL"))
        End Using
    End Sub

    <Fact>
    Public Sub SplitFieldWithLine()
        Using F As Farm = FieldFarm()
            Ui.Button("Yes")
            ' The line at x = 500150 runs from 100 m below F1 to 100 m above it, crossing the
            ' field fully. The west piece, named first as W, is 150 m × 200 m ≈ 7.4 acres, and the
            ' east piece E is 250 m × 200 m ≈ 12.4 acres.
            Ui.Fill(Of DrawSplitLineForm)(Sub(d) F.Host.AddShape("500150 4399900, 500150 4400300"), "Done")
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldSubNameEdit.Text = "W")
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldSubNameEdit.Text = "E")
            F.Click("Split Field with Line")
            Assert.Empty(Ui.Unanswered)
            Dim Sf = F.Shapes("fields")
            Assert.Equal({"F1 (W)", "F1 (E)"}, Cells(Sf, "FIELD_LBL"))
            Assert.Equal({"12.4", "7.4"}, Sorted(Cells(Sf, "ACRES")))
            ' After the split the temporary split_line layer is gone from the map, and its
            ' shapefile is absent from the project folder.
            Assert.Equal(-1, F.Handle("split_line"))
            Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(F.ProjFile), "split_line.shp")))
        End Using
    End Sub

    <Fact>
    Public Sub SplitFieldRefusals()
        Using F As Farm = FieldFarm()
            ' The second piece may not take the first piece's name; cancelling then leaves the field whole.
            Ui.Button("Yes")
            Ui.Fill(Of DrawSplitLineForm)(Sub(d) F.Host.AddShape("500150 4399900, 500150 4400300"), "Done")
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldSubNameEdit.Text = "W")
            ' Naming the second piece W as well triggers the duplicate-name refusal. After OK,
            ' Cancel on the next name form leaves F1 uncut.
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldSubNameEdit.Text = "W")
            Ui.Button("OK")
            Ui.Fill(Of NewFieldForm)(Sub(d) Exit Sub, "Cancel")
            F.Click("Split Field with Line")
            Assert.Contains("MMP Tools: That name is already used or is invalid.", Ui.Seen)
            Assert.Equal({"F1"}, Cells(F.Shapes("fields"), "FIELD_LBL"))
            ' A line that ends inside the field cuts nothing.
            ChooseField(F, 0)
            Ui.Button("Yes")
            ' This line stops at 4400100, mid-field, so it cuts F1 into fewer than two pieces. The
            ' split_line layer is removed in this case too.
            Ui.Fill(Of DrawSplitLineForm)(Sub(d) F.Host.AddShape("500150 4399900, 500150 4400100"), "Done")
            Ui.Button("OK")
            F.Click("Split Field with Line")
            Assert.Contains("MMP Tools: Field must be split into exactly two pieces.", Ui.Seen)
            Assert.Equal(1, F.Shapes("fields").NumShapes)
            Assert.Equal(-1, F.Handle("split_line"))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivideFieldIntoGrid()
        Using F As Farm = FieldFarm()
            Ui.Button("Yes")
            Ui.Fill(Of GridCellSizeForm)(Sub(d) d.CellSizeEdit.Text = "2.5")
            Ui.Fill(Of GridCellsMoveForm)(Sub(d) Exit Sub, "Done")
            F.Click("Subdivide Field into Grid")
            Assert.Empty(Ui.Unanswered)
            Dim Sf = F.Shapes("fields")
            ' 100.6 m cells from the top left corner: four columns (the last 98.3 m wide) in two rows.
            Assert.Equal({"F1 (1)", "F1 (2)", "F1 (3)", "F1 (4)", "F1 (5)", "F1 (6)", "F1 (7)", "F1 (8)"}, Cells(Sf, "FIELD_LBL"))
            ' A 2.5-acre cell is 10,117.1 m², a side of about 100.58 m. Row 2 is therefore only
            ' 200 − 100.58 = 99.42 m high. Row 1's last cell is 98.26 × 100.58 ≈ 9,883 m² ≈ 2.4
            ' acres. Row 2 cells are 100.58 × 99.42 ≈ 9,999.7 m² (2.47, shown as 2.5), and its
            ' last cell is 98.26 × 99.42 ≈ 9,769 m² ≈ 2.4.
            Assert.Equal({"2.5", "2.5", "2.5", "2.4", "2.5", "2.5", "2.5", "2.4"}, Cells(Sf, "ACRES"))
            Assert.Equal(-1, F.Handle("grid_cells"))
        End Using
    End Sub

    <Fact>
    Public Sub SubdivideFieldIntoGridRefusals()
        Using F As Farm = FieldFarm()
            Ui.Button("Yes")
            Ui.Fill(Of GridCellSizeForm)(Sub(d) d.CellSizeEdit.Text = "2.5")
            ' Cancel on the move form keeps F1 whole and still removes the grid_cells layer.
            Ui.Fill(Of GridCellsMoveForm)(Sub(d) Exit Sub, "Cancel")
            F.Click("Subdivide Field into Grid")
            Assert.Equal({"F1"}, Cells(F.Shapes("fields"), "FIELD_LBL"))
            Assert.Equal(-1, F.Handle("grid_cells"))
            ' With map units set to feet, the grid tool refuses even with F1 chosen.
            F.Host.Project.MapUnits = "Feet"
            ChooseField(F, 0)
            Ui.Button("Yes")
            Ui.Button("OK")
            F.Click("Subdivide Field into Grid")
            Assert.Contains("MMP Tools: Map data units must be meters.", Ui.Seen)
            ' ChooseShapes() with no index leaves no field selected. The assertion expects the
            ' select-a-field request as the only message seen.
            F.Host.ChooseShapes()
            Ui.Button("OK")
            F.Click("Subdivide Field into Grid")
            Assert.Equal({"MMP Tools: Select a field on the fields layer."}, Ui.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub ResearchPlots()
        Using F As Farm = FieldFarm()
            AddSoils(F, "AbC 499900 500500")
            ' A 100 ft plot width is 30.48 m. The edge runs along F1's south side, so strips stack
            ' north across its 200 m height. Six whole strips take 182.88 m, leaving 17.12 m,
            ' which is 56 percent of a plot. That is under the 60 percent set below, so the last
            ' strip is deleted.
            Ui.Fill(Of PlotsDrawingForm)(Sub(d)
                                             d.PlotWidthEdit.Text = "100"
                                             d.SnapToCheckBox.Checked = True
                                         End Sub)
            Ui.Fill(Of PlotsDrawEdgeForm)(Sub(d) F.Host.AddShape("500000 4400000, 500400 4400000"), "Next")
            Ui.Fill(Of PlotsClippingForm)(Sub(d)
                                              d.DeleteCheckBox.Checked = True
                                              d.PlotPercentEdit.Text = "60"
                                          End Sub)
            ' Choosing shape 1 excludes the second strip. That leaves 5 plots for 2 reps × 2
            ' treatments = 4, so one kept strip gets no rep.
            Ui.Fill(Of PlotsExcludeForm)(Sub(d) F.Host.ChooseShapes(1), "Next")
            Ui.Fill(Of PlotsDesignForm)(Sub(d)
                                            d.RepsEdit.Text = "2"
                                            d.TreatsEdit.Text = "2"
                                            d.RepLayerCheckBox.Checked = True
                                        End Sub)
            Ui.Fill(Of PlotsTreatmentsForm)(Sub(d)
                                                d.TreatGrid.Rows(0).Cells(1).Value = "Low"
                                                d.TreatGrid.Rows(1).Cells(1).Value = "High"
                                            End Sub)
            F.Click("Design Research Plots")
            Assert.Empty(Ui.Unanswered)
            Assert.Contains("Research Plots Design: Plots available: Number of reps: Number of treatments: 5", Ui.Seen)
            ' 30.5 m strips across the 200 m field: six whole ones kept, the 17 m one deleted, plot 2 excluded.
            Dim Sf = F.Shapes("plots")
            ' Strip 2 is blank because it was excluded. Strip 6 is blank because strips 1, 3, 4
            ' and 5 already fill the four plots needed.
            Assert.Equal({"1", "", "1", "2", "2", ""}, Cells(Sf, "REP_NUM"))
            Dim Treat = Cells(Sf, "TREAT_NUM"), Names = Cells(Sf, "TREAT_NAME")
            Assert.Equal({"1", "", "2"}, Treat.Take(3))
            ' Rep 1's treatments must be 1 then 2. Rep 2 is checked only as a set, so the test
            ' does not fix its order.
            Assert.Equal({"1", "2"}, Sorted({Treat(3), Treat(4)}))
            ' TREAT_NAME follows TREAT_NUM through the names typed into the grid: 1 is Low, 2 is
            ' High, and a blank stays blank.
            Assert.Equal(Treat.Select(Function(t) If(t = "1", "Low", If(t = "2", "High", ""))), Names)
            Dim ByRep = F.Host.Layers(F.Handle("plots by rep"))
            Assert.False(ByRep.Visible)
            ' The plots-by-rep layer is hidden, and its colour breaks are captioned per rep; break
            ' 1 reads "Rep 2".
            Assert.Equal("Rep 2", CType(ByRep.ColoringScheme, MapWinGIS.ShapefileColorScheme).ColorBreak(1).Caption)
            ' Snapping hid the other shapefile layers while the edge was drawn, then was set back.
            Assert.False(F.Host.Layers(F.Handle("soils")).Visible)
            Assert.True(F.Host.Layers(F.Handle("fields")).Visible)
            Assert.False(F.Host.Menus("SnapToAllLayers").Checked)
            Assert.Equal(-1, F.Handle("design_edge"))
        End Using
        ' An edge that turns a corner, then runs on in a straight line through a vertex, gives unclipped strips that
        ' follow it: the first runs 30.5 m wide along both sides.
        Using F As Farm = FieldFarm()
            Ui.Fill(Of PlotsDrawingForm)(Sub(d) d.PlotWidthEdit.Text = "100")
            Ui.Fill(Of PlotsDrawEdgeForm)(Sub(d) F.Host.AddShape("500000 4400200, 500000 4400000, 500200 4400000, 500400 4400000"), "Next")
            Ui.Fill(Of PlotsClippingForm)(Sub(d) d.ClipCheckBox.Checked = False)
            Ui.Fill(Of PlotsExcludeForm)(Sub(d) Exit Sub, "Next")
            Ui.Fill(Of PlotsDesignForm)(Sub(d)
                                            d.RepsEdit.Text = "1"
                                            d.TreatsEdit.Text = "1"
                                        End Sub)
            Ui.Fill(Of PlotsTreatmentsForm)(Sub(d) Exit Sub)
            F.Click("Design Research Plots")
            Assert.Empty(Ui.Unanswered)
            ' Each leg of the L carries a 30.48 m strip, and the corner square is counted in both
            ' legs, so it is subtracted once. That gives 6,096 + 12,192 − 929.0 ≈ 17,359 m²,
            ' checked to within 1 m².
            Assert.Equal(200 * 30.48 + 400 * 30.48 - 30.48 * 30.48, MapWinGeoProc.Utils.Area(F.Shapes("plots").Shape(0)), 1)
        End Using
    End Sub

    <Fact>
    Public Sub ResearchPlotsRefusals()
        Using F As Farm = FieldFarm()
            Ui.Fill(Of PlotsDrawingForm)(Sub(d) d.PlotWidthEdit.Text = "100")
            ' Two lines on the design edge layer are refused, and the layer is removed.
            Ui.Fill(Of PlotsDrawEdgeForm)(Sub(d)
                                              F.Host.AddShape("500000 4400000, 500400 4400000")
                                              F.Host.AddShape("500000 4400200, 500400 4400200")
                                          End Sub, "Next")
            Ui.Button("OK")
            F.Click("Design Research Plots")
            Assert.Contains("MMP Tools: The design edge layer must have exactly one line.", Ui.Seen)
            Assert.Equal(-1, F.Handle("design_edge"))
            ' A second field on the fields layer makes the research plots tool refuse again.
            F.DrawField("F2", "501000 4400000, 501100 4400000, 501100 4400100")
            Ui.Button("OK")
            F.Click("Design Research Plots")
            Assert.Contains("MMP Tools: Project's fields layer must have exactly one field that will be used for research plots.", Ui.Seen)
        End Using
    End Sub
End Class
