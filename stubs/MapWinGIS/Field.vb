' Stand-in for the MapWinGIS Field (a dBase column) and Table (dBase rows, also the attribute part of a Shapefile).
Imports System.Linq
Imports NetTopologySuite.IO.Esri.Dbf
Imports NetTopologySuite.IO.Esri.Dbf.Fields

Namespace MapWinGIS
    Public Class Field
        Public Property Name As String = ""
        Public Property Type As FieldType = FieldType.STRING_FIELD
        Public Property Width As Integer = 10
        Public Property Precision As Integer
    End Class

    Public Class Table
        Friend ReadOnly Fields As New List(Of Field)
        Friend ReadOnly Rows As New List(Of Object())

        Public Function Close() As Boolean
            Fields.Clear() : Rows.Clear()
            Return True
        End Function

        Public ReadOnly Property NumFields As Integer
            Get
                Return Fields.Count
            End Get
        End Property

        Public ReadOnly Property Field(FieldIndex As Integer) As Field
            Get
                If FieldIndex < 0 OrElse FieldIndex >= Fields.Count Then Return Nothing
                Return Fields(FieldIndex)
            End Get
        End Property

        ''' <summary>String ("" when empty), Integer (whole-number column) or Double; an empty number gives 0.</summary>
        Public ReadOnly Property CellValue(FieldIndex As Integer, RowIndex As Integer) As Object
            Get
                If FieldIndex < 0 OrElse FieldIndex >= Fields.Count OrElse RowIndex < 0 OrElse RowIndex >= Rows.Count Then Return Nothing
                Dim v As Object = Rows(RowIndex)(FieldIndex)
                Select Case Fields(FieldIndex).Type
                    Case FieldType.STRING_FIELD
                        Return If(v Is Nothing, "", v)
                    Case FieldType.INTEGER_FIELD
                        Dim d As Double = If(v Is Nothing, 0.0, CDbl(v))
                        If Math.Abs(d) < Integer.MaxValue Then Return CInt(d)
                        Return d
                    Case Else
                        Return If(v Is Nothing, 0.0, CDbl(v))
                End Select
            End Get
        End Property

        ' ---- shared by Shapefile ----

        ''' <summary>The value as kept for the column: String, Double or Nothing (empty number). Throws when it is no number.</summary>
        Friend Function Coerce(FieldIndex As Integer, v As Object) As Object
            Dim f As Field = Fields(FieldIndex)
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return If(f.Type = FieldType.STRING_FIELD, "", Nothing)
            If f.Type = FieldType.STRING_FIELD Then
                Dim s As String = CStr(v)
                Return If(s.Length > f.Width AndAlso f.Width > 0, s.Substring(0, f.Width), s)
            End If
            If TypeOf v Is String AndAlso CStr(v).Trim() = "" Then Return Nothing
            Dim d As Double = CDbl(v)
            If f.Type = FieldType.INTEGER_FIELD OrElse f.Precision <= 0 Then d = Math.Round(d) Else d = Math.Round(d, Math.Min(f.Precision, 15))
            Return d
        End Function

        Friend Sub InsertField(f As Field, Index As Integer)
            Fields.Insert(Index, f)
            For i As Integer = 0 To Rows.Count - 1
                Dim r As List(Of Object) = Rows(i).ToList()
                r.Insert(Index, If(f.Type = FieldType.STRING_FIELD, "", Nothing))
                Rows(i) = r.ToArray()
            Next
        End Sub

        Friend Function NewRow() As Object()
            Return Fields.Select(Function(f) If(f.Type = FieldType.STRING_FIELD, CObj(""), Nothing)).ToArray()
        End Function

        Friend Sub ReadFields(dbf As DbfFieldCollection)
            For i As Integer = 0 To dbf.Count - 1
                Dim d As DbfField = dbf(i)
                Dim f As New Field With {.Name = d.Name, .Width = d.Length, .Precision = d.NumericScale}
                If d.FieldType = DbfType.Numeric Then
                    f.Type = If(d.NumericScale = 0, FieldType.INTEGER_FIELD, FieldType.DOUBLE_FIELD)
                ElseIf d.FieldType = DbfType.Float Then
                    f.Type = FieldType.DOUBLE_FIELD
                Else
                    f.Type = FieldType.STRING_FIELD : f.Precision = 0
                End If
                Fields.Add(f)
            Next
        End Sub

        Friend Function ReadRow(dbf As DbfFieldCollection) As Object()
            Dim row(Fields.Count - 1) As Object
            For i As Integer = 0 To Fields.Count - 1
                Dim v As Object = dbf(i).Value
                If TypeOf v Is Date Then v = CDate(v).ToString("yyyyMMdd")
                If TypeOf v Is Boolean Then v = If(CBool(v), "T", "F")
                row(i) = Coerce(i, v)
            Next
            Return row
        End Function

        Friend Function DbfFields() As DbfField()
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim r As New List(Of DbfField)
            For Each f As Field In Fields
                Dim nm As String = If(f.Name, "")
                nm = If(nm.Length > 10, nm.Substring(0, 10), nm)
                If nm = "" OrElse used.Contains(nm) Then nm = Left(If(nm = "", "FIELD", nm), 7) & r.Count.ToString("000")
                used.Add(nm)
                If f.Type = FieldType.STRING_FIELD Then
                    r.Add(New DbfCharacterField(nm, Math.Max(1, Math.Min(254, f.Width))))
                Else
                    Dim w As Integer = Math.Max(1, Math.Min(19, f.Width))
                    Dim dec As Integer = If(f.Type = FieldType.INTEGER_FIELD, 0, Math.Max(0, Math.Min(f.Precision, w - 2)))
                    r.Add(New DbfNumericDoubleField(nm, w, dec))
                End If
            Next
            Return r.ToArray()
        End Function

        Friend Sub WriteRow(dbf As DbfFieldCollection, Row As Integer)
            For i As Integer = 0 To Fields.Count - 1
                Dim v As Object = Rows(Row)(i)
                If Fields(i).Type = FieldType.STRING_FIELD Then
                    dbf(i).Value = If(v Is Nothing, "", CStr(v))
                Else
                    dbf(i).Value = If(v Is Nothing, Nothing, CType(CDbl(v), Double?))
                End If
            Next
        End Sub
    End Class
End Namespace
