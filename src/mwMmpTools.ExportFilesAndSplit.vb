' Exports project layers and fields to outside formats, and splits one field polygon in two.
' CreateGISRoamFiles reprojects each chosen layer to WGS84 longitude/latitude. It gathers the
' shapefile parts and an optional XML legend in a scratch directory, then zips them into the
' project folder under a .point, .line or .poly name. ExportIrrisFile writes a sectioned key=value
' text file for one field, using the fields layer, the dem.asc grid and the soils layer.
' SplitFieldWithLine has the user draw a line on a temporary layer, cuts the field with it, asks
' for names for both pieces and replaces the original shape.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports MapWinGIS
Imports MapWindow.Interfaces
Imports System.Windows.Forms

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    Private Const MaxWatershedHucLen As Integer = 12
    ''' <summary>
    ''' Geographic NAD83 coordinates; ExportIrrisFile projects the field centre into these to write
    ''' Latitude and Longitude.
    ''' </summary>
    Private Const LongLatProjection As String = "+proj=longlat +ellps=GRS80 +datum=NAD83 +no_defs"
    ''' <summary>
    ''' Caption for message boxes and the naming dialog during a split.
    ''' </summary>
    Private Const MmpMenu As String = "MMP Tools"

    ''' <summary>
    ''' Produces one zip bundle per layer handle and stops at the first layer that fails, returning
    ''' False; bundles already written for earlier layers stay in the project folder.
    ''' </summary>
    Private Function CreateGISRoamFiles(ByVal LayerHandles() As Integer, ByRef ErrMsg As String) As Boolean

        Dim Lg As Integer
        Dim LayerName As String
        Dim NewFileName As String
        Dim TempDirName As String, TempFileName As String
        Dim BrkNum As Integer
        Dim ProjectedFileName As String

        Dim LayerFile As Shapefile = New Shapefile
        Dim CSFile As Shapefile = New Shapefile
        Dim csc As ShapefileColorScheme

        Dim TempxmlDoc As System.Xml.XmlDocument
        Dim TempxmlN As System.Xml.XmlElement
        Dim XmlLegend As System.Xml.XmlElement
        Dim XmlEntry As System.Xml.XmlElement
        Dim XmlAttr As System.Xml.XmlAttribute
        Dim XmlTitle As System.Xml.XmlAttribute
        Dim XmlValue As System.Xml.XmlAttribute
        Dim XmlColor As System.Xml.XmlAttribute
        Dim XmlColorTbl As System.Xml.XmlElement

        Dim ProjPath As String

        Dim zipObj As ICSharpCode.SharpZipLib.Zip.FastZip
        zipObj = New ICSharpCode.SharpZipLib.Zip.FastZip

        CreateGISRoamFiles = False
        ProjPath = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        Dim sProjectName As String = Path.GetFileNameWithoutExtension(MapWinIntf.Project.FileName)
        For Lg = 0 To LayerHandles.Length - 1
            LayerFile = MapWinIntf.Layers(LayerHandles(Lg)).GetObject()

            ' Example: project farm.mwprj and layer fields.shp give farm_fields; a line layer then
            ' becomes farm_fields.line in the project folder, and any type other than point or
            ' line gets .poly.
            LayerName = sProjectName & "_" & _
                System.IO.Path.GetFileNameWithoutExtension(LayerFile.Filename)

            NewFileName = ProjPath & Path.DirectorySeparatorChar & LayerName
            Select Case MapWinIntf.Layers(LayerHandles(Lg)).LayerType
                Case MapWindow.Interfaces.eLayerType.PointShapefile
                    NewFileName = NewFileName & ".point"
                Case MapWindow.Interfaces.eLayerType.LineShapefile
                    NewFileName = NewFileName & ".line"
                Case Else
                    NewFileName = NewFileName & ".poly"
            End Select

            'Project the shapefile to LongLat
            If Not MapWinGeoProc.SpatialReference.ProjectShapefile(MapWinIntf.Project.ProjectProjection, "+proj=longlat +ellps=WGS84 +datum=WGS84 +no_defs", _
                                                 LayerFile, CSFile) Then
                ErrMsg = MapWinIntf.Layers(LayerHandles(Lg)).FileName & "Unable to project shapefile."
                Return False
            End If
            ' The projected result lives in a file of ProjectShapefile's choosing, so its name is
            ' captured before Close and its parts are moved from there.
            ProjectedFileName = CSFile.Filename
            CSFile.Close()
            'rename the projected shapefile to the new file name
            TempDirName = System.IO.Path.GetTempFileName
            File.Delete(TempDirName)
            Directory.CreateDirectory(TempDirName)
            TempFileName = TempDirName & Path.DirectorySeparatorChar & LayerName & ".shp"

            ' The .shp, .shx, .dbf and .prj are moved and renamed to LayerName, so the zip entries
            ' carry the bundle's name; File.Move throws if any of the four is absent.
            File.Move(ProjectedFileName, TempFileName)
            File.Move(Path.ChangeExtension(ProjectedFileName, ".shx"), Path.ChangeExtension(TempFileName, ".shx"))
            File.Move(Path.ChangeExtension(ProjectedFileName, ".dbf"), Path.ChangeExtension(TempFileName, ".dbf"))
            File.Move(Path.ChangeExtension(ProjectedFileName, ".prj"), Path.ChangeExtension(TempFileName, ".prj"))

            ' A legend is written only when the layer has a coloring scheme; otherwise the bundle
            ' holds just the shapefile parts.
            csc = MapWinIntf.Layers(LayerHandles(Lg)).ColoringScheme
            If Not (csc Is Nothing) Then

                TempxmlDoc = New System.Xml.XmlDocument
                TempxmlDoc.LoadXml("<GroupedMapLegend></GroupedMapLegend>")
                TempxmlN = TempxmlDoc.DocumentElement
                XmlColorTbl = TempxmlDoc.CreateElement("ColorTable")

                XmlAttr = TempxmlDoc.CreateAttribute("NextColor")
                XmlAttr.InnerText = "0"
                XmlColorTbl.Attributes.Append(XmlAttr)
                TempxmlN.AppendChild(XmlColorTbl)

                XmlAttr = TempxmlDoc.CreateAttribute("Type")
                XmlAttr.InnerText = "Grouped"

                XmlTitle = TempxmlDoc.CreateAttribute("Title")
                XmlTitle.InnerText = LayerName

                XmlValue = TempxmlDoc.CreateAttribute("Attribute")
                ' When the scheme colors by TREAT_NUM and the layer also has a TREAT_NAME column,
                ' the legend's Attribute names TREAT_NAME instead.
                If LayerFile.Field(csc.FieldIndex).Name = "TREAT_NUM" And FindShpCol(LayerFile, "TREAT_NAME") >= 0 Then
                    XmlValue.InnerText = "TREAT_NAME"
                Else
                    XmlValue.InnerText = LayerFile.Field(csc.FieldIndex).Name
                End If

                TempxmlN.Attributes.Append(XmlAttr)
                TempxmlN.Attributes.Append(XmlTitle)
                TempxmlN.Attributes.Append(XmlValue)
                XmlLegend = TempxmlDoc.CreateElement("Legend")
                ' Runs NumBreaks+1 times: one entry per color break plus a trailing entry with an
                ' empty title in black. With 3 breaks, entries 0 to 2 take the breaks' captions
                ' and colors and entry 3 is the blank black one.
                For BrkNum = 0 To csc.NumBreaks
                    XmlEntry = TempxmlDoc.CreateElement("LegendEntry")
                    XmlTitle = TempxmlDoc.CreateAttribute("Title")
                    XmlValue = TempxmlDoc.CreateAttribute("DataVisible")
                    XmlColor = TempxmlDoc.CreateAttribute("Color")
                    XmlValue.InnerText = "true"
                    If BrkNum < csc.NumBreaks Then
                        XmlTitle.InnerText = csc.ColorBreak(BrkNum).Caption
                        ' The OLE color integer is split into red, green and blue and written as
                        ' "R,G,B,180". Only each break's StartColor is read.
                        XmlColor.InnerText = Drawing.ColorTranslator.FromOle(CInt(csc.ColorBreak(BrkNum).StartColor)).R & _
                            "," & Drawing.ColorTranslator.FromOle(CInt(csc.ColorBreak(BrkNum).StartColor)).G & _
                            "," & Drawing.ColorTranslator.FromOle(CInt(csc.ColorBreak(BrkNum).StartColor)).B & _
                            ",180"
                    Else
                        XmlTitle.InnerText = ""
                        XmlColor.InnerText = "0,0,0,180"
                    End If
                    XmlEntry.Attributes.Append(XmlTitle)
                    XmlEntry.Attributes.Append(XmlValue)
                    XmlEntry.Attributes.Append(XmlColor)
                    XmlLegend.AppendChild(XmlEntry)
                Next
                TempxmlN.AppendChild(XmlLegend)

                ' Saved beside the .shp in the scratch folder so it is included in the zip.
                TempxmlDoc.Save(Path.ChangeExtension(TempFileName, ".legend"))
            End If

            Try
                zipObj.CreateEmptyDirectories = True
                Try
                    ' Zips the scratch folder recursively with an empty filter; any exception from
                    ' zipping becomes the error message.
                    zipObj.CreateZip(NewFileName, TempDirName, True, "")    'CreateZip in ICSharpCode.SharpZipLib
                Catch
                    ErrMsg = "Unable to create GISRoam file."
                    Return False
                End Try
            Finally
                ' Runs both after a successful zip and when the zip fails and the function
                ' returns, so the scratch folder is removed either way.
                Directory.Delete(TempDirName, True)
            End Try
        Next Lg

        ' Reached only after every layer is bundled; an empty handle array returns True with
        ' nothing written.
        CreateGISRoamFiles = True

    End Function

    ''' <summary>
    ''' FldShpNum is the field's shape index in the fields layer. The output file is created or
    ''' overwritten, and Elevation and soil lines are written only when their sources are available.
    ''' </summary>
    Private Function ExportIrrisFile(ByVal IrrFileName As String, ByVal FldShpNum As Integer, _
                                        ByRef ErrMsg As String) As Boolean

        Dim DemFile As Grid = New Grid
        Dim FldLayer As Shapefile
        Dim SoilLayer As Shapefile
        Dim FldLblFld As Integer
        Dim SoilTypFld As Integer
        Dim SoilNameFld As Integer
        Dim SoilTyp As String
        Dim SoilName As String
        Dim Sl As Integer
        Dim i As Integer
        Dim SclInd As Integer
        Dim ProjPath As String
        Dim FlX As Double, FlY As Double, newX As Double, newY As Double
        Dim j As Integer

        ExportIrrisFile = False
        ' A negative handle means the project has no fields layer.
        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Return False
        End If
        FldLayer = MapWinIntf.Layers.Item(GetFieldsHandle()).GetObject()

        FldLblFld = FindShpCol(FldLayer, "FIELD_LBL")
        If FldLblFld < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Return False
        End If

        'Create the irris file.
        Dim IrrFile As StreamWriter = New StreamWriter(IrrFileName, False)

        'Header
        IrrFile.WriteLine("[IrrInfo]")
        IrrFile.WriteLine("FileVersion=2")
        IrrFile.WriteLine()

        'General information
        IrrFile.WriteLine("[Field]")
        IrrFile.WriteLine("FarmName=" & System.IO.Path.GetFileNameWithoutExtension(MapWinIntf.Project.FileName))
        IrrFile.WriteLine("FieldName=" & FldLayer.CellValue(FldLblFld, FldShpNum))
        IrrFile.WriteLine("Location=" & StateAbbrToName(ProjState))
        ' Uses the centre of the field's bounding box, not of the polygon. FlX and FlY keep
        ' project coordinates for the DEM lookup, while newX and newY are rewritten in place by
        ' ProjectPoint.
        FlX = (FldLayer.Shape(FldShpNum).Extents.xMax + FldLayer.Shape(FldShpNum).Extents.xMin) / 2
        FlY = (FldLayer.Shape(FldShpNum).Extents.yMax + FldLayer.Shape(FldShpNum).Extents.yMin) / 2
        newX = FlX
        newY = FlY
        MapWinGeoProc.SpatialReference.ProjectPoint(newX, newY, MapWinIntf.Project.ProjectProjection, LongLatProjection)
        ' Latitude is the projected Y and Longitude the projected X, each rounded to four
        ' decimals.
        IrrFile.WriteLine("Latitude=" & Math.Round(newY, 4))
        IrrFile.WriteLine("Longitude=" & Math.Round(newX, 4))

        'Find the elevation value
        ProjPath = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        ' If dem.asc in the project folder cannot be opened, the Elevation line is left out.
        If DemFile.Open(ProjPath & Path.DirectorySeparatorChar & "dem.asc", GridDataType.UnknownDataType, True, GridFileType.UseExtension) Then
            'Find i & j, the grid-coordinate indexes for the extents center
            i = CInt(Math.Truncate((FlX - DemFile.Header.XllCenter) / DemFile.Header.dX))
            j = CInt(Math.Truncate(((DemFile.Header.YllCenter + (DemFile.Header.NumberRows * DemFile.Header.dY)) - FlY) / DemFile.Header.dY))

            ' A no-data cell also leaves the Elevation line out.
            If DemFile.Value(i, j) <> DemFile.Header.NodataValue Then
                ' Divides by 0.3048, the meters in one foot, and rounds to a whole number.
                ' Example: a cell value of 300 gives 984.25, written as 984.
                IrrFile.WriteLine("Elevation=" & Math.Round(DemFile.Value(i, j) / 0.3048))
            End If
            DemFile.Close()
        End If

        'SoilTyp contains both the survey area and mapunit symbol
        SclInd = FindShpCol(FldLayer, "SOIL1")
        ' Without a SOIL1 column, no soil lines are written.
        If SclInd >= 0 Then
            SoilTyp = FldLayer.CellValue(SclInd, FldShpNum)
            ' The first three characters of SOIL1 follow ProjState as the survey symbol, and the
            ' rest is the map unit symbol. Example: "ABC12x" gives ProjState & "ABC" and "12x".
            IrrFile.WriteLine("SurveySymbol=" & ProjState & Left(SoilTyp, 3))
            IrrFile.WriteLine("MapUnitSymbol=" & Mid(SoilTyp, 4))

            'Now that we have the mapunit symbol, find the component name
            If GetSoilsHandle() >= 0 Then
                SoilLayer = MapWinIntf.Layers.Item(GetSoilsHandle()).GetObject()
                SoilTypFld = FindShpCol(SoilLayer, "MUSYM")
                SoilNameFld = FindShpCol(SoilLayer, "MUNAME")
                If SoilTypFld >= 0 And SoilNameFld >= 0 Then
                    ' Takes the first soil polygon whose MUSYM equals the map unit symbol; with no
                    ' match, no ComponentName line is written.
                    For Sl = 0 To SoilLayer.NumShapes - 1
                        If SoilLayer.CellValue(SoilTypFld, Sl) = Mid(SoilTyp, 4) Then
                            SoilName = SoilLayer.CellValue(SoilNameFld, Sl)
                            ' SclInd now holds a cut length: the text before the first space, or
                            ' before the first hyphen if that comes earlier. Example: "Abc-Def
                            ' loam" has a space at 8 (cut 7) and a hyphen at 4, giving "Abc".
                            SclInd = Len(SoilName)
                            If InStr(SoilName, " ") > 0 Then SclInd = InStr(SoilName, " ") - 1
                            If InStr(SoilName, "-") > 0 And InStr(SoilName, "-") < SclInd Then SclInd = InStr(SoilName, "-") - 1
                            IrrFile.WriteLine("ComponentName=" & Left(SoilName, SclInd))
                            Exit For
                        End If
                    Next Sl
                End If
            End If
        End If

        IrrFile.Close()
        ExportIrrisFile = True

    End Function

    ''' <summary>
    ''' Succeeds only if the user draws exactly one line that cuts the field into exactly two pieces
    ''' and names both. The two pieces replace the original shape, carrying its attributes with new
    ''' names.
    ''' </summary>
    Private Function SplitFieldWithLine(ByVal FldShpF As Shapefile, ByVal FldShpNum As Integer, _
        ByRef ErrMsg As String) As Boolean

        Dim slyrF As New Shapefile, prtF As New Shapefile
        Dim prtN As Integer, Ci As Integer, FldNameFld As Integer, SubFldNamFld As Integer
        Dim NewFldName As String, ProjPath As String, SplitLineFile As String, NewFldSubName As String
        Dim InsertionSuccess As Boolean

        SplitFieldWithLine = False

        Const SplitFldLayer As String = "split_line.shp"

        NewFldName = ""
        NewFldSubName = ""

        ErrMsg = ""

        FldNameFld = FindShpCol(FldShpF, "FIELD_NAME")
        SubFldNamFld = FindShpCol(FldShpF, "SUBFLD_NAM")
        If FldNameFld < 0 Or SubFldNamFld < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Return False
        End If

        'Create a temporary layer of the field being split
        ProjPath = Path.GetDirectoryName(MapWinIntf.Project.FileName)
        SplitLineFile = ProjPath & Path.DirectorySeparatorChar & SplitFldLayer
        ' Refuses to run rather than overwrite an existing split_line.shp in the project folder.
        If File.Exists(SplitLineFile) Then
            ErrMsg = SplitLineFile & vbCrLf & vbCrLf & "'split_line' is already used by another file in project folder."
            Return False
        End If
        ' The empty polyline file is saved and given the project projection, so the drawn line
        ' shares the fields layer's coordinates.
        slyrF.CreateNew(SplitLineFile, ShpfileType.SHP_POLYLINE)
        slyrF.StopEditingShapes(True, True)
        If MapWinIntf.Project.ProjectProjection <> "" Then slyrF.Projection = MapWinIntf.Project.ProjectProjection
        slyrF.Close()

        Dim SplitLayer As Layer = MapWinIntf.Layers.Add(SplitLineFile)
        SplitLayer.Color = Drawing.Color.Red
        SplitLayer.LineOrPointSize = 1.0
        SplitLayer.Name = System.IO.Path.GetFileNameWithoutExtension(SplitLineFile)
        SplitLayer.MoveTo(MapWinIntf.Layers.NumLayers - 1, 0)

        ' Presses the add-shape tool so the user can draw on the map; the form is modeless and
        ' TopMost.
        MapWinIntf.Toolbar.ButtonItem("AddShapeButton").Pressed = True
        Try
            Dim SpltLineFrm As DrawSplitLineForm = New DrawSplitLineForm()
            Try
                SpltLineFrm.TopMost = True
                SpltLineFrm.Show()
                ' Polls with DoEvents so the map and form keep handling input while this method
                ' waits for Done or Cancel.
                Do While Not (SpltLineFrm.DoneClicked Or SpltLineFrm.CancelClicked)
                    Application.DoEvents()
                Loop
                ' Returning here still runs both Finally blocks, disposing the form and removing
                ' the split layer.
                If SpltLineFrm.CancelClicked Then Return False
            Finally
                SpltLineFrm.Dispose()
            End Try

            slyrF = MapWinIntf.Layers(SplitLayer.Handle).GetObject
            If slyrF.NumShapes <> 1 Then
                ErrMsg = "The split-line layer must have exactly one line."
                Return False
            End If
            If Not MapWinGeoProc.SpatialOperations.ClipPolygonWithLine(FldShpF.Shape(FldShpNum), slyrF.Shape(0), prtF) Then
                ErrMsg = "Unable to split field."
                Return False
            End If
            ' Rejects any cut that does not yield exactly two polygons.
            If prtF.NumShapes <> 2 Then
                ErrMsg = "Field must be split into exactly two pieces."
                Return False
            End If
        Finally
            ' Removes the split layer on every exit from the block, whether it succeeds or fails.
            Me.DeleteLayer(SplitLayer.Handle)
        End Try

        MapWinIntf.Layers.CurrentLayer = GetFieldsHandle() 'Make the fields shapefile current
        FldShpF.StartEditingShapes(True)

        For prtN = 0 To 1
            ' Each piece is appended at the end, so FldShpNum still indexes the original shape
            ' until it is deleted.
            FldShpF.EditInsertShape(prtF.Shape(prtN), FldShpF.NumShapes)
            MapWinIntf.View.SelectedShapes.AddByIndex(FldShpF.NumShapes - 1, MapWinIntf.View.SelectColor)

            Dim ShapeNameForm As NewFieldForm = New NewFieldForm()
            Try
                ShapeNameForm.FldNameEdit.MaxLength = MaxFieldNameLen
                ShapeNameForm.FldSubNameEdit.MaxLength = MaxFieldSubnameLen
                ShapeNameForm.MsgTitle = MmpMenu
                ShapeNameForm.Text = "Edit Field" & prtN + 1 & "'s Name"
                ShapeNameForm.FldNameEdit.Text = FldShpF.CellValue(FldNameFld, FldShpNum)
                ShapeNameForm.FldSubNameEdit.Text = FldShpF.CellValue(SubFldNamFld, FldShpNum)
                InsertionSuccess = False
                ' Re-prompts until FieldNameIsValid accepts the trimmed names; Cancel returns
                ' False, which runs the Finally below.
                While InsertionSuccess = False
                    If ShapeNameForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        NewFldName = Trim(ShapeNameForm.FldNameEdit.Text)
                        NewFldSubName = Trim(ShapeNameForm.FldSubNameEdit.Text)
                        If FieldNameIsValid(NewFldName, NewFldSubName, FldShpNum) Then
                            InsertionSuccess = True
                        Else
                            MsgBox("That name is already used or is invalid.", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, MmpMenu)
                        End If
                    Else
                        Return False
                    End If
                End While
            Finally
                ShapeNameForm.Dispose()
                MapWinIntf.View.SelectedShapes.ClearSelectedShapes()
                ' On Cancel, removes this piece and, for the second, also the first piece, then
                ' ends editing. Example: 10 shapes grow to 12; cancelling on the second deletes
                ' index 11, then 10.
                If InsertionSuccess = False Then
                    FldShpF.EditDeleteShape(FldShpF.NumShapes - 1)
                    If prtN = 1 Then FldShpF.EditDeleteShape(FldShpF.NumShapes - 1)
                    FldShpF.StopEditingShapes(True, True)
                End If
            End Try
            ' Copies every attribute of the original row to the new piece, then overwrites its
            ' name, sub-name and FIELD_LBL.
            For Ci = 0 To FldShpF.NumFields - 1
                FldShpF.EditCellValue(Ci, FldShpF.NumShapes - 1, FldShpF.CellValue(Ci, FldShpNum))
            Next Ci
            FldShpF.EditCellValue(FldNameFld, FldShpF.NumShapes - 1, NewFldName)
            FldShpF.EditCellValue(SubFldNamFld, FldShpF.NumShapes - 1, NewFldSubName)
            FldShpF.EditCellValue(FindShpCol(FldShpF, "FIELD_LBL"), FldShpF.NumShapes - 1, ToFieldLabel(NewFldName, NewFldSubName))
        Next

        ' Deleting the original after both inserts shifts the pieces down by one. Example:
        ' splitting shape 4 of 10 puts the pieces at 10 and 11, and afterwards at 9 and 10.
        FldShpF.EditDeleteShape(FldShpNum)
        FldShpF.StopEditingShapes(True, True)

        ' Recalculates field values and labels for the changed layer.
        Call CalcAndLabelFields(CalcSoilsAlways, True, False)

        SplitFieldWithLine = True
    End Function

End Class
