' Imports of features from a shapefile and of fields from a customer XML file, and projects made from an SNMP operation.
Imports System.IO
Imports System.Xml
Imports MapWinGIS
Imports MapWinGeoProc

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Like ImportPracticeShapefile, for the feature layer LayerHandle. The source names its
    ''' features in FEAT_NAME (or NAME); SB_DIST, IS_WATER and NOTES are copied when present.
    ''' NumSelFeats counts the features the user picked, NumImpFeats those added.
    ''' </summary>
    Private Function ImportFeatureShapefile(ByVal ShpFileName As String, _
        ByVal LayerHandle As Integer, _
        ByRef NumImpFeats As Integer, _
        ByRef NumSelFeats As Integer, _
        ByRef ErrMsg As String) As Boolean

        Dim ImpShp As New MapWinGIS.Shapefile
        Dim ProjShp As New MapWinGIS.Shapefile
        Dim LayerSHP As MapWinGIS.Shapefile
        Dim SrcPrj, DestPrj As String
        Dim TmpFeatFile As String = ""
        Dim NameCol, SbCol, WaterCol, NotesCol As Integer
        Dim NameCol2, LblCol2, SbCol2, WaterCol2, ClipCol2, NotesCol2 As Integer
        Dim RowNum, lIndex, NewNum, SbDist As Integer
        Dim FeatNm As String
        Dim x, y As Double
        Dim uf As ImportPracticesForm
        Dim RetVal As Boolean = False

        ErrMsg = ""
        NumImpFeats = 0

        If Not ImpShp.Open(ShpFileName, Nothing) Then
            ErrMsg = "Unable to open import shapefile."
            Return RetVal
        End If

        ' LayerSHP is the layer's live shapefile object, so the edits below go straight into the
        ' open layer.
        LayerSHP = MapWinIntf.Layers.Item(LayerHandle).GetObject()

        ' The types must match because source shapes are inserted into the layer unchanged.
        If ImpShp.ShapefileType <> LayerSHP.ShapefileType Then
            ImpShp.Close()
            ErrMsg = "Import shapefile's type does not match selected layer's type."
            Return RetVal
        End If

        ' This check also protects the projection step, which reads Shape(0).Point(0) when the
        ' project has no projection.
        If ImpShp.NumShapes = 0 Then
            ImpShp.Close()
            ErrMsg = "Import shapefile does not contain any shapes."
            Return RetVal
        End If

        ' A negative index means the column is absent. FEAT_NAME wins when both it and NAME exist.
        NameCol = FindShpCol(ImpShp, "FEAT_NAME")
        If NameCol < 0 Then NameCol = FindShpCol(ImpShp, "NAME")
        If NameCol < 0 Then
            ImpShp.Close()
            ErrMsg = "Import shapefile does not have the expected FEAT_NAME or NAME column."
            Return RetVal
        End If
        ' These three columns are optional; a negative index makes the matching copy step below
        ' use a default or do nothing.
        SbCol = FindShpCol(ImpShp, "SB_DIST")
        WaterCol = FindShpCol(ImpShp, "IS_WATER")
        NotesCol = FindShpCol(ImpShp, "NOTES")

        ' An empty source projection is taken to be NAD83 longlat. With no project projection the
        ' UTM zone of the first point is used.
        SrcPrj = ImpShp.Projection
        If SrcPrj = "" Then SrcPrj = LongLatProjection
        DestPrj = MapWinIntf.Project.ProjectProjection
        If DestPrj = "" Then
            ' Only the first point of the first shape is converted to longlat, and its x value
            ' picks the UTM zone for the whole file.
            x = ImpShp.Shape(0).Point(0).x
            y = ImpShp.Shape(0).Point(0).y
            If Not SpatialReference.ProjectPoint(x, y, SrcPrj, LongLatProjection) Then
                ImpShp.Close()
                ErrMsg = "Unable to project shapfile. Try setting project's projection (see File | Settings)."
                Return RetVal
            End If
            ' The zone fills the placeholder in the UtmProjection format string.
            DestPrj = String.Format(UtmProjection, SpatialReference.GetUTMZone(x))
        End If
        If Not SpatialReference.ProjectShapefile(SrcPrj, DestPrj, ImpShp, ProjShp) Then
            ImpShp.Close()
            ErrMsg = "Unable to project shapefile. Make sure it has projection file (.prj) and project's projection is correct (see File | Settings)."
            Return RetVal
        End If
        ' The reprojected copy takes the original's place and is deleted at the end.
        ImpShp.Close()
        ' The temporary file's name is kept before ImpShp is replaced, so the Finally block can
        ' delete it. The earlier returns happen before the Try, so they skip that cleanup.
        TmpFeatFile = ProjShp.Filename
        ImpShp = ProjShp

        'Find fields in the selected layer
        NameCol2 = FindShpCol(LayerSHP, "FEAT_NAME")
        ' A negative index for any of these layer columns makes the matching write below do
        ' nothing.
        LblCol2 = FindShpCol(LayerSHP, "FEAT_LBL")
        SbCol2 = FindShpCol(LayerSHP, "SB_DIST")
        WaterCol2 = FindShpCol(LayerSHP, "IS_WATER")
        ClipCol2 = FindShpCol(LayerSHP, "CLIP_FLD")
        NotesCol2 = FindShpCol(LayerSHP, "NOTES")

        uf = New ImportPracticesForm
        Try
            With uf
                .MsgTitle = MmpMenu
                .Text = "Import Features"
                .LayerName = MapWinIntf.Layers.Item(LayerHandle).Name

                ' List index = source row number.
                For RowNum = 0 To ImpShp.NumShapes - 1
                    ' Appending "" turns a null cell into an empty string before Trim. For
                    ' example, name "Creek" with setback 35 lists as "Creek (setback 35')".
                    FeatNm = Trim(ImpShp.CellValue(NameCol, RowNum) & "")
                    If SbCol >= 0 Then FeatNm &= " (setback " & Trim(ImpShp.CellValue(SbCol, RowNum) & "") & "')"
                    .PracListBox.Items.Add(FeatNm)
                Next

                .ClipRadioBtn.Checked = True
                ' The clip choices only matter for polygon layers that have CLIP_FLD, so the group
                ' is hidden otherwise.
                .ClipGroupBox.Visible = LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON And ClipCol2 >= 0

                ' Cancelling returns False from inside the Try, so the Finally block still closes
                ' and deletes the temporary shapefile and disposes the form. NumSelFeats is only
                ' set on OK, so on cancel or any earlier failure it keeps the caller's value.
                If .ShowDialog() <> Windows.Forms.DialogResult.OK Then Return RetVal
                NumSelFeats = .PracListBox.SelectedIndices.Count

                ' Editing is opened once around the whole loop and committed once by
                ' StopEditingShapes after it.
                LayerSHP.StartEditingShapes(True)
                For lIndex = 0 To NumSelFeats - 1
                    ' Because list index equals source row, the selected index maps straight back
                    ' to the source shape and its cells.
                    RowNum = .PracListBox.SelectedIndices(lIndex)

                    ' A clipping polygon that would remove a whole field is skipped.
                    If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON AndAlso .ClipRadioBtn.Checked AndAlso _
                            Not OkayToClipFields(ImpShp.Shape(RowNum)) Then Continue For

                    ' The shape is appended at the end, so the new row is NumShapes - 1 right
                    ' after the insert. A failed insert is skipped without being counted.
                    If LayerSHP.EditInsertShape(ImpShp.Shape(RowNum), LayerSHP.NumShapes) Then
                        NumImpFeats += 1
                        NewNum = LayerSHP.NumShapes - 1

                        ' Trimming again after Mid removes a trailing space that the cut to
                        ' MaxFeatNameLen can leave. FEAT_LBL then copies the stored, shortened
                        ' name.
                        LayerSHP.EditCellValue(NameCol2, NewNum, Trim(Mid(Trim(ImpShp.CellValue(NameCol, RowNum) & ""), 1, MaxFeatNameLen)))
                        If LblCol2 >= 0 Then LayerSHP.EditCellValue(LblCol2, NewNum, LayerSHP.CellValue(NameCol2, NewNum))
                        ' A missing, blank or negative setback is stored as 0.
                        SbDist = 0
                        If SbCol >= 0 Then SbDist = StrToInt(Trim(ImpShp.CellValue(SbCol, RowNum) & ""))
                        If SbDist < 0 Then SbDist = 0
                        If SbCol2 >= 0 Then LayerSHP.EditCellValue(SbCol2, NewNum, SbDist)
                        If WaterCol2 >= 0 Then
                            ' A case-insensitive match is used, so "y " becomes "Y". Any other
                            ' value, or a source with no IS_WATER column, is stored as "N".
                            If WaterCol >= 0 AndAlso UCase(Trim(ImpShp.CellValue(WaterCol, RowNum) & "")) = "Y" Then
                                LayerSHP.EditCellValue(WaterCol2, NewNum, "Y")
                            Else
                                LayerSHP.EditCellValue(WaterCol2, NewNum, "N")
                            End If
                        End If
                        ' CLIP_FLD gets "C" for clip, "N" for non-spread, and "S" when neither of
                        ' those buttons is checked.
                        If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON And ClipCol2 >= 0 Then
                            If .ClipRadioBtn.Checked Then
                                LayerSHP.EditCellValue(ClipCol2, NewNum, "C")
                            ElseIf .NonSpreadRadioBtn.Checked Then
                                LayerSHP.EditCellValue(ClipCol2, NewNum, "N")
                            Else
                                LayerSHP.EditCellValue(ClipCol2, NewNum, "S")
                            End If
                        End If
                        If NotesCol2 >= 0 And NotesCol >= 0 Then
                            ' Notes are trimmed and cut to MaxNotesLen. They are only copied when
                            ' both files have a NOTES column.
                            LayerSHP.EditCellValue(NotesCol2, NewNum, Mid(Trim(ImpShp.CellValue(NotesCol, RowNum) & ""), 1, MaxNotesLen))
                        End If

                        ' This is called once for each inserted feature, after all of that
                        ' feature's attributes are written.
                        AddSetback(LayerSHP, NewNum)
                    End If
                Next
                LayerSHP.StopEditingShapes(True, True)

                ' Fields are recalculated and relabelled once, after every insert. Soils are
                ' included only when polygons were imported with the clip option.
                If LayerSHP.ShapefileType = ShpfileType.SHP_POLYGON And .ClipRadioBtn.Checked Then
                    CalcAndLabelFields(CalcSoilsIfClipped, False, False)
                Else
                    CalcAndLabelFields(CalcSoilsNever, False, False)
                End If
            End With
        Finally
            ImpShp.Close()
            If TmpFeatFile <> "" Then DataManagement.DeleteShapefile(TmpFeatFile)
            uf.Dispose()
        End Try

        ' True means the dialog finished, not that anything was added. NumImpFeats can be 0 when
        ' every selected feature was skipped.
        RetVal = True
        Return RetVal

    End Function

    ''' <summary>
    ''' Adds each crop land unit (LandUseCode CR) of a customer XML file, as ExportPracticesToXML
    ''' writes one, to the fields layer: its WellKnownBinaryBase64Shape is clipped and computed like
    ''' an imported shapefile field and named "tract-land unit" (or by its land unit number alone).
    ''' NumFields counts the crop land units, FldsRead those added.
    ''' </summary>
    Private Function ImportCustomerXmlFile(ByVal XmlFileName As String, _
        ByRef FldsRead As Integer, _
        ByRef NumFields As Integer, _
        ByRef ErrMsg As String) As Boolean

        Dim XmlDoc As New XmlDocument
        Dim LuNodes As XmlNodeList
        Dim LuNode As XmlNode
        Dim FldShpF As MapWinGIS.Shapefile
        Dim FldShape As MapWinGIS.Shape
        Dim FldNmeCol, CntyCol, FsaTractCol, FsaFieldCol, NewNum, j As Integer
        Dim StateFips, Tract, LuNum, CntyCode As String

        ' Assigning to the function name sets the return value, so each Exit Function below
        ' returns False.
        ImportCustomerXmlFile = False
        FldsRead = 0
        NumFields = 0
        ErrMsg = ""

        ' A negative handle means the project has no fields layer.
        If GetFieldsHandle() < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If
        FldShpF = CType(MapWinIntf.Layers(GetFieldsHandle()).GetObject, MapWinGIS.Shapefile)
        ' FIELD_NAME is required. COUNTY, FSA_TRACT and FSA_FIELD are optional and are filled only
        ' when present.
        FldNmeCol = FindShpCol(FldShpF, "FIELD_NAME")
        If FldNmeCol < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If
        CntyCol = FindShpCol(FldShpF, "COUNTY")
        FsaTractCol = FindShpCol(FldShpF, "FSA_TRACT")
        FsaFieldCol = FindShpCol(FldShpF, "FSA_FIELD")

        ' No resolver, so DTDs and external entities are never fetched.
        XmlDoc.XmlResolver = Nothing
        Try
            ' Any load or parse failure becomes the error message, with the exception text after a
            ' blank line.
            XmlDoc.Load(XmlFileName)
        Catch ex As Exception
            ErrMsg = "Unable to read XML file." & vbCrLf & vbCrLf & ex.Message
            Exit Function
        End Try
        ' GetElementsByTagName finds land units at any depth in the document.
        LuNodes = XmlDoc.GetElementsByTagName("ConservationPlanningLandUnit")
        If LuNodes.Count = 0 Then
            ErrMsg = "XML file does not contain any land units."
            Exit Function
        End If

        ' The file's state FIPS code, else the project's, prefixes the county codes.
        StateFips = ""
        If XmlDoc.GetElementsByTagName("StateCode").Count > 0 Then StateFips = GetXmlNodeText(XmlDoc.GetElementsByTagName("StateCode")(0))
        ' A positive StateCode is padded to two digits, e.g. "9" becomes "09". A missing or
        ' non-numeric code falls back to the project's state abbreviation.
        If StrToInt(StateFips) > 0 Then
            StateFips = Format(StrToInt(StateFips), "00")
        Else
            StateFips = StateAbbrToFips(ProjState)
        End If

        For Each LuNode In LuNodes
            ' Land units with any other code are skipped and are not counted in NumFields.
            If UCase(GetXmlNodeText(FindXmlNode(LuNode, "LandUseCode"))) <> "CR" Then Continue For
            ' NumFields counts every crop unit, including ones whose shape fails conversion or
            ' clipping, so FldsRead is never larger than NumFields.
            NumFields = NumFields + 1
            FldShape = Nothing
            ' The shape is built in the project's projection. A unit whose shape cannot be
            ' converted is skipped without an error message.
            If Not WkbPolygonToShape(GetXmlNodeText(FindXmlNode(LuNode, "WellKnownBinaryBase64Shape")), _
                    MapWinIntf.Project.ProjectProjection, FldShape) Then Continue For
            Tract = GetXmlNodeText(FindXmlNode(LuNode, "TractNumber"))
            LuNum = GetXmlNodeText(FindXmlNode(LuNode, "LandUnitNumber"))
            CntyCode = GetXmlNodeText(FindXmlNode(LuNode, "CountyCode"))

            ' Editing is opened and closed for each land unit, so each field is committed before
            ' the next name lookup runs.
            FldShpF.StartEditingShapes()
            If FldShpF.EditInsertShape(FldShape, FldShpF.NumShapes) Then
                NewNum = FldShpF.NumShapes - 1
                ' A field that fails clipping is removed from the layer again and is not counted.
                If Not ClipField(FldShpF, NewNum, CalcSoilsAlways) Then
                    FldShpF.EditDeleteShape(NewNum)
                Else
                    FldsRead = FldsRead + 1
                    If Tract <> "" And LuNum <> "" Then
                        ' Named as ImportFieldShapefile names FSA fields, e.g. "1234-5".
                        FldShpF.EditCellValue(FldNmeCol, NewNum, Trim(Mid(Tract & "-" & LuNum, 1, MaxFieldNameLen)))
                        If FsaTractCol >= 0 Then FldShpF.EditCellValue(FsaTractCol, NewNum, Mid(Tract, 1, MaxFsaTractLen))
                        If FsaFieldCol >= 0 Then FldShpF.EditCellValue(FsaFieldCol, NewNum, Mid(LuNum, 1, MaxFsaFieldLen))
                    ElseIf LuNum <> "" Then
                        FldShpF.EditCellValue(FldNmeCol, NewNum, Trim(Mid(LuNum, 1, MaxFieldNameLen)))
                    Else
                        ' The search starts at the crop-unit count and goes up until the name is
                        ' free. For example, the third crop unit tries "Import 3", then "Import 4"
                        ' if that name is taken.
                        j = NumFields
                        Do While GetFieldShapeNum("Import " & j, "") >= 0
                            j = j + 1
                        Loop
                        FldShpF.EditCellValue(FldNmeCol, NewNum, "Import " & j)
                    End If
                    ' County is the state FIPS code and the 3-digit county code, e.g. "19153".
                    If CntyCol >= 0 And StrToInt(CntyCode) > 0 And StrToInt(CntyCode) < 1000 And StateFips <> "" Then
                        FldShpF.EditCellValue(CntyCol, NewNum, StateFips & Format(StrToInt(CntyCode), "000"))
                    End If
                    ' Labels are computed last, after the name and county are written.
                    CalcFieldLabels(FldShpF, NewNum)
                End If
            End If
            FldShpF.StopEditingShapes()
        Next

        ' True is returned even when no land unit was added; FldsRead tells the caller how many
        ' were.
        ImportCustomerXmlFile = True
    End Function

    ''' <summary>
    ''' A new farm project in ProjDir for the state the user gives, with the SNMP operation's fields
    ''' imported from FieldsFileName.
    ''' </summary>
    Private Function CreateProjectFromSnmp(ByVal FieldsFileName As String, ByVal ProjDir As String, ByRef ErrMsg As String) As Boolean
        Dim StateAbbr As String
        Dim NumAdded, NumFields As Integer

        CreateProjectFromSnmp = False
        ' An empty result means no state was chosen, and the project is not created.
        StateAbbr = PromptForState()
        If StateAbbr = "" Then
            ErrMsg = "The project's state was not given."
            Exit Function
        End If
        ' On failure ErrMsg is already filled by CreateFarmProject, so it is passed back
        ' unchanged.
        If Not CreateFarmProject(ProjDir, StateAbbr, ErrMsg) Then Exit Function
        If Not ImportFieldShapefile(FieldsFileName, NumAdded, NumFields, ErrMsg) Then Exit Function
        ' The project is saved only after the fields import succeeds. If the import fails, the new
        ' project is left unsaved and False is returned.
        MapWinIntf.Project.Save(MapWinIntf.Project.FileName)
        CreateProjectFromSnmp = True
    End Function

End Class
