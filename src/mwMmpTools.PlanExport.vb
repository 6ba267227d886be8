' Copies field polygons from the project's fields shapefile into an MMP plan file, which is either
' created or opened through the MMP application object, and then saves that file. ExportToMMP
' visits each shape once and maps its attribute columns onto a "Field" row of the plan. It also
' fills plan-level "Operation" values from a sibling ".consplan.xml" file when one exists. Column
' indexes are found once, before the loop; apart from the field ID and subfield columns, any
' column the layer lacks is simply skipped. IsProdAreaPractice and CreatePractice share no state
' with the export and work only on their arguments.
Option Strict Off
Option Explicit On 

Imports System.IO

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin


#Region "Projects to Plans"
    ''' <summary>
    ''' Returns True only after SaveAs completes. Each early exit returns False with ErrMsg set and
    ''' writes nothing to disk. IsNewPlan chooses between creating a plan from RegionName and
    ''' PlanYears or opening FileName, and FileName is the save target in both cases. Exceptions
    ''' from the MMP calls or from SaveAs are not caught here, so they reach the caller.
    ''' </summary>
    Private Function ExportToMMP(ByVal MmpApp As MMP.Application, ByVal IsNewPlan As Boolean, _
                                 ByVal RegionName As String, ByVal PlanYears As Integer, _
                                 ByVal FileName As String, ByRef ErrMsg As String) As Boolean

        ExportToMMP = False

        ' A negative handle means no fields layer exists, and the layer is indexed only after this
        ' check.
        Dim FieldsHandle As Integer = GetFieldsHandle()
        If FieldsHandle < 0 Then
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        Dim ShapeFile As MapWinGIS.Shapefile = MapWinIntf.Layers(FieldsHandle).GetObject
        ' FIELD_NAME and SUBFLD_NAM are the only required columns, because together they identify
        ' a plan row. Each other column below is optional; its index stays negative when the
        ' column is absent, and each later block tests that index before reading.
        Dim ColId As Integer = FindShpCol(ShapeFile, "FIELD_NAME")
        Dim ColSub As Integer = FindShpCol(ShapeFile, "SUBFLD_NAM")
        If ColId < 0 Or ColSub < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If

        Dim ColSize As Integer = FindShpCol(ShapeFile, "ACRES")
        Dim ColSpreadSize As Integer = FindShpCol(ShapeFile, "SPRD_ACRE")
        Dim ColDistStor As Integer = FindShpCol(ShapeFile, "DIST_STOR")
        Dim ColDistWater As Integer = FindShpCol(ShapeFile, "DIST_WATER")
        Dim ColSlopeLen As Integer = FindShpCol(ShapeFile, "SLOPE_LEN")
        ' The arrays span 0 to 3 but only indexes 1 to 3 are filled, so the soil number chosen in
        ' the loop also serves as the array index.
        Dim ColSoil(3) As Integer
        ColSoil(1) = FindShpCol(ShapeFile, "SOIL1")
        ColSoil(2) = FindShpCol(ShapeFile, "SOIL2")
        ColSoil(3) = FindShpCol(ShapeFile, "SOIL3")
        Dim ColSoilPct(3) As Integer
        ColSoilPct(1) = FindShpCol(ShapeFile, "SOIL1_PCT")
        ColSoilPct(2) = FindShpCol(ShapeFile, "SOIL2_PCT")
        ColSoilPct(3) = FindShpCol(ShapeFile, "SOIL3_PCT")
        Dim ColWtrshdHuc As Integer = FindShpCol(ShapeFile, "WTRSHD_HUC")
        Dim ColFarm As Integer = FindShpCol(ShapeFile, "FARM_NAME")
        Dim ColFsaFarm As Integer = FindShpCol(ShapeFile, "FSA_FARM")
        Dim ColFsaTract As Integer = FindShpCol(ShapeFile, "FSA_TRACT")
        Dim ColFsaField As Integer = FindShpCol(ShapeFile, "FSA_FIELD")
        Dim ColNotes As Integer = FindShpCol(ShapeFile, "NOTES")

        Dim PlanFile As MMP.PlanFile
        If IsNewPlan Then
            PlanFile = MmpApp.CreatePlanFile(RegionName, PlanYears)
        Else
            PlanFile = MmpApp.OpenPlanFile(FileName)

            ' The comparison ignores case, so "AB" matches "ab". On a mismatch, the opened plan is
            ' left unsaved.
            If LCase(PlanFile.Value("InitInfo", 0, "StateAbbr")) <> LCase(ProjState) Then
                ErrMsg = "Plan's state does not match project's state."
                Exit Function
            End If
        End If

        Dim MmpRow As Integer
        For Shape As Integer = 0 To ShapeFile.NumShapes - 1
            ' For a new plan, shape N becomes row N, so rows follow shapefile order. For an
            ' existing plan, GetMmpFieldRowNum looks the row up by ID and subfield, and a miss
            ' appends a new row at the end, so re-exporting updates rows instead of duplicating
            ' them.
            If IsNewPlan Then
                MmpRow = Shape
                PlanFile.InsertRow("Field", MmpRow)
            Else
                MmpRow = GetMmpFieldRowNum(PlanFile, ShapeFile.CellValue(ColId, Shape), ShapeFile.CellValue(ColSub, Shape))
                If MmpRow < 0 Then
                    MmpRow = PlanFile.RowCount("Field")
                    PlanFile.InsertRow("Field", MmpRow)
                End If
            End If
            PlanFile.Value("Field", MmpRow, "SubID") = ShapeFile.CellValue(ColSub, Shape)
            PlanFile.Value("Field", MmpRow, "ID") = ShapeFile.CellValue(ColId, Shape)

            ' When both ACRES and SPRD_ACRE exist, SpreadSize is blanked first so a stale value
            ' from a reopened plan does not survive; the next block then refills it. Example:
            ' ACRES 20 and SPRD_ACRE 0 give Size 20, a blank SpreadSize and NotManured True, while
            ' SPRD_ACRE 15 gives SpreadSize 15.
            If ColSize >= 0 Then
                If ColSpreadSize >= 0 Then
                    PlanFile.Value("Field", MmpRow, "SpreadSize") = ""
                End If
                PlanFile.Value("Field", MmpRow, "Size") = ShapeFile.CellValue(ColSize, Shape)
            End If
            If ColSpreadSize >= 0 Then
                If ShapeFile.CellValue(ColSpreadSize, Shape) > 0 Then
                    PlanFile.Value("Field", MmpRow, "SpreadSize") = ShapeFile.CellValue(ColSpreadSize, Shape)
                Else
                    PlanFile.Value("Field", MmpRow, "NotManured") = True
                End If
            End If

            ' Empty distance and slope cells are skipped rather than written, so values already
            ' present in a reopened plan are kept.
            If ColDistStor >= 0 AndAlso ShapeFile.CellValue(ColDistStor, Shape).ToString <> "" Then
                PlanFile.Value("Field", MmpRow, "DistToStor") = ShapeFile.CellValue(ColDistStor, Shape)
            End If
            If ColDistWater >= 0 AndAlso ShapeFile.CellValue(ColDistWater, Shape).ToString <> "" Then
                PlanFile.Value("Field", MmpRow, "DistToWtr") = ShapeFile.CellValue(ColDistWater, Shape)
            End If
            If ColSlopeLen >= 0 AndAlso ShapeFile.CellValue(ColSlopeLen, Shape).ToString <> "" Then
                PlanFile.Value("Field", MmpRow, "SlopeLen") = ShapeFile.CellValue(ColSlopeLen, Shape)
            End If

            Dim Soil As String
            ' All six soil columns must exist. The winner is the soil with the largest percentage
            ' among the non-empty soil names, and a tie keeps the earlier soil because each test
            ' is strictly greater. Example: percentages 40, 40 and 20 pick soil 1. If every
            ' percentage is 0 or every name is empty, MaxSoil stays 0 and no soil or county is
            ' written. And evaluates both sides, so every name and percentage cell is read.
            If ColSoil(1) >= 0 And ColSoil(2) >= 0 And ColSoil(3) >= 0 And ColSoilPct(1) >= 0 And ColSoilPct(2) >= 0 And ColSoilPct(3) >= 0 Then
                Dim MaxSoil As Integer = 0
                Dim MaxSoilPct As Double = 0.0#
                If ShapeFile.CellValue(ColSoil(1), Shape) <> "" And ShapeFile.CellValue(ColSoilPct(1), Shape) > MaxSoilPct Then
                    MaxSoil = 1
                    MaxSoilPct = ShapeFile.CellValue(ColSoilPct(1), Shape)
                End If
                If ShapeFile.CellValue(ColSoil(2), Shape) <> "" And ShapeFile.CellValue(ColSoilPct(2), Shape) > MaxSoilPct Then
                    MaxSoil = 2
                    MaxSoilPct = ShapeFile.CellValue(ColSoilPct(2), Shape)
                End If
                If ShapeFile.CellValue(ColSoil(3), Shape) <> "" And ShapeFile.CellValue(ColSoilPct(3), Shape) > MaxSoilPct Then
                    MaxSoil = 3
                    MaxSoilPct = ShapeFile.CellValue(ColSoilPct(3), Shape)
                End If

                If MaxSoil > 0 Then
                    Soil = ShapeFile.CellValue(ColSoil(MaxSoil), Shape)
                    ' The first three characters of the soil value are matched against SsaId, and
                    ' only the first matching row is used. That row sets the operation's county
                    ' only while it is still null, and sets the field's county only when SsaId is
                    ' below 600. Any exception from that test or assignment is swallowed, so the
                    ' row still receives its soil key.
                    For SsaRow As Integer = 0 To PlanFile.RowCount("SsaCnty") - 1
                        If Mid(Soil, 1, 3) = PlanFile.Value("SsaCnty", SsaRow, "SsaId") Then
                            If IsDBNull(PlanFile.Value("Operation", 0, "CntyCode")) Then
                                PlanFile.Value("Operation", 0, "CntyCode") = PlanFile.Value("SsaCnty", SsaRow, "CntyCode")
                            End If
                            Try
                                If PlanFile.Value("SsaCnty", SsaRow, "SsaId") < 600 Then
                                    PlanFile.Value("Field", MmpRow, "CntyCode") = PlanFile.Value("SsaCnty", SsaRow, "CntyCode")
                                End If
                            Catch
                            End Try
                            Exit For
                        End If
                    Next
                    ' CInt drops leading zeros from the first three characters, and Mid takes up
                    ' to six characters from position 4; for example, "034XYZ" gives "34_XYZ_1".
                    ' CInt throws if those three characters are not numeric. The key is stored
                    ' only when the plan accepts it as valid.
                    Dim SoilKey As String = CInt(Mid(Soil, 1, 3)) & "_" & Mid(Soil, 4, 6) & "_1"
                    If PlanFile.ValueIsValid("Field", MmpRow, "SoilKey", SoilKey, "") Then
                        PlanFile.Value("Field", MmpRow, "SoilKey") = SoilKey
                    End If
                End If
            End If

            ' Version is compared as a string, character by character, so "0.31" passes and "0.29"
            ' does not. The HUC is stored only when it is non-empty and ValueIsValid accepts it.
            If ColWtrshdHuc >= 0 And MmpApp.Version >= "0.30" Then
                Dim HucCode As String = ShapeFile.CellValue(ColWtrshdHuc, Shape)
                If HucCode <> "" Then
                    If PlanFile.ValueIsValid("Field", MmpRow, "WtrshdHuc", HucCode) Then
                        PlanFile.Value("Field", MmpRow, "WtrshdHuc") = HucCode
                    End If
                End If
            End If

            ' Farm name and notes follow the distance rule: only non-empty cells overwrite the
            ' plan.
            If ColFarm >= 0 AndAlso ShapeFile.CellValue(ColFarm, Shape) <> "" Then
                PlanFile.Value("Field", MmpRow, "FarmId") = ShapeFile.CellValue(ColFarm, Shape)
            End If

            ' FSA numbers are written only inside their ranges: farm 1 to 99999, tract any
            ' positive number, field 1 to 9999. Any other value leaves the plan's existing value
            ' untouched.
            If ColFsaFarm >= 0 Then
                Dim FsaNum As Integer = StrToInt(ShapeFile.CellValue(ColFsaFarm, Shape))
                If FsaNum > 0 And FsaNum <= 99999 Then
                    PlanFile.Value("Field", MmpRow, "FsaFarm") = FsaNum
                End If
            End If

            If ColFsaTract >= 0 Then
                Dim FsaNum As Integer = StrToInt(ShapeFile.CellValue(ColFsaTract, Shape))
                If FsaNum > 0 Then
                    PlanFile.Value("Field", MmpRow, "FsaTract") = FsaNum
                End If
            End If

            If ColFsaField >= 0 Then
                Dim FsaNum As Integer = StrToInt(ShapeFile.CellValue(ColFsaField, Shape))
                If FsaNum > 0 And FsaNum <= 9999 Then
                    PlanFile.Value("Field", MmpRow, "FsaField") = FsaNum
                End If
            End If

            If ColNotes >= 0 AndAlso ShapeFile.CellValue(ColNotes, Shape) <> "" Then
                PlanFile.Value("Field", MmpRow, "Notes") = ShapeFile.CellValue(ColNotes, Shape)
            End If
        Next Shape

        ' The companion XML shares the plan file's name with a replaced extension, so "farm.mmp"
        ' becomes "farm.consplan.xml". If that file is absent or fails to load, the plan is still
        ' saved without it.
        Dim XmlFilename As String = Path.ChangeExtension(FileName, ".consplan.xml")
        If IO.File.Exists(XmlFilename) Then
            Dim XmlDoc As New Xml.XmlDocument
            ' With no resolver, the loader does not fetch external DTDs or entities that the file
            ' refers to.
            XmlDoc.XmlResolver = Nothing
            Dim XmlLoadWorked As Boolean
            Try
                XmlDoc.Load(XmlFilename)
                XmlLoadWorked = True
            Catch
                XmlLoadWorked = False
            End Try
            If XmlLoadWorked Then
                Dim ParentElem As Xml.XmlNode = Nothing
                Dim OpElem As Xml.XmlNode = Nothing
                ' Operation details are read only when the root is CustomerFolder, and only from
                ' the participant that FindXmlNode returns under CustomerFolderParticipants.
                If XmlDoc.DocumentElement.Name = "CustomerFolder" Then
                    ParentElem = FindXmlNode(XmlDoc.DocumentElement, "CustomerFolderParticipants")
                End If
                If Not ParentElem Is Nothing Then
                    OpElem = FindXmlNode(ParentElem, "CustomerFolderParticipant")
                End If
                If Not OpElem Is Nothing Then
                    Dim ChildElem As Xml.XmlNode
                    Dim XmlValue As String

                    ChildElem = FindXmlNode(OpElem, "ConsplanParticipantInformation")
                    If Not ChildElem Is Nothing Then
                        ' Each Operation value here and below is trimmed, cut to its Max length
                        ' and written only if it is non-empty and the plan's value is still null.
                        ' This means data already entered in a reopened plan is never overwritten
                        ' by the XML.
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "CommonCustomerName")), 1, MaxMmpContactLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "Contact")) Then
                            PlanFile.Value("Operation", 0, "Contact") = XmlValue
                        End If
                    End If

                    ChildElem = FindXmlNode(OpElem, "ConsplanParticipantAddresses")
                    If Not ChildElem Is Nothing Then
                        ChildElem = FindXmlNode(ChildElem, "ConsplanParticipantAddress")
                    End If
                    If Not ChildElem Is Nothing Then
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "DeliveryAddressLine")), 1, MaxMmpAddrLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "Address")) Then
                            PlanFile.Value("Operation", 0, "Address") = XmlValue
                        End If
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "CityName")), 1, MaxMmpTownLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "Town")) Then
                            PlanFile.Value("Operation", 0, "Town") = XmlValue
                        End If
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "StateAbbreviation")), 1, MaxMmpStateLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "State")) Then
                            PlanFile.Value("Operation", 0, "State") = XmlValue
                        End If
                        ' The ZIP code and plus-four parts are joined with a dash and truncated,
                        ' and then a trailing dash is removed. Example: "12345" with an empty
                        ' plus-four gives "12345-", which becomes "12345".
                        XmlValue = Trim(GetXmlNodeText(FindXmlNode(ChildElem, "ZipCode")) _
                                  & "-" & GetXmlNodeText(FindXmlNode(ChildElem, "ZipCodePlus4")))
                        XmlValue = Trim(Mid(XmlValue, 1, MaxMmpZipLen))
                        If Mid(XmlValue, XmlValue.Length, 1) = "-" Then
                            XmlValue = Mid(XmlValue, 1, XmlValue.Length - 1)
                        End If
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "Zip")) Then
                            PlanFile.Value("Operation", 0, "Zip") = XmlValue
                        End If
                    End If

                    ChildElem = FindXmlNode(OpElem, "ConsplanParticipantEmailAddresses")
                    If Not ChildElem Is Nothing Then
                        ChildElem = FindXmlNode(ChildElem, "ConsplanParticipantEmail")
                    End If
                    If Not ChildElem Is Nothing Then
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "EmailAddress")), 1, MaxMmpEmailLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "EMail")) Then
                            PlanFile.Value("Operation", 0, "EMail") = XmlValue
                        End If
                    End If

                    ChildElem = FindXmlNode(OpElem, "ConsplanParticipantPhoneNumbers")
                    If Not ChildElem Is Nothing Then
                        ChildElem = FindXmlNode(ChildElem, "ConsplanParticipantPhone")
                    End If
                    If Not ChildElem Is Nothing Then
                        XmlValue = Trim(Mid(GetXmlNodeText(FindXmlNode(ChildElem, "PhoneNumber")), 1, MaxMmpPhoneLen))
                        If XmlValue <> "" And IsDBNull(PlanFile.Value("Operation", 0, "OffPhone")) Then
                            PlanFile.Value("Operation", 0, "OffPhone") = XmlValue
                        End If
                    End If
                End If
            End If
        End If

        ' Saving happens only after all shapes and the XML have been processed, so an exception
        ' partway through leaves the file on disk unchanged.
        PlanFile.SaveAs(FileName)

        ExportToMMP = True
    End Function

    ''' <summary>
    ''' Trims and lowercases the code, then returns True only for the eight codes listed. Any other
    ''' value, including an empty string, returns False.
    ''' </summary>
    Private Function IsProdAreaPractice(ByVal PracCode As String) As Boolean
        PracCode = LCase(Trim(PracCode))
        IsProdAreaPractice = False
        If PracCode = "313" Or PracCode = "317" Or PracCode = "350" Or PracCode = "362" Or PracCode = "558" Or PracCode = "614" Or PracCode = "634" Or PracCode = "765" Then
            IsProdAreaPractice = True
        End If
    End Function

    ''' <summary>
    ''' Builds a PracticeInstance element that always holds all ten children in a fixed order. An
    ''' empty argument leaves its child element without text rather than omitting the child. The
    ''' element belongs to XmlDoc but is not inserted into it, so the caller must append it.
    ''' </summary>
    Private Function CreatePractice(ByVal XmlDoc As Xml.XmlDocument, _
            ByVal AppAmt As String, ByVal AppDate As String, ByVal AppUnits As String, _
            ByVal PlanAmt As String, ByVal PlanDate As String, ByVal PlanUnits As String, _
            ByVal Code As String, ByVal Display As String, _
            ByVal Narr As String, ByVal NarrId As String) As Xml.XmlElement
        Dim PracElem As Xml.XmlElement = XmlDoc.CreateElement("PracticeInstance")
        Dim AppAmtElem As Xml.XmlElement = XmlDoc.CreateElement("AppliedAmount")
        Dim AppDateElem As Xml.XmlElement = XmlDoc.CreateElement("AppliedDate")
        Dim AppUnitsElem As Xml.XmlElement = XmlDoc.CreateElement("AppliedMeasurementUnit")
        Dim PlanAmtElem As Xml.XmlElement = XmlDoc.CreateElement("PlannedAmount")
        Dim PlanDateElem As Xml.XmlElement = XmlDoc.CreateElement("PlannedDate")
        Dim PlanUnitsElem As Xml.XmlElement = XmlDoc.CreateElement("PlannedMeasurementUnit")
        Dim CodeElem As Xml.XmlElement = XmlDoc.CreateElement("PracticeCode")
        Dim DisplayElem As Xml.XmlElement = XmlDoc.CreateElement("PracticeDisplay")
        Dim NarrElem As Xml.XmlElement = XmlDoc.CreateElement("PracticeNarrative")
        Dim NarrIdElem As Xml.XmlElement = XmlDoc.CreateElement("PracticeNarrativeId")
        If AppAmt <> "" Then
            AppAmtElem.InnerText = AppAmt
        End If
        If AppDate <> "" Then
            AppDateElem.InnerText = AppDate
        End If
        If AppUnits <> "" Then
            AppUnitsElem.InnerText = AppUnits
        End If
        If PlanAmt <> "" Then
            PlanAmtElem.InnerText = PlanAmt
        End If
        If PlanDate <> "" Then
            PlanDateElem.InnerText = PlanDate
        End If
        If PlanUnits <> "" Then
            PlanUnitsElem.InnerText = PlanUnits
        End If
        If Code <> "" Then
            CodeElem.InnerText = Code
        End If
        If Display <> "" Then
            DisplayElem.InnerText = Display
        End If
        If Narr <> "" Then
            NarrElem.InnerText = Narr
        End If
        If NarrId <> "" Then
            NarrIdElem.InnerText = NarrId
        End If
        ' The append order sets the child order in the output XML.
        PracElem.AppendChild(AppAmtElem)
        PracElem.AppendChild(AppDateElem)
        PracElem.AppendChild(AppUnitsElem)
        PracElem.AppendChild(PlanAmtElem)
        PracElem.AppendChild(PlanDateElem)
        PracElem.AppendChild(PlanUnitsElem)
        PracElem.AppendChild(CodeElem)
        PracElem.AppendChild(DisplayElem)
        PracElem.AppendChild(NarrElem)
        PracElem.AppendChild(NarrIdElem)
        CreatePractice = PracElem
    End Function

#End Region

End Class
