' Stand-in for the GIS host program: its IMapWin core (menus, toolbars, plug-ins, view, user actions) that the window and tests drive.
Imports System.IO
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports MapWindow.Interfaces
Imports MenuItem = MapWindow.Interfaces.MenuItem
Imports Toolbar = MapWindow.Interfaces.Toolbar
Imports ToolbarButton = MapWindow.Interfaces.ToolbarButton
Imports View = MapWindow.Interfaces.View

Namespace MapWindow

    ''' <summary>
    ''' Holds a host's menu bar, toolbars, plug-in list, selection and view extents in memory, and
    ''' lets a window or test drive them through user actions such as ClickItem, ChooseLayer,
    ''' ChooseShapes, AddShape and DeleteShapes. Plug-ins reach it through the IMapWin interfaces,
    ''' carried by MapWin itself and by the HostMenus and HostToolbar helpers, which keep their
    ''' items in MapWin's dictionaries. A click goes to each plug-in's ItemClicked until one sets
    ''' Handled. Only an unhandled key listed in HostItems then runs a built-in action. The window
    ''' learns of changes only through Changed events that name an area.
    ''' </summary>
    Public Class MapWin
        Implements IMapWin, Plugins, ApplicationInfo, View

        ''' <summary>Host items: before running one, the host passes its key to every plug-in's ItemClicked.</summary>
        Public Shared ReadOnly HostItems As String() = {"mnuOpen", "mnuSave", "mnuSaveAs", "mnuClose", "mnuAddLayer", "mnuRemoveLayer", "mnuSettings", "mnuExit", "SnapToAllLayers", "tbbSelect", "AddShapeButton"}
        Public ReadOnly MenuBar As New MenuStrip
        Public ReadOnly ToolStrips As New Dictionary(Of String, ToolStrip)
        Public ReadOnly PluginList As New List(Of IPlugin)
        Public ReadOnly PluginSettings As New Dictionary(Of String, String)
        Public ReadOnly MessageLog As New List(Of String)
        Public ReadOnly LayersImpl As HostLayers
        Public ReadOnly ProjectImpl As HostProject
        Public ReadOnly Selection As New HostSelectInfo
        Public ViewXMin, ViewYMin, ViewXMax, ViewYMax As Double
        Public ParentHandle As Integer
        Public SelectColorValue As Color = Color.Yellow
        ''' <summary>Asks for a file: (save?, title, filter) -> path or "". Defaults to the file dialogs.</summary>
        Public AskFile As Func(Of Boolean, String, String, String) = AddressOf DialogFile
        ''' <summary>Raised for the window: "layers", "selection", "project", "log", "toolbars", "exit".</summary>
        Public Event Changed(ByVal What As String)
        Private ReadOnly MenuItems As New Dictionary(Of String, ToolStripItem)
        Private ReadOnly Buttons As New Dictionary(Of String, ToolStripButton)
        Private ReadOnly MenusImpl As HostMenus
        Private ReadOnly ToolbarImpl As HostToolbar

        Public Sub New()
            LayersImpl = New HostLayers(Me)
            ProjectImpl = New HostProject(Me)
            MenusImpl = New HostMenus(Me)
            ToolbarImpl = New HostToolbar(Me)
            MenusImpl.AddMenu("mnuFile", "", Nothing, "File")
            For Each kc In {"mnuOpen|Open Project...", "mnuSave|Save Project", "mnuSaveAs|Save Project As...", "mnuClose|Close Project", "mnuSep1|-", "mnuAddLayer|Add Layer...", "mnuRemoveLayer|Remove Layer", "mnuSep2|-", "mnuSettings|Settings...", "mnuSep3|-", "mnuExit|Exit"}
                MenusImpl.AddMenu(kc.Split("|"c)(0), "mnuFile", Nothing, kc.Split("|"c)(1))
            Next
            MenusImpl.AddMenu("mnuEdit", "", Nothing, "Shape Editor")
            MenusImpl.AddMenu("SnapToAllLayers", "mnuEdit", Nothing, "Snap to All Layers")
            ToolbarImpl.AddToolbar("")
            ToolbarImpl.AddButton("tbbSelect", "").Tooltip = "Select"
            ToolbarImpl.AddButton("AddShapeButton", "").Tooltip = "Add Shape"
            Buttons("tbbSelect").Text = "Select" : Buttons("AddShapeButton").Text = "Add Shape"
            ToolbarImpl.ButtonItem("tbbSelect").Pressed = True
            AddHandler Selection.Changed, Sub() Notify("selection")
        End Sub

        Friend Sub Notify(ByVal What As String)
            RaiseEvent Changed(What)
        End Sub

        ' ---- IMapWin ----
        Public ReadOnly Property Menus() As Menus Implements IMapWin.Menus
            Get
                Return MenusImpl
            End Get
        End Property
        Public ReadOnly Property Toolbar() As Toolbar Implements IMapWin.Toolbar
            Get
                Return ToolbarImpl
            End Get
        End Property
        Public ReadOnly Property Layers() As Layers Implements IMapWin.Layers
            Get
                Return LayersImpl
            End Get
        End Property
        Public ReadOnly Property Project() As Project Implements IMapWin.Project
            Get
                Return ProjectImpl
            End Get
        End Property
        Public ReadOnly Property View() As View Implements IMapWin.View
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Plugins() As Plugins Implements IMapWin.Plugins
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property ApplicationInfo() As ApplicationInfo Implements IMapWin.ApplicationInfo
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property DefaultDir() As String Implements ApplicationInfo.DefaultDir
            Get
                If ProjectImpl.FileName <> "" Then Return Path.GetDirectoryName(ProjectImpl.FileName)
                Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            End Get
        End Property

        Public ReadOnly Property SelectedShapes() As SelectInfo Implements View.SelectedShapes
            Get
                Return Selection
            End Get
        End Property
        Public Property SelectColor() As Color Implements View.SelectColor
            Get
                Return SelectColorValue
            End Get
            Set(ByVal value As Color)
                SelectColorValue = value
            End Set
        End Property

        Public Sub BroadcastMessage(ByVal Message As String) Implements Plugins.BroadcastMessage
            Dim Handled As Boolean = False
            MessageLog.Add(Message)
            Notify("log")
            For Each p In PluginList.ToArray()
                p.Message(Message, Handled)
                If Handled Then Exit For
            Next
            Notify("layers")
        End Sub

        Public Sub SetViewExtents(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double)
            ViewXMin = xMin : ViewYMin = yMin : ViewXMax = xMax : ViewYMax = yMax
            Notify("project")
            For Each p In PluginList.ToArray()
                p.MapExtentsChanged()
            Next
        End Sub

        ' ---- plug-ins ----
        Public Shared Function PluginKey(ByVal p As IPlugin) As String
            Return p.GetType.FullName.Replace(".", "_")
        End Function

        Public Sub LoadPlugin(ByVal p As IPlugin)
            PluginList.Add(p)
            p.Initialize(Me, ParentHandle)
        End Sub

        ''' <summary>Creates and initializes every public IPlugin class in the folder's DLLs; returns how many.</summary>
        Public Function LoadPluginsFrom(ByVal Folder As String) As Integer
            Dim n As Integer = 0
            If Not Directory.Exists(Folder) Then Return 0
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, Function(s, e) ResolveFrom(Folder, e.Name)
            For Each f In Directory.GetFiles(Folder, "*.dll")
                Try
                    Dim Nm As String = AssemblyName.GetAssemblyName(f).Name
                    ' The host's own assemblies (interfaces, MapWinGIS) stay the ones beside the host, so types match.
                    If File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Path.GetFileName(f))) OrElse
                        AppDomain.CurrentDomain.GetAssemblies().Any(Function(a) a.GetName().Name = Nm) Then Continue For
                    Dim Types As Type()
                    Try
                        Types = Assembly.LoadFrom(f).GetTypes()
                    Catch ex As ReflectionTypeLoadException
                        Types = ex.Types
                    End Try
                    For Each t In Types
                        If t IsNot Nothing AndAlso t.IsClass AndAlso Not t.IsAbstract AndAlso t.IsPublic AndAlso GetType(IPlugin).IsAssignableFrom(t) Then
                            LoadPlugin(CType(Activator.CreateInstance(t), IPlugin))
                            n += 1
                        End If
                    Next
                Catch ex As Exception
                    MessageLog.Add("Plug-in " & Path.GetFileName(f) & " not loaded: " & ex.Message)
                    Notify("log")
                End Try
            Next
            Return n
        End Function

        Private Shared Function ResolveFrom(ByVal Folder As String, ByVal FullName As String) As Assembly
            Dim Nm As String = New AssemblyName(FullName).Name
            Dim Loaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = Nm)
            If Loaded IsNot Nothing Then Return Loaded
            For Each f In {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Nm & ".dll"), Path.Combine(Folder, Nm & ".dll")}
                If File.Exists(f) Then Return Assembly.LoadFrom(f)
            Next
            Return Nothing
        End Function

        ''' <summary>Calls every plug-in's Terminate (host exit).</summary>
        Public Sub UnloadPlugins()
            For Each p In PluginList.ToArray()
                p.Terminate()
            Next
            PluginList.Clear()
        End Sub

        ' ---- menu and toolbar items ----
        Friend ReadOnly Property MenuItemMap() As Dictionary(Of String, ToolStripItem)
            Get
                Return MenuItems
            End Get
        End Property
        Friend ReadOnly Property ButtonMap() As Dictionary(Of String, ToolStripButton)
            Get
                Return Buttons
            End Get
        End Property

        ''' <summary>The user clicks a menu item or toolbar button by key. Host items go to the plug-ins first (Handled stops them); the window then shows the layers afresh.</summary>
        Public Sub ClickItem(ByVal Key As String)
            Dim Handled As Boolean = False
            For Each p In PluginList.ToArray()
                p.ItemClicked(Key, Handled)
                If Handled Then Exit For
            Next
            Notify("layers")
            If Not Handled AndAlso Array.IndexOf(HostItems, Key) >= 0 Then RunHostItem(Key)
        End Sub

        Private Sub RunHostItem(ByVal Key As String)
            Dim f As String
            Select Case Key
                Case "mnuOpen"
                    If Not AskSaveChanges() Then Exit Sub
                    f = AskFile(False, "Open Project", "Project (*.mwprj)|*.mwprj")
                    If f <> "" AndAlso Not ProjectImpl.Load(f) Then MsgBox("Unable to open " & f, MsgBoxStyle.Critical, "Open Project")
                Case "mnuSave"
                    If ProjectImpl.FileName = "" Then
                        RunHostItem("mnuSaveAs")
                    ElseIf Not ProjectImpl.Save(ProjectImpl.FileName) Then
                        MsgBox("Unable to save " & ProjectImpl.FileName, MsgBoxStyle.Critical, "Save Project")
                    End If
                Case "mnuSaveAs"
                    f = AskFile(True, "Save Project As", "Project (*.mwprj)|*.mwprj")
                    If f <> "" AndAlso Not ProjectImpl.Save(f) Then MsgBox("Unable to save " & f, MsgBoxStyle.Critical, "Save Project")
                Case "mnuClose"
                    If AskSaveChanges() Then ProjectImpl.Close()
                Case "mnuAddLayer"
                    f = AskFile(False, "Add Layer", "Layers (*.shp;*.jpg;*.tif;*.sid;*.asc)|*.shp;*.jpg;*.tif;*.sid;*.asc|All files (*.*)|*.*")
                    If f <> "" AndAlso LayersImpl.Add(f) Is Nothing Then MsgBox("Unable to add " & f, MsgBoxStyle.Critical, "Add Layer")
                Case "mnuRemoveLayer"
                    If LayersImpl.CurrentLayer >= 0 Then LayersImpl.Remove(LayersImpl.CurrentLayer)
                Case "mnuSettings"
                    Using Frm As New SettingsForm
                        Frm.ProjectionEdit.Text = ProjectImpl.ProjectProjection
                        Frm.MapUnitsEdit.Text = ProjectImpl.MapUnits
                        If Frm.ShowDialog() = DialogResult.OK Then
                            ProjectImpl.ProjectProjection = Trim(Frm.ProjectionEdit.Text)
                            ProjectImpl.MapUnits = Trim(Frm.MapUnitsEdit.Text)
                        End If
                    End Using
                Case "mnuExit"
                    Notify("exit")
                Case "SnapToAllLayers"
                    MenusImpl.Item(Key).Checked = Not MenusImpl.Item(Key).Checked
                Case "tbbSelect", "AddShapeButton"
                    ToolbarImpl.ButtonItem("tbbSelect").Pressed = (Key = "tbbSelect")
                    ToolbarImpl.ButtonItem("AddShapeButton").Pressed = (Key = "AddShapeButton")
            End Select
        End Sub

        ''' <summary>With unsaved changes asks to save; False when the user cancels.</summary>
        Public Function AskSaveChanges() As Boolean
            If Not ProjectImpl.Modified Then Return True
            Select Case MsgBox("Save changes to the project?", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "MapWindow")
                Case MsgBoxResult.Yes
                    RunHostItem("mnuSave")
                    Return Not ProjectImpl.Modified
                Case MsgBoxResult.No
                    Return True
            End Select
            Return False
        End Function

        Private Function DialogFile(ByVal Save As Boolean, ByVal Title As String, ByVal Filter As String) As String
            Using Dlg As FileDialog = If(Save, CType(New SaveFileDialog, FileDialog), New OpenFileDialog)
                Dlg.Title = Title : Dlg.Filter = Filter
                If ProjectImpl.FileName <> "" Then Dlg.InitialDirectory = Path.GetDirectoryName(ProjectImpl.FileName)
                If Dlg.ShowDialog() = DialogResult.OK Then Return Dlg.FileName
            End Using
            Return ""
        End Function

        ' ---- what the user does in the legend, shape list and shape editor ----
        ''' <summary>The user chooses a layer in the legend: it becomes current and plug-ins get LayerSelected.</summary>
        Public Sub ChooseLayer(ByVal Handle As Integer)
            LayersImpl.CurrentLayer = Handle
            For Each p In PluginList.ToArray()
                p.LayerSelected(Handle)
            Next
        End Sub

        ''' <summary>The user chooses shapes (indexes) of the current layer: sets View.SelectedShapes and raises ShapesSelected.</summary>
        Public Sub ChooseShapes(ByVal ParamArray ShapeIndexes() As Integer)
            Selection.SetAll(ShapeIndexes)
            For Each p In PluginList.ToArray()
                p.ShapesSelected(LayersImpl.CurrentLayer, Selection)
            Next
        End Sub

        ''' <summary>The shape editor's Add Shape: appends a shape of "x y" pairs (map units; pairs split by lines, "," or ";")
        ''' to the current layer's shapefile, saves it and broadcasts the editor message. Returns the new shape index or -1.</summary>
        Public Function AddShape(ByVal Vertices As String, Optional ByRef ErrMsg As String = "") As Integer
            Dim Lyr As HostLayer = LayersImpl.ItemImpl(LayersImpl.CurrentLayer)
            Dim Sf As MapWinGIS.Shapefile = If(Lyr Is Nothing, Nothing, TryCast(Lyr.GetObject(), MapWinGIS.Shapefile))
            If Sf Is Nothing Then ErrMsg = "The current layer is not a shapefile." : Return -1
            Dim Pts As New List(Of Double())
            For Each Pair In Vertices.Split({vbCr, vbLf, ",", ";"}, StringSplitOptions.RemoveEmptyEntries)
                Dim Nums = Pair.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                If Nums.Length = 0 Then Continue For
                Dim x, y As Double
                If Nums.Length <> 2 OrElse Not Double.TryParse(Nums(0), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x) _
                    OrElse Not Double.TryParse(Nums(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, y) Then
                    ErrMsg = "Bad vertex """ & Trim(Pair) & """ (expected ""x y"")." : Return -1
                End If
                Pts.Add({x, y})
            Next
            If Pts.Count = 0 Then ErrMsg = "No vertices." : Return -1
            Dim Kind As Integer = LayerKind(Sf.ShapefileType)
            If Kind = 5 AndAlso (Pts(0)(0) <> Pts(Pts.Count - 1)(0) OrElse Pts(0)(1) <> Pts(Pts.Count - 1)(1)) Then Pts.Add(Pts(0))
            If Kind = 5 Then
                Dim A As Double = 0
                For i = 0 To Pts.Count - 2
                    A += Pts(i)(0) * Pts(i + 1)(1) - Pts(i + 1)(0) * Pts(i)(1)
                Next
                If A > 0 Then Pts.Reverse() ' shapefile outer rings run clockwise
            End If
            If Kind = 1 Then Pts.RemoveRange(1, Pts.Count - 1)
            Dim Shp As New MapWinGIS.Shape
            Shp.Create(Sf.ShapefileType)
            If Kind <> 1 Then Shp.InsertPart(0, 0) ' a line or polygon has its one part
            For Each v In Pts
                Dim Pt As New MapWinGIS.Point
                Pt.x = v(0) : Pt.y = v(1)
                Shp.InsertPoint(Pt, Shp.numPoints)
            Next
            Dim Idx As Integer = Sf.NumShapes
            If Not Sf.StartEditingShapes(True) OrElse Not Sf.EditInsertShape(Shp, Idx) OrElse Not Sf.StopEditingShapes(True, True) Then
                ErrMsg = "Unable to add the shape." : Return -1
            End If
            Notify("layers")
            BroadcastMessage("ShapefileEditor: Layer" & Lyr.Handle & ": New Shape Added")
            Return Idx
        End Function

        ''' <summary>The shape editor's Delete Shape: removes the chosen shapes of the current layer, saves and broadcasts.</summary>
        Public Function DeleteShapes() As Boolean
            Dim Lyr As HostLayer = LayersImpl.ItemImpl(LayersImpl.CurrentLayer)
            Dim Sf As MapWinGIS.Shapefile = If(Lyr Is Nothing, Nothing, TryCast(Lyr.GetObject(), MapWinGIS.Shapefile))
            If Sf Is Nothing OrElse Selection.NumSelected = 0 Then Return False
            Dim Idx = Selection.Indexes.OrderByDescending(Function(i) i).ToArray()
            Sf.StartEditingShapes(True)
            For Each i In Idx
                If i < Sf.NumShapes Then Sf.EditDeleteShape(i)
            Next
            Sf.StopEditingShapes(True, True)
            Selection.ClearSelectedShapes()
            Notify("layers")
            BroadcastMessage("ShapefileEditor: Layer" & Lyr.Handle & ": Shape Deleted")
            Return True
        End Function

        ''' <summary>1 point, 3 line, 5 polygon (the Z/M/multi variants folded in).</summary>
        Friend Shared Function LayerKind(ByVal T As MapWinGIS.ShpfileType) As Integer
            Select Case T
                Case MapWinGIS.ShpfileType.SHP_POINT, MapWinGIS.ShpfileType.SHP_POINTZ, MapWinGIS.ShpfileType.SHP_POINTM, MapWinGIS.ShpfileType.SHP_MULTIPOINT, MapWinGIS.ShpfileType.SHP_MULTIPOINTZ, MapWinGIS.ShpfileType.SHP_MULTIPOINTM
                    Return 1
                Case MapWinGIS.ShpfileType.SHP_POLYLINE, MapWinGIS.ShpfileType.SHP_POLYLINEZ, MapWinGIS.ShpfileType.SHP_POLYLINEM
                    Return 3
                Case MapWinGIS.ShpfileType.SHP_POLYGON, MapWinGIS.ShpfileType.SHP_POLYGONZ, MapWinGIS.ShpfileType.SHP_POLYGONM
                    Return 5
            End Select
            Return 0
        End Function
    End Class

    Public Class HostMenus
        Implements Menus
        Private ReadOnly Host As MapWin

        Friend Sub New(ByVal Host As MapWin)
            Me.Host = Host
        End Sub

        Public Function AddMenu(ByVal Name As String, Optional ByVal ParentMenu As String = "", Optional ByVal Picture As Object = Nothing, Optional ByVal Text As String = "") As MenuItem Implements Menus.AddMenu
            Dim Map = Host.MenuItemMap
            If Map.ContainsKey(Name) Then Return New HostMenuItem(Map(Name))
            Dim It As ToolStripItem
            If Text = "-" Then
                It = New ToolStripSeparator
            Else
                Dim Mi As New ToolStripMenuItem(If(Text = "", Name, Text))
                AddHandler Mi.Click, Sub(s, e) If Mi.DropDownItems.Count = 0 Then Host.ClickItem(Name)
                If TypeOf Picture Is Icon Then Mi.Image = CType(Picture, Icon).ToBitmap() Else If TypeOf Picture Is Image Then Mi.Image = CType(Picture, Image)
                It = Mi
            End If
            It.Name = Name
            Dim Parent As ToolStripMenuItem = Nothing
            If ParentMenu <> "" AndAlso Map.ContainsKey(ParentMenu) Then Parent = TryCast(Map(ParentMenu), ToolStripMenuItem)
            If Parent Is Nothing Then Host.MenuBar.Items.Add(It) Else Parent.DropDownItems.Add(It)
            Map(Name) = It
            Return New HostMenuItem(It)
        End Function

        Public Function Remove(ByVal Name As String) As Boolean Implements Menus.Remove
            Dim Map = Host.MenuItemMap
            If Not Map.ContainsKey(Name) Then Return False
            Dim It As ToolStripItem = Map(Name)
            Forget(It)
            If It.Owner IsNot Nothing Then It.Owner.Items.Remove(It)
            It.Dispose()
            Return True
        End Function

        Private Sub Forget(ByVal It As ToolStripItem)
            Host.MenuItemMap.Remove(It.Name)
            If TypeOf It Is ToolStripMenuItem Then
                For Each C As ToolStripItem In CType(It, ToolStripMenuItem).DropDownItems
                    Forget(C)
                Next
            End If
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As MenuItem Implements Menus.Item
            Get
                If Not Host.MenuItemMap.ContainsKey(Name) Then Return Nothing
                Return New HostMenuItem(Host.MenuItemMap(Name))
            End Get
        End Property
    End Class

    Public Class HostMenuItem
        Implements MenuItem
        Public ReadOnly Item As ToolStripItem

        Friend Sub New(ByVal It As ToolStripItem)
            Item = It
        End Sub

        Public Property Text() As String Implements MenuItem.Text
            Get
                Return Item.Text
            End Get
            Set(ByVal value As String)
                Item.Text = value
            End Set
        End Property
        Public Property Enabled() As Boolean Implements MenuItem.Enabled
            Get
                Return Item.Enabled
            End Get
            Set(ByVal value As Boolean)
                Item.Enabled = value
            End Set
        End Property
        Public Property Checked() As Boolean Implements MenuItem.Checked
            Get
                Return TypeOf Item Is ToolStripMenuItem AndAlso CType(Item, ToolStripMenuItem).Checked
            End Get
            Set(ByVal value As Boolean)
                If TypeOf Item Is ToolStripMenuItem Then CType(Item, ToolStripMenuItem).Checked = value
            End Set
        End Property
    End Class

    Public Class HostToolbar
        Implements Toolbar
        Private ReadOnly Host As MapWin

        Friend Sub New(ByVal Host As MapWin)
            Me.Host = Host
        End Sub

        ''' <summary>Name "" is the host's own toolbar.</summary>
        Public Function AddToolbar(ByVal Name As String) As Boolean Implements Toolbar.AddToolbar
            If Host.ToolStrips.ContainsKey(Name) Then Return False
            Host.ToolStrips(Name) = New ToolStrip With {.Name = Name, .Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden, .AutoSize = True, .CanOverflow = False}
            Host.Notify("toolbars")
            Return True
        End Function

        Public Function AddButton(ByVal Name As String, Optional ByVal Toolbar As String = "", Optional ByVal ParentButton As String = "", Optional ByVal AfterButton As String = "") As ToolbarButton Implements Toolbar.AddButton
            If Host.ButtonMap.ContainsKey(Name) Then Return New HostButton(Host.ButtonMap(Name))
            If Not Host.ToolStrips.ContainsKey(Toolbar) Then AddToolbar(Toolbar)
            Dim B As New ToolStripButton(Name) With {.Name = Name, .DisplayStyle = ToolStripItemDisplayStyle.ImageAndText}
            AddHandler B.Click, Sub(s, e) Host.ClickItem(Name)
            Dim Strip As ToolStrip = Host.ToolStrips(Toolbar)
            Dim After As Integer = If(AfterButton <> "" AndAlso Host.ButtonMap.ContainsKey(AfterButton), Strip.Items.IndexOf(Host.ButtonMap(AfterButton)), -1)
            If After >= 0 Then Strip.Items.Insert(After + 1, B) Else Strip.Items.Add(B)
            Host.ButtonMap(Name) = B
            Host.Notify("toolbars")
            Return New HostButton(B)
        End Function

        ''' <summary>Nothing when no such button (or it was removed).</summary>
        Public Function ButtonItem(ByVal Name As String) As ToolbarButton Implements Toolbar.ButtonItem
            If Not Host.ButtonMap.ContainsKey(Name) Then Return Nothing
            Return New HostButton(Host.ButtonMap(Name))
        End Function

        Public Function RemoveButton(ByVal Name As String) As Boolean Implements Toolbar.RemoveButton
            If Not Host.ButtonMap.ContainsKey(Name) Then Return False
            Dim B As ToolStripButton = Host.ButtonMap(Name)
            Host.ButtonMap.Remove(Name)
            If B.Owner IsNot Nothing Then B.Owner.Items.Remove(B)
            B.Dispose()
            Host.Notify("toolbars")
            Return True
        End Function

        Public Function RemoveToolbar(ByVal Name As String) As Boolean Implements Toolbar.RemoveToolbar
            If Name = "" OrElse Not Host.ToolStrips.ContainsKey(Name) Then Return False
            Dim Strip As ToolStrip = Host.ToolStrips(Name)
            For Each B In Strip.Items.OfType(Of ToolStripButton)().ToArray()
                RemoveButton(B.Name)
            Next
            Host.ToolStrips.Remove(Name)
            If Strip.Parent IsNot Nothing Then Strip.Parent.Controls.Remove(Strip)
            Strip.Dispose()
            Host.Notify("toolbars")
            Return True
        End Function

        ''' <summary>Presses the button as a click would; False when there is no such button.</summary>
        Public Function PressToolbarButton(ByVal Name As String) As Boolean Implements Toolbar.PressToolbarButton
            If Not Host.ButtonMap.ContainsKey(Name) Then Return False
            Host.ClickItem(Name)
            Return True
        End Function
    End Class

    Public Class HostButton
        Implements ToolbarButton
        Public ReadOnly Button As ToolStripButton

        Friend Sub New(ByVal B As ToolStripButton)
            Button = B
        End Sub

        Public Property Tooltip() As String Implements ToolbarButton.Tooltip
            Get
                Return Button.ToolTipText
            End Get
            Set(ByVal value As String)
                Button.ToolTipText = value
            End Set
        End Property
        Public Property Picture() As Object Implements ToolbarButton.Picture
            Get
                Return Button.Tag
            End Get
            Set(ByVal value As Object)
                Button.Tag = value
                If TypeOf value Is Icon Then
                    Button.Image = CType(value, Icon).ToBitmap()
                ElseIf TypeOf value Is Image Then
                    Button.Image = CType(value, Image)
                Else
                    Button.Image = Nothing
                End If
            End Set
        End Property
        Public Property Enabled() As Boolean Implements ToolbarButton.Enabled
            Get
                Return Button.Enabled
            End Get
            Set(ByVal value As Boolean)
                Button.Enabled = value
            End Set
        End Property
        Public Property Pressed() As Boolean Implements ToolbarButton.Pressed
            Get
                Return Button.Checked
            End Get
            Set(ByVal value As Boolean)
                Button.Checked = value
            End Set
        End Property
    End Class

    Public Class HostSelectedShape
        Implements SelectedShape
        Private ReadOnly Idx As Integer

        Public Sub New(ByVal ShapeIndex As Integer)
            Idx = ShapeIndex
        End Sub

        Public ReadOnly Property ShapeIndex() As Integer Implements SelectedShape.ShapeIndex
            Get
                Return Idx
            End Get
        End Property
    End Class

    ''' <summary>The shapes selected in the current layer, in the order chosen.</summary>
    Public Class HostSelectInfo
        Implements SelectInfo
        Public ReadOnly Indexes As New List(Of Integer)
        Public Event Changed()

        Public ReadOnly Property NumSelected() As Integer Implements SelectInfo.NumSelected
            Get
                Return Indexes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As SelectedShape Implements SelectInfo.Item
            Get
                Return New HostSelectedShape(Indexes(Index))
            End Get
        End Property

        Public Sub AddByIndex(ByVal ShapeIndex As Integer, ByVal SelectColor As Color) Implements SelectInfo.AddByIndex
            If Not Indexes.Contains(ShapeIndex) Then Indexes.Add(ShapeIndex)
            RaiseEvent Changed()
        End Sub

        Public Sub ClearSelectedShapes() Implements SelectInfo.ClearSelectedShapes
            Indexes.Clear()
            RaiseEvent Changed()
        End Sub

        Friend Sub SetAll(ByVal Idx As IEnumerable(Of Integer))
            Indexes.Clear()
            For Each i In Idx
                If Not Indexes.Contains(i) Then Indexes.Add(i)
            Next
            RaiseEvent Changed()
        End Sub
    End Class

End Namespace
