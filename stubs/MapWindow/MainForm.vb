' Stand-in for the GIS host program's window. Start: MapWindow.exe [project.mwprj]. Plug-ins: every IPlugin class in the DLLs of
' the folder named by the environment variable MAPWINDOW_PLUGINS, else of the "Plugins" folder beside MapWindow.exe.
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms

Namespace MapWindow

    Public Module Program
        <STAThread>
        Public Sub Main(ByVal Args As String())
            Application.EnableVisualStyles()
            Dim Core As New MapWin
            Dim Frm As New MainForm(Core)
            Core.ParentHandle = CInt(Frm.Handle.ToInt64 And &H7FFFFFFF)
            Core.LoadPluginsFrom(PluginFolder())
            If Args.Length > 0 AndAlso Not Core.Project.Load(Args(0)) Then MsgBox("Unable to open " & Args(0), MsgBoxStyle.Critical, "MapWindow")
            Application.Run(Frm)
        End Sub

        Public Function PluginFolder() As String
            Dim Env As String = Environment.GetEnvironmentVariable("MAPWINDOW_PLUGINS")
            If Env <> "" Then Return Env
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Plugins")
        End Function
    End Module

    ''' <summary>Thin window over MapWin: menu bar, toolbars, legend, shape list, shape editor, message log, status line.</summary>
    Public Class MainForm
        Inherits Form
        ''' <summary>
        ''' This stub has no map control. Layers appear only as legend entries, and the current
        ''' shapefile's records appear as rows, whereas MapWindow renders the layers on its map.
        ''' </summary>
        Public ReadOnly Core As MapWin
        Public ReadOnly ToolArea As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .WrapContents = True}
        Public ReadOnly Legend As New CheckedListBox With {.Dock = DockStyle.Fill, .IntegralHeight = False}
        Public ReadOnly ShapeList As New ListView With {.Dock = DockStyle.Fill, .View = System.Windows.Forms.View.Details, .FullRowSelect = True, .MultiSelect = True, .HideSelection = False}
        Public ReadOnly VertexEdit As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical}
        Public WithEvents AddShapeBtn As New Button With {.Text = "Add Shape", .AutoSize = True}
        Public WithEvents DeleteShapeBtn As New Button With {.Text = "Delete Shape", .AutoSize = True}
        Public ReadOnly Log As New ListBox With {.Dock = DockStyle.Bottom, .Height = 110, .IntegralHeight = False}
        Public ReadOnly StatusLbl As New Label With {.Dock = DockStyle.Bottom, .Height = 36, .AutoEllipsis = True, .BorderStyle = BorderStyle.Fixed3D}
        Private Syncing As Boolean
        Private LogShown As Integer

        Public Sub New(ByVal Core As MapWin)
            Me.Core = Core
            Text = "MapWindow (stand-in)"
            Size = New Size(1000, 700)
            Dim LegendBox As New GroupBox With {.Text = "Legend", .Dock = DockStyle.Left, .Width = 230}
            LegendBox.Controls.Add(Legend)
            Dim EditBox As New GroupBox With {.Text = "Shape editor: vertices ""x y"", one pair a line", .Dock = DockStyle.Right, .Width = 260}
            Dim Btns As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
            Btns.Controls.AddRange({AddShapeBtn, DeleteShapeBtn})
            EditBox.Controls.Add(VertexEdit) : EditBox.Controls.Add(Btns)
            Dim ShapeBox As New GroupBox With {.Text = "Shapes of the current layer", .Dock = DockStyle.Fill}
            ShapeBox.Controls.Add(ShapeList)
            ' Docking runs from the last control added to the first.
            Controls.AddRange(New Control() {ShapeBox, EditBox, LegendBox, Log, StatusLbl, ToolArea, Core.MenuBar})
            MainMenuStrip = Core.MenuBar
            AddHandler Core.Changed, AddressOf OnChanged
            AddHandler Legend.SelectedIndexChanged, AddressOf LegendChosen
            AddHandler Legend.ItemCheck, AddressOf LegendChecked
            AddHandler ShapeList.SelectedIndexChanged, AddressOf ShapesChosen
            RefreshToolbars() : RefreshLayers() : RefreshLog() : RefreshStatus()
        End Sub

        Private ReadOnly Pending As New HashSet(Of String)

        ''' <summary>Changes are gathered and shown once the window is idle.</summary>
        Private Sub OnChanged(ByVal What As String)
            If Not IsHandleCreated OrElse What = "exit" Then Show(What) : Exit Sub
            If Pending.Count = 0 Then BeginInvoke(New Action(AddressOf Flush))
            Pending.Add(What)
        End Sub

        Private Sub Flush()
            Dim W = Pending.ToArray()
            Pending.Clear()
            For Each What In W
                Show(What)
            Next
        End Sub

        Private Overloads Sub Show(ByVal What As String)
            Select Case What
                Case "layers" : RefreshLayers()
                Case "selection" : RefreshSelection()
                Case "toolbars" : RefreshToolbars()
                Case "log" : RefreshLog()
                Case "project" : RefreshLayers()
                Case "exit" : Close()
            End Select
        End Sub

        Private Sub RefreshToolbars()
            ToolArea.Controls.Clear()
            For Each T In Core.ToolStrips.Values
                T.Size = T.PreferredSize
                ToolArea.Controls.Add(T)
            Next
        End Sub

        Private Sub RefreshLayers()
            Syncing = True
            Legend.Items.Clear()
            Dim Ls = Core.LayersImpl.List
            For i = Ls.Count - 1 To 0 Step -1
                Legend.Items.Add(Ls(i).Name & "  [" & Ls(i).Handle & "]", Ls(i).Visible)
                If Ls(i).Handle = Core.LayersImpl.CurrentLayer Then Legend.SelectedIndex = Legend.Items.Count - 1
            Next
            ShapeList.BeginUpdate()
            ShapeList.Items.Clear() : ShapeList.Columns.Clear()
            Dim L = Core.LayersImpl.ItemImpl(Core.LayersImpl.CurrentLayer)
            Dim Sf = If(L Is Nothing, Nothing, TryCast(L.GetObject(), MapWinGIS.Shapefile))
            If Sf IsNot Nothing Then
                ShapeList.Columns.Add("Index", 50)
                For f = 0 To Sf.NumFields - 1
                    ShapeList.Columns.Add(Sf.Field(f).Name, 90)
                Next
                For s = 0 To Sf.NumShapes - 1
                    Dim It As New ListViewItem(s.ToString)
                    For f = 0 To Sf.NumFields - 1
                        It.SubItems.Add(CStr(Sf.CellValue(f, s)))
                    Next
                    ShapeList.Items.Add(It)
                Next
            End If
            ShapeList.EndUpdate()
            Syncing = False
            RefreshSelection()
            RefreshStatus()
        End Sub

        Private Sub RefreshSelection()
            Syncing = True
            For Each It As ListViewItem In ShapeList.Items
                It.Selected = Core.Selection.Indexes.Contains(It.Index)
            Next
            Syncing = False
        End Sub

        Private Sub RefreshLog()
            For i = LogShown To Core.MessageLog.Count - 1
                Log.Items.Add(Core.MessageLog(i))
            Next
            LogShown = Core.MessageLog.Count
            If Log.Items.Count > 0 Then Log.TopIndex = Log.Items.Count - 1
        End Sub

        Private Sub RefreshStatus()
            Dim P = Core.ProjectImpl
            StatusLbl.Text = "Project: " & If(P.FileName = "", "(none)", P.FileName) & If(P.Modified, " *", "") &
                vbLf & "Projection: " & If(P.ProjectProjection = "", "(none)", P.ProjectProjection) & "   Units: " & P.MapUnits &
                "   View: " & Core.ViewXMin & ", " & Core.ViewYMin & " - " & Core.ViewXMax & ", " & Core.ViewYMax
        End Sub

        Private Function LegendHandle(ByVal Index As Integer) As Integer
            Return Core.LayersImpl.GetHandle(Core.LayersImpl.NumLayers - 1 - Index)
        End Function

        Private Sub LegendChosen(ByVal sender As Object, ByVal e As EventArgs)
            If Syncing OrElse Legend.SelectedIndex < 0 Then Exit Sub
            Dim H = LegendHandle(Legend.SelectedIndex)
            If H <> Core.LayersImpl.CurrentLayer Then Core.ChooseLayer(H)
        End Sub

        Private Sub LegendChecked(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
            If Syncing Then Exit Sub
            Dim L = Core.LayersImpl.ItemImpl(LegendHandle(e.Index))
            If L IsNot Nothing Then BeginInvoke(Sub() L.Visible = (e.NewValue = CheckState.Checked))
        End Sub

        Private Sub ShapesChosen(ByVal sender As Object, ByVal e As EventArgs)
            If Syncing Then Exit Sub
            Dim Idx = ShapeList.SelectedIndices.Cast(Of Integer)().ToArray()
            If Idx.SequenceEqual(Core.Selection.Indexes) Then Exit Sub
            Core.ChooseShapes(Idx)
        End Sub

        Private Sub AddShapeBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddShapeBtn.Click
            Dim ErrMsg As String = ""
            If Core.AddShape(VertexEdit.Text, ErrMsg) < 0 Then MsgBox(ErrMsg, MsgBoxStyle.Exclamation, "Add Shape") Else VertexEdit.Clear()
        End Sub

        Private Sub DeleteShapeBtn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles DeleteShapeBtn.Click
            If Not Core.DeleteShapes() Then MsgBox("Choose shapes of a shapefile layer first.", MsgBoxStyle.Exclamation, "Delete Shape")
        End Sub

        ''' <summary>Shapes the plug-ins edited show up when the window is back in front.</summary>
        Protected Overrides Sub OnActivated(ByVal e As EventArgs)
            MyBase.OnActivated(e)
            RefreshLayers()
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If Not Core.AskSaveChanges() Then e.Cancel = True : Exit Sub
            RemoveHandler Core.Changed, AddressOf OnChanged
            Core.UnloadPlugins()
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    ''' <summary>File > Settings: the project's projection (proj4) and map units.</summary>
    Public Class SettingsForm
        Inherits Form
        Public ReadOnly ProjectionEdit As New TextBox With {.Name = "ProjectionEdit", .Location = New Point(110, 12), .Size = New Size(400, 20)}
        Public ReadOnly MapUnitsEdit As New ComboBox With {.Name = "MapUnitsEdit", .Location = New Point(110, 42), .Size = New Size(150, 20)}
        Public ReadOnly OKBtn As New Button With {.Name = "OKBtn", .Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(354, 76)}
        Public ReadOnly CancelBtn As New Button With {.Name = "CancelBtn", .Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(435, 76)}

        Public Sub New()
            Text = "Settings"
            FormBorderStyle = FormBorderStyle.FixedDialog
            ClientSize = New Size(524, 110)
            MapUnitsEdit.Items.AddRange({"Meters", "Feet", "Lat/Long"})
            Controls.AddRange(New Control() {New Label With {.Text = "Projection (proj4)", .Location = New Point(8, 15), .AutoSize = True}, ProjectionEdit,
                New Label With {.Text = "Map units", .Location = New Point(8, 45), .AutoSize = True}, MapUnitsEdit, OKBtn, CancelBtn})
            AcceptButton = OKBtn : CancelButton = CancelBtn
        End Sub
    End Class

End Namespace
