' New empty practice and distance layers, with their columns and label files, added to the map.
Imports System.IO
Imports MapWinGIS
Imports MapWindow.Interfaces

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Like CreateAndAddFeatureLayer, with the columns the practice code reads and writes. The
    ''' labels show PRAC_LBL and the setback distance label.
    ''' </summary>
    Private Function CreateAndAddPracticeLayer(ByVal ShpFileName As String, _
        ByVal ShpType As MapWinGIS.ShpfileType) As Boolean

        Dim Shp As New MapWinGIS.Shapefile
        Dim aL As Layer
        Dim RetVal As Boolean = False

        'Create practice file
        If Not Shp.CreateNew(ShpFileName, ShpType) Then Return RetVal

        'Add columns to shapefile
        AddShpCol(Shp, "MWShapeID", FieldType.INTEGER_FIELD, 10, 0)
        AddShpCol(Shp, "PRAC_NAME", FieldType.STRING_FIELD, MaxPracNameLen, 0)
        AddShpCol(Shp, "PRAC_CODE", FieldType.STRING_FIELD, MaxPracCodeLen, 0)
        ' The label is "name (code)", so it holds the longest name and code with 3 more characters.
        AddShpCol(Shp, "PRAC_LBL", FieldType.STRING_FIELD, MaxPracNameLen + MaxPracCodeLen + 3, 0)
        AddShpCol(Shp, "SB_DIST", FieldType.INTEGER_FIELD, 4, 0)
        AddShpCol(Shp, "SB_DST_LBL", FieldType.STRING_FIELD, 8, 0) 'set back distance label
        AddShpCol(Shp, "SB_MWSHPID", FieldType.INTEGER_FIELD, 10, 0)
        AddShpCol(Shp, "IS_WATER", FieldType.STRING_FIELD, 1, 0)
        AddShpCol(Shp, "CLIP_FLD", FieldType.STRING_FIELD, 1, 0)
        ' Amounts and dates are text, as the importer writes them (amounts up to 8 characters,
        ' dates YYYYMMDD or YYYY-MM-DD) and the XML export reads them.
        AddShpCol(Shp, "PLAN_AMT", FieldType.STRING_FIELD, 8, 0)
        AddShpCol(Shp, "PLAN_DATE", FieldType.STRING_FIELD, 10, 0)
        AddShpCol(Shp, "APP_AMT", FieldType.STRING_FIELD, 8, 0)
        AddShpCol(Shp, "APP_DATE", FieldType.STRING_FIELD, 10, 0)
        AddShpCol(Shp, "NOTES", FieldType.STRING_FIELD, MaxNotesLen, 0)

        Shp.StopEditingShapes(True, True)

        'Set projection
        If MapWinIntf.Project.ProjectProjection <> "" Then
            Shp.Projection = MapWinIntf.Project.ProjectProjection
        End If
        Shp.Close()

        'Create label file: PRAC_LBL (4) and SB_DST_LBL (6), one-based
        CreateLabelFile(Path.ChangeExtension(ShpFileName, ".lbl"), 4, 6, "Arial", "11.25", Color.Orange, 1)

        'Add layer
        aL = MapWinIntf.Layers.Add(ShpFileName)
        aL.Color = Color.Orange
        aL.DrawFill = True
        aL.LineOrPointSize = 1
        aL.OutlineColor = Color.Orange
        If ShpType = ShpfileType.SHP_POINT Then
            aL.LineOrPointSize = 4
            aL.ShapeLayerFillTransparency = 1
            aL.PointType = tkPointType.ptCircle
        ElseIf ShpType = ShpfileType.SHP_POLYLINE Then
            aL.ShapeLayerFillTransparency = 1
        Else
            aL.ShapeLayerFillTransparency = 0.2 'to see ortho photos underneath
        End If
        aL.Name = Path.GetFileNameWithoutExtension(ShpFileName)
        aL.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)

        RetVal = True
        Return RetVal

    End Function

    ''' <summary>
    ''' An empty line layer whose lines DoMessage measures with CalcDistance: distance to water
    ''' (DIST_WATER, feet), to manure storage (DIST_STOR, miles) or slope length (SLOPE_LEN,
    ''' feet), chosen by the menu item; DIST_LBL holds the label.
    ''' </summary>
    Private Function CreateAndAddDistanceLayer(ByVal ShpFileName As String, ByVal ItemName As String) As Boolean

        Dim Shp As New MapWinGIS.Shapefile
        Dim aL As Layer
        Dim LayerColor As Color
        Dim RetVal As Boolean = False

        If Not Shp.CreateNew(ShpFileName, ShpfileType.SHP_POLYLINE) Then Return RetVal

        AddShpCol(Shp, "MWShapeID", FieldType.INTEGER_FIELD, 10, 0)
        If ItemName = MmpAddDistanceWaterLayerCmd Then
            AddShpCol(Shp, "DIST_WATER", FieldType.INTEGER_FIELD, 4, 0)
            LayerColor = Color.Blue
        ElseIf ItemName = MmpAddDistanceStorLayerCmd Then
            ' Miles to two decimals, up to 99.99.
            AddShpCol(Shp, "DIST_STOR", FieldType.DOUBLE_FIELD, 5, 2)
            LayerColor = Color.Brown
        Else
            AddShpCol(Shp, "SLOPE_LEN", FieldType.INTEGER_FIELD, 4, 0)
            LayerColor = Color.Green
        End If
        AddShpCol(Shp, "DIST_LBL", FieldType.STRING_FIELD, 8, 0)

        Shp.StopEditingShapes(True, True)
        If MapWinIntf.Project.ProjectProjection <> "" Then
            Shp.Projection = MapWinIntf.Project.ProjectProjection
        End If
        Shp.Close()

        'Create label file: DIST_LBL (3), one-based
        CreateLabelFile(Path.ChangeExtension(ShpFileName, ".lbl"), 3, 0, "Arial", "11.25", LayerColor, 1)

        aL = MapWinIntf.Layers.Add(ShpFileName)
        aL.Color = LayerColor
        aL.LineOrPointSize = 2
        aL.Name = Path.GetFileNameWithoutExtension(ShpFileName)
        aL.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)

        RetVal = True
        Return RetVal

    End Function

End Class
