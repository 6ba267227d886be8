' Builds a research-plot layout for the project's single field and adds it to the map as a colored
' polygon layer. The user first gives a plot width and draws one edge line on a temporary
' design_edge layer. The code then offsets that line over and over by the plot width, cutting one
' strip polygon per offset until a strip no longer touches the field. The strips are saved to
' plots.shp, and a fixed series of dialogs follows: clipping and size filtering, choosing plots to
' exclude through the map selection, numbers of replicates and treatments, and treatment names.
' Replicate and randomized treatment numbers are then written to each plot and the layer is
' colored by treatment, with an optional hidden copy colored by replicate. The IPlugin properties
' report the plugin's identity from the assembly's file metadata.
Imports MapWinGIS
Imports MapWinGeoProc
Imports System.IO
Imports System.IO.Path

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Reported as the plugin's Author.
    ''' </summary>
    Private Const MmpProgName As String = "Manure Management Planner"

#Region "Research plots"

    ' ------------------------------------------------------------------
    ' Use edge of field in drawn design layer to create research plots
    ' Return True if new layer created sucessfully, False otherwise
    ' If False, error message in ErrMsg
    ' ------------------------------------------------------------------
    Private Function GenerateAndAddResearchPlotsLayer(ByRef ErrMsg As String) As Boolean

        ' Every early Exit Function below returns this False, with ErrMsg set only for validation
        ' failures; a cancelled dialog leaves ErrMsg empty.
        GenerateAndAddResearchPlotsLayer = False ' assume error
        ErrMsg = ""

        Dim outShp As New Shapefile
        Dim plotsShp As New Shapefile

        ' get the project fields layer
        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        Dim fieldsShp As Shapefile = MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject
        Dim fieldNameCol As Integer = FindShpCol(fieldsShp, "FIELD_NAME")
        Dim subFieldNameCol As Integer = FindShpCol(fieldsShp, "SUBFLD_NAM")

        ' Both columns must be present for the layer to count as a project fields layer, though
        ' the values they hold are not read here.
        If fieldNameCol < 0 Or subFieldNameCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If

        ' get width
        Dim PlotWidthMeters As Double    ' width across field in meters
        Dim SnapToLayers As Boolean      ' true if snap to all layers

        ' The strip cutting, extent and clipping steps all read only Shape(0) of the fields layer,
        ' so exactly one field is required.
        If GetNumFields() <> 1 Then
            ErrMsg = "Project's fields layer must have exactly one field that will be used for research plots."
            Exit Function
        End If

        Dim PlotsDrawingForm As New PlotsDrawingForm

        Try
            PlotsDrawingForm.MsgTitle = MmpMenu
            If PlotsDrawingForm.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Function
            ' CInt rounds the typed width to whole feet and throws on non-numeric text; e.g. 20 ft
            ' becomes 20 * 0.3048 = 6.096 m.
            PlotWidthMeters = CInt(PlotsDrawingForm.PlotWidthEdit.Text)
            PlotWidthMeters = PlotWidthMeters * 0.3048  ' feet to meters, must be in meters after this point
            SnapToLayers = PlotsDrawingForm.SnapToCheckBox.Checked
        Finally
            PlotsDrawingForm.Dispose()
        End Try

        ' ensure that the field layer edge and plots files don't already exist
        Dim projDir As String = GetDirectoryName(MapWinIntf.Project.FileName)
        ' Both output names are fixed, so a second run in the same project folder stops here until
        ' the earlier files are removed.
        Dim newFld As String = projDir & Path.DirectorySeparatorChar & "design_edge.shp"
        If File.Exists(newFld) Then
            ErrMsg = newFld & vbNewLine & vbNewLine & _
                   "'design_edge' is already used by another file in project folder."
            Exit Function
        End If
        Dim newPlots As String = projDir & Path.DirectorySeparatorChar & "plots.shp"
        If File.Exists(newPlots) Then
            ErrMsg = newPlots & vbNewLine & vbNewLine & _
                   "'plots' is already used by another file in project folder."
            Exit Function
        End If

        Dim newFldLayer As MapWindow.Interfaces.Layer
        Dim newPlotsLayer As MapWindow.Interfaces.Layer
        Dim repPlotsLayer As MapWindow.Interfaces.Layer
        Dim bufferShp As Shape = Nothing
        Dim tempShp As Shape = Nothing
        Dim FldLeftSideOuter As Boolean
        Dim origVertices() As MapWinGIS.Point = Nothing
        Dim newVertices() As MapWinGIS.Point = Nothing
        Dim plotNumCol As Integer
        Dim repNumCol As Integer
        Dim treatNumCol As Integer
        Dim treatNameCol As Integer
        Dim i As Integer

        ' create and add line shapefile that will be used to create plots
        outShp.CreateNew(newFld, ShpfileType.SHP_POLYLINE)
        ' The empty polyline file is saved and closed so it can be opened as a map layer that the
        ' user draws into.
        outShp.StopEditingShapes(True, True)
        If MapWinIntf.Project.ProjectProjection <> "" Then
            outShp.Projection = MapWinIntf.Project.ProjectProjection
        End If
        outShp.Close()
        newFldLayer = MapWinIntf.Layers.Add(newFld)
        newFldLayer.Color = System.Drawing.Color.Red
        newFldLayer.LineOrPointSize = 1
        newFldLayer.Name = GetFileNameWithoutExtension(newFld)
        newFldLayer.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)  ' move to top

        ' if snapping to all layers, hide all shapefile layers except the fields layer and the design edge layer
        Dim lyrPos As Integer
        Dim CurSnapToAllLayers As Boolean
        If SnapToLayers Then
            ' The current snap setting is kept so the Finally block can put it back whatever the
            ' outcome.
            CurSnapToAllLayers = MapWinIntf.Menus.Item("SnapToAllLayers").Checked
            MapWinIntf.Menus.Item("SnapToAllLayers").Checked = True  ' turn snap on
            For lyrPos = 0 To MapWinIntf.Layers.NumLayers - 1
                If LayerIsShapefile(MapWinIntf.Layers.GetHandle(lyrPos)) Then
                    ' Only the fields layer and the new edge layer stay visible, so snapping
                    ' during drawing can only catch those two layers.
                    If Not (MapWinIntf.Layers.GetHandle(lyrPos) = GetFieldsHandle()) _
                       And Not (MapWinIntf.Layers.GetHandle(lyrPos) = newFldLayer.Handle) Then
                        MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(lyrPos)).Visible = False  ' turn off
                    End If
                End If
            Next
        End If

        ' prompt user to digitize outer border of field
        MapWinIntf.Toolbar.ButtonItem("AddShapeButton").Pressed = True  ' turn on draw
        ' From here on, the Finally block always restores snapping and removes the design edge
        ' layer, including on cancel.
        Try
            Dim PlotsDrawEdgeForm As PlotsDrawEdgeForm = New PlotsDrawEdgeForm
            Try
                PlotsDrawEdgeForm.TopMost = True
                PlotsDrawEdgeForm.Show()
                ' The edge form is modeless, so this DoEvents loop keeps the map live for
                ' digitizing while waiting for Next or Cancel; TopMost keeps the form above the
                ' map.
                While Not (PlotsDrawEdgeForm.NextClicked Or PlotsDrawEdgeForm.CancelClicked)
                    System.Windows.Forms.Application.DoEvents()
                End While
                If PlotsDrawEdgeForm.CancelClicked Then Exit Function
            Finally
                PlotsDrawEdgeForm.Dispose()
            End Try

            ' get the user-defined field outer border and ensure there is only one shape
            outShp = MapWinIntf.Layers.Item(newFldLayer.Handle).GetObject
            ' The line the user drew is read back from the layer; zero lines or several lines are
            ' both rejected.
            If outShp.NumShapes <> 1 Then
                ErrMsg = "The design edge layer must have exactly one line."
                Exit Function
            End If

            ' find extents of original field
            Dim fldMinX As Double = 0
            Dim fldMaxX As Double = 0
            Dim fldMinY As Double = 0
            Dim fldMaxY As Double = 0
            For pointx As Integer = 0 To fieldsShp.Shape(0).numPoints - 1
                Dim thisX As Double = fieldsShp.Shape(0).Point(pointx).x
                Dim thisY As Double = fieldsShp.Shape(0).Point(pointx).y
                ' A minimum of 0 counts as not yet set, so the first vertex seeds the minimums.
                If fldMinX = 0 Or thisX < fldMinX Then
                    fldMinX = thisX
                End If
                If thisX > fldMaxX Then
                    fldMaxX = thisX
                End If
                If fldMinY = 0 Or thisY < fldMinY Then
                    fldMinY = thisY
                End If
                If thisY > fldMaxY Then
                    fldMaxY = thisY
                End If
            Next

            ' buffer line to make sure the entire original field will be under the new outside line
            ' due to offset, one of the lines will be on the outside and one will be fully inside
            SpatialOperations.BufferLine(outShp.Shape(0), fldMaxX - fldMinX, Enumerations.Buffer_LineSide.Right, _
                       Enumerations.Buffer_CapStyle.FlatCaps, bufferShp)
            ' The buffer distance is the field's X span. Both sides of the drawn line are buffered
            ' so the field can be found on one side or the other.
            SpatialOperations.BufferLine(outShp.Shape(0), fldMaxX - fldMinX, Enumerations.Buffer_LineSide.Left, _
                       Enumerations.Buffer_CapStyle.FlatCaps, tempShp)
            FldLeftSideOuter = True  ' true if orig fld left side is outside, false if right
            ' Each side's buffer is cut down to the part that overlaps the field.
            bufferShp = SpatialOperations.Intersection(bufferShp, fieldsShp.Shape(0))
            tempShp = SpatialOperations.Intersection(tempShp, fieldsShp.Shape(0))
            ' The field is taken to lie on the left when the right-side overlap is empty or
            ' smaller than the left-side overlap; otherwise it lies on the right and
            ' FldLeftSideOuter stays True.
            If Not ShapeHasPoints(bufferShp) Or (ShapeHasPoints(tempShp) AndAlso _
                    MapWinGeoProc.Utils.Area(bufferShp) < MapWinGeoProc.Utils.Area(tempShp)) Then
                FldLeftSideOuter = False
            End If

            ' create new plots shapefile with one poly for each first shape
            plotsShp.CreateNew(newPlots, ShpfileType.SHP_POLYGON)
            AddShpCol(plotsShp, "MWShapeID", FieldType.INTEGER_FIELD, 10, 0)
            AddShpCol(plotsShp, "PLOT_NUM", FieldType.INTEGER_FIELD, 5, 0)
            ' REP_NUM and TREAT_NUM are string columns, but integers are written into them later
            ' and read back as numbers.
            AddShpCol(plotsShp, "REP_NUM", FieldType.STRING_FIELD, 2, 0)
            AddShpCol(plotsShp, "TREAT_NUM", FieldType.STRING_FIELD, 3, 0)
            AddShpCol(plotsShp, "TREAT_NAME", FieldType.STRING_FIELD, 20, 0)
            ' Column indexes are looked up once here and used for every later cell edit and for
            ' the label and color settings.
            plotNumCol = FindShpCol(plotsShp, "PLOT_NUM")
            repNumCol = FindShpCol(plotsShp, "REP_NUM")
            treatNumCol = FindShpCol(plotsShp, "TREAT_NUM")
            treatNameCol = FindShpCol(plotsShp, "TREAT_NAME")
            plotsShp.StartEditingShapes(True)

            ' get the vertices of the drawn edge line
            Array.Resize(origVertices, outShp.Shape(0).numPoints)
            Array.Resize(newVertices, outShp.Shape(0).numPoints)
            ' The drawn vertices are copied before the Finally block deletes the edge layer; from
            ' here on, only these arrays hold the line.
            For i = 0 To origVertices.Length - 1
                origVertices(i) = outShp.Shape(0).Point(i)
            Next
        Finally
            ' restore snapping and remove the design edge layer
            If SnapToLayers Then
                MapWinIntf.Menus.Item("SnapToAllLayers").Checked = CurSnapToAllLayers
            End If
            ' The edge layer has served its purpose once its vertices are copied, so it is removed
            ' whether or not the steps above succeeded.
            DeleteLayer(newFldLayer.Handle)
        End Try

        Dim continueWhile As Boolean
        Dim ShpNum As Integer
        Dim thisCutWidth As Double
        Dim x1p, x2p, y1p, y2p As Double ' parallel points of previous segment
        Dim x1n, x2n, y1n, y2n As Double ' parallel points of next segment
        Dim x1o, x2o, y1o, y2o As Double ' orig points
        Dim dist As Double

        Try

            ' A positive width shifts each segment to the right of its drawn direction, and a
            ' negative width to the left, so the sign points the offset toward the field.
            If FldLeftSideOuter Then
                thisCutWidth = PlotWidthMeters
            Else
                thisCutWidth = -1 * PlotWidthMeters
            End If
            ShpNum = -1
            continueWhile = True
            While continueWhile
                ' ShpNum is both the strip's index in plotsShp and, plus one, its PLOT_NUM.
                ShpNum = ShpNum + 1   ' first shape created is index 0

                ' create parallel based on each original point
                For i = 0 To origVertices.Length - 1
                    newVertices(i) = New MapWinGIS.Point
                    ' For each vertex after the first, the offset copy of the segment ending at
                    ' this vertex is computed.
                    If i > 0 Then  ' not first point
                        x1o = origVertices(i - 1).x
                        y1o = origVertices(i - 1).y
                        x2o = origVertices(i).x
                        y2o = origVertices(i).y
                        dist = PtDistance(origVertices(i - 1), origVertices(i))
                        ' The start point moves by w*(dy, -dx)/dist, a perpendicular shift of
                        ' length w; e.g. segment (0,0)-(10,0) with w=3 gives (0,-3).
                        x1p = x1o + (thisCutWidth * (y2o - y1o) / dist)
                        y1p = y1o + (thisCutWidth * (x1o - x2o) / dist)
                        ' Algebraically, x2p and y2p reduce to the segment's end shifted by the
                        ' same perpendicular offset; for the example above, (1000+90)/109 = 10 and
                        ' (-300-27)/109 = -3, giving (10,-3).
                        x2p = (((x2o * dist * dist) - (thisCutWidth * y1p * dist) + (thisCutWidth * y2o * dist) _
                                + (thisCutWidth * thisCutWidth * x1p)) / (dist * dist + (thisCutWidth * thisCutWidth)))
                        y2p = (((y2o * dist * dist) + (thisCutWidth * x1p * dist) - (thisCutWidth * x2o * dist) _
                                + (thisCutWidth * thisCutWidth * y1p)) / (dist * dist + (thisCutWidth * thisCutWidth)))
                    End If
                    ' For each vertex before the last, the offset copy of the segment starting at
                    ' this vertex is computed the same way.
                    If i < origVertices.Length - 1 Then  ' not last point
                        x1o = origVertices(i).x
                        y1o = origVertices(i).y
                        x2o = origVertices(i + 1).x
                        y2o = origVertices(i + 1).y
                        dist = PtDistance(origVertices(i), origVertices(i + 1))
                        x1n = x1o + (thisCutWidth * (y2o - y1o) / dist)
                        y1n = y1o + (thisCutWidth * (x1o - x2o) / dist)
                        x2n = (((x2o * dist * dist) - (thisCutWidth * y1n * dist) + (thisCutWidth * y2o * dist) _
                                + (thisCutWidth * thisCutWidth * x1n)) / (dist * dist + (thisCutWidth * thisCutWidth)))
                        y2n = (((y2o * dist * dist) + (thisCutWidth * x1n * dist) - (thisCutWidth * x2o * dist) _
                                + (thisCutWidth * thisCutWidth * y1n)) / (dist * dist + (thisCutWidth * thisCutWidth)))
                    End If
                    ' The end vertices have only one adjacent segment, so they take that segment's
                    ' offset endpoint directly.
                    If i = 0 Then  ' first point
                        newVertices(0).x = x1n
                        newVertices(0).y = y1n
                    ElseIf i = origVertices.Length - 1 Then  ' last one
                        newVertices(i).x = x2p
                        newVertices(i).y = y2p
                    Else
                        ' Interior vertices lie where the two offset lines meet, using
                        ' slope-intercept form y = m*x + b; a slope stays 0 for an exactly
                        ' vertical line, and that line is caught by the Vert flags below.
                        Dim dx1 As Double = x2p - x1p
                        Dim dy1 As Double = y2p - y1p
                        Dim m1 As Double = 0
                        If dx1 <> 0 Then m1 = (dy1) / (dx1)
                        Dim b1 As Double = y1p - m1 * x1p
                        Dim dx2 As Double = x2n - x1n
                        Dim dy2 As Double = y2n - y1n
                        Dim m2 As Double = 0
                        If dx2 <> 0 Then m2 = (dy2) / (dx2)
                        Dim b2 As Double = y1n - m2 * x1n
                        ' A line within a millimetre of vertical counts as vertical, and lines whose
                        ' directions differ by under a microradian count as parallel.
                        Dim Vert1 As Boolean = Math.Abs(dx1) < 0.001
                        Dim Vert2 As Boolean = Math.Abs(dx2) < 0.001
                        If (Vert1 And Vert2) Or (Not (Vert1 Or Vert2) AndAlso Math.Abs(Math.Atan(m1) - Math.Atan(m2)) < 0.000001) Then  ' lines are parallel, use the end of the previous offset line
                            newVertices(i).x = x2p
                            newVertices(i).y = y2p
                        ElseIf Vert1 Then  ' previous offset line is vertical
                            ' A vertical previous line fixes x, and the next line then gives y.
                            newVertices(i).x = x1p
                            newVertices(i).y = (b2 + m2 * newVertices(i).x)
                        ElseIf Vert2 Then  ' next offset line is vertical
                            newVertices(i).x = x1n
                            newVertices(i).y = (b1 + m1 * newVertices(i).x)
                        Else
                            ' Setting m1*x + b1 = m2*x + b2 gives the crossing; e.g. m1=0, b1=-3
                            ' and m2=1, b2=5 give x = -(-8)/(-1) = -8 and y = -3.
                            newVertices(i).x = -(b1 - b2) / (m1 - m2)
                            newVertices(i).y = (b1 + m1 * newVertices(i).x)
                        End If
                    End If
                Next i

                ' put points into a shape and check it
                Dim tmpShp As Shape = New Shape
                ' The strip polygon runs forward along the offset line, then backward along the
                ' current line, closing the band between them.
                tmpShp.Create(ShpfileType.SHP_POLYGON)
                For i = 0 To newVertices.Length - 1
                    tmpShp.InsertPoint(newVertices(i), i)
                Next
                For i = 0 To origVertices.Length - 1
                    tmpShp.InsertPoint(origVertices(origVertices.Length - 1 - i), newVertices.Length + i)
                Next
                ' Cutting stops at the first strip that no longer touches the field, so strips are
                ' only made while they still overlap it.
                If ShapeHasPoints(SpatialOperations.Intersection(tmpShp, fieldsShp.Shape(0))) Then
                    ' The insert index equals the current shape count, so each strip is appended
                    ' and NumShapes - 1 is that new strip.
                    plotsShp.EditInsertShape(tmpShp, ShpNum)
                    plotsShp.EditCellValue(plotNumCol, plotsShp.NumShapes - 1, ShpNum + 1)
                    For i = 0 To origVertices.Length - 1
                        ' The offset line becomes the base line for the next strip, so each strip
                        ' lies beside the previous one.
                        origVertices(i) = newVertices(i)
                    Next
                Else
                    continueWhile = False
                End If
            End While
            ' The file is saved and closed so it can be added as a map layer; the plots layer is
            ' then edited through the layer's own shapefile object.
            plotsShp.StopEditingShapes(True, True)
            If MapWinIntf.Project.ProjectProjection <> "" Then
                plotsShp.Projection = MapWinIntf.Project.ProjectProjection
            End If
            plotsShp.Close()

            ' The label file sits next to plots.shp with a .lbl extension and refers to the
            ' replicate and treatment columns.
            CreateLabelFile(ChangeExtension(newPlots, ".lbl"), repNumCol + 1, treatNumCol + 1, _
                            "Arial", 9.75, System.Drawing.Color.Black, 1)

            ' add new plots layer
            newPlotsLayer = MapWinIntf.Layers.Add(newPlots)
            newPlotsLayer.Color = System.Drawing.Color.Black
            newPlotsLayer.DrawFill = False
            newPlotsLayer.LineOrPointSize = 1
            newPlotsLayer.OutlineColor = System.Drawing.Color.Black
            ' Fill is off at this stage; the transparency takes effect once fill is turned on
            ' after coloring.
            newPlotsLayer.ShapeLayerFillTransparency = 0.25  ' 25% transparent
            newPlotsLayer.Name = GetFileNameWithoutExtension(newPlots)
            newPlotsLayer.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)  ' move to top

            ' allow clipping
            Dim PlotPercent As Double
            Dim clipAtBounds, deleteUnderSize As Boolean
            Dim PlotsClippingForm As PlotsClippingForm = New PlotsClippingForm
            Try
                PlotsClippingForm.MsgTitle = MmpMenu
                ' Cancelling here removes the plots layer and returns False.
                If PlotsClippingForm.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                    DeleteLayer(newPlotsLayer.Handle)
                    Exit Function
                End If
                clipAtBounds = PlotsClippingForm.ClipCheckBox.Checked
                deleteUnderSize = PlotsClippingForm.DeleteCheckBox.Checked
                If deleteUnderSize Then
                    ' The percentage is read only when undersized plots are to be deleted;
                    ' otherwise it stays 0 and is not used.
                    PlotPercent = CInt(PlotsClippingForm.PlotPercentEdit.Text)
                End If
            Finally
                PlotsClippingForm.Dispose()
            End Try

            ' The shapefile is taken again from the layer so that later edits act on the object
            ' the map is showing.
            plotsShp = MapWinIntf.Layers.Item(newPlotsLayer.Handle).GetObject
            plotsShp.StartEditingShapes(True)
            ' clip to original bounds
            If clipAtBounds Then
                ' Each pass clips the last shape to the field, inserts the result at the front
                ' with its attributes copied, and deletes the old last shape. After NumShapes
                ' passes the order is unchanged; e.g. [A,B,C] becomes [C',A,B], then [B',C',A],
                ' then [A',B',C'].
                ShpNum = 0
                While ShpNum <= plotsShp.NumShapes - 1
                    tempShp = SpatialOperations.Intersection(plotsShp.Shape(plotsShp.NumShapes - 1), fieldsShp.Shape(0))
                    plotsShp.EditInsertShape(tempShp, 0)
                    For i = 0 To plotsShp.NumFields - 1
                        plotsShp.EditCellValue(i, 0, plotsShp.CellValue(i, plotsShp.NumShapes - 1))
                    Next
                    plotsShp.EditDeleteShape(plotsShp.NumShapes - 1)
                    ShpNum = ShpNum + 1
                End While
            End If  ' clip at bounds
            Dim ClipArea() As Double = Nothing
            If (deleteUnderSize) Then
                Array.Resize(ClipArea, plotsShp.NumShapes)
                For ShpNum = 0 To plotsShp.NumShapes - 1
                    ClipArea(ShpNum) = MapWinGeoProc.Utils.Area(plotsShp.Shape(ShpNum))
                Next
                System.Array.Sort(ClipArea)
                Dim ClipAreaLimit As Double
                ' The limit is a percentage of the middle sorted area; e.g. areas [40,90,100,110]
                ' give index 4\2 = 2, area 100, and 50% gives a limit of 50, so the 40 plot is
                ' deleted.
                ClipAreaLimit = ClipArea(plotsShp.NumShapes \ 2) * PlotPercent / 100
                ' Deleting from the last index down keeps the indexes of shapes not yet checked
                ' from shifting.
                For ShpNum = plotsShp.NumShapes - 1 To 0 Step -1
                    If MapWinGeoProc.Utils.Area(plotsShp.Shape(ShpNum)) < ClipAreaLimit Then
                        plotsShp.EditDeleteShape(ShpNum)
                    End If
                Next
            End If

            ' The select tool is turned on so the plots the user selects while the exclude form is
            ' open become the plots left out of the design.
            MapWinIntf.Toolbar.PressToolbarButton("tbbSelect")
            Dim PlotsExcludeForm As PlotsExcludeForm = New PlotsExcludeForm
            Try
                PlotsExcludeForm.TopMost = True
                PlotsExcludeForm.Show()
                ' The same modeless wait as for edge drawing lets the user select plots on the map
                ' before pressing Next or Cancel.
                While Not (PlotsExcludeForm.NextClicked Or PlotsExcludeForm.CancelClicked)
                    System.Windows.Forms.Application.DoEvents()
                End While
                If PlotsExcludeForm.CancelClicked Then
                    ' Edits are saved before the layer is removed on cancel.
                    plotsShp.StopEditingShapes(True, True)
                    DeleteLayer(newPlotsLayer.Handle)
                    Exit Function
                End If
            Finally
                PlotsExcludeForm.Dispose()
            End Try

            Dim FirstRepAtRandom As Boolean
            Dim RepLayer As Boolean
            Dim NumReps, NumTreats As Integer
            Dim PlotsDesignForm As PlotsDesignForm = New PlotsDesignForm
            Try
                PlotsDesignForm.MsgTitle = MmpMenu
                ' Only unselected plots can receive a replicate and treatment, so they set the
                ' largest design the form offers.
                PlotsDesignForm.MaxPlots = plotsShp.NumShapes - MapWinIntf.View.SelectedShapes.NumSelected  ' not selected
                PlotsDesignForm.MaxPlotsVal.Text = CStr(PlotsDesignForm.MaxPlots)
                If PlotsDesignForm.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                    plotsShp.StopEditingShapes(True, True)
                    DeleteLayer(newPlotsLayer.Handle)
                    Exit Function
                End If
                NumReps = CInt(PlotsDesignForm.RepsEdit.Text)
                NumTreats = CInt(PlotsDesignForm.TreatsEdit.Text)
                FirstRepAtRandom = PlotsDesignForm.Rep1RandomCheckBox.Checked
                RepLayer = PlotsDesignForm.RepLayerCheckBox.Checked
            Finally
                PlotsDesignForm.Dispose()
            End Try

            ' assign reps and treatments to each plot
            Dim randomGen As New System.Random
            Dim RandomKeyArray() As Integer = Nothing
            Dim TreatNumArray() As Integer = Nothing
            ' Both arrays are reused for each replicate: the keys are random integers and the
            ' treatment numbers are carried along when they are sorted.
            Array.Resize(RandomKeyArray, NumTreats)
            Array.Resize(TreatNumArray, NumTreats)
            ShpNum = -1
            Dim pRepNum As Integer = 0
            Dim pTreatNum As Integer = 0
            ' Plots are visited in index order. The loop ends once the replicate counter passes
            ' NumReps; any plots left after that keep blank replicate and treatment cells.
            While pRepNum <= NumReps And pTreatNum <= NumTreats
                ShpNum = ShpNum + 1
                For i = 0 To MapWinIntf.View.SelectedShapes.NumSelected - 1
                    ' Selected plots are skipped without advancing the treatment counter, so they
                    ' get no replicate or treatment.
                    If MapWinIntf.View.SelectedShapes.Item(i).ShapeIndex = ShpNum Then
                        GoTo SkipThisShape
                    End If
                Next
                pTreatNum = pTreatNum + 1
                ' The treatment position cycles from 1 to NumTreats, and each return to 1 starts a
                ' new replicate; e.g. 2 reps of 3 treatments fill six unselected plots, and the
                ' seventh pushes the replicate count to 3 and ends the loop.
                If pTreatNum > NumTreats Then pTreatNum = 1
                If pTreatNum = 1 Then
                    pRepNum = pRepNum + 1
                    If pRepNum > NumReps Then GoTo SkipThisShape
                    For i = 1 To NumTreats
                        ' Fresh keys and the treatment numbers 1..NumTreats are set up at the
                        ' start of each replicate.
                        RandomKeyArray(i - 1) = randomGen.Next
                        TreatNumArray(i - 1) = i
                    Next
                    ' Sorting by the random keys shuffles the treatment order; replicate 1 keeps
                    ' treatments in order 1, 2, 3... unless first-rep randomizing was chosen.
                    If pRepNum > 1 Or FirstRepAtRandom Then
                        Array.Sort(RandomKeyArray, TreatNumArray)
                    End If
                    pTreatNum = 1
                End If
                plotsShp.EditCellValue(repNumCol, ShpNum, pRepNum)
                plotsShp.EditCellValue(treatNumCol, ShpNum, TreatNumArray(pTreatNum - 1))
SkipThisShape:
            End While

            ' assign treatment names to each plot
            Dim PlotsTreatmentsForm As PlotsTreatmentsForm = New PlotsTreatmentsForm
            Dim ExistingTreatNames() As String = Nothing
            Try
                ' Each grid row is given two cells: the treatment number and an empty name for the
                ' user to fill in.
                Dim col(1) As String
                For i = 1 To NumTreats
                    col(0) = CStr(i)
                    col(1) = ""
                    PlotsTreatmentsForm.TreatGrid.Rows.Add(col)
                Next i
                ' The dialog's result is not checked; whatever names are in the grid when it
                ' closes are used.
                PlotsTreatmentsForm.ShowDialog()
                Array.Resize(ExistingTreatNames, NumTreats)
                ' Names are cut to 20 characters, the width of the TREAT_NAME column.
                For i = 1 To NumTreats
                    ' limit 20 characters
                    ExistingTreatNames(i - 1) = Mid(PlotsTreatmentsForm.TreatGrid.Rows(i - 1).Cells(1).Value, 1, 20)
                Next
            Finally
                PlotsTreatmentsForm.Dispose()
            End Try
            For ShpNum = 0 To plotsShp.NumShapes - 1
                ' Only plots that were given a treatment number get a name; that number, less one,
                ' indexes the names array.
                If plotsShp.CellValue(treatNumCol, ShpNum).ToString <> "" Then
                    plotsShp.EditCellValue(treatNameCol, ShpNum, _
                                         ExistingTreatNames(plotsShp.CellValue(treatNumCol, ShpNum) - 1))
                End If
            Next

            ' color based on treatment num
            Dim shpClrSch As ShapefileColorScheme
            shpClrSch = New MapWinGIS.ShapefileColorScheme
            ' Colors are keyed on TREAT_NUM, with one break per treatment value.
            shpClrSch.FieldIndex = treatNumCol
            shpClrSch.Key = ""
            Dim shpClrBrk As ShapefileColorBreak
            Dim clr As System.Drawing.Color()
            Dim clrTemp As System.Drawing.Color
            ReDim clr(9)
            clr(0) = System.Drawing.Color.Maroon
            clr(1) = System.Drawing.Color.Green
            clr(2) = System.Drawing.Color.Olive
            clr(3) = System.Drawing.Color.Navy
            clr(4) = System.Drawing.Color.Purple
            clr(5) = System.Drawing.Color.Teal
            clr(6) = System.Drawing.Color.Gray
            clr(7) = System.Drawing.Color.Lime
            clr(8) = System.Drawing.Color.Yellow
            clr(9) = System.Drawing.Color.Blue
            For i = 1 To NumTreats
                shpClrBrk = New ShapefileColorBreak
                shpClrBrk.Caption = ExistingTreatNames(i - 1)
                ' Each break covers a single value, so every treatment number has its own color
                ' and caption.
                shpClrBrk.StartValue = i
                shpClrBrk.EndValue = i
                ' Ten colors repeat in a cycle; e.g. treatment 12 uses (12-1) Mod 10 = 1, Green.
                clrTemp = clr((i - 1) Mod 10)
                ' RGB packs the components into a Visual Basic color integer, and that value is
                ' converted to the unsigned type the color break takes.
                shpClrBrk.StartColor = Convert.ToUInt32(RGB(clrTemp.R, clrTemp.G, clrTemp.B))
                shpClrBrk.EndColor = shpClrBrk.StartColor
                shpClrSch.Add(shpClrBrk)
            Next
            ' Fill is turned on only now, after the scheme is built, so the plots appear filled by
            ' treatment color.
            newPlotsLayer.DrawFill = True
            newPlotsLayer.ColoringScheme = shpClrSch
            plotsShp.StopEditingShapes(True, True)

            ' Labels are generated after edits are saved so they read the saved replicate and
            ' treatment values.
            GenerateLabels(newPlotsLayer.Handle, False)

            If RepLayer Then

                ' add the same plots by rep
                repPlotsLayer = MapWinIntf.Layers.Add(newPlots)
                ' The same plots.shp is added as a second layer, so it shares the attributes just
                ' written.
                repPlotsLayer.Color = System.Drawing.Color.Black
                repPlotsLayer.DrawFill = False
                repPlotsLayer.LineOrPointSize = 1
                repPlotsLayer.OutlineColor = System.Drawing.Color.Black
                repPlotsLayer.ShapeLayerFillTransparency = 0.25  ' 25% transparent
                repPlotsLayer.Name = GetFileNameWithoutExtension(newPlots) & " by rep"
                ' With the rep layer placed just below the top, the treatment layer stays on top.
                repPlotsLayer.MoveTo(MapWinIntf.Layers.NumLayers - 2, 0)  ' move to just below top
                MapWinIntf.Layers.CurrentLayer = newPlotsLayer.Handle  ' so user knows which is plot layer
                repPlotsLayer.Visible = False  ' because might get confused since too many layers of same shapes

                'color based on rep num
                shpClrSch = New MapWinGIS.ShapefileColorScheme
                ' This scheme is keyed on REP_NUM, with captions Rep 1 to Rep NumReps and the same
                ' ten-color cycle.
                shpClrSch.FieldIndex = repNumCol
                shpClrSch.Key = ""
                For i = 1 To NumReps
                    shpClrBrk = New ShapefileColorBreak
                    shpClrBrk.Caption = "Rep " & CStr(i)
                    shpClrBrk.StartValue = i
                    shpClrBrk.EndValue = i
                    clrTemp = clr((i - 1) Mod 10)
                    shpClrBrk.StartColor = Convert.ToUInt32(RGB(clrTemp.R, clrTemp.G, clrTemp.B))
                    shpClrBrk.EndColor = shpClrBrk.StartColor
                    shpClrSch.Add(shpClrBrk)
                Next
                repPlotsLayer.DrawFill = True
                repPlotsLayer.ColoringScheme = shpClrSch

            End If

            ' The project is saved so the new layers and their color schemes are kept in the
            ' project file.
            MapWinIntf.Project.Save(MapWinIntf.Project.FileName)

        Finally
            ' The selection marked excluded plots; it is cleared on every exit from this block,
            ' including cancels.
            MapWinIntf.View.SelectedShapes.ClearSelectedShapes()
        End Try

        ' Reached only after every dialog was accepted and the layers were added and saved.
        GenerateAndAddResearchPlotsLayer = True

    End Function

#End Region

#Region "IPlugin Members"

    Public ReadOnly Property Name() As String Implements MapWindow.Interfaces.IPlugin.Name
        Get
            ' Read from the version resource of the plugin assembly's file.
            Return (System.Diagnostics.FileVersionInfo.GetVersionInfo(Me.GetType.Assembly.Location)).InternalName
        End Get
    End Property

    Public ReadOnly Property Author() As String Implements MapWindow.Interfaces.IPlugin.Author
        Get
            ' Returns the program title constant declared at the top of the class.
            Return MmpProgName
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String Implements MapWindow.Interfaces.IPlugin.SerialNumber
        Get
            Return ""
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements MapWindow.Interfaces.IPlugin.Description
        Get
            Return (System.Diagnostics.FileVersionInfo.GetVersionInfo(Me.GetType.Assembly.Location)).Comments
        End Get
    End Property

    Public ReadOnly Property BuildDate() As String Implements MapWindow.Interfaces.IPlugin.BuildDate
        Get
            ' The assembly file's last write time, turned into a string by the property's return
            ' type.
            Return File.GetLastWriteTime(Me.GetType.Assembly.Location)
        End Get
    End Property
    Public ReadOnly Property Version() As String Implements MapWindow.Interfaces.IPlugin.Version
        Get
            ' The file version from the assembly's version resource.
            Return (System.Diagnostics.FileVersionInfo.GetVersionInfo(Me.GetType.Assembly.Location)).FileVersion
        End Get
    End Property

#End Region

End Class
