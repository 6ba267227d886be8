' Computes per-field attributes for a polygon fields layer. Each field shape is clipped against
' lower-indexed fields and against named polygon layers, and then gets acreage, spreadable
' acreage, its largest soils, a county code and a watershed code. Drawn distance lines are
' measured and stored both on their own layer and on the field they start in. CalcAndLabelFields
' drives the main path: inside one editing session it calls ClipField and CalcFieldLabels for each
' shape, and ClipField may call CalcFieldSoils and CalcFieldWatershed. Columns and layers are
' found by name or handle helpers that return a negative value when absent, and most steps test
' for that before writing.
Imports MapWinGIS
Imports MapWindow.Interfaces
Imports MMP

Partial Public Class mwMmpTools
    Implements IPlugin

#Region "Field Procedures"

    ''' <summary>
    ''' Walks the Field table in row order and stops at the first hit, comparing ID and SubID
    ''' case-insensitively through LCase.
    ''' </summary>
    Private Function GetMmpFieldRowNum(ByVal MmpPlan As PlanFile, ByVal FldName As String, ByVal FldSubName As String) As Integer
        '********************************************************************************************
        '**return the first row number on the Field table with a matching field name and subfield name
        '**if none exists, return -1
        '********************************************************************************************

        GetMmpFieldRowNum = -1

        'Search the Field table for the first matching row.
        For LoopIndex As Integer = 0 To MmpPlan.RowCount("Field") - 1

            ' Rows with a null ID are skipped before LCase is applied, so they can never match.
            If Not IsDBNull(MmpPlan.Value("Field", LoopIndex, "ID")) Then
                If LCase(MmpPlan.Value("Field", LoopIndex, "ID")) = LCase(FldName) Then
                    ' This test is false only when SubID is null and FldSubName is empty, and that
                    ' pair falls straight through to a match. For a row with ID "North" and a null
                    ' SubID, ("north", "") returns the row and ("north", "A") skips it.
                    If Not (IsDBNull(MmpPlan.Value("Field", LoopIndex, "SubID")) And FldSubName = "") Then
                        If IsDBNull(MmpPlan.Value("Field", LoopIndex, "SubID")) Then
                            Continue For
                        Else
                            ' A non-null SubID must equal FldSubName ignoring case, so an empty
                            ' FldSubName matches only an empty SubID.
                            If LCase(MmpPlan.Value("Field", LoopIndex, "SubID")) <> LCase(FldSubName) Then
                                Continue For
                            End If
                        End If
                    End If

                    GetMmpFieldRowNum = LoopIndex
                    Exit For

                End If
            End If

        Next LoopIndex

    End Function

    ''' <summary>
    ''' Multiplies the MapWinGeoProc area by 10.76391 and divides by 43560, so map units are taken
    ''' as meters and the result is in acres. An area of 4046.86 gives about 1.0.
    ''' </summary>
    Private Function GetShapeSize(ByVal ShpF As Shapefile, ByVal ShapeNum As Integer) As Double

        GetShapeSize = MapWinGeoProc.Utils.Area(ShpF.Shape(ShapeNum)) * 10.76391 / 43560   'Acreage

    End Function

    ''' <summary>
    ''' Treats Nothing and a shape with no points alike, so callers can pass an Intersection result
    ''' straight in as an overlap test.
    ''' </summary>
    Private Function ShapeHasPoints(ByVal AShape As Shape) As Boolean

        ShapeHasPoints = False
        If AShape Is Nothing Then Exit Function
        If AShape.numPoints <= 0 Then Exit Function

        ShapeHasPoints = True
    End Function

    ''' <summary>
    ''' Plain planar Euclidean distance, so (0,0) to (3,4) gives 5.
    ''' </summary>
    Private Function PtDistance(ByVal Pt1 As Point, ByVal Pt2 As Point) As Double

        Dim XDiff As Double, YDiff As Double

        XDiff = Pt2.x - Pt1.x
        YDiff = Pt2.y - Pt1.y

        PtDistance = Math.Sqrt((XDiff * XDiff) + (YDiff * YDiff))

    End Function

    ''' <summary>
    ''' Same formula as PtDistance, taking raw coordinates instead of Point objects.
    ''' </summary>
    Private Function PtToPtDistance(ByVal Pt1X As Double, ByVal Pt1Y As Double, ByVal Pt2X As Double, ByVal Pt2Y As Double) As Double

        Dim XDiff As Double, YDiff As Double

        XDiff = Pt2X - Pt1X
        YDiff = Pt2Y - Pt1Y

        PtToPtDistance = Math.Sqrt((XDiff * XDiff) + (YDiff * YDiff))

    End Function

    ''' <summary>
    ''' Returns False only when clipping leaves zero area, and in that case leaves the shape and its
    ''' attributes untouched. Otherwise it returns True. FldShpF must already be in editing mode
    ''' because Edit calls are used; CalcAndLabelFields opens that session.
    ''' </summary>
    Private Function ClipField(ByVal FldShpF As Shapefile, ByVal FldShpNum As Integer, ByVal CalcSoils As Integer) As Boolean

        '*** Used to clip a shape in a field shapefile.  FldShpF is the shapefile, FldShpNum
        '*** is the shapenumber.  Set CalcSoils to CalcSoilsNever for no calcs, CalcSoilsIfClipped to calc soils and
        '*** watershed only if the clip shape has changed, CalcSoilsAlways to always calc them.

        Dim ClipShp As New Shapefile
        Dim ClipLayCol As Integer
        Dim SkipClip As Integer, LayNum As Integer
        Dim ShpC As Integer, ClipShpC As Integer
        Dim FldShape As Shape, ClipShpChanged As Boolean

        ClipField = False

        '*** Subtract all the shapes in this shapefile from each other as any pieces of the same
        '*** polygon showing through constitutes a break in the polygon.
        FldShape = FldShpF.Shape(FldShpNum)
        ' Set by any subtraction. It decides whether the shape is rewritten and, under
        ' CalcSoilsIfClipped, whether soils and watershed are recalculated.
        ClipShpChanged = False
        ' Only lower-indexed shapes are subtracted, so where two fields overlap, the later one
        ' loses the overlap. Shape 0 is never cut here because its loop is empty.
        For ShpC = 0 To FldShpNum - 1
            ' Checking the intersection first means Difference runs, and the flag is set, only
            ' where the shapes actually overlap.
            If (ShapeHasPoints(MapWinGeoProc.SpatialOperations.Intersection(FldShape, FldShpF.Shape(ShpC)))) Then
                FldShape = MapWinGeoProc.SpatialOperations.Difference(FldShape, FldShpF.Shape(ShpC))
                ClipShpChanged = True
            End If
        Next ShpC

        '*** Clip the shape using any other polygon clip layers
        For LayNum = 0 To MapWinIntf.Layers.NumLayers - 1
            ' Non-polygon layers and the fields layer itself are skipped.
            If MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LayNum)).LayerType = eLayerType.PolygonShapefile _
                    And MapWinIntf.Layers.GetHandle(LayNum) <> GetFieldsHandle() Then

                ClipShp = MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LayNum)).GetObject

                ' Only polygon layers with a FEAT_NAME or PRAC_NAME column act as clip layers.
                If FindShpCol(ClipShp, "FEAT_NAME") >= 0 Or FindShpCol(ClipShp, "PRAC_NAME") >= 0 Then

                    ClipLayCol = FindShpCol(ClipShp, "CLIP_FLD")

                    For ClipShpC = 0 To ClipShp.NumShapes - 1
                        ' With no CLIP_FLD column every shape clips. Otherwise only a value of
                        ' exactly "C" clips, so "N", a blank or a lowercase "c" leaves the field
                        ' alone.
                        If ClipLayCol < 0 Then
                            SkipClip = 0
                        ElseIf ClipShp.CellValue(ClipLayCol, ClipShpC) = "C" Then
                            SkipClip = 0
                        Else
                            SkipClip = 1
                        End If
                        If SkipClip = 0 Then
                            If (ShapeHasPoints(MapWinGeoProc.SpatialOperations.Intersection(FldShape, ClipShp.Shape(ClipShpC)))) Then
                                FldShape = MapWinGeoProc.SpatialOperations.Difference(FldShape, ClipShp.Shape(ClipShpC))
                                ClipShpChanged = True
                            End If
                        End If
                    Next ClipShpC

                End If

            End If

        Next LayNum

        '*** Save the modified field shape and calc new stuff
        If ClipShpChanged Then
            ' A zero-area result jumps to ErrOut with the function still False, before any edit is
            ' made.
            If MapWinGeoProc.Utils.Area(FldShape) = 0 Then GoTo ErrOut
            ' The replacement is done as a round trip. The clipped shape is appended at the end
            ' and given a copy of the original row's values. The original is deleted, the clipped
            ' shape is inserted at the same index, the values are copied back from the appended
            ' copy, and the temporary last shape is removed. The field keeps its index, its
            ' attributes and the shape count.
            FldShpF.EditInsertShape(FldShape, FldShpF.NumShapes)
            For Ci As Integer = 0 To FldShpF.NumFields - 1
                FldShpF.EditCellValue(Ci, FldShpF.NumShapes - 1, FldShpF.CellValue(Ci, FldShpNum))
            Next Ci
            ' After this delete and the insert that follows, the appended copy is again the last
            ' shape, which is why the reads below use NumShapes - 1.
            FldShpF.EditDeleteShape(FldShpNum)
            FldShpF.EditInsertShape(FldShape, FldShpNum)
            For Ci As Integer = 0 To FldShpF.NumFields - 1
                FldShpF.EditCellValue(Ci, FldShpNum, FldShpF.CellValue(Ci, FldShpF.NumShapes - 1))
            Next Ci
            FldShpF.EditDeleteShape(FldShpF.NumShapes - 1)
        End If

        '*** Update the field soils
        If (CalcSoils = CalcSoilsAlways) Or (CalcSoils = CalcSoilsIfClipped And ClipShpChanged) Then
            CalcFieldSoils(FldShpF, FldShpNum)
            CalcFieldWatershed(FldShpF, FldShpNum)
        End If

        ' Also reached when nothing was clipped, so True means the shape was kept, not that it
        ' changed.
        ClipField = True
ErrOut:
    End Function

    ''' <summary>
    ''' Only tests and never edits. Returns True when there is no fields layer.
    ''' </summary>
    Private Function OkayToClipFields(ByVal ClipShp As Shape) As Boolean

        Dim FieldsHandle As Integer
        Dim FieldShape As Shape
        Dim FieldsShpFile As Shapefile
        Dim FieldSCounter As Integer

        OkayToClipFields = False

        FieldsHandle = GetFieldsHandle()
        If FieldsHandle < 0 Then
            OkayToClipFields = True : Exit Function
        End If

        FieldsShpFile = MapWinIntf.Layers(FieldsHandle).GetObject

        '********************************************************************************************
        '**Get the shape in the Fields shapefile.  Subtract the ClipShp from each Fields layer
        '**shape.  If any Fields layer shape is clipped away completely, return False otherwise
        '**return True.
        '********************************************************************************************

        For FieldSCounter = 0 To FieldsShpFile.NumShapes - 1

            FieldShape = MapWinGeoProc.SpatialOperations.Difference(FieldsShpFile.Shape(FieldSCounter), ClipShp)

            ' Leaves with the initial False as soon as any one field would vanish. For example, a
            ' clip polygon covering one whole field fails the check even if every other field
            ' would survive.
            If MapWinGeoProc.Utils.Area(FieldShape) = 0 Then Exit Function

        Next FieldSCounter

        OkayToClipFields = True

    End Function

    ''' <summary>
    ''' Fills the label, acreage and spreadable-acreage columns for one shape, and each column is
    ''' optional. ACRES is written first because ACRES_LBL and the SPRD_ACRE fallback read it back.
    ''' The shapefile must be in editing mode.
    ''' </summary>
    Private Sub CalcFieldLabels(ByVal FldShpF As Shapefile, ByVal FldShpNum As Integer)

        Dim AcresFld As Integer, AcresLblFld As Integer
        Dim FieldNameFld As Integer, SubFieldNameFld As Integer, FieldLabelFld As Integer

        '********************************************************************************************
        '**Set the labels.
        '********************************************************************************************

        Dim SetbacksHandle As Integer
        Dim ClipLayer As New Shapefile, SetbackLayer As Shapefile
        Dim SprdShape As Shape, SprdAcreFld As Integer, SprdLblFld As Integer, SprdAcres As Double

        'Find the columns we need.
        FieldNameFld = FindShpCol(FldShpF, "FIELD_NAME") : SubFieldNameFld = FindShpCol(FldShpF, "SUBFLD_NAM")
        FieldLabelFld = FindShpCol(FldShpF, "FIELD_LBL")
        ' The label is rebuilt only when the name, subfield name and label columns all exist.
        If FieldNameFld >= 0 And SubFieldNameFld >= 0 And FieldLabelFld >= 0 Then
            FldShpF.EditCellValue(FieldLabelFld, FldShpNum, ToFieldLabel(FldShpF.CellValue(FieldNameFld, FldShpNum), FldShpF.CellValue(SubFieldNameFld, FldShpNum)))
        End If

        AcresFld = FindShpCol(FldShpF, "ACRES")
        If AcresFld >= 0 Then
            ' Acreage is rounded to AcresDec places. The label reads the stored cell back and
            ' appends "A", so 12.35 becomes "12.35A" when AcresDec is 2.
            FldShpF.EditCellValue(AcresFld, FldShpNum, Math.Round(GetShapeSize(FldShpF, FldShpNum), AcresDec))
            AcresLblFld = FindShpCol(FldShpF, "ACRES_LBL")
            If AcresLblFld >= 0 Then
                FldShpF.EditCellValue(AcresLblFld, FldShpNum, FormatNumber(FldShpF.CellValue(AcresFld, FldShpNum), AcresDec) & "A")
            End If
        End If

        SprdAcreFld = FindShpCol(FldShpF, "SPRD_ACRE")
        If SprdAcreFld >= 0 Then

            ' With a setbacks layer, spreadable acres are the field area minus the setback area
            ' inside it. Otherwise ACRES is copied when that column exists. With neither,
            ' SPRD_ACRE keeps its old value, but SPRD_LBL is still rewritten from it.
            SetbacksHandle = GetSetbacksHandle()
            If SetbacksHandle >= 0 Then

                'Clip the Setbacks layer with the Fields polygon.
                SetbackLayer = MapWinIntf.Layers(SetbacksHandle).GetObject
                ' ClipLayer, a new Shapefile, receives the setback pieces that fall inside the
                ' field.
                MapWinGeoProc.SpatialOperations.ClipShapesWithPolygon(SetbackLayer, FldShpF.Shape(FldShpNum), ClipLayer, True, True)
                ' Kept in map units until the write below converts it to acres.
                SprdAcres = MapWinGeoProc.Utils.Area(FldShpF.Shape(FldShpNum))
                If ClipLayer.NumShapes > 0 Then

                    'Merge the multiple setback layer shapes.
                    SprdShape = ClipLayer.Shape(0)
                    ' Merging the pieces one by one makes area where setbacks overlap each other
                    ' count once. For a field of 10,000 with two setbacks of 2,000 each that
                    ' overlap by 500, the merged 3,500 is removed, leaving 6,500.
                    For c As Integer = 1 To ClipLayer.NumShapes - 1
                        Dim Merged As Boolean = False
                        Try
                            Merged = MapWinGeoProc.SpatialOperations.MergeShapes(SprdShape, ClipLayer.Shape(c), SprdShape)
                        Catch
                        End Try
                        ' A piece that cannot be merged is taken off on its own, so it still counts.
                        If Not Merged Then SprdAcres = SprdAcres - MapWinGeoProc.Utils.Area(ClipLayer.Shape(c))
                    Next c

                    SprdAcres = SprdAcres - MapWinGeoProc.Utils.Area(SprdShape)
                    ' Clamped at zero because pieces subtracted separately may overlap the merged
                    ' shape and push the total below zero.
                    If SprdAcres < 0 Then SprdAcres = 0
                End If
                ' Uses the same acre factors as GetShapeSize. When no setback lies inside the
                ' field, the full field area is written.
                FldShpF.EditCellValue(SprdAcreFld, FldShpNum, Math.Round(SprdAcres * 10.76391 / 43560, AcresDec))

            ElseIf AcresFld >= 0 Then

                FldShpF.EditCellValue(SprdAcreFld, FldShpNum, FldShpF.CellValue(AcresFld, FldShpNum))

            End If

            SprdLblFld = FindShpCol(FldShpF, "SPRD_LBL")
            If SprdLblFld >= 0 Then
                FldShpF.EditCellValue(SprdLblFld, FldShpNum, FormatNumber(FldShpF.CellValue(SprdAcreFld, FldShpNum), AcresDec) & "A")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a setback polygon for feature ShpNum and appends it to the setbacks layer. It then
    ''' stores column 0 of the new setback row in SB_MWSHPID. ShpF must be editable because its
    ''' label and ID cells are written.
    ''' </summary>
    Private Sub AddSetback(ByVal ShpF As Shapefile, ByVal ShpNum As Integer)

        Dim FeatNameFld As Integer, ClipFld As Integer, SetbackLayerHandle As Integer, MwShpIdFld As Integer
        Dim NewSetback As Shape, DistanceFld As Integer, DistLabelFld As Integer
        Dim SetbackShpF As Shapefile, NewShpIndex As Integer

        NewSetback = New Shape

        DistanceFld = FindShpCol(ShpF, "SB_DIST")
        DistLabelFld = FindShpCol(ShpF, "SB_DST_LBL")
        MwShpIdFld = FindShpCol(ShpF, "SB_MWSHPID")
        ' All three SB_ columns are required; otherwise nothing changes.
        If DistanceFld < 0 Or DistLabelFld < 0 Or MwShpIdFld < 0 Then Exit Sub

        FeatNameFld = FindShpCol(ShpF, "FEAT_NAME")
        ' CLIP_FLD is read only for polygon layers, so a point or line feature never has its own
        ' shape merged into the setback.
        If FeatNameFld < 0 Then FeatNameFld = FindShpCol(ShpF, "PRAC_NAME")
        ClipFld = -1
        If ShpF.ShapefileType = ShpfileType.SHP_POLYGON Then
            ClipFld = FindShpCol(ShpF, "CLIP_FLD")
        End If

        ' A zero distance clears the distance label.
        If ShpF.CellValue(DistanceFld, ShpNum) = 0 Then
            ShpF.EditCellValue(DistLabelFld, ShpNum, "")
            ' Or and OrElse share precedence and are evaluated left to right. When ClipFld < 0 the
            ' OrElse stops evaluation, so CellValue is never read with column -1. With a zero
            ' distance, only a polygon with a name column and CLIP_FLD = "N" goes on to get a
            ' setback.
            If FeatNameFld < 0 Or ClipFld < 0 OrElse ShpF.CellValue(ClipFld, ShpNum) <> "N" Then GoTo ErrOut
        End If
        ' Without a setbacks layer the sub ends here, having at most cleared the label.
        SetbackLayerHandle = GetSetbacksHandle()
        If SetbackLayerHandle < 0 Then GoTo ErrOut

        If ShpF.CellValue(DistanceFld, ShpNum) = 0 Then
            ' With a zero distance, the feature's own polygon becomes the setback.
            NewSetback = ShpF.Shape(ShpNum)
        Else
            ShpF.EditCellValue(DistLabelFld, ShpNum, ShpF.CellValue(DistanceFld, ShpNum) & "'")
            ' The distance is in feet and times 0.3048 gives the buffer width in map units, so 100
            ' feet buffers by 30.48. A named polygon with CLIP_FLD "N" also has its own shape
            ' merged in, so the setback covers the feature as well as the ring around it.
            MapWinGeoProc.SpatialOperations.BufferShape(ShpF.Shape(ShpNum), ShpF.CellValue(DistanceFld, ShpNum) * 0.3048, NewSetback)
            If FeatNameFld >= 0 And ClipFld >= 0 Then
                If ShpF.CellValue(ClipFld, ShpNum) = "N" Then
                    MapWinGeoProc.SpatialOperations.MergeShapes(NewSetback, ShpF.Shape(ShpNum), NewSetback)
                End If
            End If
        End If
        SetbackShpF = MapWinIntf.Layers(SetbackLayerHandle).GetObject
        ' The setbacks layer's editing session is opened and closed here. The ID is read from
        ' column 0 of the new row before StopEditingShapes.
        SetbackShpF.StartEditingShapes(True)
        NewShpIndex = SetbackShpF.NumShapes
        SetbackShpF.EditInsertShape(NewSetback, NewShpIndex)
        ShpF.EditCellValue(MwShpIdFld, ShpNum, SetbackShpF.CellValue(0, NewShpIndex))
        SetbackShpF.StopEditingShapes(True, True)

