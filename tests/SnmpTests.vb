' Tests of the farm project made from an SNMP 1.1 operation (New Farm Project > From SNMP 1.1 Operation).
Imports System.Xml
Imports MapWinGIS

Public Class SnmpTests
    Const LL As String = "+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs"

    ''' <summary>An operation folder with snmp.apr and a long/lat fields.shp of two fields of about 260 m x 220 m; returns snmp.apr.</summary>
    Private Shared Function Operation(ByVal F As Farm, ByVal Name As String, ByVal WithFields As Boolean) As String
        Dim OpDir As String = Path.Combine(F.Dir, Name)
        Directory.CreateDirectory(OpDir)
        File.WriteAllText(Path.Combine(OpDir, "snmp.apr"), "/3.1")
        If WithFields Then MakeShp(Path.Combine(OpDir, "fields.shp"), ShpfileType.SHP_POLYGON, LL, "FIELD_NAME,SUBFLD_NAM,COUNTY,FSA_TRACT,FSA_FIELD",
                                   Box(-87.0, 39.75, -86.997, 39.752) & "|North|A|18153||", Box(-86.996, 39.75, -86.993, 39.752) & "||||1234|5")
        Return Path.Combine(OpDir, "snmp.apr")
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
