' Stand-in for the nutrient planner's (MMP) automation objects: the application and its installed regions.
' Regions: one Regions/<STATE>.ini beside MMP.dll per installed state: [Region] Name=, DefaultPlanYears=;
' [SsaCnty] lines SsaId=CntyCode; [SoilKeys] soil keys (e.g. 41_AbC_1) separated by spaces, commas or lines.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace MMP

    Public Class Application
        Friend Regions As New List(Of Region)

        Public Sub New()
            Dim Dir As String = Path.Combine(Path.GetDirectoryName(AssemblyPath()), "Regions")
            If Not Directory.Exists(Dir) Then Throw New COMException("MMP is not installed (no regions folder " & Dir & ")")
            Dim Files As String() = Directory.GetFiles(Dir, "*.ini")
            Array.Sort(Files, StringComparer.OrdinalIgnoreCase)
            For Each F As String In Files
                Regions.Add(New Region(F))
            Next
        End Sub

        Private Shared Function AssemblyPath() As String
            Dim Asm As Reflection.Assembly = GetType(Application).Assembly
            Try
                Return New Uri(Asm.CodeBase).LocalPath ' the original folder even when the DLL is shadow-copied
            Catch
                Return Asm.Location
            End Try
        End Function

        Public Function OpenRegionList(ByVal Filter As String) As RegionList
            Dim L As New RegionList
            For Each R As Region In Regions
                If Filter = "" OrElse R.Abbr.ToUpperInvariant Like Filter.ToUpperInvariant Then L.Items.Add(R)
            Next
            Return L
        End Function

        Friend Function FindRegion(ByVal NameOrAbbr As String) As Region
            For Each R As Region In Regions
                If String.Equals(R.Name, NameOrAbbr, StringComparison.OrdinalIgnoreCase) OrElse _
                   String.Equals(R.Abbr, NameOrAbbr, StringComparison.OrdinalIgnoreCase) Then Return R
            Next
            Return Nothing
        End Function

        Public Function CreatePlanFile(ByVal RegionName As String, ByVal PlanYears As Integer) As PlanFile
            Dim R As Region = FindRegion(RegionName)
            If R Is Nothing Then Throw New COMException("Region '" & RegionName & "' is not installed")
            If PlanYears <= 0 Then PlanYears = R.DefaultPlanYears
            Return New PlanFile(Me, R, PlanYears)
        End Function

        Public Function OpenPlanFile(ByVal FileName As String, Optional ByVal Password As String = "") As PlanFile
            Return New PlanFile(Me, FileName)
        End Function

        ''' <summary>Major and minor version of MMP.dll, e.g. "0.31".</summary>
        Public ReadOnly Property Version() As String
            Get
                Dim V As Version = GetType(Application).Assembly.GetName().Version
                Return V.Major & "." & V.Minor.ToString("00")
            End Get
        End Property

        Public ReadOnly Property VersionInfo() As AppVersionInfo
            Get
                Return New AppVersionInfo
            End Get
        End Property
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class AppVersionInfo
        Public ReadOnly Property InternalName() As String
            Get
                Return GetType(Application).Assembly.GetName().Name
            End Get
        End Property
        Public ReadOnly Property FileVersion() As String
            Get
                Return GetType(Application).Assembly.GetName().Version.ToString()
            End Get
        End Property
    End Class

    Public Class RegionList
        Friend Items As New List(Of Region)
        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public ReadOnly Property Name(ByVal Index As Integer) As String
            Get
                Return Items(Index).Name
            End Get
        End Property
        Public ReadOnly Property InitFileFullName(ByVal Index As Integer) As String
            Get
                Return Items(Index).InitFile
            End Get
        End Property
        Public ReadOnly Property DefaultPlanYears(ByVal Index As Integer) As Integer
            Get
                Return Items(Index).DefaultPlanYears
            End Get
        End Property
    End Class

    Friend Class Region
        Public Abbr, Name, InitFile As String
        Public DefaultPlanYears As Integer = 5
        Public SsaCnty As New List(Of String()) ' {SsaId, CntyCode}
        Public SoilKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal File As String)
            Dim Section As String = "", Line As String
            InitFile = Path.GetFullPath(File)
            Abbr = Path.GetFileNameWithoutExtension(File).ToUpperInvariant
            Name = Abbr
            For Each Raw As String In IO.File.ReadAllLines(File)
                Line = Raw.Trim
                If Line = "" OrElse Line.StartsWith(";") OrElse Line.StartsWith("#") Then Continue For
                If Line.StartsWith("[") AndAlso Line.EndsWith("]") Then
                    Section = Line.Substring(1, Line.Length - 2).Trim.ToLowerInvariant
                    Continue For
                End If
                Dim Eq As Integer = Line.IndexOf("="c)
                Select Case Section
                    Case "region"
                        If Eq < 0 Then Continue For
                        Dim Key As String = Line.Substring(0, Eq).Trim.ToLowerInvariant, Val As String = Line.Substring(Eq + 1).Trim
                        If Key = "name" Then Name = Val
                        If Key = "defaultplanyears" Then DefaultPlanYears = CInt(Val)
                    Case "ssacnty"
                        If Eq > 0 Then SsaCnty.Add(New String() {Line.Substring(0, Eq).Trim, Line.Substring(Eq + 1).Trim})
                    Case "soilkeys"
                        For Each K As String In Line.Split(New Char() {" "c, ","c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                            SoilKeys.Add(K)
                        Next
                End Select
            Next
        End Sub
    End Class

End Namespace

Namespace MMP.Interop
    ' The plug-in imports this namespace but uses nothing from it; it must not hold a type named Application
    ' (mwMmpTools.FieldShapes.vb calls the Windows Forms Application.DoEvents).
    Friend Module InteropNamespace
    End Module
End Namespace
