Option Explicit On 

Imports System.IO
Imports MMP.Interop
Imports MapWindow.Interfaces

Partial Public Class mwMmpTools
    Implements IPlugin

    '************************************************************************************************
    'Subdivide field shape into grid cells.
    '************************************************************************************************
    Private Function SubdivideFieldIntoGrid(ByVal FldShpF As MapWinGIS.Shapefile, ByVal FldShpNum As Integer, _
                                            ByRef ErrMsg As String) As Boolean
        Dim GridShpF As New MapWinGIS.Shapefile    'grid shapefile
        Dim GridShpFName As String                 'grid shapefile name
        Dim GridLayer As MapWindow.Interfaces.Layer  'grid layer
        Dim GridCellPt As MapWinGIS.Point          'point that will become grid cell polygon
        Dim GridCellShp As MapWinGIS.Shape         'grid cell polygon
        Dim CellSpacing As Double   'cell spacing (meters)
        Dim pt_x As Double       'x coordinate of point
        Dim pt_y As Double       'y coordinate of point
        Dim FldInterShp As MapWinGIS.Shape  'intersection of field and grid cell polygon
        Dim FldCol, SubFldCol As Integer    'column numbers
        Dim i As Integer                    'loop index
        Dim NShapes As Integer              'number of shapes intersecting field
        Dim GridCellSizeFrm As GridCellSizeForm   'form used to set grid cell size in acres
        Dim GridMoveFrm As GridCellsMoveForm      'form used to move grid cells
        Dim ProjPath As String                    'path to project
        Dim Success As Boolean          'true if subdivide into grid is successful                                                

        'set return value in case of early exit
        Success = False
        'init error message
        ErrMsg = ""
        'check conditions that prevent subdivision from being performed
        If (MapWinIntf.Project.MapUnits <> "Meters") Then
            ErrMsg = "Map data units must be meters."
            Exit Function
        End If
        FldCol = FindShpCol(FldShpF, "FIELD_NAME")
        SubFldCol = FindShpCol(FldShpF, "SUBFLD_NAM")
        If FldCol < 0 Or SubFldCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If
        ' SUBFLD_NAM is refilled with cell numbers, so a field that already has a subfield cannot
        ' be split again.
        If FldShpF.CellValue(SubFldCol, FldShpNum) <> "" Then
            ErrMsg = "Field's subfield name must be blank to subdivide into grid."
            Exit Function
        End If
        'init grid shapefile name
        ProjPath = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        GridShpFName = ProjPath & System.IO.Path.DirectorySeparatorChar & "grid_cells.shp"
        'if grid shapefile already exists then don't create grid
        If File.Exists(GridShpFName) Then
            ErrMsg = GridShpFName & vbNewLine & vbNewLine & "'grid_cells' is already used by another file in project folder."
            Exit Function
        End If
        'get grid cell size (in acres) from user
        GridCellSizeFrm = New GridCellSizeForm
        Try
            GridCellSizeFrm.MsgTitle = MmpMenu
            If (GridCellSizeFrm.ShowDialog <> Windows.Forms.DialogResult.OK) Then Exit Function
            ' The acreage read here becomes a side length in meters below: sqrt(acres * 43560 sq
            ' ft) / 3.281 ft per m. For example, 1 acre gives 208.7 ft, or about 63.6 m.
            ' Non-numeric text throws here, and the Finally still disposes the form.
            CellSpacing = CType(GridCellSizeFrm.CellSizeEdit.Text, Double)
        Finally
            GridCellSizeFrm.Dispose()
        End Try
        'calculate spacing in meters necessary to generate grid cell with specified area
        CellSpacing = Math.Sqrt(CellSpacing * 43560.0) / 3.281
        'create grid shapefile that will temporarily store grid cells
        GridShpF.CreateNew(GridShpFName, MapWinGIS.ShpfileType.SHP_POLYGON)
        AddShpCol(GridShpF, "NUM_CELLS", MapWinGIS.FieldType.INTEGER_FIELD, 4, 0)
        'set projection
        If MapWinIntf.Project.ProjectProjection <> "" Then GridShpF.Projection = MapWinIntf.Project.ProjectProjection
        GridShpF.StartEditingShapes()
        GridCellShp = New MapWinGIS.Shape
        GridCellShp.ShapeType = MapWinGIS.ShpfileType.SHP_POLYGON
        ' The grid is anchored at the field's top-left extent corner and cells overrun xMax and
        ' yMin. For example, a 150 m wide field with 63.6 m spacing gets three columns, starting
        ' at 0, 63.6 and 127.2 m, so the last ends at 190.8 m.
        pt_y = FldShpF.Shape(FldShpNum).Extents.yMax
        'use start of yMax (top) and xMin (left) as reference
        'this will ensure that cell will always be consistent as area changes
        'add grid cell polygons to cover entire field shape
        Do While pt_y > FldShpF.Shape(FldShpNum).Extents.yMin
            pt_x = FldShpF.Shape(FldShpNum).Extents.xMin
            Do While pt_x < FldShpF.Shape(FldShpNum).Extents.xMax
                ' All cells go into one multi-part shape, so the user can drag the whole grid as
                ' one object. Each part starts at the current point count and gets five points,
                ' the fifth repeating the first to close the ring.
                GridCellShp.InsertPart(GridCellShp.numPoints, GridCellShp.NumParts)
                GridCellPt = New MapWinGIS.Point
                GridCellPt.x = pt_x
                GridCellPt.y = pt_y
                GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                GridCellPt = New MapWinGIS.Point
                GridCellPt.x = pt_x + CellSpacing
                GridCellPt.y = pt_y
                GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                GridCellPt = New MapWinGIS.Point
                GridCellPt.x = pt_x + CellSpacing
                GridCellPt.y = pt_y - CellSpacing
                GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                GridCellPt = New MapWinGIS.Point
                GridCellPt.x = pt_x
                GridCellPt.y = pt_y - CellSpacing
                GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                GridCellPt = New MapWinGIS.Point
                GridCellPt.x = pt_x
                GridCellPt.y = pt_y
                GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                pt_x = pt_x + CellSpacing
            Loop
            pt_y = pt_y - CellSpacing
        Loop
        GridShpF.EditInsertShape(GridCellShp, 0)
        ' NUM_CELLS on the single grid shape holds its part count, one part per cell.
        GridShpF.EditCellValue(0, 0, GridCellShp.NumParts)
        GridShpF.StopEditingShapes()
        'close grid shapefile 
        GridShpF.Close()
        'open grid shapefile in MapWindow
        GridLayer = MapWinIntf.Layers.Add(GridShpFName)
        GridLayer.LineOrPointSize = 1
        GridLayer.OutlineColor = Drawing.Color.Red
        GridLayer.ShapeLayerFillTransparency = 0
        GridLayer.Name = Path.GetFileNameWithoutExtension(GridShpFName)
        GridLayer.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)
        MapWinIntf.Layers.CurrentLayer = GridLayer.Handle

        Try
            'allow user to position grid over field
            GridMoveFrm = New GridCellsMoveForm
            Try
                GridMoveFrm.TopMost = True
                GridMoveFrm.Show()
                Do While Not GridMoveFrm.DoneClicked And Not GridMoveFrm.CancelClicked
                    Application.DoEvents()
                Loop
                ' Cancel exits through both Finally blocks, so the grid layer leaves the map and
                ' grid_cells.shp is deleted from disk.
                If (GridMoveFrm.CancelClicked) Then Exit Function
            Finally
                GridMoveFrm.Dispose()
            End Try
            'open subdivided grid shapefile
            GridShpF = CType(MapWinIntf.Layers(GridLayer.Handle).GetObject, MapWinGIS.Shapefile)
            'ensure that there is a single shape in grid
            If GridShpF.NumShapes <> 1 Then
                ErrMsg = "Grid has been modified."
                Exit Function
            End If
            'allow editing of grid file and input file
            GridShpF.StartEditingShapes()
            FldShpF.StartEditingShapes()
            NShapes = 0
            ' Cells are rebuilt from the moved grid's extents with the same spacing, this time as
            ' separate single-part shapes. Each new cell gets NUM_CELLS = 1, while shape 0 remains
            ' the whole grid.
            pt_y = GridShpF.Shape(0).Extents.yMax
            'loop through each grid square in y direction...
            Do While pt_y > GridShpF.Shape(0).Extents.yMin
                pt_x = GridShpF.Shape(0).Extents.xMin
                'loop through each grid square in x direction...
                Do While pt_x < GridShpF.Shape(0).Extents.xMax
                    'create new grid cell
                    GridCellShp = New MapWinGIS.Shape
                    GridCellShp.ShapeType = MapWinGIS.ShpfileType.SHP_POLYGON
                    GridCellPt = New MapWinGIS.Point
                    GridCellPt.x = pt_x
                    GridCellPt.y = pt_y
                    GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                    GridCellPt = New MapWinGIS.Point
                    GridCellPt.x = pt_x + CellSpacing
                    GridCellPt.y = pt_y
                    GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                    GridCellPt = New MapWinGIS.Point
                    GridCellPt.x = pt_x + CellSpacing
                    GridCellPt.y = pt_y - CellSpacing
                    GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                    GridCellPt = New MapWinGIS.Point
                    GridCellPt.x = pt_x
                    GridCellPt.y = pt_y - CellSpacing
                    GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                    ' The fifth point repeats the first to close the ring.
                    GridCellPt = New MapWinGIS.Point
                    GridCellPt.x = pt_x
                    GridCellPt.y = pt_y
                    GridCellShp.InsertPoint(GridCellPt, GridCellShp.numPoints)
                    'add new grid cell to grid shapefile
                    GridShpF.EditInsertShape(GridCellShp, GridShpF.NumShapes)
                    GridShpF.EditCellValue(0, GridShpF.NumShapes - 1, 1)
                    'create intersection of grid cell and original field shape
                    FldInterShp = MapWinGeoProc.SpatialOperations.Intersection(GridShpF.Shape(GridShpF.NumShapes - 1), FldShpF.Shape(FldShpNum))
                    'prevent corners, points, and lines from being registered as intersection
                    If ShapeHasPoints(FldInterShp) Then
                        'add grid cell field intersect shape 
                        FldShpF.EditInsertShape(FldInterShp, FldShpF.NumShapes)
                        'copy database info to grid cell intersection shape
                        For i = 0 To FldShpF.NumFields - 1
                            ' Every attribute, including SUBFLD_NAM, is copied from the original
                            ' field, and SUBFLD_NAM is then overwritten just below.
                            FldShpF.EditCellValue(i, FldShpF.NumShapes - 1, FldShpF.CellValue(i, FldShpNum))
                        Next
                        NShapes = NShapes + 1
                        ' Subfield numbers run 1..N in row order, top row first and left to right.
                        ' Only cells whose intersection has points get a number.
                        FldShpF.EditCellValue(SubFldCol, FldShpF.NumShapes - 1, NShapes)
                    End If
                    pt_x = pt_x + CellSpacing
                Loop
                pt_y = pt_y - CellSpacing
            Loop
            GridShpF.StopEditingShapes()
            ' If no cell intersects, nothing was inserted into the field shapefile and the
            ' original field is kept.
            If NShapes = 0 Then
                ErrMsg = "Grid does not intersect field."
                FldShpF.StopEditingShapes()
                Exit Function
            End If
            'delete original field shape 
            FldShpF.EditDeleteShape(FldShpNum)
            FldShpF.StopEditingShapes()
            'calculate acreage
            CalcAndLabelFields(CalcSoilsAlways, True, False)
        Finally
            'remove grid shapefile from MapWindow and disk
            DeleteLayer(GridLayer.Handle)
        End Try
        ' Only reached when no early exit occurred; every Exit Function above leaves Success
        ' False.
        Success = True
        Return Success
    End Function

    '************************************************************************************************
    'Import field shapefile.
    '************************************************************************************************
    Private Function ImportFieldShapefile(ByVal ShpFileName As String, _
                                          ByRef NumImpFields As Integer, _
                                          ByRef NumShpFields As Integer, _
                                          ByRef ErrMsg As String) As Boolean
        Dim FldShpF As MapWinGIS.Shapefile       'field shapefile
        Dim ImpFldShpF As New MapWinGIS.Shapefile   'imported field shapefile
        Dim ProjShpF As New MapWinGIS.Shapefile     'projected shapefile
        Dim FldNmeCol As Integer       'field name column
        Dim SubFldNmeCol As Integer    'subfield name column
        Dim CntyCol As Integer         'county column
        Dim DistStorCol As Integer     'distance to storage column
        Dim DistWaterCol As Integer    'distance to water column
        Dim SlpLenCol As Integer       'slope length column
        Dim FldNmeShpCol As Integer    'field name column in imported shapefile
        Dim SubFldNmeShpCol As Integer 'subfield name column in imported shapefile
        Dim CntyShpCol As Integer      'county column in imported shapefile
        Dim DistStorShpCol As Integer  'distance to storage column in imported shapefile
        Dim DistWaterShpCol As Integer 'distance to water column in imported shapefile
        Dim SlpLenShpCol As Integer    'slope length column in imported shapefile
        Dim FarmNameCol, FsaFarmCol, FsaTractCol, FsaFieldCol, NotesCol As Integer           'fsa column numbers
        Dim FarmNameShpCol, FsaFarmShpCol, FsaTractShpCol, FsaFieldShpCol, NotesShpCol As Integer   'fsa column numbers in imported shapefile
        Dim i, j As Integer            'shape numbers
        Dim ProjLayerName As String    'name of projected layer
        Dim IsSSURGO As Boolean        'true if shapefile is SSURGO shapefile
        Dim ImportSuccess As Boolean   'returned as true if inserting shapefile is successful

        'set return value in case of early exit
        ImportSuccess = False
        'init number of imported fields
        NumImpFields = 0
        'make sure project field shapefile exists
        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If
        'find columns that are required for field shapefile
        FldShpF = CType(MapWinIntf.Layers(GetFieldsHandle()).GetObject, MapWinGIS.Shapefile)
        FldNmeCol = FindShpCol(FldShpF, "FIELD_NAME")
        If FldNmeCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If
        SubFldNmeCol = FindShpCol(FldShpF, "SUBFLD_NAM")
        CntyCol = FindShpCol(FldShpF, "COUNTY")
        DistStorCol = FindShpCol(FldShpF, "DIST_STOR")
        DistWaterCol = FindShpCol(FldShpF, "DIST_WATER")
        SlpLenCol = FindShpCol(FldShpF, "SLOPE_LEN")
        FarmNameCol = FindShpCol(FldShpF, "FARM_NAME")
        FsaFarmCol = FindShpCol(FldShpF, "FSA_FARM")
        FsaTractCol = FindShpCol(FldShpF, "FSA_TRACT")
        FsaFieldCol = FindShpCol(FldShpF, "FSA_FIELD")
        NotesCol = FindShpCol(FldShpF, "NOTES")
        'open shapefile
        If Not ImpFldShpF.Open(ShpFileName) Then
            ErrMsg = "Unable to open file."
            Exit Function
        End If
        'make sure field shapefile contains polygons
        If ImpFldShpF.ShapefileType <> MapWinGIS.ShpfileType.SHP_POLYGON Then
            ImpFldShpF.Close()
            ErrMsg = "Shapes must be polygons."
            Exit Function
        End If
        'if necessary project shapfile to local UTM coordinates
        NumShpFields = ImpFldShpF.NumShapes
        IsSSURGO = False
        ' A shapefile with no projection that has both FIELD_NAME and PERIMETER columns is treated
        ' as SSURGO and used without reprojection.
        If (ImpFldShpF.Projection = "") And (FindShpCol(ImpFldShpF, "FIELD_NAME") >= 0) And _
           (FindShpCol(ImpFldShpF, "PERIMETER") >= 0) Then IsSSURGO = True
        ProjLayerName = ""
        ' With no shapes there is nothing to project, and Shape(0) below would not exist.
        If ImpFldShpF.NumShapes > 0 And (Not IsSSURGO) Then
            Dim InpProjection As String    'shape's projection

            InpProjection = ImpFldShpF.Projection
            ' A missing projection is taken to be NAD83 longitude/latitude.
            If InpProjection = "" Then InpProjection = LongLatProjection

            'if project projection value hasn't been set then set it using import shapefile
            Dim ProjProjection As String   'project's projection
            ProjProjection = MapWinIntf.Project.ProjectProjection
            If ProjProjection = "" Then
                Dim UtmZone As Integer

                Dim PtX, PtY As Double
                ' Only the first point of the first shape chooses the UTM zone.
                PtX = ImpFldShpF.Shape(0).Point(0).x
                PtY = ImpFldShpF.Shape(0).Point(0).y
                If (Not MapWinGeoProc.SpatialReference.ProjectPoint(PtX, PtY, InpProjection, LongLatProjection)) Then
                    ImpFldShpF.Close()
                    ErrMsg = "Unable to project shapfile. Try setting project's projection (see File | Settings)."
                    Exit Function
                End If
                UtmZone = MapWinGeoProc.SpatialReference.GetUTMZone(PtX)
                ProjProjection = String.Format(UtmProjection, UtmZone)
            End If
            ' Projection writes a new shapefile. Its file name is kept so that copy can be deleted
            ' once the import finishes.
            If Not MapWinGeoProc.SpatialReference.ProjectShapefile(InpProjection, ProjProjection, ImpFldShpF, ProjShpF) Then
                ImpFldShpF.Close()
                ErrMsg = "Unable to project shapefile. Make sure it has projection file (.prj) and project's projection is correct (see File | Settings)."
                Exit Function
            End If
            ImpFldShpF.Close()
            ProjLayerName = ProjShpF.Filename
            ' From here on, the imported shapefile refers to the projected copy, not the opened
            ' file.
            ImpFldShpF = ProjShpF
            MapWinIntf.Project.ProjectProjection = ProjProjection
        End If
        'find columns that are required for imported field shapefile
        FldNmeShpCol = FindShpCol(ImpFldShpF, "FIELD_NAME")
        ' Without FIELD_NAME, the FARMNBR, TRACTNBR, CLUNBR and COMMENTS columns stand in for the
        ' FSA farm, tract, field and notes columns. SubFldNmeShpCol is left unset, which is fine
        ' because it is only read when FIELD_NAME exists.
        If FldNmeShpCol >= 0 Then
            SubFldNmeShpCol = FindShpCol(ImpFldShpF, "SUBFLD_NAM")
            CntyShpCol = FindShpCol(ImpFldShpF, "COUNTY")
            DistStorShpCol = FindShpCol(ImpFldShpF, "DIST_STOR")
            DistWaterShpCol = FindShpCol(ImpFldShpF, "DIST_WATER")
            SlpLenShpCol = FindShpCol(ImpFldShpF, "SLOPE_LEN")
            FarmNameShpCol = FindShpCol(ImpFldShpF, "FARM_NAME")
            FsaFarmShpCol = FindShpCol(ImpFldShpF, "FSA_FARM")
            FsaTractShpCol = FindShpCol(ImpFldShpF, "FSA_TRACT")
            FsaFieldShpCol = FindShpCol(ImpFldShpF, "FSA_FIELD")
            NotesShpCol = FindShpCol(ImpFldShpF, "NOTES")
        Else
            CntyShpCol = -1
            DistStorShpCol = -1
            DistWaterShpCol = -1
            SlpLenShpCol = -1
            FarmNameShpCol = -1
            FsaFarmShpCol = FindShpCol(ImpFldShpF, "FARMNBR")
            FsaTractShpCol = FindShpCol(ImpFldShpF, "TRACTNBR")
            FsaFieldShpCol = FindShpCol(ImpFldShpF, "CLUNBR")
            NotesShpCol = FindShpCol(ImpFldShpF, "COMMENTS")
        End If
        'loop through each shape inside of shapefile
        For i = 0 To ImpFldShpF.NumShapes - 1
            'turn on editing of field shapefile
            FldShpF.StartEditingShapes()
            'copy shape to field shapefile
            If FldShpF.EditInsertShape(ImpFldShpF.Shape(i), FldShpF.NumShapes) Then
                'clip to the current field layer
                If Not ClipField(FldShpF, FldShpF.NumShapes - 1, CalcSoilsAlways) Then
                    'if clipping fails then delete the field
                    FldShpF.EditDeleteShape(FldShpF.NumShapes - 1)
                Else
                    ' Counted only after ClipField succeeds; a shape that fails clipping is
                    ' deleted and not counted.
                    NumImpFields = NumImpFields + 1
                    'create new field name in shapefile based on field name and subfield name
                    If FldNmeShpCol >= 0 AndAlso ImpFldShpF.CellValue(FldNmeShpCol, i) <> "" Then
                        'field is named
                        FldShpF.EditCellValue(FldNmeCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(FldNmeShpCol, i)), 1, MaxFieldNameLen)))
                        ' The field name is trimmed and cut to 15 characters and the subfield name
                        ' to 5. A blank import subfield leaves the new shape's subfield untouched.
                        If SubFldNmeCol >= 0 AndAlso SubFldNmeShpCol >= 0 Then
                            'subfield is named
                            If ImpFldShpF.CellValue(SubFldNmeShpCol, i) <> "" Then
                                FldShpF.EditCellValue(SubFldNmeCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(SubFldNmeShpCol, i)), 1, MaxFieldSubnameLen)))
                            End If
                        End If
                    ElseIf FsaTractShpCol >= 0 AndAlso FsaFieldShpCol >= 0 AndAlso _
                          ImpFldShpF.CellValue(FsaTractShpCol, i).ToString() <> "" AndAlso _
                                ImpFldShpF.CellValue(FsaFieldShpCol, i).ToString() <> "" Then
                        'tract and field values are provided
                        FldShpF.EditCellValue(FldNmeCol, FldShpF.NumShapes - 1, _
                                            Trim(Mid((Trim(ImpFldShpF.CellValue(FsaTractShpCol, i)) _
                                                      & "-" & Trim(ImpFldShpF.CellValue(FsaFieldShpCol, i))), 1, MaxFieldNameLen)))
                    Else
                        'use MapWindow shapefileid (1st shape has id of 0)
                        j = i + 1
                        ' The fallback name starts at the 1-based row number and increments until
                        ' unused. For example, row index 2 tries "Import 3", then "Import 4" if
                        ' that already exists.
                        Do While (GetFieldShapeNum("Import " & j, "") >= 0)
                            j = j + 1
                        Loop
                        FldShpF.EditCellValue(FldNmeCol, FldShpF.NumShapes - 1, "Import " & j)
                    End If
                    If CntyCol >= 0 AndAlso CntyShpCol >= 0 Then
                        ' County is copied only when the trimmed value is exactly 5 characters,
                        ' and it is stored untrimmed.
                        If Trim(ImpFldShpF.CellValue(CntyShpCol, i)).Length = 5 Then
                            FldShpF.EditCellValue(CntyCol, FldShpF.NumShapes - 1, ImpFldShpF.CellValue(CntyShpCol, i))
                        End If
                    End If
                    If DistStorCol >= 0 And DistStorShpCol >= 0 Then
                        ' Each copied text value is trimmed and cut to a fixed length: storage 5,
                        ' water 4, slope length 4, farm name 15, FSA farm 5, tract 10, FSA field
                        ' 4, notes MaxNotesLen (100).
                        FldShpF.EditCellValue(DistStorCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(DistStorShpCol, i)), 1, 5)))
                    End If
                    If DistWaterCol >= 0 And DistWaterShpCol >= 0 Then
                        FldShpF.EditCellValue(DistWaterCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(DistWaterShpCol, i)), 1, 4)))
                    End If
                    If SlpLenCol >= 0 And SlpLenShpCol >= 0 Then
                        FldShpF.EditCellValue(SlpLenCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(SlpLenShpCol, i)), 1, 4)))
                    End If
                    If FarmNameCol >= 0 And FarmNameShpCol >= 0 Then
                        FldShpF.EditCellValue(FarmNameCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(FarmNameShpCol, i)), 1, MaxFarmNameLen)))
                    End If
                    If FsaFarmCol >= 0 And FsaFarmShpCol >= 0 Then
                        FldShpF.EditCellValue(FsaFarmCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(FsaFarmShpCol, i)), 1, MaxFsaFarmLen)))
                    End If
                    If FsaTractCol >= 0 And FsaTractShpCol >= 0 Then
                        FldShpF.EditCellValue(FsaTractCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(FsaTractShpCol, i)), 1, MaxFsaTractLen)))
                    End If
                    If FsaFieldCol >= 0 And FsaFieldShpCol >= 0 Then
                        FldShpF.EditCellValue(FsaFieldCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(FsaFieldShpCol, i)), 1, MaxFsaFieldLen)))
                    End If
                    If NotesCol >= 0 And NotesShpCol >= 0 Then
                        FldShpF.EditCellValue(NotesCol, FldShpF.NumShapes - 1, Trim(Mid(Trim(ImpFldShpF.CellValue(NotesShpCol, i)), 1, MaxNotesLen)))
                    End If
                    'calculate field labels
                    CalcFieldLabels(FldShpF, FldShpF.NumShapes - 1)
                End If
            End If
            'turn off editing of field shapefile
            FldShpF.StopEditingShapes()
        Next
        'close shapefile and delete projected copy if projecting was necessary 
        ImpFldShpF.Close()
        ' Removes the temporary projected copy; the shapefile the user chose is never deleted.
        If (ProjLayerName <> "") Then MapWinGeoProc.DataManagement.DeleteShapefile(ProjLayerName)
        ImportSuccess = True
        Return ImportSuccess
    End Function


End Class
