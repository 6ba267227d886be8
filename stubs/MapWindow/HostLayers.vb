' Stand-in for the GIS host program: its layers (shapefile, image, grid) and its .mwprj project file.
Imports System.IO
Imports System.Drawing
Imports System.Xml
Imports System.Globalization
Imports MapWindow.Interfaces

Namespace MapWindow

    Public Class HostLayer
        Implements Layer, Shapes
        Private ReadOnly Host As MapWin
        Private ReadOnly Obj As Object
        Private ReadOnly HandleValue As Integer
        Private ReadOnly FileNameValue As String
        Private ReadOnly TypeValue As eLayerType
        Private NameValue As String
        Private VisibleValue As Boolean = True
        Private ColorValue As Color = Color.SteelBlue
        Private OutlineValue As Color = Color.Black
        Private FillValue As Boolean = True
        Private SizeValue As Single = 1
        Private TranspValue As Single = 1
        Private PointTypeValue As MapWinGIS.tkPointType = MapWinGIS.tkPointType.ptSquare
        Private SchemeValue As Object

        Friend Sub New(ByVal Host As MapWin, ByVal Handle As Integer, ByVal FileName As String, ByVal Obj As Object, ByVal LayerType As eLayerType)
            Me.Host = Host : HandleValue = Handle : FileNameValue = FileName : Me.Obj = Obj : TypeValue = LayerType
            NameValue = Path.GetFileNameWithoutExtension(FileName)
        End Sub

        Private Sub Touch()
            Host.ProjectImpl.Modified = True
            Host.Notify("layers")
        End Sub

        Public ReadOnly Property Handle() As Integer Implements Layer.Handle
            Get
                Return HandleValue
            End Get
        End Property
        Public ReadOnly Property FileName() As String Implements Layer.FileName
            Get
                Return FileNameValue
            End Get
        End Property
        Public ReadOnly Property LayerType() As eLayerType Implements Layer.LayerType
            Get
                Return TypeValue
            End Get
        End Property
        Public Function GetObject() As Object Implements Layer.GetObject
            Return Obj
        End Function
        Public ReadOnly Property Shapes() As Shapes Implements Layer.Shapes
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property NumShapes() As Integer Implements Shapes.NumShapes
            Get
                If TypeOf Obj Is MapWinGIS.Shapefile Then Return CType(Obj, MapWinGIS.Shapefile).NumShapes
                Return 0
            End Get
        End Property

        ''' <summary>Shapefile bounds, image edges from its world file, or the grid's cell edges.</summary>
        Public ReadOnly Property Extents() As MapWinGIS.Extents Implements Layer.Extents
            Get
                If TypeOf Obj Is MapWinGIS.Shapefile Then Return CType(Obj, MapWinGIS.Shapefile).Extents
                If TypeOf Obj Is MapWinGIS.Image Then Return CType(Obj, MapWinGIS.Image).Extents
                Dim E As New MapWinGIS.Extents
                Dim W As Double() = If(Obj Is Nothing, HostLayers.WorldFile(FileNameValue), Nothing)
                If W IsNot Nothing Then E.SetBounds(W(4) - W(0) / 2, W(5) + W(3) / 2, 0, W(4) - W(0) / 2, W(5) + W(3) / 2, 0)
                If TypeOf Obj Is MapWinGIS.Grid Then
                    With CType(Obj, MapWinGIS.Grid).Header
                        E.SetBounds(.XllCenter - .dX / 2, .YllCenter - .dY / 2, 0, .XllCenter + (.NumberCols - 0.5) * .dX, .YllCenter + (.NumberRows - 0.5) * .dY, 0)
                    End With
                End If
                Return E
            End Get
        End Property

        ''' <summary>
        ''' The name, visibility and display settings from here down are only stored, shown in the
        ''' legend and saved to the project. This stub draws no map, so none of them changes what is
        ''' shown, whereas MapWindow redraws its map with them.
        ''' </summary>
        Public Property Name() As String Implements Layer.Name
            Get
                Return NameValue
            End Get
            Set(ByVal value As String)
                NameValue = value : Touch()
            End Set
        End Property
        Public Property Visible() As Boolean Implements Layer.Visible
            Get
                Return VisibleValue
            End Get
            Set(ByVal value As Boolean)
                VisibleValue = value : Touch()
            End Set
        End Property
        Public Property Color() As Color Implements Layer.Color
            Get
                Return ColorValue
            End Get
            Set(ByVal value As Color)
                ColorValue = value : Touch()
            End Set
        End Property
        Public Property OutlineColor() As Color Implements Layer.OutlineColor
            Get
                Return OutlineValue
            End Get
            Set(ByVal value As Color)
                OutlineValue = value : Touch()
            End Set
        End Property
        Public Property DrawFill() As Boolean Implements Layer.DrawFill
            Get
                Return FillValue
            End Get
            Set(ByVal value As Boolean)
                FillValue = value : Touch()
            End Set
        End Property
        Public Property LineOrPointSize() As Single Implements Layer.LineOrPointSize
            Get
                Return SizeValue
            End Get
            Set(ByVal value As Single)
                SizeValue = value : Touch()
            End Set
        End Property
        ''' <summary>Fill opacity, 0 (clear) to 1 (solid).</summary>
        Public Property ShapeLayerFillTransparency() As Single Implements Layer.ShapeLayerFillTransparency
            Get
                Return TranspValue
            End Get
            Set(ByVal value As Single)
                TranspValue = value : Touch()
            End Set
        End Property
        Public Property PointType() As MapWinGIS.tkPointType Implements Layer.PointType
            Get
                Return PointTypeValue
            End Get
            Set(ByVal value As MapWinGIS.tkPointType)
                PointTypeValue = value : Touch()
            End Set
        End Property
        ''' <summary>
        ''' The scheme is only kept here, and only a ShapefileColorScheme is written to the project.
        ''' Nothing colors shapes by it, unlike MapWindow, which applies the scheme to the layer's
        ''' drawing.
        ''' </summary>
        Public Property ColoringScheme() As Object Implements Layer.ColoringScheme
            Get
                Return SchemeValue
            End Get
            Set(ByVal value As Object)
                SchemeValue = value : Touch()
            End Set
        End Property

        ''' <summary>Moves the layer to a position (0 = bottom); its handle stays.</summary>
        Public Sub MoveTo(ByVal NewPosition As Integer, ByVal TargetGroup As Integer) Implements Layer.MoveTo
            ' TargetGroup is ignored because this stub has no legend groups; it only moves the
            ' layer within the one flat list, while MapWindow moves it to that position inside the
            ' named group.
            Host.LayersImpl.Move(Me, NewPosition)
        End Sub

        Public Sub ZoomTo() Implements Layer.ZoomTo
            Dim E = Extents
            Host.SetViewExtents(E.xMin, E.yMin, E.xMax, E.yMax)
        End Sub

        ''' <summary>The layer's projection as proj4 ("" if unknown).</summary>
        Friend Function Projection() As String
            Try
                If TypeOf Obj Is MapWinGIS.Shapefile Then Return CType(Obj, MapWinGIS.Shapefile).Projection
                If TypeOf Obj Is MapWinGIS.Grid Then Return CType(Obj, MapWinGIS.Grid).Header.Projection
                Dim Prj As String = Path.ChangeExtension(FileNameValue, ".prj")
                If File.Exists(Prj) Then Return MapWinGIS.ProjText.WktToProj4(File.ReadAllText(Prj))
            Catch
            End Try
            Return ""
        End Function

        Friend Sub CloseObject()
            Try
                CallByName(Obj, "Close", CallType.Method)
            Catch
            End Try
        End Sub

        Friend Sub WriteXml(ByVal Doc As XmlDocument, ByVal El As XmlElement)
            Dim Attr = Sub(n As String, v As String) El.SetAttribute(n, v)
            Attr("Name", NameValue)
            Attr("Visible", VisibleValue.ToString)
            Attr("Color", ColorValue.ToArgb.ToString)
            Attr("OutlineColor", OutlineValue.ToArgb.ToString)
            Attr("DrawFill", FillValue.ToString)
            Attr("LineOrPointSize", SizeValue.ToString(CultureInfo.InvariantCulture))
            Attr("FillTransparency", TranspValue.ToString(CultureInfo.InvariantCulture))
            Attr("PointType", CInt(PointTypeValue).ToString)
            Dim Cs = TryCast(SchemeValue, MapWinGIS.ShapefileColorScheme)
            If Cs Is Nothing Then Exit Sub
            Dim CsEl As XmlElement = Doc.CreateElement("ColorScheme")
            CsEl.SetAttribute("FieldIndex", Cs.FieldIndex.ToString) : CsEl.SetAttribute("Key", Cs.Key)
            For i = 0 To Cs.NumBreaks - 1
                Dim B = Cs.ColorBreak(i)
                Dim BEl As XmlElement = Doc.CreateElement("Break")
                BEl.SetAttribute("Caption", B.Caption)
                BEl.SetAttribute("StartValue", ValueText(B.StartValue)) : BEl.SetAttribute("EndValue", ValueText(B.EndValue))
                BEl.SetAttribute("StartColor", B.StartColor.ToString) : BEl.SetAttribute("EndColor", B.EndColor.ToString)
                CsEl.AppendChild(BEl)
            Next
            El.AppendChild(CsEl)
        End Sub

        ''' <summary>Values are kept with a type letter: "n" number, "s" string, "" none.</summary>
        Private Shared Function ValueText(ByVal V As Object) As String
            If V Is Nothing Then Return ""
            If IsNumeric(V) AndAlso Not TypeOf V Is String Then Return "n" & CDbl(V).ToString("R", CultureInfo.InvariantCulture)
            Return "s" & CStr(V)
        End Function

        Private Shared Function TextValue(ByVal T As String) As Object
            If T = "" Then Return Nothing
            If T.StartsWith("n") Then Return Double.Parse(T.Substring(1), CultureInfo.InvariantCulture)
            Return T.Substring(1)
        End Function

        Friend Sub ReadXml(ByVal El As XmlElement)
            Dim Inv = CultureInfo.InvariantCulture
            If El.HasAttribute("Name") Then NameValue = El.GetAttribute("Name")
            If El.HasAttribute("Visible") Then VisibleValue = Boolean.Parse(El.GetAttribute("Visible"))
            If El.HasAttribute("Color") Then ColorValue = Color.FromArgb(Integer.Parse(El.GetAttribute("Color")))
            If El.HasAttribute("OutlineColor") Then OutlineValue = Color.FromArgb(Integer.Parse(El.GetAttribute("OutlineColor")))
            If El.HasAttribute("DrawFill") Then FillValue = Boolean.Parse(El.GetAttribute("DrawFill"))
            If El.HasAttribute("LineOrPointSize") Then SizeValue = Single.Parse(El.GetAttribute("LineOrPointSize"), Inv)
            If El.HasAttribute("FillTransparency") Then TranspValue = Single.Parse(El.GetAttribute("FillTransparency"), Inv)
            If El.HasAttribute("PointType") Then PointTypeValue = CType(Integer.Parse(El.GetAttribute("PointType")), MapWinGIS.tkPointType)
            Dim CsEl = TryCast(El.SelectSingleNode("ColorScheme"), XmlElement)
            If CsEl Is Nothing Then Exit Sub
            Dim Cs As New MapWinGIS.ShapefileColorScheme With {.FieldIndex = Integer.Parse(CsEl.GetAttribute("FieldIndex")), .Key = CsEl.GetAttribute("Key")}
            For Each BEl As XmlElement In CsEl.SelectNodes("Break")
                Cs.Add(New MapWinGIS.ShapefileColorBreak With {.Caption = BEl.GetAttribute("Caption"),
                    .StartValue = TextValue(BEl.GetAttribute("StartValue")), .EndValue = TextValue(BEl.GetAttribute("EndValue")),
                    .StartColor = UInteger.Parse(BEl.GetAttribute("StartColor")), .EndColor = UInteger.Parse(BEl.GetAttribute("EndColor"))})
            Next
            SchemeValue = Cs
        End Sub
    End Class

    Public Class HostLayers
        Implements Layers
        Private ReadOnly Host As MapWin
        ''' <summary>Layers by position: 0 = bottom, last = top.</summary>
        Public ReadOnly List As New List(Of HostLayer)
        Private NextHandle As Integer = 0
        Private Current As Integer = -1

        Friend Sub New(ByVal Host As MapWin)
            Me.Host = Host
        End Sub

        ''' <summary>Adds the file as the top layer and makes it current; Nothing when it can't be opened.</summary>
        Public Function Add(ByVal Filename As String) As Layer Implements Layers.Add
            Dim L As HostLayer = Open(Filename)
            If L Is Nothing Then Return Nothing
            If Host.ProjectImpl.ProjectProjection = "" Then Host.ProjectImpl.ProjectProjection = L.Projection()
            Host.ProjectImpl.Modified = True
            For Each p In Host.PluginList.ToArray()
                p.LayersAdded(New Layer() {L})
            Next
            Return L
        End Function

        ''' <summary>Opens and appends a layer without telling the plug-ins.</summary>
        Friend Function Open(ByVal Filename As String) As HostLayer
            Dim Obj As Object, T As eLayerType
            If Not File.Exists(Filename) Then Return Nothing
            Filename = Path.GetFullPath(Filename)
            ' This stub opens only shapefiles, ESRI ASCII grids (.asc) and the picture types
            ' listed below; any other extension gives Nothing. MapWindow also opens other grid
            ' formats, such as its binary .bgd grids.
            Select Case LCase(Path.GetExtension(Filename))
                Case ".shp"
                    Dim Sf As New MapWinGIS.Shapefile
                    If Not Sf.Open(Filename) Then Return Nothing
                    Select Case MapWin.LayerKind(Sf.ShapefileType)
                        Case 1 : T = eLayerType.PointShapefile
                        Case 3 : T = eLayerType.LineShapefile
                        Case 5 : T = eLayerType.PolygonShapefile
                        Case Else : Sf.Close() : Return Nothing
                    End Select
                    Obj = Sf
                Case ".asc"
                    Dim G As New MapWinGIS.Grid
                    If Not G.Open(Filename) Then Return Nothing
                    Obj = G : T = eLayerType.Grid
                Case ".jpg", ".jpeg", ".tif", ".tiff", ".sid", ".png", ".bmp", ".gif"
                    Dim Img As New MapWinGIS.Image
                    Obj = Img : T = eLayerType.Image
                    If Not Img.Open(Filename) Then
                        If WorldFile(Filename) Is Nothing Then Return Nothing
                        Obj = Nothing ' a picture the stand-in can't decode (MrSID): placed by its world file alone
                    End If
                Case Else
                    Return Nothing
            End Select
            Dim L As New HostLayer(Host, NextHandle, Filename, Obj, T)
            NextHandle += 1
            List.Add(L)
            SetCurrent(L.Handle)
            Host.Notify("layers")
            Return L
        End Function

        ''' <summary>The six numbers of the image's world file (.sdw/.jgw/.tfw style: first and last letter of the extension + "w"), or Nothing.</summary>
        Friend Shared Function WorldFile(ByVal Img As String) As Double()
            Dim Ext As String = Path.GetExtension(Img)
            If Ext.Length < 3 Then Return Nothing
            Dim F As String = Path.ChangeExtension(Img, Ext.Substring(0, 2) & Ext.Substring(Ext.Length - 1) & "w")
            If Not File.Exists(F) Then Return Nothing
            Dim V As New List(Of Double), D As Double
            For Each Ln In File.ReadAllLines(F)
                If Double.TryParse(Ln.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, D) Then V.Add(D)
            Next
            Return If(V.Count >= 6, V.ToArray(), Nothing)
        End Function

        Default Public ReadOnly Property Item(ByVal Handle As Integer) As Layer Implements Layers.Item
            Get
                Return ItemImpl(Handle)
            End Get
        End Property

        Public Function ItemImpl(ByVal Handle As Integer) As HostLayer
            Return List.Find(Function(l) l.Handle = Handle)
        End Function

        Public ReadOnly Property NumLayers() As Integer Implements Layers.NumLayers
            Get
                Return List.Count
            End Get
        End Property

        ''' <summary>Handle of the layer at a position (0 = bottom); -1 outside.</summary>
        Public Function GetHandle(ByVal Position As Integer) As Integer Implements Layers.GetHandle
            If Position < 0 OrElse Position >= List.Count Then Return -1
            Return List(Position).Handle
        End Function

        ''' <summary>Setting it to another layer clears the shape selection (the plug-ins are not told).</summary>
        Public Property CurrentLayer() As Integer Implements Layers.CurrentLayer
            Get
                Return Current
            End Get
            Set(ByVal value As Integer)
                SetCurrent(value)
            End Set
        End Property

        Private Sub SetCurrent(ByVal Handle As Integer)
            If ItemImpl(Handle) Is Nothing Then Handle = -1
            If Handle = Current Then Exit Sub
            Current = Handle
            Host.Selection.ClearSelectedShapes()
            Host.Notify("layers")
        End Sub

        Public Sub Remove(ByVal Handle As Integer) Implements Layers.Remove
            Dim L = ItemImpl(Handle)
            If L Is Nothing Then Exit Sub
            L.CloseObject()
            List.Remove(L)
            If Current = Handle Then SetCurrent(GetHandle(List.Count - 1))
            Host.ProjectImpl.Modified = True
            Host.Notify("layers")
            For Each p In Host.PluginList.ToArray()
                p.LayerRemoved(Handle)
            Next
        End Sub

        ''' <summary>Removes every layer (closing the project); plug-ins get LayersCleared.</summary>
        Public Sub Clear()
            For Each L In List
                L.CloseObject()
            Next
            List.Clear()
            SetCurrent(-1)
            Host.Notify("layers")
            For Each p In Host.PluginList.ToArray()
                p.LayersCleared()
            Next
        End Sub

        Friend Sub Move(ByVal L As HostLayer, ByVal Position As Integer)
            List.Remove(L)
            List.Insert(Math.Max(0, Math.Min(Position, List.Count)), L)
            Host.ProjectImpl.Modified = True
            Host.Notify("layers")
        End Sub
    End Class

    ''' <summary>The .mwprj file: root "Mapwin" with ProjectProjection and MapUnits; the stand-in keeps its layers in "Layers"
    ''' (paths relative to the project), each plug-in's settings in "Plugins", the view in "Extents"; other content is kept.</summary>
    Public Class HostProject
        Implements Project
        Private ReadOnly Host As MapWin
        Private FileNameValue As String = ""
        Private ModifiedValue As Boolean
        Private ProjValue As String = ""
        Private UnitsValue As String = "Meters"

        Friend Sub New(ByVal Host As MapWin)
            Me.Host = Host
        End Sub

        Public ReadOnly Property FileName() As String Implements Project.FileName
            Get
                Return FileNameValue
            End Get
        End Property
        Public Property Modified() As Boolean Implements Project.Modified
            Get
                Return ModifiedValue
            End Get
            Set(ByVal value As Boolean)
                ModifiedValue = value : Host.Notify("project")
            End Set
        End Property
        Public Property ProjectProjection() As String Implements Project.ProjectProjection
            Get
                Return ProjValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                If value <> ProjValue Then ProjValue = value : Modified = True
            End Set
        End Property
        Public Property MapUnits() As String Implements Project.MapUnits
            Get
                Return UnitsValue
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then value = ""
                If value <> UnitsValue Then UnitsValue = value : Modified = True
            End Set
        End Property

        ''' <summary>Closes the open project: no layers, no file, no projection.</summary>
        Public Sub Close()
            Host.LayersImpl.Clear()
            FileNameValue = "" : ProjValue = "" : UnitsValue = "Meters"
            Host.PluginSettings.Clear()
            Host.SetViewExtents(0, 0, 0, 0)
            Modified = False
        End Sub

        Public Function Load(ByVal Filename As String) As Boolean Implements Project.Load
            Dim Doc As New XmlDocument
            Try
                Doc.Load(Filename)
            Catch
                Return False
            End Try
            Dim Root As XmlElement = Doc.DocumentElement
            If Root Is Nothing OrElse Root.Name <> "Mapwin" Then Return False
            Filename = Path.GetFullPath(Filename)
            Close()
            FileNameValue = Filename
            ProjValue = Root.GetAttribute("ProjectProjection")
            UnitsValue = If(Root.HasAttribute("MapUnits"), Root.GetAttribute("MapUnits"), "Meters")
            Dim Dir As String = Path.GetDirectoryName(Filename)
            Dim Added As New List(Of Layer)
            For Each LEl As XmlElement In Root.SelectNodes("Layers/Layer")
                Dim F As String = Path.Combine(Dir, LEl.GetAttribute("Path").Replace("\"c, Path.DirectorySeparatorChar))
                Dim L As HostLayer = Host.LayersImpl.Open(F)
                If L Is Nothing Then
                    Host.MessageLog.Add("Layer not found or not readable: " & F)
                    Continue For
                End If
                L.ReadXml(LEl)
                Added.Add(L)
            Next
            Dim Cur As Integer
            Dim LsEl = TryCast(Root.SelectSingleNode("Layers"), XmlElement)
            If LsEl IsNot Nothing AndAlso Integer.TryParse(LsEl.GetAttribute("CurrentLayer"), Cur) Then Host.LayersImpl.CurrentLayer = Host.LayersImpl.GetHandle(Cur)
            For Each PEl As XmlElement In Root.SelectNodes("Plugins/Plugin")
                Host.PluginSettings(PEl.GetAttribute("Key")) = PEl.GetAttribute("SettingsString")
            Next
            Dim EEl = TryCast(Root.SelectSingleNode("Extents"), XmlElement)
            If EEl IsNot Nothing Then
                Dim Inv = CultureInfo.InvariantCulture, V(3) As Double
                Dim i As Integer = 0
                For Each A In {"xMin", "yMin", "xMax", "yMax"}
                    Double.TryParse(EEl.GetAttribute(A), NumberStyles.Float, Inv, V(i)) : i += 1
                Next
                Host.SetViewExtents(V(0), V(1), V(2), V(3))
            End If
            ModifiedValue = False
            Host.Notify("project")
            Host.Notify("log")
            If Added.Count > 0 Then
                For Each p In Host.PluginList.ToArray()
                    p.LayersAdded(Added.ToArray())
                Next
            End If
            For Each p In Host.PluginList.ToArray()
                Dim S As String = ""
                Host.PluginSettings.TryGetValue(MapWin.PluginKey(p), S)
                p.ProjectLoading(Filename, S)
            Next
            Return True
        End Function

        Public Function Save(ByVal Filename As String) As Boolean Implements Project.Save
            If Filename = "" Then Return False
            Filename = Path.GetFullPath(Filename)
            Dim Doc As New XmlDocument
            Try
                If File.Exists(Filename) Then Doc.Load(Filename)
            Catch
                Doc = New XmlDocument
            End Try
            If Doc.DocumentElement Is Nothing OrElse Doc.DocumentElement.Name <> "Mapwin" Then
                Doc = New XmlDocument
                Doc.LoadXml("<Mapwin name='MapWindow stand-in' type='projectfile' version='4.5' />")
            End If
            Dim Root As XmlElement = Doc.DocumentElement
            Root.SetAttribute("ProjectProjection", ProjValue)
            Root.SetAttribute("MapUnits", UnitsValue)
            Dim PsEl As XmlElement = Child(Doc, Root, "Plugins")
            For Each p In Host.PluginList.ToArray()
                Dim S As String = ""
                Host.PluginSettings.TryGetValue(MapWin.PluginKey(p), S)
                p.ProjectSaving(Filename, S)
                Host.PluginSettings(MapWin.PluginKey(p)) = If(S, "")
            Next
            For Each Kv In Host.PluginSettings
                Dim PEl = PsEl.SelectNodes("Plugin").Cast(Of XmlElement).FirstOrDefault(Function(e) e.GetAttribute("Key") = Kv.Key)
                If PEl Is Nothing Then PEl = Doc.CreateElement("Plugin") : PsEl.AppendChild(PEl)
                PEl.SetAttribute("SettingsString", Kv.Value) : PEl.SetAttribute("Key", Kv.Key)
            Next
            Dim EEl As XmlElement = Child(Doc, Root, "Extents")
            Dim Inv = CultureInfo.InvariantCulture
            EEl.SetAttribute("xMax", Host.ViewXMax.ToString("R", Inv)) : EEl.SetAttribute("yMax", Host.ViewYMax.ToString("R", Inv))
            EEl.SetAttribute("xMin", Host.ViewXMin.ToString("R", Inv)) : EEl.SetAttribute("yMin", Host.ViewYMin.ToString("R", Inv))
            Dim LsEl As XmlElement = Child(Doc, Root, "Layers")
            LsEl.RemoveAll()
            LsEl.SetAttribute("CurrentLayer", Host.LayersImpl.List.FindIndex(Function(l) l.Handle = Host.LayersImpl.CurrentLayer).ToString)
            Dim Dir As String = Path.GetDirectoryName(Filename)
            For Each L In Host.LayersImpl.List
                Dim LEl As XmlElement = Doc.CreateElement("Layer")
                LEl.SetAttribute("Path", RelativePath(Dir, L.FileName))
                L.WriteXml(Doc, LEl)
                LsEl.AppendChild(LEl)
            Next
            Try
                Doc.Save(Filename)
            Catch
                Return False
            End Try
            FileNameValue = Filename
            Modified = False
            Return True
        End Function

        Private Shared Function Child(ByVal Doc As XmlDocument, ByVal Root As XmlElement, ByVal Name As String) As XmlElement
            Dim El = TryCast(Root.SelectSingleNode(Name), XmlElement)
            If El Is Nothing Then El = Doc.CreateElement(Name) : Root.AppendChild(El)
            Return El
        End Function

        Private Shared Function RelativePath(ByVal Dir As String, ByVal F As String) As String
            Dim D As String = Dir.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If F.StartsWith(D, StringComparison.OrdinalIgnoreCase) Then Return F.Substring(D.Length)
            Dim U = New Uri(D).MakeRelativeUri(New Uri(F))
            Return Uri.UnescapeDataString(U.ToString).Replace("/"c, Path.DirectorySeparatorChar)
        End Function
    End Class

End Namespace
