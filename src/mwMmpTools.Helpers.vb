' Helper routines for the plugin class. They split a field polygon into soil-based subfields, look
' up region and crop nutrient-removal data from the MMP library, a web script or crop XML, convert
' state codes, write label settings, copy or delete a layer's files, and keep plugin settings in
' an XML file beside the project. The field split clips the soils layer to one field, appends rows
' that copy the field's attributes, deletes the original and recalculates. The settings readers
' and writers reload the sidecar file on every call, so nothing is cached between calls.
' FindXmlNode and GetXmlNodeText serve both the settings file and the crop XML.
Imports MapWinGeoProc
Imports System.IO
Imports System.Xml

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Used as the name the settings file's root element must have; GetExtraXmlNode and
    ''' SetExtraXmlNode ignore files whose root differs.
    ''' </summary>
    Private Const PluginName As String = "mwMmpTools"
    ''' <summary>
    ''' Extension given to the project file's path to locate the settings sidecar file.
    ''' </summary>
    Private Const PluginExt As String = ".mwmmp"

    ''' <summary>
    ''' Replaces field FldShpNum with one polygon per soil found inside it and copies the field's
    ''' attributes to each one. With CombineSoils, all clipped pieces that share a soil key are
    ''' merged into one subfield named from that key. Without it, every ring of every clipped piece
    ''' becomes its own subfield, numbered 1, 2, 3 and so on. The function returns False with ErrMsg
    ''' set on validation failures. It also returns False with ErrMsg still empty when no soils
    ''' layer is found.
    ''' </summary>
    Private Function SubdivideFieldBySoil(ByVal FldShpF As MapWinGIS.Shapefile, ByVal FldShpNum As Integer, ByVal CombineSoils As Boolean, ByRef ErrMsg As String) As Boolean
        Dim SoilsShpF As MapWinGIS.Shapefile
        Dim ClippedSoilsShpF As New MapWinGIS.Shapefile
        Dim SoilArea As New Dictionary(Of String, Double)
        Dim Ind As Integer
        Dim FldCol_SUBFLD_NAM As Integer
        Dim PartEndPos As Integer
        Dim PosNum As Integer
        Dim PartNum As Integer
        Dim CombineName As String
        Dim FldCol_MUSYM As Integer
        Dim FldCol_AREASYMBOL As Integer
        Dim FldCol_MUID As Integer
        Dim AreaVal As Double
        Dim SoilsHandle As Integer
        Dim NewPartNum As Integer
        Dim NewPoint As MapWinGIS.Point
        Dim NewShape As MapWinGIS.Shape

        ErrMsg = ""
        FldCol_SUBFLD_NAM = FindShpCol(FldShpF, "SUBFLD_NAM")
        If FldCol_SUBFLD_NAM < 0 Then
            ErrMsg = "Project does not have a valid fields layer."
            Exit Function
        End If
        ' Only an undivided field, one with an empty subfield name, may be split. This stops a
        ' subfield from being subdivided again.
        If FldShpF.CellValue(FldCol_SUBFLD_NAM, FldShpNum) <> "" Then
            ErrMsg = "Field's subfield name must be blank to subdivide by soil."
            Exit Function
        End If
        SoilsHandle = GetSoilsHandle()
        If SoilsHandle < 0 Then Exit Function
        SoilsShpF = MapWinIntf.Layers(SoilsHandle).GetObject
        FldCol_MUSYM = FindShpCol(SoilsShpF, "MUSYM")
        FldCol_AREASYMBOL = FindShpCol(SoilsShpF, "AREASYMBOL")
        ' When AREASYMBOL is absent, MUID alone identifies the soil. When AREASYMBOL is present,
        ' MUSYM is read without a check that it was found.
        If FldCol_AREASYMBOL < 0 Then
            FldCol_MUID = FindShpCol(SoilsShpF, "MUID")
        End If
        ' ClippedSoilsShpF gets the parts of the soil polygons that fall inside the field, each
        ' with its soil attributes, so the column indexes found on SoilsShpF are reused on it.
        SpatialOperations.ClipShapesWithPolygon(SoilsShpF, FldShpF.Shape(FldShpNum), ClippedSoilsShpF, True, True)

        If CombineSoils Then 'combine soils
            For Ind = 0 To ClippedSoilsShpF.NumShapes - 1
                If FldCol_AREASYMBOL >= 0 Then
                    ' The key is characters 3 to 5 of AREASYMBOL followed by MUSYM. For example,
                    ' "AB123" with MUSYM "Ca" gives "123Ca".
                    CombineName = Mid(ClippedSoilsShpF.CellValue(FldCol_AREASYMBOL, Ind), 3, 3) & ClippedSoilsShpF.CellValue(FldCol_MUSYM, Ind)
                Else
                    CombineName = ClippedSoilsShpF.CellValue(FldCol_MUID, Ind)
                End If
                ' Only the dictionary's keys are used afterwards. Its count of distinct soils
                ' decides whether a split is worthwhile.
                If SoilArea.TryGetValue(CombineName, AreaVal) Then
                    SoilArea(CombineName) = AreaVal + MapWinGeoProc.Utils.Area(ClippedSoilsShpF.Shape(Ind))
                Else
                    SoilArea.Add(CombineName, MapWinGeoProc.Utils.Area(ClippedSoilsShpF.Shape(Ind)))
                End If
            Next Ind
            If SoilArea.Count <= 1 Then
                ErrMsg = "Field must have at least 2 soils."
                Exit Function
            End If
            FldShpF.StartEditingShapes(True, Nothing)
            ' Each distinct soil key gets a second pass over the clipped shapes. The pass merges
            ' every piece with that key into a single shape before the shape is appended.
            For Each SoilEntry As KeyValuePair(Of String, Double) In SoilArea
                NewShape = Nothing
                For Ind = 0 To ClippedSoilsShpF.NumShapes - 1
                    If FldCol_AREASYMBOL >= 0 Then
                        CombineName = Mid(ClippedSoilsShpF.CellValue(FldCol_AREASYMBOL, Ind), 3, 3) & ClippedSoilsShpF.CellValue(FldCol_MUSYM, Ind)
                    Else
                        CombineName = ClippedSoilsShpF.CellValue(FldCol_MUID, Ind)
                    End If
                    If CombineName = SoilEntry.Key Then
                        If NewShape Is Nothing Then
                            NewShape = ClippedSoilsShpF.Shape(Ind)
                        Else
                            SpatialOperations.MergeShapes(NewShape, ClippedSoilsShpF.Shape(Ind), NewShape)
                        End If
                    End If
                Next Ind
                ' Inserting at NumShapes appends, so the original field keeps index FldShpNum. The
                ' attribute copy below can read from that index until the delete at the end.
                FldShpF.EditInsertShape(NewShape, FldShpF.NumShapes)
                For PosNum = 0 To FldShpF.NumFields - 1
                    FldShpF.EditCellValue(PosNum, FldShpF.NumShapes - 1, FldShpF.CellValue(PosNum, FldShpNum))
                Next PosNum
                ' The subfield name is characters 4 to 8 of the key. For the key "123Ca" that
                ' yields "Ca", the MUSYM part.
                FldShpF.EditCellValue(FldCol_SUBFLD_NAM, FldShpF.NumShapes - 1, Mid(SoilEntry.Key, 4, 5))
            Next
        Else 'separate soils
            ' Here the count is of clipped pieces, not distinct soils. Two pieces of the same soil
            ' are enough to proceed.
            If ClippedSoilsShpF.NumShapes <= 1 Then
                ErrMsg = "Field must have at least 2 soils."
                Exit Function
            End If
            FldShpF.StartEditingShapes(True, Nothing)
            PartNum = 0
            For Ind = 0 To ClippedSoilsShpF.NumShapes - 1
                For NewPartNum = 0 To ClippedSoilsShpF.Shape(Ind).NumParts - 1
                    NewShape = New MapWinGIS.Shape
                    NewShape.ShapeType = MapWinGIS.ShpfileType.SHP_POLYGON
                    ' A ring ends one point before the next ring starts, and the last ring ends at
                    ' the final point. For example, with part starts [0, 10] and 15 points, ring 0
                    ' is points 0 to 9 and ring 1 is points 10 to 14.
                    If NewPartNum < ClippedSoilsShpF.Shape(Ind).NumParts - 1 Then
                        PartEndPos = ClippedSoilsShpF.Shape(Ind).Part(NewPartNum + 1) - 1
                    Else
                        PartEndPos = ClippedSoilsShpF.Shape(Ind).numPoints - 1
                    End If
                    ' The points are copied one at a time into a fresh single-ring polygon, so
                    ' each new subfield holds exactly one ring of the clipped soil shape.
                    For PosNum = ClippedSoilsShpF.Shape(Ind).Part(NewPartNum) To PartEndPos
                        NewPoint = New MapWinGIS.Point
                        NewPoint.x = ClippedSoilsShpF.Shape(Ind).Point(PosNum).x
                        NewPoint.y = ClippedSoilsShpF.Shape(Ind).Point(PosNum).y
                        NewShape.InsertPoint(NewPoint, NewShape.numPoints)
                    Next PosNum
                    FldShpF.EditInsertShape(NewShape, FldShpF.NumShapes)
                    For PosNum = 0 To FldShpF.NumFields - 1
                        FldShpF.EditCellValue(PosNum, FldShpF.NumShapes - 1, FldShpF.CellValue(PosNum, FldShpNum))
                    Next PosNum
                    PartNum = PartNum + 1
                    ' PartNum runs on across all clipped shapes, so subfield numbers are unique
                    ' within the field rather than restarting for each soil piece.
                    FldShpF.EditCellValue(FldCol_SUBFLD_NAM, FldShpF.NumShapes - 1, PartNum)
                Next NewPartNum
            Next Ind
        End If
        ' The original is deleted only after all inserts, because deleting first would shift
        ' indexes and break the attribute copying from FldShpNum.
        FldShpF.EditDeleteShape(FldShpNum)
        FldShpF.StopEditingShapes(True, True, Nothing)
        CalcAndLabelFields(CalcSoilsAlways, True, False)
        SubdivideFieldBySoil = True
    End Function

    ''' <summary>
    ''' Finds the region whose init file has a base name equal to StateAbbr, ignoring case. A file
    ''' "ab.ini" matches "AB". Returns "" when no region matches.
    ''' </summary>
    Private Function GetRegionName(ByVal MmpApp As MMP.Application, ByVal StateAbbr As String) As String
        Dim Ind As Integer
        Dim RegionList As MMP.RegionList

        GetRegionName = ""
        RegionList = MmpApp.OpenRegionList("")
        For Ind = 0 To RegionList.Count - 1
            If LCase(Path.GetFileNameWithoutExtension(RegionList.InitFileFullName(Ind))) = LCase(StateAbbr) Then
                GetRegionName = RegionList.Name(Ind)
                Exit Function
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Uses the same matching as GetRegionName but returns the region's default planning years, or
    ''' 0 when no region matches.
    ''' </summary>
    Private Function GetRegionDefPlanYrs(ByVal MmpApp As MMP.Application, ByVal StateAbbr As String) As Integer
        Dim Ind As Integer
        Dim RegionList As MMP.RegionList

        GetRegionDefPlanYrs = 0
        RegionList = MmpApp.OpenRegionList("")
        For Ind = 0 To RegionList.Count - 1
            If LCase(Path.GetFileNameWithoutExtension(RegionList.InitFileFullName(Ind))) = LCase(StateAbbr) Then
                GetRegionDefPlanYrs = RegionList.DefaultPlanYears(Ind)
                Exit Function
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Scans the plan's CropDef rows for the first one whose ToMaxCrop equals MaxCrop and skips
    ''' rows where it is null. The function returns that row's N, P or K removal value. It gives 0
    ''' when no row matches, when the value is null, or when Nutrient is anything other than "N",
    ''' "P" or "K".
    ''' </summary>
    Private Function GetCropRemovalRate(ByVal MmpPlan As MMP.PlanFile, ByVal MaxCrop As Integer, ByVal Nutrient As String) As Double
        Dim Ind As Integer
        Dim RemFldName As String

        GetCropRemovalRate = 0.0
        For Ind = 0 To MmpPlan.RowCount("CropDef") - 1
            If Not IsDBNull(MmpPlan.Value("CropDef", Ind, "ToMaxCrop")) Then
                If MmpPlan.Value("CropDef", Ind, "ToMaxCrop") = MaxCrop Then
                    If Nutrient = "N" Then
                        RemFldName = "NRemoved"
                    ElseIf Nutrient = "P" Then
                        RemFldName = "PRemoved"
                    ElseIf Nutrient = "K" Then
                        RemFldName = "KRemoved"
                    Else
                        Exit For
                    End If
                    If Not IsDBNull(MmpPlan.Value("CropDef", Ind, RemFldName)) Then
                        GetCropRemovalRate = MmpPlan.Value("CropDef", Ind, RemFldName)
                    End If
                    Exit For
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Calls a named script with a prebuilt query string and returns the whole response body. If
    ''' the request or response fails, ErrMsg gets the exception message and the function returns
    ''' "". Errors while reading the body are not caught here.
    ''' </summary>
    Private Function GetMmpHttpData(ByVal ScriptName As String, ByVal Params As String, ByRef ErrMsg As String) As String
        Dim HttpResponse As StreamReader
        Dim HttpStream As Stream

        GetMmpHttpData = ""
        ErrMsg = ""
        Try
            Dim req As System.Net.WebRequest = Net.WebRequest.Create("http://www.mmp-scripts.example/mmp/scripts/" & ScriptName & "?" & Params)
            HttpStream = req.GetResponse().GetResponseStream()
        Catch ex As Exception
            ErrMsg = ex.Message
            Exit Function
        End Try
        HttpResponse = New StreamReader(HttpStream)
        Dim retdata As String = ""
        Dim tmpdata As String = ""
        ' Reads line by line until ReadLine returns Nothing and rejoins each line with CRLF. A
        ' non-empty body therefore always ends in CRLF, whatever line ending the server used.
        Do Until tmpdata Is Nothing
            tmpdata = HttpResponse.ReadLine()
            If tmpdata IsNot Nothing Then retdata += tmpdata + vbCrLf
        Loop
        ' Closing the reader closes the response stream and frees the connection.
        HttpResponse.Close()
        Return retdata
    End Function

    ''' <summary>
    ''' The XML counterpart of GetCropRemovalRate. It returns 0 when the text does not parse, when
    ''' the root is not "Crops", when no CropDef matches, or when the nutrient code is unknown.
    ''' </summary>
    Private Function GetXmlCropRemovalRate(ByVal CropXml As String, ByVal MaxCrop As Integer, ByVal Nutrient As String) As Double
        Dim CrpXmlDoc As New XmlDocument
        Dim Ind As Integer
        Dim CropDef As XmlNode
        Dim RemNodeName As String

        GetXmlCropRemovalRate = 0.0
        ' With no resolver, loading does not fetch external DTDs or entities the text may
        ' reference.
        CrpXmlDoc.XmlResolver = Nothing
        Try
            CrpXmlDoc.LoadXml(CropXml)
        Catch
            Exit Function
        End Try
        If CrpXmlDoc.DocumentElement.Name <> "Crops" Then Exit Function
        If Not CrpXmlDoc.DocumentElement.HasChildNodes Then Exit Function
        For Ind = 0 To CrpXmlDoc.DocumentElement.ChildNodes.Count - 1
            CropDef = CrpXmlDoc.DocumentElement.ChildNodes(Ind)
            ' Val turns missing or empty text into 0, so a CropDef without ToMaxCrop matches when
            ' MaxCrop is 0. Val also reads only a leading number, so "12.5 lb" becomes 12.5.
            If CropDef.Name = "CropDef" AndAlso Val(GetXmlNodeText(FindXmlNode(CropDef, "ToMaxCrop"))) = MaxCrop Then
                If Nutrient = "N" Then
                    RemNodeName = "NRemoved"
                ElseIf Nutrient = "P" Then
                    RemNodeName = "PRemoved"
                ElseIf Nutrient = "K" Then
                    RemNodeName = "KRemoved"
                Else
                    Exit For
                End If
                GetXmlCropRemovalRate = Val(GetXmlNodeText(FindXmlNode(CropDef, RemNodeName)))
                Exit For
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Linear search of the parallel state arrays, which share indexes. It returns the abbreviation
    ''' at the index whose code equals FipsCode, or "" when none does.
    ''' </summary>
    Private Function FipsToStateAbbr(ByVal FipsCode As Integer) As String
        Dim Ind As Integer
        FipsToStateAbbr = ""
        For Ind = 0 To StateFipsArray.Length - 1
            If FipsCode = StateFipsArray(Ind) Then
                FipsToStateAbbr = StateAbbrArray(Ind)
                Exit Function
            End If
        Next Ind
    End Function


    ''' <summary>
    ''' The loop bound comes from StateFipsArray while indexing StateAbbrArray, so both arrays must
    ''' have the same length. Single-digit codes are left-padded to two characters, so "5" becomes
    ''' "05".
    ''' </summary>
    Private Function StateAbbrToFips(ByVal StateAbbr As String) As String
        Dim FipsCode As String
        Dim Ind As Integer
        StateAbbrToFips = ""
        For Ind = 0 To StateFipsArray.Length - 1
            If LCase(StateAbbr) = LCase(StateAbbrArray(Ind)) Then
                FipsCode = StateFipsArray(Ind)
                If FipsCode.Length = 1 Then
                    FipsCode = "0" & FipsCode
                End If
                StateAbbrToFips = FipsCode
                Exit Function
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Case-insensitive lookup of the state's name through the same shared index. Returns "" for an
    ''' unknown abbreviation.
    ''' </summary>
    Private Function StateAbbrToName(ByVal StateAbbr As String) As String
        Dim Ind As Integer
        StateAbbrToName = ""
        For Ind = 0 To StateFipsArray.Length - 1
            If LCase(StateAbbr) = LCase(StateAbbrArray(Ind)) Then
                StateAbbrToName = StateNameArray(Ind)
                Exit Function
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Writes a label settings file with a MapWindow root and one Labels element. FldNum and
    ''' FldNum2 name the label columns, and every other setting is fixed: shadows, collision and
    ''' zoom limits are off, and the extents are zero. An existing file at LblFileName is
    ''' overwritten. Save errors propagate, so a return value of True means the file was written.
    ''' </summary>
    Private Function CreateLabelFile(ByVal LblFileName As String, ByVal FldNum As Integer, ByVal FldNum2 As Integer, ByVal FontName As String, ByVal FontSize As String, ByVal FontColor As Color, ByVal LabelAlign As Integer) As Boolean

        CreateLabelFile = False
        Dim xmlDoc As New XmlDocument
        xmlDoc.LoadXml("<MapWindow version='4.5'></MapWindow>")

        Dim Root As XmlElement = xmlDoc.DocumentElement
        Dim xnLabels As XmlElement
        xnLabels = xmlDoc.CreateElement("Labels")

        Dim xField As XmlAttribute = xmlDoc.CreateAttribute("Field")
        Dim xField2 As XmlAttribute = xmlDoc.CreateAttribute("Field2")
        Dim xFont As XmlAttribute = xmlDoc.CreateAttribute("Font")
        Dim xSize As XmlAttribute = xmlDoc.CreateAttribute("Size")
        Dim xColor As XmlAttribute = xmlDoc.CreateAttribute("Color")
        Dim xJustification As XmlAttribute = xmlDoc.CreateAttribute("Justification")
        Dim xUseMinZoomLevel As XmlAttribute = xmlDoc.CreateAttribute("UseMinZoomLevel")
        Dim xScaled As XmlAttribute = xmlDoc.CreateAttribute("Scaled")
        Dim xUseShadows As XmlAttribute = xmlDoc.CreateAttribute("UseShadows")
        Dim xShadowColor As XmlAttribute = xmlDoc.CreateAttribute("ShadowColor")
        Dim xOffset As XmlAttribute = xmlDoc.CreateAttribute("Offset")
        Dim xStandardViewWidth As XmlAttribute = xmlDoc.CreateAttribute("StandardViewWidth")
        Dim xUseLabelCollision As XmlAttribute = xmlDoc.CreateAttribute("UseLabelCollision")
        Dim xRemoveDuplicateLabels As XmlAttribute = xmlDoc.CreateAttribute("RemoveDuplicateLabels")
        Dim xxMin As XmlAttribute = xmlDoc.CreateAttribute("xMin")
        Dim xyMin As XmlAttribute = xmlDoc.CreateAttribute("yMin")
        Dim xxMax As XmlAttribute = xmlDoc.CreateAttribute("xMax")
        Dim xyMax As XmlAttribute = xmlDoc.CreateAttribute("yMax")

        ' Each assignment goes through Visual Basic string conversion: integers become their
        ' digits and booleans become "False". The color is stored as its signed ARGB integer.
        xField.InnerText = FldNum
        xField2.InnerText = FldNum2
        xFont.InnerText = FontName
        xSize.InnerText = FontSize
        xColor.InnerText = FontColor.ToArgb
        xJustification.InnerText = LabelAlign
        xUseMinZoomLevel.InnerText = False
        xScaled.InnerText = False
        xUseShadows.InnerText = False
        xShadowColor.InnerText = -1
        xOffset.InnerText = 0
        xStandardViewWidth.InnerText = 0
        xUseLabelCollision.InnerText = False
        xRemoveDuplicateLabels.InnerText = False
        xxMin.InnerText = 0
        xyMin.InnerText = 0
        xxMax.InnerText = 0
        xyMax.InnerText = 0

        xnLabels.Attributes.Append(xField)
        xnLabels.Attributes.Append(xField2)
        xnLabels.Attributes.Append(xFont)
        xnLabels.Attributes.Append(xSize)
        xnLabels.Attributes.Append(xColor)
        xnLabels.Attributes.Append(xJustification)
        xnLabels.Attributes.Append(xUseMinZoomLevel)
        xnLabels.Attributes.Append(xScaled)
        xnLabels.Attributes.Append(xUseShadows)
        xnLabels.Attributes.Append(xShadowColor)
        xnLabels.Attributes.Append(xOffset)
        xnLabels.Attributes.Append(xStandardViewWidth)
        xnLabels.Attributes.Append(xUseLabelCollision)
        xnLabels.Attributes.Append(xRemoveDuplicateLabels)
        xnLabels.Attributes.Append(xxMin)
        xnLabels.Attributes.Append(xyMin)
        xnLabels.Attributes.Append(xxMax)
        xnLabels.Attributes.Append(xyMax)
        Root.AppendChild(xnLabels)

        xmlDoc.Save(LblFileName)

        CreateLabelFile = True
    End Function

    ''' <summary>
    ''' Asks other loaded plugins to act on the layer through a text message carrying the handle,
    ''' such as "LABEL_EDIT 3". With ShowLabeler the editor opens; otherwise the labels are redrawn
    ''' without it.
    ''' </summary>
    Private Sub GenerateLabels(ByVal LayerHandle As Integer, ByVal ShowLabeler As Boolean)
        If ShowLabeler Then
            MapWinIntf.Plugins.BroadcastMessage("LABEL_EDIT " & LayerHandle)
        Else
            MapWinIntf.Plugins.BroadcastMessage("LABEL_RELABEL " & LayerHandle)
        End If
    End Sub

    ''' <summary>
    ''' Returns False if any character invalid in a file name appears. Directory separators are in
    ''' that set, so a full path fails, while an empty string passes.
    ''' </summary>
    Private Function IsValidFileName(ByVal FileName As String) As Boolean
        Dim C As Char
        Dim CharArray() As Char = Path.GetInvalidFileNameChars()
        IsValidFileName = False
        For Each C In CharArray
            If FileName.Contains(C) Then Exit Function
        Next
        IsValidFileName = True
    End Function

    ''' <summary>
    ''' Copies a layer's main file plus the companion files its format needs. Required companions
    ''' are copied without a check and throw if missing, as File.Copy does when the destination
    ''' already exists. For an unrecognised extension the main file is still copied but the function
    ''' returns False.
    ''' </summary>
    Private Function CopyLayerFiles(ByVal SrcFileName As String, ByVal DestFileName As String) As Boolean
        Dim Ext As String

        CopyLayerFiles = False
        File.Copy(SrcFileName, DestFileName)
        Ext = LCase(Path.GetExtension(SrcFileName))
        If Ext = ".shp" Then
            File.Copy(Path.ChangeExtension(SrcFileName, ".dbf"), Path.ChangeExtension(DestFileName, ".dbf"))
            File.Copy(Path.ChangeExtension(SrcFileName, ".shx"), Path.ChangeExtension(DestFileName, ".shx"))
            File.Copy(Path.ChangeExtension(SrcFileName, ".lbl"), Path.ChangeExtension(DestFileName, ".lbl"))
            If File.Exists(Path.ChangeExtension(SrcFileName, ".mwsr")) Then
                File.Copy(Path.ChangeExtension(SrcFileName, ".mwsr"), Path.ChangeExtension(DestFileName, ".mwsr"))
            End If
        ElseIf Ext = ".jpg" Then
            File.Copy(Path.ChangeExtension(SrcFileName, ".jgw"), Path.ChangeExtension(DestFileName, ".jgw"))
            If File.Exists(Path.ChangeExtension(SrcFileName, ".jpg.aux.xml")) Then
                File.Copy(Path.ChangeExtension(SrcFileName, ".jpg.aux.xml"), Path.ChangeExtension(DestFileName, ".jpg.aux.xml"))
            End If
        ElseIf Ext = ".tif" Then
            If File.Exists(Path.ChangeExtension(SrcFileName, ".tfw")) Then
                File.Copy(Path.ChangeExtension(SrcFileName, ".tfw"), Path.ChangeExtension(DestFileName, ".tfw"))
            End If
        ElseIf Ext = ".sid" Then
            File.Copy(Path.ChangeExtension(SrcFileName, ".sdw"), Path.ChangeExtension(DestFileName, ".sdw"))
        Else
            Exit Function
        End If
        CopyLayerFiles = True
    End Function

    ''' <summary>
    ''' Removes the layer from the map, then deletes its files by extension. The file name is read
    ''' first because the handle no longer resolves after removal. An unrecognised extension removes
    ''' the layer, deletes no files and still returns True.
    ''' </summary>
    Private Function DeleteLayer(ByVal LayerHandle As Integer) As Boolean
        Dim Ext As String
        Dim FileName As String

        DeleteLayer = False
        FileName = MapWinIntf.Layers(LayerHandle).FileName
        MapWinIntf.Layers.Remove(LayerHandle)
        Ext = LCase(Path.GetExtension(FileName))
        If Ext = ".shp" Then
            DataManagement.DeleteShapefile(FileName)
        ElseIf Ext = ".jpg" Then
            File.Delete(FileName)
            File.Delete(Path.ChangeExtension(FileName, ".jgw"))
            File.Delete(Path.ChangeExtension(FileName, ".jpg.aux.xml"))
        ElseIf Ext = ".tif" Then
            File.Delete(FileName)
            File.Delete(Path.ChangeExtension(FileName, ".tfw"))
        ElseIf Ext = ".sid" Then
            File.Delete(FileName)
            File.Delete(Path.ChangeExtension(FileName, ".sdw"))
        ElseIf Ext = ".asc" Then
            DataManagement.DeleteGrid(FileName)
            File.Delete(Path.ChangeExtension(FileName, ".mwsr"))
        End If
        DeleteLayer = True
    End Function

    ''' <summary>
    ''' Searches only the direct children of Node and returns the first one with a matching name, or
    ''' Nothing. Deeper descendants are not examined.
    ''' </summary>
    Private Function FindXmlNode(ByVal Node As XmlNode, ByVal Name As String) As XmlNode
        Dim Ind As Integer
        FindXmlNode = Nothing
        If Not Node.HasChildNodes Then Exit Function
        For Ind = 0 To Node.ChildNodes.Count - 1
            If Node.ChildNodes(Ind).Name = Name Then
                FindXmlNode = Node.ChildNodes(Ind)
                Exit Function
            End If
        Next Ind
    End Function

    ''' <summary>
    ''' Lets callers chain onto FindXmlNode without a null check: a missing node reads as "", and
    ''' present text is trimmed.
    ''' </summary>
    Private Function GetXmlNodeText(ByVal Node As XmlNode) As String
        If Node Is Nothing Then
            GetXmlNodeText = ""
        Else
            GetXmlNodeText = Trim(Node.InnerText)
        End If
    End Function

    ''' <summary>
    ''' Reads one top-level setting from the project's sidecar file. It returns Nothing if the file
    ''' is missing or unreadable, if its root is not PluginName, or if the node is absent. The
    ''' returned node belongs to a document that is not kept, so editing it saves nothing; use
    ''' SetExtraXmlNode to change a setting.
    ''' </summary>
    Private Function GetExtraXmlNode(ByVal NodeName As String) As XmlNode
        Dim ProjXmlDoc As New XmlDocument
        GetExtraXmlNode = Nothing
        ProjXmlDoc.XmlResolver = Nothing
        Try
            ProjXmlDoc.Load(Path.ChangeExtension(MapWinIntf.Project.FileName, PluginExt))
        Catch
            Exit Function
        End Try
        If ProjXmlDoc.DocumentElement.Name <> PluginName Then Exit Function
        GetExtraXmlNode = FindXmlNode(ProjXmlDoc.DocumentElement, NodeName)
    End Function

    ''' <summary>
    ''' Updates or adds a top-level setting and saves the file. It returns False without creating
    ''' anything when the sidecar file cannot be loaded or its root is wrong, so the file must
    ''' already exist.
    ''' </summary>
    Private Function SetExtraXmlNode(ByVal NodeName As String, ByVal NodeText As String) As Boolean
        Dim Node As XmlNode
        SetExtraXmlNode = False
        Dim ProjFile As String = Path.ChangeExtension(MapWinIntf.Project.FileName, PluginExt)
        Dim ProjXmlDoc As New XmlDocument
        ProjXmlDoc.XmlResolver = Nothing
        Try
            ProjXmlDoc.Load(ProjFile)
        Catch
            Exit Function
        End Try
        If ProjXmlDoc.DocumentElement.Name <> PluginName Then Exit Function
        Node = FindXmlNode(ProjXmlDoc.DocumentElement, NodeName)
        If Node Is Nothing Then
            Node = ProjXmlDoc.CreateNode("element", NodeName, "")
            ProjXmlDoc.DocumentElement.AppendChild(Node)
        End If
        If NodeText <> Node.InnerText Then
            Node.InnerText = NodeText
        End If
        ProjXmlDoc.Save(ProjFile)
        SetExtraXmlNode = True
    End Function

    ''' <summary>
    ''' Returns the stored plan path when set. Otherwise it returns an .mmp file named after the
    ''' project only if that file exists, and "" when it does not.
    ''' </summary>
    Private Function GetMmpPlanFile() As String
        Dim RetStr As String = ""
        Dim MmpNode As XmlNode = GetExtraXmlNode("PlanFile")
        If MmpNode Is Nothing OrElse MmpNode.InnerText = "" Then
            Dim DefPlanFile As String = Path.ChangeExtension(MapWinIntf.Project.FileName, ".mmp")
            If File.Exists(DefPlanFile) Then RetStr = DefPlanFile
        Else
            RetStr = MmpNode.InnerText
        End If
        Return RetStr
    End Function

    ''' <summary>
    ''' Unlike GetMmpPlanFile, this always returns a path. When nothing is stored or found, it falls
    ''' back to the project-named .mmp path even though that file may not exist yet.
    ''' </summary>
    Private Function GetMmpPlanFileOrDefault() As String
        Dim RetStr As String
        RetStr = GetMmpPlanFile()
        If RetStr = "" Then RetStr = Path.ChangeExtension(MapWinIntf.Project.FileName, ".mmp")
        Return RetStr
    End Function

End Class
