' Stand-in for the erosion model's (RUSLE2) automation: average annual soil loss A = R*K*LS*C*P (tons/acre/yr).
' Database (the project's .gdb, plain text): lines starting with # are comments; "[Table]" starts a table, its
' next line names the columns, each further line is a row; cells TAB-separated, numbers with '.'. Tables:
'   [Climate] R (rainfall factor, one row); [Soils] AREASYMBOL MUSYM K T SLOPE (erodibility, tolerable loss
'   t/ac/yr, representative slope %); [Crops] Crop C (crop name as in the plan, cover factor).
' LS = (L/72.6)^m * (65.41 sin²θ + 4.56 sinθ + 0.065), L slope length ft, θ = atan(SLOPE/100),
'   m = 0.5 (SLOPE >= 5), 0.4 (>= 3.5), 0.3 (>= 1), else 0.2.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices

Namespace MODRUSLE2

    Public Class Rusle2
        Private R As Double = -1
        Private Soils As New Dictionary(Of String, Double())(StringComparer.OrdinalIgnoreCase) ' AREASYMBOL|MUSYM -> K, T, SLOPE
        Private Crops As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal DatabaseFile As String)
            Dim Table As String = "", Cols As List(Of String) = Nothing, Inv As CultureInfo = CultureInfo.InvariantCulture
            If Not File.Exists(DatabaseFile) Then Throw New COMException("Erosion database not found: " & DatabaseFile)
            For Each Line As String In File.ReadAllLines(DatabaseFile)
                If Line.Trim = "" OrElse Line.StartsWith("#") Then Continue For
                If Line.Trim.StartsWith("[") AndAlso Line.Trim.EndsWith("]") Then
                    Table = Line.Trim.Trim("["c, "]"c).Trim.ToLowerInvariant
                    Cols = Nothing
                    Continue For
                End If
                Dim Cells As String() = Line.Split(ControlChars.Tab)
                If Cols Is Nothing Then
                    Cols = New List(Of String)
                    For Each C As String In Cells
                        Cols.Add(C.Trim.ToUpperInvariant)
                    Next
                    Continue For
                End If
                Dim Get_ As Func(Of String, String) = Function(Name) If(Cols.IndexOf(Name) >= 0 AndAlso Cols.IndexOf(Name) < Cells.Length, Cells(Cols.IndexOf(Name)).Trim, "")
                Try
                    Select Case Table
                        Case "climate"
                            R = Double.Parse(Get_("R"), Inv)
                        Case "soils"
                            Soils(Get_("AREASYMBOL") & "|" & Get_("MUSYM")) = New Double() _
                                {Double.Parse(Get_("K"), Inv), Double.Parse(Get_("T"), Inv), Double.Parse(Get_("SLOPE"), Inv)}
                        Case "crops"
                            Crops(Get_("CROP")) = Double.Parse(Get_("C"), Inv)
                    End Select
                Catch ex As FormatException
                    Throw New COMException("Bad " & Table & " row in " & DatabaseFile & ": " & Line)
                End Try
            Next
            If R < 0 OrElse Soils.Count = 0 Then Throw New COMException(DatabaseFile & " is not an erosion database (needs [Climate] R and [Soils])")
        End Sub

        ''' <summary>Tolerable soil loss T (tons/acre/yr) of the soil, or -1 when the database lacks it.</summary>
        Public Function SoilT(ByVal AreaSymbol As String, ByVal Musym As String) As Double
            Dim S As Double() = Nothing
            If Not Soils.TryGetValue(Trim(AreaSymbol) & "|" & Trim(Musym), S) Then Return -1
            Return S(1)
        End Function

        ''' <summary>Average annual soil loss (tons/acre/yr) of the soil under the crop on a slope of SlopeLength
        ''' feet (0 or less: 72.6), or -1 when the database lacks the soil or the crop.</summary>
        Public Function SoilLoss(ByVal AreaSymbol As String, ByVal Musym As String, ByVal Crop As String, _
                                 ByVal SlopeLength As Double, Optional ByVal P As Double = 1.0) As Double
            Dim S As Double() = Nothing, C As Double, M As Double, Theta As Double
            If Not Soils.TryGetValue(Trim(AreaSymbol) & "|" & Trim(Musym), S) Then Return -1
            If Not Crops.TryGetValue(Trim(Crop), C) Then Return -1
            If SlopeLength <= 0 Then SlopeLength = 72.6
            M = If(S(2) >= 5, 0.5, If(S(2) >= 3.5, 0.4, If(S(2) >= 1, 0.3, 0.2)))
            Theta = Math.Atan(S(2) / 100)
            Return R * S(0) * (SlopeLength / 72.6) ^ M * (65.41 * Math.Sin(Theta) ^ 2 + 4.56 * Math.Sin(Theta) + 0.065) * C * P
        End Function
    End Class

End Namespace
