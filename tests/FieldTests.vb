' Tests of drawing fields, features, practices and distance lines, refusing bad shapes, renaming and recalculating fields.
Imports MapWinGIS

Public Class FieldTests
    ' A 10-acre square (201.168 m a side) with its lower left corner at x, y.
    Private Shared Function Square(ByVal x As Double, ByVal y As Double, Optional ByVal Side As Double = 201.168) As String
        ' Side defaults to 201.168 m because 201.168² = 40,468.6 m², which is 10 acres at
        ' 4,046.856 m² an acre. Callers can pass another side, as the 50 m and 3000 m squares
        ' below do.
        Return Rect(x, y, x + Side, y + Side)
    End Function

    Private Shared Function Rect(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As String
        ' The corners come out as "x1 y1, x2 y1, x2 y2, x1 y2": lower left, lower right, upper
        ' right, upper left. For example, Rect(0, 0, 2, 3) gives "0 0, 2 0, 2 3, 0 3". The
        ' invariant culture keeps the decimal point a period, so a value such as 500150.876 stays
        ' one number under a culture that writes commas.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}, {2} {1}, {2} {3}, {0} {3}", x1, y1, x2, y2)
    End Function

    ' A blank project with field F1 on the 10-acre square at 500000 4400000.
    Private Shared Function FieldFarm() As Farm
        ' Each caller disposes the returned Farm through its own Using block, and every test built
        ' on it starts with F1 as shape 0 of the fields layer.
        Dim F As New Farm
        F.NewProject()
        F.DrawField("F1", Square(500000, 4400000))
        Return F
    End Function

    ' A soils layer splitting the F1 square 3/4 : 1/4 west to east, and a watershed covering it.
    Private Shared Sub AddSoilsAndWatershed(ByVal F As Farm)
        ' The dividing line x = 500150.876 lies 150.876 m east of F1's west edge, which is 0.75 ×
        ' 201.168, so AbC covers 75 percent. Both polygons reach past the field on every side, so
        ' F1 lies wholly within the two. Each row is the geometry, then "|" and the attributes in
        ' the order of the "AREASYMBOL,MUSYM" list.
        F.AddShapefile("soils", ShpfileType.SHP_POLYGON, "AREASYMBOL,MUSYM", Rect(499900, 4399900, 500150.876, 4400300) & "|IN041|AbC",
                       Rect(500150.876, 4399900, 500500, 4400300) & "|IN041|Wa")
        ' The 3000 m square spans 499000–502000 east and 4399000–4402000 north, enclosing F1.
        F.AddShapefile("watershed", ShpfileType.SHP_POLYGON, "HUC_12,HU_12_NAME", Square(499000, 4399000, 3000) & "|051202011105|Big Creek")
    End Sub

    <Fact>
    Public Sub DrawField()
        Using F As New Farm
            F.NewProject()
            AddSoilsAndWatershed(F)
            ' The NewFieldForm shown by the Draw below takes North with subfield A, and FIELD_LBL
            ' joins them as "North (A)".
            Ui.Fill(Of NewFieldForm)(Sub(d)
                                         d.FldNameEdit.Text = "North"
                                         d.FldSubNameEdit.Text = "A"
                                     End Sub)
            F.Draw("fields", Square(500000, 4400000))
            Assert.Empty(Ui.Unanswered)
            Dim Sf = F.Shapes("fields")
            Assert.Equal(1, Sf.NumShapes)
            Assert.Equal("North (A)", Cell(Sf, "FIELD_LBL", 0))
            Assert.Equal(10.0, Cell(Sf, "ACRES", 0))
            Assert.Equal("10.0A", Cell(Sf, "ACRES_LBL", 0))
            Assert.Equal("10.0A", Cell(Sf, "SPRD_LBL", 0))
            ' The expected soil codes put the 041 of the area symbol IN041 ahead of the map unit
            ' symbol, and the expected COUNTY puts 18 ahead of the same 041.
            Assert.Equal("041AbC", Cell(Sf, "SOIL1", 0))
            Assert.Equal(75.0, Cell(Sf, "SOIL1_PCT", 0))
            Assert.Equal("041Wa", Cell(Sf, "SOIL2", 0))
            Assert.Equal("18041", Cell(Sf, "COUNTY", 0))
            Assert.Equal("051202011105", Cell(Sf, "WTRSHD_HUC", 0))
            ' Drawing must log LABEL_RELABEL with the fields layer handle, whereas the recalc test
            ' below expects LABEL_EDIT.
            Assert.Contains("LABEL_RELABEL " & F.Handle("fields"), F.Host.MessageLog)
            Dim Saved As New Shapefile
            ' Reopening the shapefile from disk checks that the label was written to the file and
            ' not only held by the open layer.
            Assert.True(Saved.Open(Path.Combine(F.Dir, "North", "fields.shp")))
            Assert.Equal("North (A)", Cell(Saved, "FIELD_LBL", 0))
        End Using
    End Sub

    <Fact>
    Public Sub FieldLosesOverlapWithEarlierFields()
        Using F As Farm = FieldFarm()
            ' F2 starts 100.584 m east, which is half a side, so its west half overlaps F1's east
            ' half. F1 keeps all 10 acres, and F2 keeps only its 5-acre east half.
            F.DrawField("F2", Square(500100.584, 4400000))
            Dim Sf = F.Shapes("fields")
            Assert.Equal(2, Sf.NumShapes)
            Assert.Equal(10.0, Cell(Sf, "ACRES", 0))
            Assert.Equal(5.0, Cell(Sf, "ACRES", 1))
            ' A field wholly inside an earlier one has no area left and is not added.
            F.Draw("fields", Square(500050, 4400050, 50))
            ' The 50 m square runs from 500050 to 500100 east, all within F1 and clear of F2,
            ' which begins at 500100.584.
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Field has no area"))
            Assert.Equal(2, F.Shapes("fields").NumShapes)
        End Using
    End Sub

    <Fact>
    Public Sub FieldNameMustBeNewAndCancelDropsTheField()
        Using F As Farm = FieldFarm()
            ' The entry "f1" differs from the existing F1 only in case and is still refused. After
            ' OK, the field is stored under the F2 passed to DrawField, as index 1 shows.
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldNameEdit.Text = "f1")
            Ui.Button("OK")
            F.DrawField("F2", Square(501000, 4400000))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("That name is already used"))
            Assert.Equal("F2", Cell(F.Shapes("fields"), "FIELD_LBL", 1))
            ' Cancelling the name form leaves the count at 2, so the shape drawn at 502000 is not
            ' kept without a name.
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldNameEdit.Text = "F3", "Cancel")
            F.Draw("fields", Square(502000, 4400000))
            Assert.Equal(2, F.Shapes("fields").NumShapes)
        End Using
    End Sub
    <Fact>
    Public Sub DrawFeatureAddsSetbackAndClipsFields()
        Using F As Farm = FieldFarm()
            ' The point layer made by the click is the one looked up below as "wells".
            Ui.Input("wells")
            F.Click("Feature Layer - Point")
            Ui.Fill(Of NewFeatureForm)(Sub(d)
                                           d.FeatNameEdit.Text = "Well"
                                           d.SetbackEdit.Text = "100"
                                       End Sub)
            ' At 100.584 m from F1's south and west edges, the well sits at the field's centre.
            ' The whole 30.48 m (100 ft) setback circle therefore lies inside the field: π ×
            ' 30.48² ≈ 2,918.6 m².
            F.Draw("wells", "500100.584 4400100.584")
            Assert.Empty(Ui.Unanswered)
            Dim W = F.Shapes("wells")
            Assert.Equal("Well", Cell(W, "FEAT_LBL", 0))
            Assert.Equal("100'", Cell(W, "SB_DST_LBL", 0))
            Assert.Equal(1, F.Shapes("setbacks").NumShapes)
            ' 10 acres less a 100-foot circle (0.72 acre) of setback.
            Assert.Equal(10.0, Cell(F.Shapes("fields"), "ACRES", 0))
            Assert.Equal(9.3, Cell(F.Shapes("fields"), "SPRD_ACRE", 0))
            Ui.Input("ponds")
            F.Click("Feature Layer - Polygon")
            Ui.Fill(Of NewFeatureForm)(Sub(d) d.FeatNameEdit.Text = "Pond")
            ' The pond covers F1's west half, 100.584 m × 201.168 m. Unlike the setback, it cuts
            ' the field itself: ACRES falls from 10 to 5 and the pond gets CLIP_FLD "C".
            F.Draw("ponds", Rect(500000, 4400000, 500100.584, 4400201.168))
            Assert.Equal(5.0, Cell(F.Shapes("fields"), "ACRES", 0))
            Assert.Equal("C", Cell(F.Shapes("ponds"), "CLIP_FLD", 0))
            ' A clipping shape that would take a whole field is refused.
            Ui.Fill(Of NewFeatureForm)(Sub(d) d.FeatNameEdit.Text = "Lake")
            ' The 3000 m square covers all of F1, so drawing it would leave the field nothing. The
            ' pond count staying at 1 shows the shape was dropped.
            F.Draw("ponds", Square(499000, 4399000, 3000))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Shape would delete a field"))
            Assert.Equal(1, F.Shapes("ponds").NumShapes)
            ' Each feature keeps the MWShapeID of its own setback.
            Ui.Fill(Of NewFeatureForm)(Sub(d)
                                           d.FeatNameEdit.Text = "Well 2"
                                           d.SetbackEdit.Text = "100"
                                       End Sub)
            ' Well 2 at 499000 4399000 lies outside F1 yet still gets its own setback. The wells'
            ' SB_MWSHPID column must equal the setbacks' MWShapeID column in the same order, and
            ' the two ids must differ.
            F.Draw("wells", "499000 4399000")
            Assert.Equal(Cells(F.Shapes("setbacks"), "MWShapeID"), Cells(W, "SB_MWSHPID"))
            Assert.Equal(2, Cells(W, "SB_MWSHPID").Distinct().Count())
        End Using
    End Sub

    <Fact>
    Public Sub DrawPracticeNonSpreadable()
        Using F As Farm = FieldFarm()
            Ui.Input("buffers")
            F.Click("Practice Layer - Polygon")
            Ui.Fill(Of NewPracticeForm)(Sub(d)
                                            d.PracNameEdit.Text = "Strip"
                                            d.PracCodeEdit.Text = "393"
                                            d.NonSpreadRadioBtn.Checked = True
                                        End Sub)
            ' The strip is the field's full width by 50.292 m, a quarter of 201.168, so 2.5 acres.
            ' As a non-spreadable practice it gets CLIP_FLD "N" and becomes a setback rather than
            ' cutting the field. ACRES therefore stays 10 while SPRD_ACRE drops to 10 − 2.5 = 7.5.
            F.Draw("buffers", Rect(500000, 4400000, 500201.168, 4400050.292))
            Assert.Empty(Ui.Unanswered)
            Dim P = F.Shapes("buffers")
            Assert.Equal("Strip (393)", Cell(P, "PRAC_LBL", 0))
            Assert.Equal("N", Cell(P, "CLIP_FLD", 0))
            Assert.Equal(1, F.Shapes("setbacks").NumShapes)
            Assert.Equal(10.0, Cell(F.Shapes("fields"), "ACRES", 0))
            Assert.Equal(7.5, Cell(F.Shapes("fields"), "SPRD_ACRE", 0))
        End Using
    End Sub

    <Fact>
    Public Sub DrawDistanceLines()
        Using F As Farm = FieldFarm()
            F.Click("Distance to Water Layer")
            ' The line starts at 500100 4400100 inside F1 and runs 30.48 m north, which is 100
            ' feet. DIST_WATER on the line is the number 100, while the field stores "100" as
            ' text.
            F.Draw("distance_to_water", "500100 4400100, 500100 4400130.48")
            Assert.Empty(Ui.Unanswered)
            Assert.Equal(100, Cell(F.Shapes("distance_to_water"), "DIST_WATER", 0))
            Assert.Equal("100'", Cell(F.Shapes("distance_to_water"), "DIST_LBL", 0))
            Assert.Equal("100", Cell(F.Shapes("fields"), "DIST_WATER", 0))
            F.Click("Distance to Manure Storage Layer")
            ' A 1,609.344 m line is exactly one mile, so its label is "1mi" and the field's
            ' DIST_STOR becomes "1".
            F.Draw("distance_to_storage", "500100 4400100, 501709.344 4400100")
            Assert.Equal("1mi", Cell(F.Shapes("distance_to_storage"), "DIST_LBL", 0))
            Assert.Equal("1", Cell(F.Shapes("fields"), "DIST_STOR", 0))
            ' A line that starts outside every field is refused and removed.
            F.Draw("distance_to_water", "499000 4399000, 499000 4399100")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("does not originate in a field"))
            Assert.Equal(1, F.Shapes("distance_to_water").NumShapes)
        End Using
    End Sub

    <Fact>
    Public Sub BadShapesAreOfferedForDeletion()
        Using F As Farm = FieldFarm()
            F.Click("Slope Length Layer")
            ' "Yes" accepts deleting the one-point line, which leaves slope_length empty.
            Ui.Button("Yes")
            F.Draw("slope_length", "500100 4400100")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("line that does not have at least 2 points"))
            Assert.Equal(0, F.Shapes("slope_length").NumShapes)
            Ui.Button("Yes")
            ' Two points cannot form a polygon. Deleting the shape leaves only F1.
            F.Draw("fields", "501000 4400000, 501100 4400000")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("polygon that does not have at least 3 points"))
            Assert.Equal(1, F.Shapes("fields").NumShapes)
            Ui.Button("Yes")
            ' A shape drawn straight onto setbacks is flagged, and "Yes" removes it.
            F.Draw("setbacks", Square(502000, 4400000))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("added a shape to the setbacks layer"))
            Assert.Equal(0, F.Shapes("setbacks").NumShapes)
            F.AddShapefile("soils", ShpfileType.SHP_POLYGON, "AREASYMBOL,MUSYM", Square(499000, 4399000, 3000) & "|IN041|AbC")
            Ui.Button("No")
            ' With "No" the shape drawn on soils is kept, so the layer ends with the 3000 m square
            ' and the new one.
            F.Draw("soils", Square(502000, 4400000))
            Assert.Contains(Ui.Seen, Function(s) s.Contains("added a shape to the soils layer"))
            Assert.Equal(2, F.Shapes("soils").NumShapes)
        End Using
    End Sub

    <Fact>
    Public Sub RenameField()
        Using F As Farm = FieldFarm()
            F.DrawField("F2", Square(501000, 4400000))
            ' Choosing the fields layer and then shape 1 selects F2, which is what enables Rename
            ' Field.
            F.Host.ChooseLayer(F.Handle("fields"))
            F.Host.ChooseShapes(1)
            Assert.True(F.Host.Toolbar.ButtonItem("Rename Field").Enabled)
            ' "F1" duplicates field 0's name and is refused. After OK, East with subfield B is
            ' taken. FIELD_NAME holds the name alone, and FIELD_LBL holds the name with the
            ' subfield.
            Ui.Fill(Of NewFieldForm)(Sub(d) d.FldNameEdit.Text = "F1")
            Ui.Button("OK")
            Ui.Fill(Of NewFieldForm)(Sub(d)
                                         d.FldNameEdit.Text = "East"
                                         d.FldSubNameEdit.Text = "B"
                                     End Sub)
            F.Click("Rename Field")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("That name is already used"))
            Assert.Empty(Ui.Unanswered)
            Dim Saved As New Shapefile
            Assert.True(Saved.Open(Path.Combine(F.Dir, "North", "fields.shp")))
            Assert.Equal("East (B)", Cell(Saved, "FIELD_LBL", 1))
            Assert.Equal("East", Cell(Saved, "FIELD_NAME", 1))
            Assert.Equal("F1", Cell(Saved, "FIELD_LBL", 0))
            Assert.Contains("LABEL_RELABEL " & F.Handle("fields"), F.Host.MessageLog)
        End Using
    End Sub

    <Fact>
    Public Sub RecalcAndRelabelFields()
        Using F As Farm = FieldFarm()
            ' Soils and watershed are added after F1 was drawn, so the SOIL1 and WTRSHD_HUC values
            ' checked below come from the recalc.
            AddSoilsAndWatershed(F)
            F.Click("Recalc and Relabel Fields")
            Assert.Empty(Ui.Unanswered)
            Dim Sf = F.Shapes("fields")
            Assert.Equal("041AbC", Cell(Sf, "SOIL1", 0))
            Assert.Equal("051202011105", Cell(Sf, "WTRSHD_HUC", 0))
            ' Recalc logs LABEL_EDIT for the fields layer, where drawing a field logs
            ' LABEL_RELABEL.
            Assert.Contains("LABEL_EDIT " & F.Handle("fields"), F.Host.MessageLog)
        End Using
    End Sub

    <Fact>
    Public Sub RecalcNeedsAField()
        Using F As New Farm
            F.NewProject()
            ' In a new project with no field drawn, the command stops with "Nothing to calculate".
            F.Click("Recalc and Relabel Fields")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Nothing to calculate"))
        End Using
    End Sub
End Class
