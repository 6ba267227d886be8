' Exports the project's fields and their conservation practices to an XML customer-folder file.
' ExportPracticesToXML reads each polygon of the fields layer, plus one extra farmstead land unit,
' into a ConservationPlanningLandUnit element. It then scans every point, line and polygon layer
' that has PRAC_NAME and PRAC_CODE columns for practices that belong to that unit. Where the
' fields layer or an optional MMP plan file call for them, default Nutrient Management (590) and
' Waste Utilization (633) practices are added. Elements are built detached and attached bottom-up,
' then the document is saved in one step at the end.
Option Explicit On

Imports MapWindow.Interfaces
Imports System.Runtime.InteropServices
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Xml

Partial Public Class mwMmpTools
    Implements IPlugin

    ''' <summary>
    ''' Returns True only after the XML is saved. NumExpPracs counts only practices matched from map
    ''' layers, not the default 590/633 entries. NumExpFields counts field polygons, excluding the
    ''' farmstead unit. Only the missing-fields-layer case fills ErrMsg; exceptions from map access
    ''' or from saving are not caught here.
    ''' </summary>
    Private Function ExportPracticesToXML(ByVal XmlFileName As String, ByVal MmpApp As MMP.Application, ByRef NumExpFields As Integer, ByRef NumExpPracs As Integer, ByRef ErrMsg As String) As Boolean
        Dim LuSf As MapWinGIS.Shapefile
        Dim iLu As Integer
        Dim iCnt As Integer
        Dim ColAcresNum As Integer
        Dim ColFieldName As Integer
        Dim ColFieldNum As Integer
        Dim ColSubFldName As Integer
        Dim ColTractNumber As Integer
        Dim ColCountyCode As Integer
        Dim ColSpraySysAcres As Integer
        Dim BufferShp As MapWinGIS.Shape
        Dim WkbStr As String
        Dim OnOrAdj As Boolean
        Dim WrittenFrmLuFile As Boolean

        Dim iLayer As Integer
        Dim PlanFileName As String
        Dim PlanFileObj As MMP.PlanFile = Nothing
        Dim MmpRow As Integer
        Dim AmtIsPlanned As Boolean
        Dim LayLuSf As MapWinGIS.Shapefile
        Dim LayPracCodeCol As Integer
        Dim LayPracNameCol As Integer
        Dim LayAppAmtCol As Integer
        Dim LayAppDateCol As Integer
        Dim LayPlanAmtCol As Integer
        Dim LayPlanDateCol As Integer
        Dim iLayPrac As Integer
        Dim PrDate As String
        Dim ApDate As String
        Dim ApUOM As String
        Dim PrUOM As String
        Dim PrAmt As String
        Dim ApAmt As String
        Dim PrCode As String
        Dim PrName As String
        Dim WrittenAcres As Boolean
        Dim LayAmt As String
        Dim TmpWkbNode As XmlElement
        Dim CntyCodeNode As XmlElement
        Dim PracNode As XmlElement
        Dim YrMoDaDashSep As String = ""
        Dim StructDef As XmlDocument
        Dim CustFldrNode As XmlElement
        Dim StNode As XmlElement
        Dim CpsNode As XmlElement
        Dim CpNode As XmlElement
        Dim CpNmNode As XmlElement
        Dim ServDteNode As XmlElement
        Dim CplusNode As XmlElement
        Dim CpluNode As XmlElement
        Dim TractNode As XmlElement
        Dim PlanAcresNode As XmlElement
        Dim PlanNumNode As XmlElement
        Dim LuIdNode As XmlElement
        Dim PracInstsNode As XmlElement
        Dim PrNarr As String
        Dim PrNarrId As String
        Dim PrTyCodeNode As XmlElement
        Dim PrTyDispNode As XmlElement

        'Buffered practice shape, used to see if prac intersects within 10 feet of LU polygon
        BufferShp = New MapWinGIS.Shape

        ' Preset the failure result and zero the counters so an early Exit Function reports
        ' nothing exported.
        ExportPracticesToXML = False

        NumExpFields = 0
        NumExpPracs = 0


        'Check for the fields layer
        If GetFieldsHandle() < 0 Then
            ' This is the only early exit, and it happens before any XML is built or written.
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        'Get at the plan file if we can and it matches the state we're in, so we can mock fields not
        'produced through COMet
        If Not (MmpApp Is Nothing) Then
            ' The plan file is optional: any failure to open or read it leaves PlanFileObj as
            ' Nothing, which switches off the plan-date default and the 633 lookup below.
            PlanFileName = GetMmpPlanFile()
            If System.IO.File.Exists(PlanFileName) Then
                Try
                    PlanFileObj = MmpApp.OpenPlanFile(PlanFileName, "")
                    ' The comparison ignores case, and a plan file for a different state is
                    ' discarded rather than used.
                    If LCase(PlanFileObj.Value("InitInfo", 0, "StateAbbr")) <> LCase(ProjState) Then PlanFileObj = Nothing
                Catch
                    PlanFileObj = Nothing
                End Try
            End If
        End If

        'Set start date used in case of missing practice info (when planning)
        If Not (PlanFileObj Is Nothing) Then
            ' Both start year and month must be present, or YrMoDaDashSep stays empty and default
            ' practices get an empty planned date.
            If Not IsDBNull(PlanFileObj.Value("Operation", 0, "StartPlnYr")) And _
                        Not IsDBNull(PlanFileObj.Value("Operation", 0, "StartPlnMo")) Then
                YrMoDaDashSep = PlanFileObj.Value("Operation", 0, "StartPlnYr") & "-"
                ' Pads a one-digit month, so month 3 yields year-03-01 while month 11 yields
                ' year-11-01; the day is always fixed at 01.
                If PlanFileObj.Value("Operation", 0, "StartPlnMo").ToString.Length = 1 Then YrMoDaDashSep = YrMoDaDashSep & "0"
                YrMoDaDashSep = YrMoDaDashSep & PlanFileObj.Value("Operation", 0, "StartPlnMo") & "-01"
            End If
        End If

        '
        'Create basic XML structure
        '
        StructDef = New XmlDocument
        ' The root element is created from a literal string; all other nodes come from
        ' CreateElement on this same document, which AppendChild requires.
        StructDef.LoadXml("<CustomerFolder></CustomerFolder>")
        CustFldrNode = StructDef.DocumentElement
        '   State
        StNode = StructDef.CreateElement("StateCode")
        ' StateCode holds the result of StateAbbrToFips for the project state, not the
        ' abbreviation itself.
        StNode.InnerText = StateAbbrToFips(ProjState)
        '   Conserv plans
        CpsNode = StructDef.CreateElement("ConservationPlans")
        '   Conserv plan
        CpNode = StructDef.CreateElement("ConservationPlan")
        '     Conserv plan name
        CpNmNode = StructDef.CreateElement("ConservationPlanName")
        ' ServiceDate, created next, is appended later with no text, so it is written as an empty
        ' element.
        CpNmNode.InnerText = "MMP Tools Export"
        '     Serv date.  "Date of contact where the servicing was
        '     completed" so not applicable
        ServDteNode = StructDef.CreateElement("ServiceDate")
        '     Conserv plan landunits
        CplusNode = StructDef.CreateElement("ConservationPlanningLandUnits")
        '       Plan landunit, basically landunit from file
        '       WKB shape, tract num, landunit num, acres, countycode (below)

        'Add the fields to the XML
        LuSf = MapWinIntf.Layers.Item(GetFieldsHandle).GetObject
        ' FindShpCol returns a negative index for a missing column, and every use below checks for
        ' that, so each attribute is optional.
        ColFieldName = FindShpCol(LuSf, "FIELD_NAME")
        ColSubFldName = FindShpCol(LuSf, "SUBFLD_NAM")
        ColCountyCode = FindShpCol(LuSf, "COUNTY")
        ColAcresNum = FindShpCol(LuSf, "ACRES")
        ColSpraySysAcres = FindShpCol(LuSf, "SPRD_ACRE")
        ColTractNumber = FindShpCol(LuSf, "FSA_TRACT")
        ColFieldNum = FindShpCol(LuSf, "FSA_FIELD")

        ' The loop bound is NumShapes rather than NumShapes - 1, so it runs one extra time; with
        ' 12 fields, iLu 0 to 11 are fields and iLu = 12 is the farmstead.
        For iLu = 0 To LuSf.NumShapes   'going just past the last shape is the farmstead
            ' All child elements are created for every land unit, even when left empty, so each
            ' unit always carries the same set of children.
            CpluNode = StructDef.CreateElement("ConservationPlanningLandUnit")
            TmpWkbNode = StructDef.CreateElement("WellKnownBinaryBase64Shape")
            PlanAcresNode = StructDef.CreateElement("LandUnitAcres")
            PlanNumNode = StructDef.CreateElement("LandUnitNumber")
            TractNode = StructDef.CreateElement("TractNumber")
            CntyCodeNode = StructDef.CreateElement("CountyCode")
            LuIdNode = StructDef.CreateElement("LandUseId")
            PrTyCodeNode = StructDef.CreateElement("LandUseCode")
            PrTyDispNode = StructDef.CreateElement("LandUseDisplay")
            ' Only real field polygons get geometry, acres, tract and county values; the farmstead
            ' unit keeps those elements empty.
            If iLu < LuSf.NumShapes Then
                WkbStr = ""
                ShapePolygonToWkb(LuSf.Shape(iLu), MapWinIntf.Project.ProjectProjection, WkbStr)
                ' If the polygon cannot be converted to WKB, the shape element is still written,
                ' just without text.
                If Not (WkbStr = "") Then
                    TmpWkbNode.InnerText = WkbStr
                End If
                If ColAcresNum >= 0 Then PlanAcresNode.InnerText = LuSf.CellValue(ColAcresNum, iLu)
                ' FSA_FIELD wins when it is filled; otherwise the unit number is FIELD_NAME and
                ' SUBFLD_NAM joined by a space and trimmed, so "North" with an empty subfield
                ' gives "North".
                If ColFieldNum >= 0 AndAlso LuSf.CellValue(ColFieldNum, iLu).ToString <> "" Then
                    PlanNumNode.InnerText = Trim(LuSf.CellValue(ColFieldNum, iLu))
                ElseIf ColFieldName >= 0 And ColSubFldName >= 0 Then
                    PlanNumNode.InnerText = Trim(LuSf.CellValue(ColFieldName, iLu) & " " & LuSf.CellValue(ColSubFldName, iLu))
                End If
                If ColTractNumber >= 0 AndAlso LuSf.CellValue(ColTractNumber, iLu).ToString <> "" Then
                    TractNode.InnerText = Trim(LuSf.CellValue(ColTractNumber, iLu))
                End If
                ' Only a five-character COUNTY value is used, and its last three characters are
                ' kept, so "12345" becomes "345"; any other length leaves CountyCode empty.
                If ColCountyCode >= 0 AndAlso LuSf.CellValue(ColCountyCode, iLu).Length = 5 Then
                    CntyCodeNode.InnerText = Mid(LuSf.CellValue(ColCountyCode, iLu), 3, 3)
                End If
                ' Every field polygon is tagged as cropland (id 1, CR), while the farmstead below
                ' is tagged id 6, HQ.
                LuIdNode.InnerText = "1"
                PrTyCodeNode.InnerText = "CR"
                PrTyDispNode.InnerText = "Crop"
            Else
                PlanNumNode.InnerText = "hq"
                LuIdNode.InnerText = "6"
                PrTyCodeNode.InnerText = "HQ"
                PrTyDispNode.InnerText = "Farmstead"
            End If
            ' The order of these AppendChild calls fixes the order of child elements in the
            ' written XML.
            CpluNode.AppendChild(TmpWkbNode)
            CpluNode.AppendChild(PrTyCodeNode)
            CpluNode.AppendChild(PrTyDispNode)
            CpluNode.AppendChild(CntyCodeNode)
            CpluNode.AppendChild(PlanAcresNode)
            CpluNode.AppendChild(PlanNumNode)
            CpluNode.AppendChild(TractNode)
            CpluNode.AppendChild(LuIdNode)

            PracInstsNode = StructDef.CreateElement("PracticeInstances")
            CpluNode.AppendChild(PracInstsNode)

            ' These flags record whether a layer practice already supplied acres for 590 or 633 on
            ' this unit, which suppresses the matching default practice after the layer scan.
            WrittenFrmLuFile = False
            WrittenAcres = False
            ' Every layer is scanned for every land unit, including the fields layer itself if it
            ' happens to carry the practice columns.
            For iLayer = 0 To MapWinIntf.Layers.NumLayers - 1
                Select Case MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(iLayer)).LayerType
                    Case eLayerType.PointShapefile, eLayerType.LineShapefile, eLayerType.PolygonShapefile  'if applcn layer
                        LayLuSf = MapWinIntf.Layers.Item(MapWinIntf.Layers.GetHandle(iLayer)).GetObject
                        LayPracNameCol = FindShpCol(LayLuSf, "PRAC_NAME")
                        LayPracCodeCol = FindShpCol(LayLuSf, "PRAC_CODE")
                        ' A layer counts as a practice layer only if it has both PRAC_NAME and
                        ' PRAC_CODE; amount and date columns are optional.
                        If LayPracNameCol >= 0 And LayPracCodeCol >= 0 Then
                            LayAppAmtCol = FindShpCol(LayLuSf, "APP_AMT")
                            LayAppDateCol = FindShpCol(LayLuSf, "APP_DATE")
                            LayPlanAmtCol = FindShpCol(LayLuSf, "PLAN_AMT")
                            LayPlanDateCol = FindShpCol(LayLuSf, "PLAN_DATE")
                            For iLayPrac = 0 To LayLuSf.NumShapes - 1
                                OnOrAdj = False
                                ' Practice assignment is split: a production-area practice goes
                                ' only to the farmstead unit, and any other practice goes to each
                                ' field it touches.
                                If iLu < LuSf.NumShapes Then 'not including the fsyd
                                    If Not IsProdAreaPractice(LayLuSf.CellValue(LayPracCodeCol, iLayPrac)) Then
                                        'Buffer around practice to check for COMet practice record (avoids IA precision problem)
                                        MapWinGeoProc.SpatialOperations.BufferShape(LayLuSf.Shape(iLayPrac), 3.048, BufferShp)
                                        ' The practice is buffered by 3.048 map units before the
                                        ' intersection test, so one lying just outside a field
                                        ' edge still counts; one practice can match several
                                        ' adjacent fields and is then exported once per field.
                                        If ShapeHasPoints(MapWinGeoProc.SpatialOperations.Intersection( _
                                            LuSf.Shape(iLu), BufferShp)) Then
                                            OnOrAdj = True
                                        End If
                                    End If
                                Else   'fsyd correctly assigned to production area practices (or other site area practices)
                                    If IsProdAreaPractice(LayLuSf.CellValue(LayPracCodeCol, iLayPrac)) Then
                                        OnOrAdj = True
                                    End If
                                End If
                                If OnOrAdj Then
                                    ' All values start empty for each practice so nothing carries
                                    ' over from the previous practice.
                                    NumExpPracs = NumExpPracs + 1
                                    ApAmt = ""
                                    ApDate = ""
                                    ApUOM = ""
                                    PrAmt = ""
                                    PrDate = ""
                                    PrUOM = ""
                                    PrCode = ""
                                    PrName = ""
                                    PrNarr = ""
                                    PrNarrId = ""
                                    If LayAppAmtCol >= 0 AndAlso LayLuSf.CellValue(LayAppAmtCol, iLayPrac) <> "" Then
                                        ApAmt = LayLuSf.CellValue(LayAppAmtCol, iLayPrac)
                                    End If
                                    If LayAppDateCol >= 0 AndAlso LayLuSf.CellValue(LayAppDateCol, iLayPrac) <> "" Then
                                        ApDate = LayLuSf.CellValue(LayAppDateCol, iLayPrac)
                                        ' Only an eight-character value that StrToInt reads as
                                        ' positive is reformatted (yyyymmdd to yyyy-mm-dd); any
                                        ' other text is passed through unchanged.
                                        If ApDate.Length = 8 And StrToInt(ApDate) > 0 Then
                                            ApDate = Mid(ApDate, 1, 4) & "-" & _
                                                Mid(ApDate, 5, 2) & "-" & _
                                                Mid(ApDate, 7, 2)
                                        End If
                                    End If
                                    If LayPlanAmtCol >= 0 AndAlso LayLuSf.CellValue(LayPlanAmtCol, iLayPrac) <> "" Then
                                        PrAmt = LayLuSf.CellValue(LayPlanAmtCol, iLayPrac)
                                    End If
                                    If LayPlanDateCol >= 0 AndAlso LayLuSf.CellValue(LayPlanDateCol, iLayPrac) <> "" Then
                                        PrDate = LayLuSf.CellValue(LayPlanDateCol, iLayPrac)
                                        If PrDate.Length = 8 And StrToInt(PrDate) > 0 Then
                                            PrDate = Mid(PrDate, 1, 4) & "-" & _
                                                Mid(PrDate, 5, 2) & "-" & _
                                                Mid(PrDate, 7, 2)
                                        End If
                                    End If
                                    LayAmt = ""
                                    AmtIsPlanned = True
                                    ' The amount can come from one of three sources, checked in
                                    ' order. A polygon practice uses its own area rounded to one
                                    ' decimal. Otherwise a 590 practice uses the field's ACRES and
                                    ' a 633 practice uses the field's SPRD_ACRE.
                                    If MapWinIntf.Layers(MapWinIntf.Layers.GetHandle(iLayer)).LayerType = eLayerType.PolygonShapefile Then
                                        LayAmt = CStr(Math.Round(GetShapeSize(LayLuSf, iLayPrac), 1))
                                        ' Polygon area is treated as applied unless only a planned
                                        ' date exists. For example, ApDate empty and PrDate set
                                        ' keeps it planned, while both empty makes it applied.
                                        If Not (ApDate = "") Or PrDate = "" Then
                                            AmtIsPlanned = False
                                        End If
                                    ElseIf LayLuSf.CellValue(LayPracCodeCol, iLayPrac) = "590" And ColAcresNum >= 0 Then
                                        LayAmt = LuSf.CellValue(ColAcresNum, iLu)
                                        WrittenFrmLuFile = True
                                    ElseIf LayLuSf.CellValue(LayPracCodeCol, iLayPrac) = "633" And ColSpraySysAcres >= 0 Then
                                        LayAmt = LuSf.CellValue(ColSpraySysAcres, iLu)
                                        WrittenAcres = True
                                    End If
                                    ' A derived amount overrides any PLAN_AMT or APP_AMT read from
                                    ' the layer and sets the unit to acres; when no amount is
                                    ' derived, the layer amounts are kept with an empty unit.
                                    If LayAmt <> "" Then
                                        If AmtIsPlanned Then
                                            PrAmt = LayAmt
                                            PrUOM = "ac"
                                        Else
                                            ApAmt = LayAmt
                                            ApUOM = "ac"
                                        End If
                                    End If
                                    PrCode = LayLuSf.CellValue(LayPracCodeCol, iLayPrac)
                                    PrName = LayLuSf.CellValue(LayPracNameCol, iLayPrac)
                                    'Create the practice node
                                    PracNode = CreatePractice(StructDef, ApAmt, ApDate, ApUOM, PrAmt, PrDate, PrUOM, PrCode, PrName, PrNarr, PrNarrId)
                                    PracInstsNode.AppendChild(PracNode)
                                End If
                            Next
                        End If
                End Select
            Next
            ' Default practices apply only to real fields, never to the farmstead unit.
            If iLu < LuSf.NumShapes Then
                If Not WrittenFrmLuFile Then
                    If ColAcresNum >= 0 Then
                        PrAmt = LuSf.CellValue(ColAcresNum, iLu)
                    Else
                        PrAmt = ""
                    End If
                    ' Unless a non-polygon 590 practice supplied field acres, every field gets a
                    ' planned Nutrient Management entry using ACRES (or empty) and the plan start
                    ' date.
                    PracNode = CreatePractice(StructDef, "", "", "", PrAmt, YrMoDaDashSep, "ac", "590", "Nutrient Management", "", "")
                    PracInstsNode.AppendChild(PracNode)
                End If
                ' The 633 default needs a plan file and both name columns, because the field is
                ' matched to a plan row by field and subfield name.
                If Not WrittenAcres And Not (PlanFileObj Is Nothing) And ColFieldName >= 0 And ColSubFldName >= 0 Then
                    ' A negative row means the field is not in the plan file, so no 633 default is
                    ' written.
                    MmpRow = GetMmpFieldRowNum(PlanFileObj, LuSf.CellValue(ColFieldName, iLu), LuSf.CellValue(ColSubFldName, iLu))
                    If MmpRow >= 0 Then
                        ' Looks for any ManureApp row whose Field matches this plan field; Exit
                        ' For limits the result to one Waste Utilization entry, however many
                        ' applications match.
                        For iCnt = 0 To PlanFileObj.RowCount("ManureApp") - 1
                            If PlanFileObj.Value("Field", MmpRow, "Field") = _
                                        PlanFileObj.Value("ManureApp", iCnt, "Field") Then
                                If ColSpraySysAcres >= 0 Then
                                    PrAmt = LuSf.CellValue(ColSpraySysAcres, iLu)
                                Else
                                    PrAmt = ""
                                End If
                                'Create the practice node
                                PracNode = CreatePractice(StructDef, "", "", "", PrAmt, YrMoDaDashSep, "ac", "633", "Waste Utilization", "", "")
                                PracInstsNode.AppendChild(PracNode)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If

            ' The land unit is attached only after its practice list is complete.
            CplusNode.AppendChild(CpluNode)

        Next
        ' Parent nodes are assembled bottom-up after the loop, giving CustomerFolder, then
        ' StateCode and ConservationPlans, then ConservationPlan with name, service date and land
        ' units.
        CpNode.AppendChild(CpNmNode)
        CpNode.AppendChild(ServDteNode)
        CpNode.AppendChild(CplusNode)
        CpsNode.AppendChild(CpNode)
        CustFldrNode.AppendChild(StNode)
        CustFldrNode.AppendChild(CpsNode)

        ' Save overwrites XmlFileName; if it throws, the function ends without setting
        ' NumExpFields or returning True.
        StructDef.Save(XmlFileName)

        'Count output number of LUs
        NumExpFields = LuSf.NumShapes
        ExportPracticesToXML = True
    End Function

End Class
