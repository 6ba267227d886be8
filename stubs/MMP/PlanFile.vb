' Stand-in for the nutrient planner's (MMP) plan file object. Plan file format (plain text, UTF-8):
'   first line "MMP plan"; lines starting with # are comments; "[Table]" starts a table, its next line names
'   the columns (TAB-separated, any order or subset), each further line is a row of TAB-separated cells.
'   Empty cell = unset (DBNull; Yes/No cells read False, Operation.StartCrpYr reads 0 = not set).
'   Yes/No: True/False/Yes/No/1/0; numbers with '.'; in text \t \n \r \\ are escapes. Rows are 0-based.
'   SsaCnty comes from the plan's region (InitInfo.StateAbbr) and is not saved.
' P loss risk (PLossRisk): points = soil loss (t/ac/yr: <1 0, <3 1, <5 2, else 3) + the field's manure
'   applications that crop year (0, 1, 2 or more = 2) + distance to water (ft: <=100 3, <=300 2, <=1000 1,
'   farther or unknown (<0) 0) - 1 with an erosion practice (329 330 340 585 600) - 1 with a buffer
'   practice (390 391 393 412); 0-2 Low, 3-4 Medium, 5-6 High, 7 or more Very High.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace MMP

    Public Class PlanFile
        ' Column type after the name: % Integer, 0 Integer reading 0 when unset, # Double, ? Yes/No, none text.
        Private Shared ReadOnly Schema As String() = {
            "InitInfo:StateAbbr", "PlanInfo:PlanYears%",
            "Operation:StartCrpYr0 StartPlnYr% StartPlnMo% CntyCode Contact Address Town State Zip EMail OffPhone",
            "Field:Field% ID SubID Size# SpreadSize# NotManured? DistToStor# DistToWtr# SlopeLen# CntyCode SoilKey WtrshdHuc FarmId FsaFarm% FsaTract% FsaField% Notes",
            "Crop:Field% CropYrNum% CropDef% IsPrimary?", "CropDef:CropDef% Name ToMaxCrop% NRemoved# PRemoved# KRemoved#",
            "ManureApp:Field% CropYrNum%", "SsaCnty:SsaId CntyCode"}
        Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Class Table
            Public Name As String
            Public Cols As New List(Of String), Types As New List(Of String)
            Public Rows As New List(Of Object())
        End Class

        Private Tables As New List(Of Table)
        Private App As Application
        Private PlanRegion As Region

        Friend Sub New(ByVal Owner As Application, ByVal R As Region, ByVal PlanYears As Integer)
            App = Owner
            Init()
            Value("InitInfo", 0, "StateAbbr") = R.Abbr
            Value("PlanInfo", 0, "PlanYears") = PlanYears
            SetRegion(R)
        End Sub

        Friend Sub New(ByVal Owner As Application, ByVal FileName As String)
            Dim Lines As String(), T As Table = Nothing, Map As New List(Of Integer), i As Integer, n As Integer = 0
            App = Owner
            Init()
            For Each T In Tables
                T.Rows.Clear()
            Next
            If Not File.Exists(FileName) Then Throw New COMException("Plan file not found: " & FileName)
            Lines = File.ReadAllLines(FileName, Encoding.UTF8)
            Do While n < Lines.Length AndAlso Lines(n).Trim = ""
                n += 1
            Loop
            If n >= Lines.Length OrElse Not Lines(n).TrimStart.StartsWith("MMP plan", StringComparison.OrdinalIgnoreCase) Then
                Throw New COMException(FileName & " is not an MMP plan file")
            End If
            For n = n + 1 To Lines.Length - 1
                Dim Line As String = Lines(n).TrimEnd(ControlChars.Cr, ControlChars.Lf)
                If Line.Trim = "" OrElse Line.StartsWith("#") Then Continue For
                If Line.StartsWith("[") AndAlso Line.TrimEnd.EndsWith("]") Then
                    Dim Nm As String = Line.Trim.Trim("["c, "]"c).Trim
                    T = FindTable(Nm, False)
                    If T Is Nothing Then
                        T = New Table With {.Name = Nm}
                        Tables.Add(T)
                    End If
                    If Nm.Equals("SsaCnty", StringComparison.OrdinalIgnoreCase) Then T = Nothing ' comes from the region
                    Map = Nothing
                    Continue For
                End If
                If T Is Nothing Then Continue For
                Dim Cells As String() = Line.Split(ControlChars.Tab)
                If Map Is Nothing Then
                    Map = New List(Of Integer)
                    For Each C As String In Cells
                        i = ColIndex(T, C.Trim)
                        If i < 0 AndAlso C.Trim <> "" Then
                            T.Cols.Add(C.Trim) : T.Types.Add("")
                            i = T.Cols.Count - 1
                        End If
                        Map.Add(i)
                    Next
                    Continue For
                End If
                If Line.Replace(ControlChars.Tab, "").Trim = "" Then Continue For
                Dim Row As Object() = NewRow(T)
                For i = 0 To Math.Min(Cells.Length, Map.Count) - 1
                    If Map(i) >= 0 Then
                        Try
                            Row(Map(i)) = Conv(Unescape(Cells(i).Trim), T.Types(Map(i)))
                        Catch ex As Exception
                            Throw New COMException(FileName & " line " & (n + 1) & ": " & ex.Message)
                        End Try
                    End If
                Next
                T.Rows.Add(Row)
            Next
            For Each Nm As String In New String() {"InitInfo", "PlanInfo", "Operation"}
                T = FindTable(Nm, True)
                If T.Rows.Count = 0 Then T.Rows.Add(NewRow(T))
            Next
            If IsDBNull(Value("InitInfo", 0, "StateAbbr")) Then Throw New COMException(FileName & " is not an MMP plan file (no InitInfo StateAbbr)")
            SetRegion(App.FindRegion(CStr(Value("InitInfo", 0, "StateAbbr"))))
        End Sub

        Private Sub Init()
            For Each S As String In Schema
                Dim T As New Table With {.Name = S.Split(":"c)(0)}
                For Each C As String In S.Split(":"c)(1).Split(" "c)
                    Dim Ty As String = C.Substring(C.Length - 1)
                    If "%0#?".Contains(Ty) Then C = C.Substring(0, C.Length - 1) Else Ty = ""
                    T.Cols.Add(C) : T.Types.Add(Ty)
                Next
                Tables.Add(T)
            Next
            For Each Nm As String In New String() {"InitInfo", "PlanInfo", "Operation"}
                FindTable(Nm, True).Rows.Add(NewRow(FindTable(Nm, True)))
            Next
        End Sub

        Private Sub SetRegion(ByVal R As Region)
            PlanRegion = R
            If R Is Nothing Then Exit Sub
            For Each SC As String() In R.SsaCnty
                FindTable("SsaCnty", True).Rows.Add(New Object() {SC(0), SC(1)})
            Next
        End Sub

        Private Function FindTable(ByVal Name As String, ByVal MustExist As Boolean) As Table
            For Each T As Table In Tables
                If String.Equals(T.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return T
            Next
            If MustExist Then Throw New COMException("No table '" & Name & "' in the plan")
            Return Nothing
        End Function

        Private Shared Function ColIndex(ByVal T As Table, ByVal Column As String) As Integer
            For i As Integer = 0 To T.Cols.Count - 1
                If String.Equals(T.Cols(i), Column, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Function Col(ByVal T As Table, ByVal Column As String) As Integer
            Dim i As Integer = ColIndex(T, Column)
            If i < 0 Then Throw New COMException("No column '" & Column & "' in table " & T.Name)
            Return i
        End Function

        Private Shared Function NewRow(ByVal T As Table) As Object()
            Dim Row(T.Cols.Count - 1) As Object
            For i As Integer = 0 To Row.Length - 1
                Row(i) = Conv(Nothing, T.Types(i))
            Next
            Return Row
        End Function

        ''' <summary>Converts a value to a column type; Nothing, DBNull or blank text unset the cell.</summary>
        Private Shared Function Conv(ByVal V As Object, ByVal Ty As String) As Object
            If V Is Nothing OrElse IsDBNull(V) OrElse (TypeOf V Is String AndAlso CStr(V).Trim = "") Then
                If Ty = "?" Then Return False
                If Ty = "0" Then Return 0
                Return DBNull.Value
            End If
            Select Case Ty
                Case "%", "0"
                    Return CInt(Math.Round(Convert.ToDouble(V, Inv)))
                Case "#"
                    Return Convert.ToDouble(V, Inv)
                Case "?"
                    If TypeOf V Is String Then
                        Select Case CStr(V).Trim.ToLowerInvariant
                            Case "true", "yes", "y", "1", "-1" : Return True
                            Case "false", "no", "n", "0" : Return False
                        End Select
                        Throw New FormatException("'" & CStr(V) & "' is not Yes/No")
                    End If
                    Return Convert.ToBoolean(V, Inv)
                Case Else
                    Return Convert.ToString(V, Inv)
            End Select
        End Function

        Private Function Cell(ByVal Table As String, ByVal Row As Integer, ByVal Column As String, ByRef T As Table) As Integer
            T = FindTable(Table, True)
            If Row < 0 OrElse Row >= T.Rows.Count Then Throw New COMException("Row " & Row & " is out of range in table " & T.Name)
            Dim i As Integer = Col(T, Column)
            If T.Rows(Row).Length < T.Cols.Count Then
                Dim R As Object() = T.Rows(Row)
                ReDim Preserve R(T.Cols.Count - 1)
                For j As Integer = T.Rows(Row).Length To R.Length - 1
                    R(j) = Conv(Nothing, T.Types(j))
                Next
                T.Rows(Row) = R
            End If
            Return i
        End Function

        Public Property Value(ByVal Table As String, ByVal Row As Integer, ByVal Column As String) As Object
            Get
                Dim T As Table = Nothing, i As Integer = Cell(Table, Row, Column, T)
                Return T.Rows(Row)(i)
            End Get
            Set(ByVal NewValue As Object)
                Dim T As Table = Nothing, i As Integer = Cell(Table, Row, Column, T)
                Try
                    T.Rows(Row)(i) = Conv(NewValue, T.Types(i))
                Catch ex As Exception
                    Throw New COMException("Invalid value for " & T.Name & "." & T.Cols(i) & ": " & ex.Message)
                End Try
            End Set
        End Property

        Public Function RowCount(ByVal Table As String) As Integer
            Return FindTable(Table, True).Rows.Count
        End Function

        ''' <summary>Inserts an empty row at Row; a new Field row gets the next field number in column Field.</summary>
        Public Sub InsertRow(ByVal Table As String, ByVal Row As Integer)
            Dim T As Table = FindTable(Table, True), FieldNum As Integer = 0
            If Row < 0 OrElse Row > T.Rows.Count Then Throw New COMException("Row " & Row & " is out of range in table " & T.Name)
            Dim R As Object() = NewRow(T)
            If T.Name.Equals("Field", StringComparison.OrdinalIgnoreCase) Then
                Dim i As Integer = Col(T, "Field")
                For Each Other As Object() In T.Rows
                    If Other.Length > i AndAlso Not IsDBNull(Other(i)) Then FieldNum = Math.Max(FieldNum, CInt(Other(i)))
                Next
                R(i) = FieldNum + 1
            End If
            T.Rows.Insert(Row, R)
        End Sub

        ''' <summary>SoilKey: known to the plan's region; WtrshdHuc: a 12-digit code; others: converts to the column type.</summary>
        Public Function ValueIsValid(ByVal Table As String, ByVal Row As Integer, ByVal Column As String, ByVal NewValue As Object, Optional ByVal Extra As Object = Nothing) As Boolean
            Dim T As Table = FindTable(Table, False)
            If T Is Nothing OrElse ColIndex(T, Column) < 0 Then Return False
            Dim S As String = If(NewValue Is Nothing OrElse IsDBNull(NewValue), "", Convert.ToString(NewValue, Inv).Trim)
            If Column.Equals("SoilKey", StringComparison.OrdinalIgnoreCase) Then Return PlanRegion IsNot Nothing AndAlso PlanRegion.SoilKeys.Contains(S)
            If Column.Equals("WtrshdHuc", StringComparison.OrdinalIgnoreCase) Then
                If S.Length <> 12 Then Return False
                For Each Ch As Char In S
                    If Ch < "0"c OrElse Ch > "9"c Then Return False
                Next
                Return True
            End If
            Try
                Conv(NewValue, T.Types(ColIndex(T, Column)))
                Return True
            Catch
                Return False
            End Try
        End Function

        Public Sub SaveAs(ByVal FileName As String)
            Dim SB As New StringBuilder
            SB.Append("MMP plan").Append(vbLf)
            For Each T As Table In Tables
                If T.Name.Equals("SsaCnty", StringComparison.OrdinalIgnoreCase) Then Continue For
                SB.Append("[").Append(T.Name).Append("]").Append(vbLf)
                SB.Append(String.Join(vbTab, T.Cols.ToArray)).Append(vbLf)
                For Each R As Object() In T.Rows
                    Dim Cells As New List(Of String)
                    For i As Integer = 0 To T.Cols.Count - 1
                        Dim V As Object = If(i < R.Length, R(i), Nothing)
                        If V Is Nothing OrElse IsDBNull(V) Then
                            Cells.Add("")
                        ElseIf TypeOf V Is Double Then
                            Cells.Add(CDbl(V).ToString("R", Inv))
                        Else
                            Cells.Add(Escape(Convert.ToString(V, Inv)))
                        End If
                    Next
                    SB.Append(String.Join(vbTab, Cells.ToArray)).Append(vbLf)
                Next
            Next
            Try
                File.WriteAllText(FileName, SB.ToString, New UTF8Encoding(False))
            Catch ex As Exception
                Throw New COMException("Unable to save " & FileName & ": " & ex.Message)
            End Try
        End Sub

        ''' <summary>P loss risk of the field in plan row FieldRow for crop year CropYrNum, by the rule at the top.</summary>
        Public Function PLossRisk(ByVal FieldRow As Integer, ByVal CropYrNum As Integer, ByVal SoilLoss As Double, _
                                  ByVal DistToWater As Double, ByVal Practices As String) As String
            Dim Pts As Integer, Apps As Integer = 0, FieldNum As Object = Value("Field", FieldRow, "Field")
            For r As Integer = 0 To RowCount("ManureApp") - 1
                If FieldNum.Equals(Value("ManureApp", r, "Field")) AndAlso CropYrNum.Equals(Value("ManureApp", r, "CropYrNum")) Then Apps += 1
            Next
            Pts = If(SoilLoss < 1, 0, If(SoilLoss < 3, 1, If(SoilLoss < 5, 2, 3))) + Math.Min(Apps, 2)
            If DistToWater >= 0 Then Pts += If(DistToWater <= 100, 3, If(DistToWater <= 300, 2, If(DistToWater <= 1000, 1, 0)))
            Dim Codes As New List(Of String)(System.Text.RegularExpressions.Regex.Split(If(Practices, ""), "[^0-9]+"))
            If Codes.Exists(Function(c) Array.IndexOf(New String() {"329", "330", "340", "585", "600"}, c) >= 0) Then Pts -= 1
            If Codes.Exists(Function(c) Array.IndexOf(New String() {"390", "391", "393", "412"}, c) >= 0) Then Pts -= 1
            If Pts <= 2 Then Return "Low"
            If Pts <= 4 Then Return "Medium"
            If Pts <= 6 Then Return "High"
            Return "Very High"
        End Function

        Private Shared Function Escape(ByVal S As String) As String
            Return S.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Private Shared Function Unescape(ByVal S As String) As String
            If S.IndexOf("\"c) < 0 Then Return S
            Dim SB As New StringBuilder
            For i As Integer = 0 To S.Length - 1
                If S(i) = "\"c AndAlso i < S.Length - 1 Then
                    i += 1
                    Select Case S(i)
                        Case "t"c : SB.Append(vbTab)
                        Case "n"c : SB.Append(vbLf)
                        Case "r"c : SB.Append(vbCr)
                        Case Else : SB.Append(S(i))
                    End Select
                Else
                    SB.Append(S(i))
                End If
            Next
            Return SB.ToString
        End Function
    End Class

End Namespace
