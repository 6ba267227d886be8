' Tests of the import and export jobs (fields, features, practices; toolkit XML, GIS XML, iGIS, GISRoam, Irris).
Imports System.Linq
Imports System.Xml
Imports MapWinGIS

Public Class ExchangeTests
    Const LL As String = "+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs"
    Const Utm16 As String = "+proj=utm +zone=16 +ellps=GRS80 +datum=NAD83 +units=m +no_defs"

    ''' <summary>Writes a shapefile of string columns; each row is "x y, x y, ...|value|value".</summary>
    Private Shared Function MakeShp(ByVal FileName As String, ByVal Type As ShpfileType, ByVal Proj As String, ByVal Cols As String, ByVal ParamArray Rows() As String) As String
        Dim Sf As New Shapefile
        Sf.CreateNew(FileName, Type)
        Dim Names() As String = Cols.Split(","c)
        For i As Integer = 0 To Names.Length - 1
            Sf.EditInsertField(New Field With {.Name = Names(i), .Type = FieldType.STRING_FIELD, .Width = 30}, i)
        Next
        For Each Row As String In Rows
            Dim Parts() As String = Row.Split("|"c)
            Dim Shp As New Shape
            Shp.Create(Type)
            If Type <> ShpfileType.SHP_POINT Then Shp.InsertPart(0, 0)
            For Each Pair As String In Parts(0).Split(","c)
                Dim Xy() As String = Pair.Trim.Split(" "c)
                Shp.InsertPoint(New MapWinGIS.Point(Val(Xy(0)), Val(Xy(1))), Shp.numPoints)
            Next
            Dim n As Integer = Sf.NumShapes
            Sf.EditInsertShape(Shp, n)
            For i As Integer = 1 To Parts.Length - 1
                Sf.EditCellValue(i - 1, n, Parts(i))
            Next
        Next
        Sf.Projection = Proj
        Sf.StopEditingShapes(True, True)
        Sf.Close()
        Return FileName
    End Function

    ''' <summary>A clockwise square ring "x0 y0, x0 y1, x1 y1, x1 y0, x0 y0".</summary>
    Private Shared Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}", x0, y0, x1, y1)
    End Function

    Private Shared Function Col(ByVal Sf As Shapefile, ByVal Name As String) As Integer
        For i As Integer = 0 To Sf.NumFields - 1
            If Sf.Field(i).Name = Name Then Return i
        Next
        Return -1
    End Function

    Private Shared Function Cells(ByVal Sf As Shapefile, ByVal Name As String) As String()
        Return Enumerable.Range(0, Sf.NumShapes).Select(Function(i) CStr(Sf.CellValue(Col(Sf, Name), i))).ToArray()
    End Function

    Private Shared Function FieldsOf(ByVal F As Farm) As Shapefile
        For i As Integer = 0 To F.Host.Layers.NumLayers - 1
            Dim L = F.Host.Layers(F.Host.Layers.GetHandle(i))
            If Path.GetFileNameWithoutExtension(L.FileName).ToLower = "fields" Then Return CType(L.GetObject(), Shapefile)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub FieldsAreImportedFromShapefile()
        Using F As New Farm
            F.NewProject()
            Dim Src As String = MakeShp(Path.Combine(F.Dir, "imp.shp"), ShpfileType.SHP_POLYGON, LL, "FIELD_NAME,SUBFLD_NAM",
                Box(-87.0, 39.75, -86.997, 39.752) & "|North|A", Box(-86.996, 39.75, -86.993, 39.752) & "||")
            Ui.File(Src)
            F.Click("Fields from Shapefile")
            Dim Sf As Shapefile = FieldsOf(F)
            Assert.Equal({"North", "Import 2"}, Cells(Sf, "FIELD_NAME"))
            Assert.Equal("A", CStr(Sf.CellValue(Col(Sf, "SUBFLD_NAM"), 0)))
            Assert.InRange(CDbl(Sf.CellValue(Col(Sf, "ACRES"), 0)), 13.8, 14.4)
            Assert.True(Sf.Shape(0).Extents.xMin > 400000, "reprojected to UTM")
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub

    ''' <summary>A farm project in UTM 16 with field F1, a line practice layer Waterways (412) and a point feature layer Wells.</summary>
    Private Shared Sub Farmstead(ByVal F As Farm)
        F.NewProject()
        F.Host.Project.ProjectProjection = Utm16
        Ui.Fill(Of NewFieldForm)(Sub(x) x.FldNameEdit.Text = "F1")
        F.Draw("fields", Box(500000, 4400000, 500300, 4400200))
        Console.WriteLine("DBG1 " & FieldsOf(F).Shape(0).NumParts)
        Ui.Input("Waterways")
        F.Click("Practice Layer - Line")
        Ui.Fill(Of NewPracticeForm)(Sub(x)
                                        x.PracNameEdit.Text = "Waterway"
                                        x.PracCodeEdit.Text = "412"
                                    End Sub)
        F.Draw("Waterways", "500100 4400050, 500200 4400150")
        Console.WriteLine("DBG2 " & FieldsOf(F).Shape(0).NumParts)
        Ui.Input("Wells")
        F.Click("Feature Layer - Point")
        Ui.Fill(Of NewFeatureForm)(Sub(x)
                                       x.FeatNameEdit.Text = "Well 1"
                                       x.SetbackEdit.Text = "150"
                                   End Sub)
        F.Draw("Wells", "500400 4400100")
        Console.WriteLine("DBG3 " & FieldsOf(F).Shape(0).NumParts)
    End Sub

    <Fact>
    Public Sub ConservationPlanIsExportedAndImportedAsFields()
        Using F As New Farm
            Farmstead(F)
            Dim Xml As String = Path.Combine(F.Dir, "North", "North.consplan.xml")
            Ui.File(Xml)
            Ui.Button("OK")
            F.Click("Conservation Plan to XML File")
            Assert.True(Ui.Seen.Any(Function(s) s.Contains("1 fields exported")), String.Join(" | ", Ui.Seen))
            Dim Doc As New XmlDocument
            Doc.Load(Xml)
            Assert.Equal("18", Doc.SelectSingleNode("//StateCode").InnerText)
            Dim Lus As XmlNodeList = Doc.SelectNodes("//ConservationPlanningLandUnit")
            Assert.Equal(2, Lus.Count)
            Assert.Equal("CR", Lus(0).SelectSingleNode("LandUseCode").InnerText)
            Assert.Equal("F1", Lus(0).SelectSingleNode("LandUnitNumber").InnerText)
            Assert.Equal({"412", "590"}, Lus(0).SelectNodes(".//PracticeCode").Cast(Of XmlNode).Select(Function(n) n.InnerText).OrderBy(Function(s) s).ToArray())
            Assert.Equal("HQ", Lus(1).SelectSingleNode("LandUseCode").InnerText)
            F.NewProject("South")
            Ui.File(Xml)
            F.Click("Fields from Toolkit XML File")
            Dim Sf As Shapefile = FieldsOf(F)
            Assert.Equal({"F1"}, Cells(Sf, "FIELD_NAME"))
            Assert.InRange(CDbl(Sf.CellValue(Col(Sf, "ACRES"), 0)), 14.7, 14.9)
            Assert.Empty(Ui.Unanswered)
        End Using
    End Sub
End Class