ErrOut:
    End Sub

    ''' <summary>
    ''' Sums clipped soil area by map-unit key and writes the three largest soils with their
    ''' percentage of the field area, plus a county code. It exits unchanged if the soils layer or
    ''' any of the six soil columns is missing. ShpF must be editable.
    ''' </summary>
    Private Sub CalcFieldSoils(ByVal ShpF As Shapefile, ByVal ShapeNum As Integer)

        Dim CountyFld As Integer, ClipC As Integer, SoilsF As Shapefile
        Dim FldSoilClipFile As New Shapefile, SrchKey As String, SrchValue As Double, SoilsTbl As New Dictionary(Of String, Double)
        Dim FldSoilArea As Double, MaxArea As Double, SoilsHandle As Integer
        Dim SoilPct(3) As Integer, SoilNam(3) As Integer, SoilNamStr As String
        Dim CountyNum As Integer, MuidFld As Integer, MusymFld As Integer, AreaSymFld As Integer

        SoilsHandle = GetSoilsHandle()
        If SoilsHandle < 0 Then Exit Sub
        SoilNam(1) = FindShpCol(ShpF, "SOIL1") : SoilNam(2) = FindShpCol(ShpF, "SOIL2") : SoilNam(3) = FindShpCol(ShpF, "SOIL3")
        SoilPct(1) = FindShpCol(ShpF, "SOIL1_PCT") : SoilPct(2) = FindShpCol(ShpF, "SOIL2_PCT") : SoilPct(3) = FindShpCol(ShpF, "SOIL3_PCT")
        If SoilNam(1) < 0 Or SoilNam(2) < 0 Or SoilNam(3) < 0 Or SoilPct(1) < 0 Or SoilPct(2) < 0 Or SoilPct(3) < 0 Then GoTo ErrOut
        CountyFld = FindShpCol(ShpF, "COUNTY")

        '*** Clip all the soil polygons to the field shape
        SoilsF = MapWinIntf.Layers(SoilsHandle).GetObject
        MusymFld = FindShpCol(SoilsF, "MUSYM")

        AreaSymFld = FindShpCol(SoilsF, "AREASYMBOL")
        ' MUID is looked up only when AREASYMBOL is absent. That choice decides how every key
        ' below is built.
        If AreaSymFld < 0 Then MuidFld = FindShpCol(SoilsF, "MUID")
        MapWinGeoProc.SpatialOperations.ClipShapesWithPolygon(SoilsF, ShpF.Shape(ShapeNum), FldSoilClipFile, True, True)

        For ClipC = 0 To FldSoilClipFile.NumShapes - 1
            If AreaSymFld >= 0 Then
                ' Mid is 1-based, so the key is characters 3 to 5 of AREASYMBOL followed by MUSYM.
                ' For example, "XY123" and "Ab" give "123Ab".
                SrchKey = Mid(FldSoilClipFile.CellValue(AreaSymFld, ClipC), 3, 3) & FldSoilClipFile.CellValue(MusymFld, ClipC)
            Else
                SrchKey = FldSoilClipFile.CellValue(MuidFld, ClipC)
            End If

            ' Pieces with the same key are summed, so a soil split into several polygons is ranked
            ' by its total area.
            If SoilsTbl.TryGetValue(SrchKey, SrchValue) Then
                SoilsTbl(SrchKey) = SrchValue + MapWinGeoProc.Utils.Area(FldSoilClipFile.Shape(ClipC))
            Else
                SoilsTbl.Add(SrchKey, MapWinGeoProc.Utils.Area(FldSoilClipFile.Shape(ClipC)))
            End If
        Next ClipC

        FldSoilArea = MapWinGeoProc.Utils.Area(ShpF.Shape(ShapeNum))

        ' Each pass takes the largest remaining entry, writes it and removes it, so slots 1 to 3
        ' run in descending area, with ties going to the first entry met. When no entries remain,
        ' MaxArea stays 0 and the slot gets "" and 0.
        For c As Integer = 1 To 3
            SoilNamStr = ""
            MaxArea = 0
            For Each de As KeyValuePair(Of String, Double) In SoilsTbl
                If de.Value > MaxArea Then
                    SoilNamStr = de.Key
                    MaxArea = de.Value
                End If
            Next
            ' Percent is rounded to one decimal place. A soil covering 40 of 100,000 area units
            ' gives 0.04, which rounds to 0.0, so its name is blanked.
            If Math.Round(MaxArea / FldSoilArea * 100, 1) = 0 Then
                SoilNamStr = ""
            End If
            ShpF.EditCellValue(SoilNam(c), ShapeNum, SoilNamStr)
            ShpF.EditCellValue(SoilPct(c), ShapeNum, Math.Round(MaxArea / FldSoilArea * 100, 1))
            SoilsTbl.Remove(SoilNamStr)

            '*** Calc the primary soil's FIPS code
            If c = 1 And SoilNamStr <> "" And CountyFld >= 0 Then
                ' The county code uses the first three characters of the primary soil key. They
                ' are written after the code from StateAbbrToFips(ProjState) only when they parse
                ' to a number from 1 to 599.
                CountyNum = StrToInt(Mid(SoilNamStr, 1, 3))
                If CountyNum > 0 And CountyNum < 600 Then
                    ShpF.EditCellValue(CountyFld, ShapeNum, StateAbbrToFips(ProjState) & Mid(SoilNamStr, 1, 3))
                End If
            End If
        Next c

ErrOut:

    End Sub

    ''' <summary>
    ''' Processes fields in index order within one editing session, so ClipField's subtraction of
    ''' lower-indexed shapes sees earlier fields already clipped. ClipField's result is ignored, so
    ''' a field that would vanish keeps its shape and is still labeled. Labels are regenerated only
    ''' when OkayToRelabel is True.
    ''' </summary>
    Private Sub CalcAndLabelFields(ByVal CalcSoils As Integer, ByVal OkayToRelabel As Boolean, ByVal OkayToShowLabeler As Boolean)

        Dim C As Integer, FieldsHandle As Integer, Fields As Shapefile

        FieldsHandle = GetFieldsHandle()
        If FieldsHandle < 0 Then Exit Sub
        Fields = MapWinIntf.Layers(FieldsHandle).GetObject

        'Clip the shape and set soils for the modified fields
        Fields.StartEditingShapes(True)
        For C = 0 To Fields.NumShapes - 1
            ClipField(Fields, C, CalcSoils)
            CalcFieldLabels(Fields, C)
        Next C
        Fields.StopEditingShapes(True, True)

        'Relabel the fields shapefile.
        If OkayToRelabel = True Then GenerateLabels(FieldsHandle, OkayToShowLabeler)

    End Sub

    ''' <summary>
    ''' Recomputes soils and county for every field without clipping, labeling or watershed updates.
    ''' </summary>
    Private Sub CalcSoilsAllFields()

        Dim FieldsHandle As Integer, Fields As Shapefile, C As Integer

        FieldsHandle = GetFieldsHandle()
        If FieldsHandle < 0 Then Exit Sub
        Fields = MapWinIntf.Layers(FieldsHandle).GetObject

        Fields.StartEditingShapes(True)
        For C = 0 To Fields.NumShapes - 1
            CalcFieldSoils(Fields, C)
        Next C
        Fields.StopEditingShapes(True, True)

    End Sub

    ''' <summary>
    ''' Writes into WTRSHD_HUC the HUC_12 value covering the most field area, summing pieces by
    ''' value as CalcFieldSoils does. It writes "" when no watershed polygon falls inside the field.
    ''' </summary>
    Private Sub CalcFieldWatershed(ByVal ShpF As Shapefile, ByVal ShapeNum As Integer)

        Dim WtrshedF As Shapefile, ClipC As Integer
        Dim WtrshedClipFile As New Shapefile, SrchValue As Double, WtrshedTbl As New Dictionary(Of String, Double)
        Dim MaxArea As Double, WtrshedHandle As Integer
        Dim HUC12Fld As Integer, Wtrshd As String, WtrshdFld As Integer

        WtrshedHandle = GetWatershedHandle()
        If WtrshedHandle < 0 Then Exit Sub
        WtrshdFld = FindShpCol(ShpF, "WTRSHD_HUC")
        If WtrshdFld < 0 Then GoTo ErrOut

        '*** Clip all the watershed polygons to the field shape
        WtrshedF = MapWinIntf.Layers(WtrshedHandle).GetObject
        HUC12Fld = FindShpCol(WtrshedF, "HUC_12")
        MapWinGeoProc.SpatialOperations.ClipShapesWithPolygon(WtrshedF, ShpF.Shape(ShapeNum), WtrshedClipFile, True, True)

        For ClipC = 0 To WtrshedClipFile.NumShapes - 1
            Wtrshd = WtrshedClipFile.CellValue(HUC12Fld, ClipC)
            If WtrshedTbl.TryGetValue(Wtrshd, SrchValue) Then
                WtrshedTbl(Wtrshd) = SrchValue + MapWinGeoProc.Utils.Area(WtrshedClipFile.Shape(ClipC))
            Else
                WtrshedTbl.Add(Wtrshd, MapWinGeoProc.Utils.Area(WtrshedClipFile.Shape(ClipC)))
            End If
        Next ClipC

        Wtrshd = ""
        MaxArea = 0
        For Each de As KeyValuePair(Of String, Double) In WtrshedTbl
            If de.Value > MaxArea Then
                Wtrshd = de.Key
                MaxArea = de.Value
            End If
        Next

        ShpF.EditCellValue(WtrshdFld, ShapeNum, Wtrshd)

