' Stand-in for the MapWinGIS Image: a picture read with System.Drawing and georeferenced by its world file; row 0 the top row.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO

Namespace MapWinGIS
    Public Class Image
        Private Pixels As Integer()
        Private W As Integer, H As Integer
        Private PixX As Double = 1, PixY As Double = 1, Xll As Double = 0.5, Yll As Double = 0.5

        ''' <summary>Reads the picture (.jpg, .tif, .png, .bmp, .gif) and its world file (.jgw, .jpgw, .tfw, .tifw, .pgw, .bpw, .gfw, .sdw or .wld);
        ''' without a world file one map unit is one pixel, from 0 at the lower-left corner.</summary>
        Public Function Open(ImageFileName As String, Optional FileType As Integer = 0, Optional InRam As Boolean = True, Optional cBack As Object = Nothing) As Boolean
            Close()
            If Not File.Exists(ImageFileName) Then Return False
            Try
                Using ms As New MemoryStream(File.ReadAllBytes(ImageFileName)), src As System.Drawing.Image = System.Drawing.Image.FromStream(ms), bmp As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.DrawImage(src, 0, 0, src.Width, src.Height)
                    End Using
                    W = bmp.Width : H = bmp.Height
                    Dim bd As BitmapData = bmp.LockBits(New Rectangle(0, 0, W, H), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
                    ReDim Pixels(W * H - 1)
                    For r As Integer = 0 To H - 1
                        Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bd.Scan0, r * bd.Stride), Pixels, r * W, W)
                    Next
                    bmp.UnlockBits(bd)
                End Using
            Catch
                Close()
                Return False
            End Try
            ReadWorldFile(ImageFileName)
            Return True
        End Function

        Private Sub ReadWorldFile(ImageFileName As String)
            Dim ext As String = Path.GetExtension(ImageFileName).TrimStart("."c)
            If ext.Length < 2 Then Return
            For Each cand As String In New String() {ext.Substring(0, 1) & ext.Substring(ext.Length - 1) & "w", ext & "w", "wld"}
                For Each c As String In New String() {cand.ToLowerInvariant(), cand.ToUpperInvariant()}
                    Dim wf As String = Path.ChangeExtension(ImageFileName, "." & c)
                    If Not File.Exists(wf) Then Continue For
                    Dim v As New List(Of Double)
                    For Each ln As String In File.ReadAllLines(wf)
                        Dim d As Double
                        If ln.Trim() <> "" AndAlso Double.TryParse(ln.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then v.Add(d)
                    Next
                    If v.Count < 6 Then Continue For
                    PixX = v(0) : PixY = -v(3) : Xll = v(4) : Yll = v(5) + (H - 1) * v(3)
                    Return
                Next
            Next
        End Sub

        Public Function Close() As Boolean
            Pixels = Nothing : W = 0 : H = 0
            PixX = 1 : PixY = 1 : Xll = 0.5 : Yll = 0.5
            Return True
        End Function

        Public ReadOnly Property Width As Integer
            Get
                Return W
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return H
            End Get
        End Property

        ''' <summary>Pixel width in map units.</summary>
        Public ReadOnly Property dX As Double
            Get
                Return PixX
            End Get
        End Property

        ''' <summary>Pixel height in map units.</summary>
        Public ReadOnly Property dY As Double
            Get
                Return PixY
            End Get
        End Property

        ''' <summary>Map x of the centre of the lower-left pixel.</summary>
        Public ReadOnly Property XllCenter As Double
            Get
                Return Xll
            End Get
        End Property

        ''' <summary>Map y of the centre of the lower-left pixel.</summary>
        Public ReadOnly Property YllCenter As Double
            Get
                Return Yll
            End Get
        End Property

        ''' <summary>Outer edges of the picture in map units.</summary>
        Public ReadOnly Property Extents As Extents
            Get
                Dim e As New Extents
                e.SetBounds(Xll - PixX / 2, Yll - PixY / 2, 0, Xll + (W - 0.5) * PixX, Yll + (H - 0.5) * PixY, 0)
                Return e
            End Get
        End Property

        ''' <summary>Pixel colour as an OLE colour (red + green * 256 + blue * 65536); row 0 is the top row.</summary>
        Public ReadOnly Property Value(Row As Integer, Column As Integer) As Integer
            Get
                If Pixels Is Nothing OrElse Row < 0 OrElse Column < 0 OrElse Row >= H OrElse Column >= W Then Return 0
                Dim argb As Integer = Pixels(Row * W + Column)
                Return ((argb >> 16) And &HFF) Or (argb And &HFF00) Or ((argb And &HFF) << 16)
            End Get
        End Property
    End Class
End Namespace
