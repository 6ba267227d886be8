' Tests of the farm project made from an SNMP 1.1 operation (New Farm Project > From SNMP 1.1 Operation).
Imports System.Linq
Imports System.Xml
Imports MapWinGIS

Public Class SnmpTests
    Const LL As String = "+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs"

    ''' <summary>An operation folder with snmp.apr and a long/lat fields.shp of two 300 m x 220 m fields; returns snmp.apr.</summary>
    Private Shared Function Operation(ByVal F As Farm, ByVal Name As String, ByVal WithFields As Boolean) As String
        Dim OpDir As String = Path.Combine(F.Dir, Name), Cols() As String = {"FIELD_NAME", "SUBFLD_NAM", "COUNTY", "FSA_TRACT", "FSA_FIELD"}
        Directory.CreateDirectory(OpDir)
        File.WriteAllText(Path.Combine(OpDir, "snmp.apr"), "/3.1")
        If Not WithFields Then Return Path.Combine(OpDir, "snmp.apr")
        Dim Sf As New Shapefile, Rows()() As String = {New String() {"North", "A", "18153", "", ""}, New String() {"", "", "", "1234", "5"}}
        Sf.CreateNew(Path.Combine(OpDir, "fields.shp"), ShpfileType.SHP_POLYGON)
        For i As Integer = 0 To Cols.Length - 1
            Sf.EditInsertField(New Field With {.Name = Cols(i), .Type = FieldType.STRING_FIELD, .Width = 20}, i)
        Next
        For r As Integer = 0 To 1
            Dim Shp As New Shape, x0 As Double = -87.0 + r * 0.004
            Shp.Create(ShpfileType.SHP_POLYGON)
            Shp.InsertPart(0, 0)
            For Each Xy In {({x0, 39.75}), ({x0, 39.752}), ({x0 + 0.003, 39.752}), ({x0 + 0.003, 39.75}), ({x0, 39.75})}
                Shp.InsertPoint(New MapWinGIS.Point(Xy(0), Xy(1)), Shp.numPoints)
            Next
            Sf.EditInsertShape(Shp, r)
            For c As Integer = 0 To Cols.Length - 1
                Sf.EditCellValue(c, r, Rows(r)(c))
            Next
        Next
        Sf.Projection = LL
        Sf.StopEditingShapes(True, True)
        Sf.Close()
        Return Path.Combine(OpDir, "snmp.apr")
    End Function

    Private Shared Function Cells(ByVal Sf As Shapefile, ByVal Name As String) As String()
        Dim c As Integer = Enumerable.Range(0, Sf.NumFields).First(Function(i) Sf.Field(i).Name = Name)
        Return Enumerable.Range(0, Sf.NumShapes).Select(Function(i) CStr(Sf.CellValue(c, i))).ToArray()
    End Function

    <Fact>
    Public Sub ProjectFromSnmpOperation()
        Using F As New Farm
            Dim ProjDir As String = Path.Combine(F.Dir, "Farm1")
            Ui.File(Operation(F, "Op1", True)) : Ui.File(ProjDir) : Ui.Button("Yes") : Ui.Input("in")
            F.Click("From SNMP 1.1 Operation")
            Assert.Empty(Ui.Unanswered)
            Assert.Equal(Path.Combine(ProjDir, "Farm1.mwprj"), F.Host.Project.FileName)
            Dim Doc As New XmlDocument
            Doc.Load(Path.Combine(ProjDir, "Farm1.mwmmp"))
            Assert.Equal("IN", Doc.DocumentElement("State").InnerText)
            Dim Sf As Shapefile = F.Shapes("fields")
            Assert.Equal({"North", "1234-5"}, Cells(Sf, "FIELD_NAME"))
            Assert.Equal({"North (A)", "1234-5"}, Cells(Sf, "FIELD_LBL"))
            Assert.Equal({"18153", ""}, Cells(Sf, "COUNTY"))
            Assert.Equal({"1234", "5"}, {Cells(Sf, "FSA_TRACT")(1), Cells(Sf, "FSA_FIELD")(1)})
            Assert.InRange(CDbl(Cells(Sf, "ACRES")(0)), 13.8, 14.4)
            Assert.True(Sf.Shape(0).Extents.xMin > 400000, "fields in UTM")
            ' The project keeps the UTM zone its fields were put in, so later imports and exports agree with them.
            Assert.Contains("+zone=16", F.Host.Project.ProjectProjection)
        End Using
    End Sub
    <Fact>
    Public Sub SnmpRefusalsLeaveNothingMade()
        Using F As New Farm
            ' An operation without fields.shp is refused before a folder is asked for.
            Ui.File(Operation(F, "Op0", False)) : Ui.Button("OK")
            F.Click("From SNMP 1.1 Operation")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("does not have fields layer"))
            Assert.Empty(Ui.Unanswered)
            ' A refused state stops before the project folder is made.
            Dim ProjDir As String = Path.Combine(F.Dir, "Bad")
            Ui.File(Operation(F, "Op1", True)) : Ui.File(ProjDir) : Ui.Button("Yes") : Ui.Input("ZZ") : Ui.Button("OK") : Ui.Button("OK")
            F.Click("From SNMP 1.1 Operation")
            Assert.Contains(Ui.Seen, Function(s) s.Contains("Unable to create farm project from SNMP operation"))
            Assert.Empty(Ui.Unanswered)
            Assert.False(Directory.Exists(ProjDir))
            Assert.Equal("", F.Host.Project.FileName & "")
        End Using
    End Sub
End Class