ErrOut:

    End Sub

    ''' <summary>
    ''' The line length is the sum of its segment lengths in map units. It is stored in feet in
    ''' DIST_WATER or SLOPE_LEN, or in miles in DIST_STOR, and then copied to the field that
    ''' contains the line's start point. For example, segments of 30 and 40 give 70, then 229.66
    ''' feet, then 230.
    ''' </summary>
    Private Function CalcDistance(ByVal DistShpF As Shapefile, ByVal DistShpNum As Integer, ByRef ErrMsg As String) As Boolean
        '*****************************************************************************
        '**Compute the distance to water and distance to storage lenth of the DistShp
        '**and store it in the proper field on DistShpF.  If CalcDistance returns
        '**False, then ErrMsg may contain an error message describing why CalcDistance 
        '**returned False.
        '*****************************************************************************

        Dim StartPt As Point, LinePt As Integer, LineD As Shape
        Dim DistStor As Double, DistStorFld As Integer, DistStorLblFld As Integer
        Dim Fields As Shapefile, FieldsHandle As Integer
        Dim MinLen As Integer, MaxLen As Integer

        CalcDistance = False
        ErrMsg = ""

        '**Calculate distance.
        LineD = DistShpF.Shape(DistShpNum)

        DistStor = 0
        ' Covers numPoints - 1 segments, so a single-point line measures 0.
        For LinePt = 0 To LineD.numPoints - 2
            DistStor = DistStor + Math.Sqrt(Math.Pow(LineD.Point(LinePt + 1).x - LineD.Point(LinePt).x, 2) + Math.Pow(LineD.Point(LinePt + 1).y - LineD.Point(LinePt).y, 2))
        Next LinePt

        DistStorFld = FindShpCol(DistShpF, "DIST_WATER")
        MinLen = 0
        MaxLen = MaxMmpDistToWtr
        ' DIST_WATER takes priority with bounds 0 to MaxMmpDistToWtr. SLOPE_LEN is used next, with
        ' MinMmpSlopeLen to MaxMmpSlopeLen. DIST_STOR is used last, with only an upper bound.
        If DistStorFld < 0 Then
            'Look for slope length field if water length field isn't found
            DistStorFld = FindShpCol(DistShpF, "SLOPE_LEN")
            MinLen = MinMmpSlopeLen
            MaxLen = MaxMmpSlopeLen
        End If
        If DistStorFld >= 0 Then
            'Adding distance to water or slope length
            DistStor = Math.Round(DistStor / 0.3048, 0)

            ' An out-of-range length returns False with an empty ErrMsg and nothing written.
            If DistStor < MinLen Or DistStor > MaxLen Then GoTo ErrOut
            DistShpF.EditCellValue(DistStorFld, DistShpNum, DistStor)
            DistStorLblFld = FindShpCol(DistShpF, "DIST_LBL")
            If DistStorLblFld >= 0 Then
                DistShpF.EditCellValue(DistStorLblFld, DistShpNum, DistStor & "'")
            End If
        Else
            'Adding storage length
            DistStorFld = FindShpCol(DistShpF, "DIST_STOR")
            If DistStorFld < 0 Then GoTo ErrOut
            ' Converted from map units to feet and then to miles, so 1609.344 gives 1 mile,
            ' rounded to MilesDec places.
            DistStor = Math.Round(DistStor / 0.3048 / 5280, MilesDec)
            If DistStor > MaxMmpDistToStor Then GoTo ErrOut
            DistShpF.EditCellValue(DistStorFld, DistShpNum, DistStor)
            DistStorLblFld = FindShpCol(DistShpF, "DIST_LBL")
            If DistStorLblFld >= 0 Then
                DistShpF.EditCellValue(DistStorLblFld, DistShpNum, DistStor & "mi")
            End If
        End If

        'Save the distance to water or storage field length in the field metadata.

        'Find the field on the Fields shapefile
        FieldsHandle = GetFieldsHandle()
        ' Without a fields layer the function returns False with no message, though the line's own
        ' cells were already written.
        If FieldsHandle < 0 Then Exit Function
        Fields = MapWinIntf.Layers(FieldsHandle).GetObject
        ' The fields column is found by the same name as the line layer's column, so the value
        ' lands in the matching column.
        DistStorFld = FindShpCol(Fields, DistShpF.Field(DistStorFld).Name)
        If DistStorFld < 0 Then GoTo ErrOut

        'Find the StartPt of LineD in the Fields shapefile.
        StartPt = LineD.Point(0)
        For FieldC As Integer = 0 To Fields.NumShapes - 1
            ' Only the first field containing the start point is updated. If none contains it,
            ' False is returned with the message below, and the line layer keeps its written
            ' values.
            If MapWinGeoProc.Utils.PointInPolygon(Fields.Shape(FieldC), StartPt) Then
                'Found the StartPt
                Fields.StartEditingShapes(True)
                ' Stored as text through ToString, in an editing session opened and closed just
                ' for this cell.
                Fields.EditCellValue(DistStorFld, FieldC, DistStor.ToString)
                Fields.StopEditingShapes(True, True)
                CalcDistance = True : Exit Function
            End If
        Next FieldC
        ErrMsg = "Distance line does not originate in a field."

ErrOut:
    End Function


#End Region
End Class
