' Test helper: the stand-in host with the plug-in loaded as the host loads it, a scratch folder, and a blank
' farm project made through the plug-in's own Blank Project command.
Imports MapWindow
Imports MapWinGIS

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Farm
    Implements IDisposable
    Public Host As MapWin
    Public Plugin As mwMmpTools
    Public Dir As String
    Public ProjFile As String = ""

    Public Sub New()
        Dir = Path.Combine(Path.GetTempPath(), "mmptest_" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Dir)
        ' Mono's file dialogs fall back to the Desktop folder when the last one used is gone.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        ' Pages and documents the plug-in opens with xdg-open go to no browser during tests.
        Environment.SetEnvironmentVariable("BROWSER", "true")
        Host = New MapWin()
        Plugin = New mwMmpTools()
        Host.LoadPlugin(Plugin)
    End Sub

    ''' <summary>Makes a blank farm project named Name in the scratch folder; returns the .mwprj path.</summary>
    Public Function NewProject(Optional ByVal Name As String = "North", Optional ByVal State As String = "IN") As String
        Ui.File(Path.Combine(Dir, Name))
        Ui.Button("Yes")
        Ui.Input(State)
        Ui.Button("OK")
        Click("Blank Project")
        ProjFile = Path.Combine(Dir, Name, Name & ".mwprj")
        Return ProjFile
    End Function

    ''' <summary>Clicks a menu item or button by key, answering its boxes from the queued answers.</summary>
    Public Sub Click(ByVal Key As String)
        Ui.Run(Sub() Host.ClickItem(Key))
    End Sub

    ''' <summary>Handle of the layer named Name, or -1.</summary>
    Public Function Handle(ByVal Name As String) As Integer
        For i As Integer = 0 To Host.Layers.NumLayers - 1
            If Host.Layers(Host.Layers.GetHandle(i)).Name = Name Then Return Host.Layers.GetHandle(i)
        Next
        Return -1
    End Function

    Public Function Shapes(ByVal Name As String) As MapWinGIS.Shapefile
        Return CType(Host.Layers(Handle(Name)).GetObject(), MapWinGIS.Shapefile)
    End Function

    ''' <summary>Draws a shape on the layer as a user does with the host's shape editor.</summary>
    Public Function Draw(ByVal LayerName As String, ByVal Vertices As String) As Integer
        Dim Idx As Integer = -1
        Host.ChooseLayer(Handle(LayerName))
        Ui.Run(Sub() Idx = Host.AddShape(Vertices))
        Return Idx
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Host.UnloadPlugins()
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>Draws field Name on the fields layer, answering the New Field box with the name.</summary>
    Public Function DrawField(ByVal Name As String, ByVal Vertices As String) As Integer
        Ui.Fill(Of NewFieldForm)(Sub(d) d.FldNameEdit.Text = Name)
        Return Draw("fields", Vertices)
    End Function

    ''' <summary>Draws field Name as a 200 m square with its lower left corner at x 4400000.</summary>
    Public Function DrawField(ByVal Name As String, ByVal x As Integer) As Integer
        Return DrawField(Name, String.Format("{0} 4400000, {1} 4400000, {1} 4400200, {0} 4400200", x, x + 200))
    End Function

    ''' <summary>Writes a shapefile of string columns in the project folder (see MakeShp) and adds it to the map.</summary>
    Public Sub AddShapefile(ByVal Name As String, ByVal Type As ShpfileType, ByVal Cols As String, ByVal ParamArray Rows() As String)
        Host.Layers.Add(MakeShp(Path.Combine(Path.GetDirectoryName(ProjFile), Name & ".shp"), Type, "", Cols, Rows))
    End Sub
End Class

' Shapefile helpers shared by the tests: test shapefiles written from rows, and cells read by column name.
Public Module ShapefileHelpers
    ''' <summary>A clockwise rectangular ring "x0 y0, x0 y1, x1 y1, x1 y0, x0 y0".</summary>
    Public Function Box(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}", x0, y0, x1, y1)
    End Function

    ''' <summary>Writes a shapefile of string columns Cols ("A,B"; projection Proj unless ""); each row is
    ''' "x y, x y, ...|value|value", its parts split by ";".</summary>
    Public Function MakeShp(ByVal FileName As String, ByVal Type As ShpfileType, ByVal Proj As String, ByVal Cols As String, ByVal ParamArray Rows() As String) As String
        Dim Sf As New Shapefile
        Sf.CreateNew(FileName, Type)
        Dim Names() As String = Cols.Split(","c)
        For i As Integer = 0 To Names.Length - 1
            Sf.EditInsertField(New Field With {.Name = Names(i), .Type = FieldType.STRING_FIELD, .Width = 30}, i)
        Next
        For Each Row As String In Rows
            Dim Parts() As String = Row.Split("|"c), Shp As New Shape
            Shp.Create(Type)
            For Each Ring As String In Parts(0).Split(";"c)
                If Type <> ShpfileType.SHP_POINT Then Shp.InsertPart(Shp.numPoints, Shp.NumParts)
                For Each Pair As String In Ring.Split(","c)
                    Dim Xy() As String = Pair.Trim.Split(" "c)
                    Shp.InsertPoint(New MapWinGIS.Point(Val(Xy(0)), Val(Xy(1))), Shp.numPoints)
                Next
            Next
            Dim n As Integer = Sf.NumShapes
            Sf.EditInsertShape(Shp, n)
            For i As Integer = 1 To Parts.Length - 1
                Sf.EditCellValue(i - 1, n, Parts(i))
            Next
        Next
        If Proj <> "" Then Sf.Projection = Proj
        Sf.StopEditingShapes(True, True)
        Sf.Close()
        Return FileName
    End Function

    Public Function Col(ByVal Sf As Shapefile, ByVal Name As String) As Integer
        For i As Integer = 0 To Sf.NumFields - 1
            If Sf.Field(i).Name = Name Then Return i
        Next
        Throw New ArgumentException(Name)
    End Function

    Public Function Cell(ByVal Sf As Shapefile, ByVal ColName As String, ByVal Row As Integer) As Object
        Return Sf.CellValue(Col(Sf, ColName), Row)
    End Function

    ''' <summary>The values of column Name, one a shape, as strings.</summary>
    Public Function Cells(ByVal Sf As Shapefile, ByVal Name As String) As String()
        Return Enumerable.Range(0, Sf.NumShapes).Select(Function(i) CStr(Sf.CellValue(Col(Sf, Name), i))).ToArray()
    End Function
End Module
