' Stand-in for the MapWinGIS Shapefile: shapes and rows held in memory, .shp/.shx/.dbf read and written with NetTopologySuite.IO.Esri, .prj as WKT.
Imports System.IO
Imports NetTopologySuite.IO.Esri.Shapefiles.Readers
Imports NetTopologySuite.IO.Esri.Shapefiles.Writers
Imports EsriShapefile = NetTopologySuite.IO.Esri.Shapefile

Namespace MapWinGIS
    Public Class Shapefile
        Private ReadOnly Shapes As New List(Of Shape)
        Private ReadOnly Tbl As New Table
        Private FileNameValue As String = ""
        Private TypeValue As ShpfileType = ShpfileType.SHP_NULLSHAPE
        Private ProjValue As String = ""
        Private Dirty As Boolean
        Private EditShp As Boolean, EditTbl As Boolean

        ''' <summary>A new empty shapefile in memory, in editing mode; the files are written by StopEditingShapes.</summary>
        Public Function CreateNew(ShapefileName As String, ShapefileType As ShpfileType) As Boolean
            Close()
            FileNameValue = If(ShapefileName, "")
            TypeValue = ShapefileType
            EditShp = True : EditTbl = True : Dirty = True
            Return True
        End Function

        ''' <summary>Reads the whole shapefile; Z and M types are reported as their plain type.</summary>
        Public Function Open(ShapefileName As String, Optional cBack As Object = Nothing) As Boolean
            ' cBack is ignored here, as in the other methods that take it, while MapWinGIS reports
            ' progress and errors to that callback.
            Close()
            If Not File.Exists(ShapefileName) Then Return False
            Try
                Using r As ShapefileReader = EsriShapefile.OpenRead(ShapefileName, New ShapefileReaderOptions With {.GeometryBuilderMode = GeometryBuilderMode.FixInvalidShapes})
                    TypeValue = MapWinGIS.Shape.BaseType(CType(EsriShapefile.GetShapeType(ShapefileName), ShpfileType))
                    Tbl.ReadFields(r.Fields)
                    Dim deleted As Boolean
                    While r.Read(deleted)
                        If deleted Then Continue While
                        Shapes.Add(MapWinGIS.Shape.FromGeometry(r.Geometry, TypeValue))
                        Tbl.Rows.Add(Tbl.ReadRow(r.Fields))
                    End While
                End Using
                Dim prj As String = Path.ChangeExtension(ShapefileName, ".prj")
                If File.Exists(prj) Then ProjValue = ProjText.FromPrj(File.ReadAllText(prj))
            Catch
                Close()
                Return False
            End Try
            FileNameValue = ShapefileName
            Return True
        End Function

        Public Function Close() As Boolean
            Shapes.Clear() : Tbl.Close()
            FileNameValue = "" : ProjValue = "" : TypeValue = ShpfileType.SHP_NULLSHAPE
            EditShp = False : EditTbl = False : Dirty = False
            Return True
        End Function

        Private Function Write(ShapefileName As String) As Boolean
            If String.IsNullOrEmpty(ShapefileName) Then Return False
            Try
                ' Z and M types are written as their plain type, so any Z or M values are lost,
                ' whereas MapWinGIS writes SHP_POLYGONZ and the other Z and M types as such.
                Dim t As ShpfileType = MapWinGIS.Shape.BaseType(TypeValue)
                Dim opts As New ShapefileWriterOptions(CType(t, NetTopologySuite.IO.Esri.ShapeType), Tbl.DbfFields())
                Dim gf As NetTopologySuite.Geometries.GeometryFactory = NetTopologySuite.NtsGeometryServices.Instance.CreateGeometryFactory()
                Using w As ShapefileWriter = EsriShapefile.OpenWrite(ShapefileName, opts)
                    For i As Integer = 0 To Shapes.Count - 1
                        w.Geometry = Shapes(i).ToGeometryAs(t, gf)
                        Tbl.WriteRow(w.Fields, i)
                        w.Write()
                    Next
                End Using
                ' With no shapes the writer leaves the headers' file length at 0; it is the 50 words of the header.
                If Shapes.Count = 0 Then
                    For Each Ext As String In {".shp", ".shx"}
                        Using fs As New FileStream(Path.ChangeExtension(ShapefileName, Ext), FileMode.Open)
                            fs.Position = 24 : fs.Write(New Byte() {0, 0, 0, 50}, 0, 4)
                        End Using
                    Next
                End If
                WritePrj(ShapefileName)
                Dirty = False
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Sub WritePrj(ShapefileName As String)
            Dim prj As String = Path.ChangeExtension(ShapefileName, ".prj")
            If ProjValue = "" Then
                If File.Exists(prj) Then File.Delete(prj)
            Else
                File.WriteAllText(prj, ProjText.ToPrj(ProjValue))
            End If
        End Sub

        Public ReadOnly Property Filename As String
            Get
                Return FileNameValue
            End Get
        End Property

        Public ReadOnly Property ShapefileType As ShpfileType
            Get
                Return TypeValue
            End Get
        End Property

        ''' <summary>proj4 text (a .prj in WKT reads back as proj4; WKT of other kinds stays WKT). Setting it on a saved shapefile writes the .prj.</summary>
        Public Property Projection As String
            Get
                Return ProjValue
            End Get
            Set(value As String)
                ProjValue = If(value, "").Trim()
                If FileNameValue <> "" AndAlso File.Exists(FileNameValue) Then
                    Try
                        WritePrj(FileNameValue)
                    Catch
                    End Try
                End If
            End Set
        End Property

        Public ReadOnly Property NumShapes As Integer
            Get
                Return Shapes.Count
            End Get
        End Property

        Public ReadOnly Property NumFields As Integer
            Get
                Return Tbl.NumFields
            End Get
        End Property

        Public ReadOnly Property Shape(ShapeIndex As Integer) As Shape
            Get
                If ShapeIndex < 0 OrElse ShapeIndex >= Shapes.Count Then Return Nothing
                Return Shapes(ShapeIndex)
            End Get
        End Property

        Public ReadOnly Property Field(FieldIndex As Integer) As Field
            Get
                Return Tbl.Field(FieldIndex)
            End Get
        End Property

        Public ReadOnly Property Extents As Extents
            Get
                Dim e As New Extents, first As Boolean = True
                For Each s As Shape In Shapes
                    If s.numPoints = 0 Then Continue For
                    Dim se As Extents = s.Extents
                    If first Then
                        e.SetBounds(se.xMin, se.yMin, 0, se.xMax, se.yMax, 0) : first = False
                    Else
                        e.SetBounds(Math.Min(e.xMin, se.xMin), Math.Min(e.yMin, se.yMin), 0, Math.Max(e.xMax, se.xMax), Math.Max(e.yMax, se.yMax), 0)
                    End If
                Next
                Return e
            End Get
        End Property

        ''' <summary>String ("" when empty), Integer (whole-number column) or Double; an empty number gives 0.</summary>
        Public ReadOnly Property CellValue(FieldIndex As Integer, ShapeIndex As Integer) As Object
            Get
                Return Tbl.CellValue(FieldIndex, ShapeIndex)
            End Get
        End Property

        Public Function EditCellValue(FieldIndex As Integer, ShapeIndex As Integer, NewVal As Object) As Boolean
            ' Neither this nor the other Edit methods check EditShp or EditTbl, so edits go
            ' through outside editing mode, unlike MapWinGIS, which rejects them.
            If FieldIndex < 0 OrElse FieldIndex >= Tbl.NumFields OrElse ShapeIndex < 0 OrElse ShapeIndex >= Shapes.Count Then Return False
            Try
                Tbl.Rows(ShapeIndex)(FieldIndex) = Tbl.Coerce(FieldIndex, NewVal)
            Catch
                Return False
            End Try
            Dirty = True
            Return True
        End Function

        ''' <summary>Inserts the shape object itself (not a copy) with a row of empty cells (but MWShapeID).</summary>
        Public Function EditInsertShape(Shape As Shape, ByRef ShapeIndex As Integer) As Boolean
            If Shape Is Nothing Then Return False
            ShapeIndex = Math.Max(0, Math.Min(ShapeIndex, Shapes.Count))
            Shapes.Insert(ShapeIndex, Shape)
            Tbl.Rows.Insert(ShapeIndex, Tbl.NewRow())
            ' A new row of a shapefile with an MWShapeID column gets one more than the largest ID there.
            Dim IdCol As Integer = Tbl.Fields.FindIndex(Function(f) String.Equals(f.Name, "MWShapeID", StringComparison.OrdinalIgnoreCase))
            If IdCol >= 0 Then Tbl.Rows(ShapeIndex)(IdCol) = Tbl.Coerce(IdCol, Enumerable.Range(0, Shapes.Count).Max(Function(r) CInt(Val(Tbl.CellValue(IdCol, r)))) + 1)
            Dirty = True
            Return True
        End Function

        Public Function EditDeleteShape(ShapeIndex As Integer) As Boolean
            If ShapeIndex < 0 OrElse ShapeIndex >= Shapes.Count Then Return False
            Shapes.RemoveAt(ShapeIndex) : Tbl.Rows.RemoveAt(ShapeIndex)
            Dirty = True
            Return True
        End Function

        Public Function EditInsertField(NewField As Field, ByRef FieldIndex As Integer, Optional cBack As Object = Nothing) As Boolean
            If NewField Is Nothing Then Return False
            FieldIndex = Math.Max(0, Math.Min(FieldIndex, Tbl.NumFields))
            Tbl.InsertField(NewField, FieldIndex)
            Dirty = True
            Return True
        End Function

        Public Function StartEditingShapes(Optional StartEditTable As Boolean = True, Optional cBack As Object = Nothing) As Boolean
            ' This always returns True and checks nothing about the file, whereas MapWinGIS
            ' returns False when editing can't start.
            EditShp = True
            If StartEditTable Then EditTbl = True
            Return True
        End Function

        ''' <summary>With ApplyChanges the files are written (when anything changed or they are missing); without, the file is read again.</summary>
        Public Function StopEditingShapes(Optional ApplyChanges As Boolean = True, Optional StopEditTable As Boolean = True, Optional cBack As Object = Nothing) As Boolean
            Dim ok As Boolean = Finish(ApplyChanges)
            EditShp = False
            If StopEditTable Then EditTbl = False
            Return ok
        End Function

        Public Function StartEditingTable(Optional cBack As Object = Nothing) As Boolean
            EditTbl = True
            Return True
        End Function

        Public Function StopEditingTable(Optional ApplyChanges As Boolean = True, Optional cBack As Object = Nothing) As Boolean
            Dim ok As Boolean = Finish(ApplyChanges)
            EditTbl = False
            Return ok
        End Function

        Private Function Finish(ApplyChanges As Boolean) As Boolean
            If FileNameValue = "" Then Return True
            If ApplyChanges Then
                If Dirty OrElse Not File.Exists(FileNameValue) Then Return Write(FileNameValue)
                Return True
            End If
            If Not Dirty Then Return True
            Dim fn As String = FileNameValue, es As Boolean = EditShp, et As Boolean = EditTbl
            Dim ok As Boolean = File.Exists(fn) AndAlso Open(fn)
            If Not ok Then CreateNew(fn, TypeValue)
            EditShp = es : EditTbl = et : Dirty = False
            Return ok
        End Function
    End Class
End Namespace
