' Stand-in for the MapWinGIS enumerations the plug-in and the host use.
Namespace MapWinGIS
    ''' <summary>
    ''' The shapefile format's multipatch type, 31, has no member here, unlike MapWinGIS, which
    ''' defines SHP_MULTIPATCH.
    ''' </summary>
    Public Enum ShpfileType
        SHP_NULLSHAPE = 0
        SHP_POINT = 1
        SHP_POLYLINE = 3
        SHP_POLYGON = 5
        SHP_MULTIPOINT = 8
        SHP_POINTZ = 11
        SHP_POLYLINEZ = 13
        SHP_POLYGONZ = 15
        SHP_MULTIPOINTZ = 18
        SHP_POINTM = 21
        SHP_POLYLINEM = 23
        SHP_POLYGONM = 25
        SHP_MULTIPOINTM = 28
    End Enum

    Public Enum FieldType
        STRING_FIELD = 0
        INTEGER_FIELD = 1
        DOUBLE_FIELD = 2
    End Enum

    Public Enum tkPointType
        ptSquare = 0
        ptCircle = 1
    End Enum

    Public Enum GridDataType
        ShortDataType = 0
        LongDataType = 1
        FloatDataType = 2
        DoubleDataType = 3
        UnknownDataType = 5
    End Enum

    Public Enum GridFileType
        Ascii = 0
        UseExtension = 12
    End Enum
End Namespace
