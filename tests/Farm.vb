' Test helper: the stand-in host with the plug-in loaded as the host loads it, a scratch folder, and a blank
' farm project made through the plug-in's own Blank Project command.
Imports MapWindow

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
End Class
