' Stand-in for the MapWinGIS Grid and GridHeader: ESRI ASCII grids (.asc) read into memory, row 0 the top row.
Imports System.Globalization
Imports System.IO

Namespace MapWinGIS
    Public Class GridHeader
        Public Property NumberCols As Integer
        Public Property NumberRows As Integer
        Public Property dX As Double = 1
        Public Property dY As Double = 1
        ''' <summary>Centre of the lower-left cell.</summary>
        Public Property XllCenter As Double
        Public Property YllCenter As Double
        Public Property NodataValue As Double = -9999
        ''' <summary>proj4 text from the .prj beside the grid ("" when none).</summary>
        Public Property Projection As String = ""
    End Class

    Public Class Grid
        Private Data As Double(,)
        Private HeaderValue As New GridHeader

        Public ReadOnly Property Header As GridHeader
            Get
                Return HeaderValue
            End Get
        End Property

        ''' <summary>Reads an ESRI ASCII grid (header ncols, nrows, xllcorner/xllcenter, yllcorner/yllcenter, cellsize or dx/dy, nodata_value).</summary>
        Public Function Open(Filename As String, Optional DataType As GridDataType = GridDataType.UnknownDataType, Optional InRam As Boolean = True, Optional FileType As GridFileType = GridFileType.UseExtension, Optional cBack As Object = Nothing) As Boolean
            ' Only ESRI ASCII grids are read here, and the DataType, InRam, FileType and cBack
            ' arguments are ignored. MapWinGIS also opens binary and GDAL-supported grid formats,
            ' and uses these arguments to pick the format, choose whether to load into memory, and
            ' report progress.
            Close()
            If Not File.Exists(Filename) Then Return False
            Try
                Dim toks As String() = File.ReadAllText(Filename).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim h As New GridHeader, pos As Integer = 0
                Dim xll As Double, yll As Double, xCorner As Boolean, yCorner As Boolean, cell As Double = 0
                While pos + 1 < toks.Length AndAlso Char.IsLetter(toks(pos)(0))
                    Dim v As Double = Double.Parse(toks(pos + 1), CultureInfo.InvariantCulture)
                    Select Case toks(pos).ToLowerInvariant()
                        Case "ncols" : h.NumberCols = CInt(v)
                        Case "nrows" : h.NumberRows = CInt(v)
                        Case "xllcorner" : xll = v : xCorner = True
                        Case "xllcenter" : xll = v
                        Case "yllcorner" : yll = v : yCorner = True
                        Case "yllcenter" : yll = v
                        Case "cellsize" : cell = v
                        Case "dx" : h.dX = v
                        Case "dy" : h.dY = v
                        Case "nodata_value" : h.NodataValue = v
                    End Select
                    pos += 2
                End While
                If cell > 0 Then h.dX = cell : h.dY = cell
                h.XllCenter = If(xCorner, xll + h.dX / 2, xll)
                h.YllCenter = If(yCorner, yll + h.dY / 2, yll)
                If h.NumberCols <= 0 OrElse h.NumberRows <= 0 OrElse toks.Length - pos < h.NumberCols * h.NumberRows Then Return False
                Dim d(h.NumberCols - 1, h.NumberRows - 1) As Double
                For r As Integer = 0 To h.NumberRows - 1
                    For c As Integer = 0 To h.NumberCols - 1
                        d(c, r) = Double.Parse(toks(pos), NumberStyles.Float, CultureInfo.InvariantCulture)
                        pos += 1
                    Next
                Next
                Dim prj As String = Path.ChangeExtension(Filename, ".prj")
                If File.Exists(prj) Then h.Projection = ProjText.FromPrj(File.ReadAllText(prj))
                Data = d : HeaderValue = h
                Return True
            Catch
                Close()
                Return False
            End Try
        End Function

        Public Function Close() As Boolean
            Data = Nothing : HeaderValue = New GridHeader
            Return True
        End Function

        ''' <summary>Cell value; a cell outside the grid gives NodataValue.</summary>
        Public ReadOnly Property Value(Column As Integer, Row As Integer) As Double
            Get
                If Data Is Nothing OrElse Column < 0 OrElse Row < 0 OrElse Column >= HeaderValue.NumberCols OrElse Row >= HeaderValue.NumberRows Then Return HeaderValue.NodataValue
                Return Data(Column, Row)
            End Get
        End Property
    End Class
End Namespace
