' Stand-in for the GIS host's plug-in interface types (only what the plug-in uses); the stand-in host implements them.
Imports System.Drawing

Namespace MapWindow.Interfaces

    ''' <summary>
    ''' Declares the contracts between the GIS host and a plug-in. The host calls IPlugin's
    ''' Initialize with an IMapWin, then sends events through the other IPlugin members, many with a
    ''' ByRef Handled flag. Through IMapWin the plug-in reaches menus and toolbar buttons by name,
    ''' and layers by an integer handle. Layers.GetHandle turns a position into that handle.
    ''' Selection, project settings and broadcast messages are reached the same way.
    ''' </summary>
    Public Enum eLayerType
        Invalid = -1
        Image = 0
        LineShapefile = 1
        PointShapefile = 2
        PolygonShapefile = 3
        Grid = 4
    End Enum

    Public Enum ClickLocation
        None = 0
        Layer = 1
        Group = 2
    End Enum

    Public Interface IPlugin
        ReadOnly Property Name() As String
        ReadOnly Property Author() As String
        ReadOnly Property Version() As String
        ReadOnly Property Description() As String
        ReadOnly Property BuildDate() As String
        ReadOnly Property SerialNumber() As String
        Sub Initialize(ByVal MapWin As IMapWin, ByVal ParentHandle As Integer)
        Sub Terminate()
        Sub ItemClicked(ByVal ItemName As String, ByRef Handled As Boolean)
        Sub LayerRemoved(ByVal Handle As Integer)
        Sub LayersAdded(ByVal Layers() As Layer)
        Sub LayersCleared()
        Sub LayerSelected(ByVal Handle As Integer)
        Sub LegendDoubleClick(ByVal Handle As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub LegendMouseDown(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub LegendMouseUp(ByVal Handle As Integer, ByVal Button As Integer, ByVal Location As ClickLocation, ByRef Handled As Boolean)
        Sub MapDragFinished(ByVal Bounds As Rectangle, ByRef Handled As Boolean)
        Sub MapExtentsChanged()
        Sub MapMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean)
        Sub MapMouseMove(ByVal ScreenX As Integer, ByVal ScreenY As Integer, ByRef Handled As Boolean)
        Sub MapMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal x As Integer, ByVal y As Integer, ByRef Handled As Boolean)
        Sub Message(ByVal msg As String, ByRef Handled As Boolean)
        Sub ProjectLoading(ByVal ProjectFile As String, ByVal SettingsString As String)
        Sub ProjectSaving(ByVal ProjectFile As String, ByRef SettingsString As String)
        Sub ShapesSelected(ByVal Handle As Integer, ByVal SelectInfo As SelectInfo)
    End Interface

    Public Interface IMapWin
        ReadOnly Property Menus() As Menus
        ReadOnly Property Toolbar() As Toolbar
        ReadOnly Property Layers() As Layers
        ReadOnly Property Project() As Project
        ReadOnly Property View() As View
        ReadOnly Property Plugins() As Plugins
        ReadOnly Property ApplicationInfo() As ApplicationInfo
    End Interface

    Public Interface MenuItem
        Property Text() As String
        Property Enabled() As Boolean
        Property Checked() As Boolean
    End Interface

    Public Interface Menus
        Function AddMenu(ByVal Name As String, Optional ByVal ParentMenu As String = "", Optional ByVal Picture As Object = Nothing, Optional ByVal Text As String = "") As MenuItem
        Function Remove(ByVal Name As String) As Boolean
        Default ReadOnly Property Item(ByVal Name As String) As MenuItem
    End Interface

    Public Interface ToolbarButton
        Property Tooltip() As String
        Property Picture() As Object
        Property Enabled() As Boolean
        Property Pressed() As Boolean
    End Interface

    Public Interface Toolbar
        Function AddToolbar(ByVal Name As String) As Boolean
        Function AddButton(ByVal Name As String, Optional ByVal Toolbar As String = "", Optional ByVal ParentButton As String = "", Optional ByVal AfterButton As String = "") As ToolbarButton
        Function ButtonItem(ByVal Name As String) As ToolbarButton
        Function RemoveButton(ByVal Name As String) As Boolean
        Function RemoveToolbar(ByVal Name As String) As Boolean
        Function PressToolbarButton(ByVal Name As String) As Boolean
    End Interface

    Public Interface Shapes
        ReadOnly Property NumShapes() As Integer
    End Interface

    Public Interface Layer
        ReadOnly Property Handle() As Integer
        ReadOnly Property FileName() As String
        Property Name() As String
        ReadOnly Property LayerType() As eLayerType
        Property Visible() As Boolean
        Function GetObject() As Object
        ReadOnly Property Shapes() As Shapes
        ReadOnly Property Extents() As MapWinGIS.Extents
        Property Color() As Color
        Property OutlineColor() As Color
        Property DrawFill() As Boolean
        Property LineOrPointSize() As Single
        Property ShapeLayerFillTransparency() As Single
        Property PointType() As MapWinGIS.tkPointType
        Property ColoringScheme() As Object
        Sub MoveTo(ByVal NewPosition As Integer, ByVal TargetGroup As Integer)
        Sub ZoomTo()
    End Interface

    Public Interface Layers
        Function Add(ByVal Filename As String) As Layer
        Default ReadOnly Property Item(ByVal Handle As Integer) As Layer
        ReadOnly Property NumLayers() As Integer
        Function GetHandle(ByVal Position As Integer) As Integer
        Property CurrentLayer() As Integer
        Sub Remove(ByVal Handle As Integer)
    End Interface

    Public Interface Project
        ReadOnly Property FileName() As String
        Function Load(ByVal Filename As String) As Boolean
        Function Save(ByVal Filename As String) As Boolean
        Property Modified() As Boolean
        Property ProjectProjection() As String
        Property MapUnits() As String
    End Interface

    Public Interface SelectedShape
        ReadOnly Property ShapeIndex() As Integer
    End Interface

    Public Interface SelectInfo
        ReadOnly Property NumSelected() As Integer
        Default ReadOnly Property Item(ByVal Index As Integer) As SelectedShape
        Sub AddByIndex(ByVal ShapeIndex As Integer, ByVal SelectColor As Color)
        Sub ClearSelectedShapes()
    End Interface

    Public Interface View
        ReadOnly Property SelectedShapes() As SelectInfo
        Property SelectColor() As Color
    End Interface

    Public Interface Plugins
        Sub BroadcastMessage(ByVal Message As String)
    End Interface

    Public Interface ApplicationInfo
        ReadOnly Property DefaultDir() As String
    End Interface

End Namespace
