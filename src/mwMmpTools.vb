' Locates layers in the MapWinGIS host map and maintains the plugin's fields layer. Layers are
' found by file base name, geometry type and required attribute columns, and columns are looked up
' or appended without regard to case. Most lookups walk layers by position, turn each position
' into a handle with GetHandle, and return that handle, or -1 when nothing matches. The field-name
' helpers chain: GetFieldsHandle finds the "fields" polygon layer, FindShpCol resolves its
' columns, then shape rows are scanned. Every helper dereferences MapWinIntf, so it must be
' assigned first.
Option Strict Off
Option Explicit On
Imports MapWinGIS
Imports MapWindow.Interfaces
Imports System.IO
Partial Public Class mwMmpTools
    Implements IPlugin
    'decimal places
    Const AcresDec As Integer = 1
    Const MilesDec As Integer = 2
    'other field constants
    Const MaxFieldNameLen As Integer = 15
    Const MaxFieldSubnameLen As Integer = 5
    Const MaxFarmNameLen As Integer = 15
    Const MaxFsaFarmLen As Integer = 5
    Const MaxFsaTractLen As Integer = 10
    Const MaxFsaFieldLen As Integer = 4
    Const MaxSbNameLen As Integer = 20
    Const MaxFeatNameLen As Integer = 20
    Const MaxPracNameLen As Integer = 30
    Const MaxPracCodeLen As Integer = 6
    Const MaxMmpContactLen As Integer = 30
    Const MaxMmpAddrLen As Integer = 30
    Const MaxMmpTownLen As Integer = 30
    Const MaxMmpStateLen As Integer = 2
    Const MaxMmpZipLen As Integer = 10
    Const MaxMmpEmailLen As Integer = 40
    ''' <summary>
    ''' These four are numeric value bounds, not string lengths: distances up to 9999 and 99, slope
    ''' length from 1 to 2000.
    ''' </summary>
    Const MaxMmpDistToWtr As Integer = 9999
    Const MaxMmpDistToStor As Integer = 99
    Const MinMmpSlopeLen As Integer = 1
    Const MaxMmpSlopeLen As Integer = 2000
    'soils calc constants
    Const CalcSoilsNever As Integer = 1
    Const CalcSoilsIfClipped As Integer = 2
    Const CalcSoilsAlways As Integer = 3
    'state constants
    Dim StateFipsArray() As Integer = {1, 2, 4, 5, 6, 8, 9, 10, 12, 13, 15, 16, 17, 18, 19, 20, 21, 22, _
      23, 24, 25, 26, 27, 28, 29, 30, 31, 32, 33, 34, 35, 36, 37, 38, 39, 40, 41, 42, 44, 45, 46, _
      47, 48, 49, 50, 51, 53, 54, 55, 56}
    Dim StateAbbrArray() As String = {"AL", "AK", "AZ", "AR", "CA", "CO", "CT", "DE", "FL", "GA", "HI", "ID", "IL", _
      "IN", "IA", "KS", "KY", "LA", "ME", "MD", "MA", "MI", "MN", "MS", "MO", "MT", "NE", "NV", "NH", "NJ", _
      "NM", "NY", "NC", "ND", "OH", "OK", "OR", "PA", "RI", "SC", "SD", "TN", "TX", "UT", "VT", "VA", "WA", _
      "WV", "WI", "WY"}
    Dim StateNameArray() As String = {"Alabama", "Alaska", "Arizona", "Arkansas", "California", "Colorado", _
      "Connecticut", "Delaware", "Florida", "Georgia", "Hawaii", "Idaho", "Illinois", "Indiana", "Iowa", _
      "Kansas", "Kentucky", "Louisiana", "Maine", "Maryland", "Massachusetts", "Michigan", "Minnesota", _
      "Mississippi", "Missouri", "Montana", "Nebraska", "Nevada", "New Hampshire", "New Jersey", "New Mexico", _
      "New York", "North Carolina", "North Dakota", "Ohio", "Oklahoma", "Oregon", "Pennsylvania", "Rhode Island", _
      "South Carolina", "South Dakota", "Tennessee", "Texas", "Utah", "Vermont", "Virginia", "Washington", _
      "West Virginia", "Wisconsin", "Wyoming"}
    'MWPlugin constants
    Const MmpAdvancedAddEdgeLayerCmd As String = "Add Field Edge Layer"
    Const MmpAdvancedDrawEdgeCmd As String = "Draw Field Edge"
    Const MmpAdvancedAddManureLoadsLayerCmd As String = "Add MMP Manure Loads Layer"
    Const MmpAdvancedImportTreatDataCmd As String = "Import Treatment Data for Field"
    Const MmpAdvancedImportYieldDataCmd As String = "Import Yield Data for Field"
    Const MmpAdvancedCalcPRemovedCmd As String = "Calculate Total P2O5 Removed"
    Const MmpAdvancedCalcKRemovedCmd As String = "Calculate Total K2O Removed"
    Const MmpAdvancedCalcGridStatsCmd As String = "View Grid's Statistics"
    Const MmpAdvancedSetWeatherSourceCmd As String = "Set Crop Year Weather Source"
    Const MmpAdvancedEditCropDataCmd As String = "Edit Crop Data"
    Const MmpAdvancedImportFertDataCmd As String = "Import Fert App Data for Field"
    Const MmpAdvancedEstimateNCmd As String = "Estimate Nitrogen"
    Const MmpAdvancedViewSoilHzCmd As String = "View Soil's Horizon Data"
    Const MmpAdvancedViewWeatherCmd As String = "View N Grid's Weather Data"
    'other globals
    Dim MapWinIntf As IMapWin
    Dim PluginDir As String
    ''' <summary>
    ''' Project state, held as a string.
    ''' </summary>
    Dim ProjState As String

    ''' <summary>
    ''' Returns -1 for empty input (Nothing also compares equal to "") and for any text CInt rejects
    ''' or that overflows Integer, so -1 also means "no value"; an input of "-1" cannot be told
    ''' apart. CInt rounds to even, so "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Private Function StrToInt(ByVal AStr As String) As Integer
        Dim ReturnInt As Integer
        ReturnInt = -1
        If AStr = "" Then Return ReturnInt
        Try
            ReturnInt = CInt(AStr)
        Catch
        End Try
        Return ReturnInt
    End Function
    ''' <summary>
    ''' Linear scan that compares names in lower case and stops at the first match.
    ''' </summary>
    Private Function FindShpCol(ByVal ShpF As Shapefile, ByVal FldName As String) As Integer
        'function returns the passed field index; none=-1
        Dim FoundNdx As Integer
        Dim DbfNdx As Integer
        FoundNdx = -1
        For DbfNdx = 0 To ShpF.NumFields - 1
            If LCase(ShpF.Field(DbfNdx).Name) = LCase(FldName) Then FoundNdx = DbfNdx : Exit For
        Next
        FindShpCol = FoundNdx
    End Function
    ''' <summary>
    ''' Appends the new column after the last existing one (index NumFields) and returns whatever
    ''' EditInsertField reports.
    ''' </summary>
    Private Function AddShpCol(ByVal ShpF As Shapefile, ByVal FldName As String, ByVal FldType As FieldType, _
        ByVal FldWidth As Integer, ByVal FldDec As Integer) As Boolean
        'function returns T if added; F if not
        Dim Fld As Field
        Fld = New Field
        With Fld
            .Name = FldName
            .Type = FldType
            .Width = FldWidth
            .Precision = FldDec
        End With
        AddShpCol = ShpF.EditInsertField(Fld, ShpF.NumFields)
    End Function
    ''' <summary>
    ''' Same case-insensitive scan as FindShpCol, but over a Table's columns.
    ''' </summary>
    Private Function FindTblCol(ByVal TblF As Table, ByVal FldName As String) As Integer
        'function returns the passed field index; none=-1
        Dim FoundNdx As Integer
        Dim DbfNdx As Integer
        FoundNdx = -1
        For DbfNdx = 0 To TblF.NumFields - 1
            If LCase(TblF.Field(DbfNdx).Name) = LCase(FldName) Then FoundNdx = DbfNdx : Exit For
        Next
        FindTblCol = FoundNdx
    End Function
    ''' <summary>
    ''' True only for point, line and polygon shapefile layers; image and other layer types give
    ''' False.
    ''' </summary>
    Private Function LayerIsShapefile(ByVal LayerHandle As Integer) As Boolean
        With MapWinIntf.Layers.Item(LayerHandle)
            LayerIsShapefile = .LayerType = eLayerType.LineShapefile Or _
                .LayerType = eLayerType.PointShapefile Or .LayerType = eLayerType.PolygonShapefile
        End With
    End Function
    ''' <summary>
    ''' Matches by base file name only, so folder and extension are ignored; the first polygon layer
    ''' named "fields" in position order wins.
    ''' </summary>
    Private Function GetFieldsHandle() As Integer
        Dim LF As Integer
        GetFieldsHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            With MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LF))
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "fields" And _
                    .LayerType = eLayerType.PolygonShapefile Then
                    GetFieldsHandle = MapWinIntf.Layers.GetHandle(LF)
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Same name-and-type match as GetFieldsHandle, for the "setbacks" polygon layer.
    ''' </summary>
    Private Function GetSetbacksHandle() As Integer
        Dim LF As Integer
        GetSetbacksHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            With MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LF))
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "setbacks" And _
                    .LayerType = eLayerType.PolygonShapefile Then
                    GetSetbacksHandle = MapWinIntf.Layers.GetHandle(LF)
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' There is no Exit For, so this returns the last visible image layer in position order rather
    ''' than the first.
    ''' </summary>
    Private Function GetPhotoHandle() As Integer
        Dim LF As Integer
        GetPhotoHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            With MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LF))
                If .LayerType = eLayerType.Image And .Visible Then
                    GetPhotoHandle = MapWinIntf.Layers.GetHandle(LF)
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' First image layer whose base file name is "topo"; -1 if none.
    ''' </summary>
    Private Function GetTopoHandle() As Integer
        Dim LF As Integer
        GetTopoHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            With MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LF))
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "topo" And _
                    .LayerType = eLayerType.Image Then
                    GetTopoHandle = MapWinIntf.Layers.GetHandle(LF)
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Recognizes soils by columns, not file name: the first polygon layer with MUSYM and either
    ''' AREASYMBOL or MUID.
    ''' </summary>
    Private Function GetSoilsHandle() As Integer
        Dim ShpF As Shapefile
        Dim LF As Integer
        GetSoilsHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            With MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LF))
                If .LayerType = eLayerType.PolygonShapefile Then
                    ShpF = CType(.GetObject, Shapefile)
                    If FindShpCol(ShpF, "MUSYM") >= 0 And (FindShpCol(ShpF, "AREASYMBOL") >= 0 _
                            Or FindShpCol(ShpF, "MUID") >= 0) Then
                        GetSoilsHandle = MapWinIntf.Layers.GetHandle(LF)
                        Exit For
                    End If
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' The loop stops at the first polygon layer named "watershed" even when it lacks HUC_12 or
    ''' HU_12_NAME, so any later matching layer is never checked and -1 is returned.
    ''' </summary>
    Private Function GetWatershedHandle() As Integer
        Dim ShpF As Shapefile
        Dim LF As Integer
        Dim LH As Integer
        GetWatershedHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            LH = MapWinIntf.Layers.GetHandle(LF)
            With MapWinIntf.Layers.Item(LH)
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "watershed" And _
                    .LayerType = eLayerType.PolygonShapefile Then
                    ShpF = CType(.GetObject, Shapefile)
                    If FindShpCol(ShpF, "HUC_12") >= 0 And FindShpCol(ShpF, "HU_12_NAME") >= 0 Then
                        GetWatershedHandle = LH
                    End If
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Same stop-at-first-name pattern as the watershed lookup: a "water" line layer without
    ''' WATER_NAME ends the search with -1.
    ''' </summary>
    Private Function GetWaterHandle() As Integer
        Dim ShpF As Shapefile
        Dim LF As Integer
        Dim LH As Integer
        GetWaterHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            LH = MapWinIntf.Layers.GetHandle(LF)
            With MapWinIntf.Layers.Item(LH)
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "water" And _
                    .LayerType = eLayerType.LineShapefile Then
                    ShpF = CType(.GetObject, Shapefile)
                    If FindShpCol(ShpF, "WATER_NAME") >= 0 Then
                        GetWaterHandle = LH
                    End If
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Same pattern for the "field_edges" point layer, which must carry FLD_SHPID.
    ''' </summary>
    Private Function GetFieldEdgesHandle() As Integer
        Dim ShpF As Shapefile
        Dim LF As Integer
        Dim LH As Integer
        GetFieldEdgesHandle = -1
        For LF = 0 To MapWinIntf.Layers.NumLayers - 1
            LH = MapWinIntf.Layers.GetHandle(LF)
            With MapWinIntf.Layers.Item(LH)
                If LCase(Path.GetFileNameWithoutExtension(.FileName)) = "field_edges" And _
                    .LayerType = eLayerType.PointShapefile Then
                    ShpF = CType(.GetObject, Shapefile)
                    If FindShpCol(ShpF, "FLD_SHPID") >= 0 Then
                        GetFieldEdgesHandle = LH
                    End If
                    Exit For
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Feature layers are any shapefile layer with both FEAT_NAME and SB_DIST columns, whatever its
    ''' file name or geometry.
    ''' </summary>
    Private Function IsFeatureLayer(ByVal LayerHandle As Integer) As Boolean
        IsFeatureLayer = False
        If Not LayerIsShapefile(LayerHandle) Then Exit Function
        Dim ShpF As Shapefile
        ShpF = CType(MapWinIntf.Layers.Item(LayerHandle).GetObject, Shapefile)
        If FindShpCol(ShpF, "FEAT_NAME") >= 0 And FindShpCol(ShpF, "SB_DIST") >= 0 Then _
            IsFeatureLayer = True
    End Function
    ''' <summary>
    ''' Practice layers are identified the same way, by PRAC_NAME and PRAC_CODE.
    ''' </summary>
    Private Function IsPracticeLayer(ByVal LayerHandle As Integer) As Boolean
        IsPracticeLayer = False
        If Not LayerIsShapefile(LayerHandle) Then Exit Function
        Dim ShpF As Shapefile
        ShpF = CType(MapWinIntf.Layers.Item(LayerHandle).GetObject, Shapefile)
        If FindShpCol(ShpF, "PRAC_NAME") >= 0 And FindShpCol(ShpF, "PRAC_CODE") >= 0 Then _
            IsPracticeLayer = True
    End Function
    ''' <summary>
    ''' Returns a layer position, not a handle: the last image layer in position order, or -1 if
    ''' none.
    ''' </summary>
    Private Function GetTopImageLayerNum() As Integer
        GetTopImageLayerNum = -1
        Dim LayNum As Integer
        For LayNum = 0 To MapWinIntf.Layers.NumLayers - 1
            If MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(LayNum)).LayerType = eLayerType.Image Then GetTopImageLayerNum = LayNum
        Next LayNum
    End Function
    ''' <summary>
    ''' Returns 0 when there is no fields layer, the same as an empty one.
    ''' </summary>
    Private Function GetNumFields() As Integer
        GetNumFields = 0
        Dim FieldsHandle As Integer
        FieldsHandle = GetFieldsHandle()
        If FieldsHandle >= 0 Then GetNumFields = MapWinIntf.Layers.Item(FieldsHandle).Shapes.NumShapes
    End Function
    ''' <summary>
    ''' Returns the first shape index whose FIELD_NAME and SUBFLD_NAM both match without regard to
    ''' case, or -1 if the layer or either column is missing or nothing matches.
    ''' </summary>
    Private Function GetFieldShapeNum(ByVal FldName As String, ByVal FldSubName As String) As Integer
        'see if FldName and FldSubName exist already
        Dim FieldsHandle As Integer
        Dim FieldsF As Shapefile
        Dim NameNdx As Integer
        Dim SubNdx As Integer
        Dim ShpNum As Integer
        GetFieldShapeNum = -1
        FieldsHandle = GetFieldsHandle()
        If FieldsHandle < 0 Then Exit Function
        FieldsF = CType(MapWinIntf.Layers.Item(FieldsHandle).GetObject, Shapefile)
        NameNdx = FindShpCol(FieldsF, "FIELD_NAME")
        SubNdx = FindShpCol(FieldsF, "SUBFLD_NAM")
        If NameNdx < 0 Or SubNdx < 0 Then Exit Function
        For ShpNum = 0 To FieldsF.NumShapes - 1
            ' Option Strict Off lets LCase take the untyped CellValue result directly.
            If LCase(FieldsF.CellValue(NameNdx, ShpNum)) = LCase(FldName) And _
                    LCase(FieldsF.CellValue(SubNdx, ShpNum)) = LCase(FldSubName) Then
                GetFieldShapeNum = ShpNum
                Exit For
            End If
        Next ShpNum
    End Function
    ''' <summary>
    ''' Empty subname gives the bare name: ("North", "") gives "North" and ("North", "A") gives
    ''' "North (A)".
    ''' </summary>
    Private Function ToFieldLabel(ByVal FldName As String, ByVal FldSubName As String) As String
        ToFieldLabel = FldName & IIf(FldSubName <> "", " (" & FldSubName & ")", "")
    End Function
    ''' <summary>
    ''' Valid means the built label is not already in FIELD_LBL on any other shape and it passes
    ''' IsValidFileName. The check reads the stored FIELD_LBL values, so those values must have been
    ''' built with ToFieldLabel for duplicates to be caught. A missing layer or column gives False.
    ''' </summary>
    Private Function FieldNameIsValid(ByVal FldName As String, ByVal FldSubName As String, _
            Optional ByVal SkipShpNum As Integer = -1) As Boolean
        'function checks for unique, valid name, any shape = SkipShpNum
        'see if FldName and FldSubName exist already
        Dim FieldsHandle As Integer
        Dim FieldsF As Shapefile
        Dim LblNdx As Integer
        Dim ShpNum As Integer
        Dim FieldLabel As String
        FieldNameIsValid = False
        FieldsHandle = GetFieldsHandle()
        If FieldsHandle < 0 Then Exit Function
        FieldsF = CType(MapWinIntf.Layers.Item(FieldsHandle).GetObject, Shapefile)
        LblNdx = FindShpCol(FieldsF, "FIELD_LBL")
        If LblNdx < 0 Then Exit Function
        'check for duplicate label
        FieldLabel = ToFieldLabel(FldName, FldSubName)
        For ShpNum = 0 To FieldsF.NumShapes - 1
            If LCase(FieldsF.CellValue(LblNdx, ShpNum)) = LCase(FieldLabel) Then
                ' Passing the edited shape's own index lets it keep its label: renaming shape 3 to
                ' its current label passes with SkipShpNum = 3, while a match on any other row
                ' fails at once.
                If ShpNum <> SkipShpNum Then Exit Function
            End If
        Next ShpNum
        'check for valid name (same as valid filename)
        If Not IsValidFileName(FieldLabel) Then Exit Function
        FieldNameIsValid = True
    End Function

#Region "Windows API"

    ''' <summary>
    ''' Win32 FindWindow returns the handle of a top-level window matched by class name and/or
    ''' title, or IntPtr.Zero if none; Auto lets the runtime choose the ANSI or Unicode entry point.
    ''' </summary>
    Private Declare Auto Function FindWindow Lib "user32" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpClassName As String, _
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpWindowName As String) As IntPtr

#End Region


End Class
