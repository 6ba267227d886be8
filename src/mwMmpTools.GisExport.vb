' Exports the project's crop fields, geographic features and conservation practices to an XML
' file, and packages chosen shapefile layers into a zip that carries a per-shape color attribute.
' ExportGISDataToXML reads the fields layer and every feature and practice layer through the map
' interface. It can match fields to rows of an MMP plan file, encodes each shape as text through
' the WKB helper routines, and saves the tree to the given path. CreateiGISZipFile copies each
' layer's files into a fresh temporary folder and adds a hex RGB color column taken from the
' layer's coloring. It then zips that folder and deletes it.
Imports System.IO
Imports System.Xml
Imports System.Drawing
Imports MapWindow.Interfaces

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    ''' <summary>
    ''' Returns True only after the XML file is saved; a missing fields layer gives False with
    ''' ErrMsg set. NumExpFields is the shape count of the fields layer, while NumExpFeats and
    ''' NumExpPracs count one per exported feature or practice shape.
    ''' </summary>
    Private Function ExportGISDataToXML(ByVal XmlFileName As String, ByVal MmpApp As MMP.Application, _
                                        ByRef NumExpFields As Integer, ByRef NumExpFeats As Integer, _
                                        ByRef NumExpPracs As Integer, ByRef ErrMsg As String) As Boolean

        ' Column indexes filled by FindShpCol; the code treats a negative index as a column the
        ' shapefile does not have.
        Dim CountyCol, ClipFieldCol, FieldNameCol, SubfieldNameCol, FieldAreaCol, SpreadAreaCol, IsWaterCol As Integer
        Dim FieldNum, NameCol As Integer
        Dim ResultStr As String
        Dim LyrType As MapWindow.Interfaces.eLayerType
        Dim WatershedHUCCol As Integer
        Dim CodeCol As Integer
        Dim SetbackCol As Integer
        Dim LayerHandle As Integer
        Dim MmpApp2 As MMP.Application
        Dim MmpPlanFileName As String = ""
        Dim MmpPlan As MMP.PlanFile = Nothing

        ' The result and all three counters are reset before the guard, so an early exit leaves
        ' False and zeros for the caller.
        ExportGISDataToXML = False
        NumExpFields = 0
        NumExpFeats = 0
        NumExpPracs = 0

        'guard statement 
        If GetFieldsHandle() < 0 Then
            ' A negative handle means there is no fields layer, and nothing at all is written.
            ErrMsg = "Project does not have a fields layer."
            Exit Function
        End If

        'Now attempt to open MMP file
        If Not MmpApp Is Nothing Then
            ' Any exception from constructing this second application object is swallowed, so the
            ' plan lookup below goes ahead either way; the plan itself is opened through MmpApp.
            Try   'Workaround weird bug of try block inside 'if' statement
                MmpApp2 = New MMP.Application
            Catch
            End Try
            ' The plan is opened only if this path exists; otherwise MmpPlan stays Nothing and
            ' every element that depends on it is left empty.
            MmpPlanFileName = GetMmpPlanFile()
            If IO.File.Exists(MmpPlanFileName) Then
                ' If OpenPlanFile throws, MmpPlan stays Nothing. The state check compares in lower
                ' case, so "PA" and "pa" count as a match.
                Try
                    MmpPlan = MmpApp.OpenPlanFile(MmpPlanFileName, "")
                    'This is a little weird to do in the context of this sub, but...
                    'for standalone operation, if the project state doesn't match the 
                    'state in the mmp file, then set the mmp file to nothing so as not 
                    'to confuse things later on.
                    If LCase(MmpPlan.Value("InitInfo", 0, "StateAbbr")) <> LCase(ProjState) Then
                        ' With the plan dropped, the MmpPlanFile and MmpFieldNum elements below
                        ' are written empty.
                        MmpPlan = Nothing
                    End If
                Catch
                End Try
            End If
        End If

        'Start writing the xml output file
        Dim XmlDoc As New XmlDocument
        Dim XmlNe_Root, XmlNe_Farms, XmlNe_F, XmlNe_F_Tmp As XmlElement
        Dim XmlNe_Cf, XmlNe_Cf_Cfld, XmlNe_GF, XmlNe_GF_Gfeat As XmlElement
        Dim XmlNe_Pr, XmlNe_Pr_Prac As XmlElement

        ' The tree built below is NutrientMgmtGIS/Farms/Farm, and the single Farm holds metadata,
        ' then CropFields, GeographicFeatures and ConservationPractices in that order.
        XmlDoc.LoadXml("<NutrientMgmtGIS></NutrientMgmtGIS>")
        XmlNe_Root = XmlDoc.DocumentElement

        'Create the Farm node and children
        XmlNe_Farms = XmlDoc.CreateElement("Farms")
        XmlNe_F = XmlDoc.CreateElement("Farm")
        XmlNe_F_Tmp = XmlDoc.CreateElement("ExportSource")
        ' Records this plugin's Name and Version as the source of the export.
        XmlNe_F_Tmp.InnerText = Name & " " & Version
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("ExportDate")
        ' Quoting the separators keeps them as literal hyphens whatever the current culture's date
        ' separator is, giving a yyyy-MM-dd form.
        XmlNe_F_Tmp.InnerText = DateTime.Now.ToString("yyyy'-'MM'-'dd")
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("ExportTime")
        ' HH is a 24-hour clock, and the quoted colons stay literal regardless of culture.
        XmlNe_F_Tmp.InnerText = DateTime.Now.ToString("HH':'mm':'ss")
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("StateAbbr")
        ' The state written here comes from the project's extra XML node, not from the plan file.
        XmlNe_F_Tmp.InnerText = GetXmlNodeText(GetExtraXmlNode("State"))
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("MmpPlanFile")
        ' The element is always appended, but it holds the plan path only when a plan was opened
        ' and its state matched the project.
        If Not MmpPlan Is Nothing Then
            XmlNe_F_Tmp.InnerText = MmpPlanFileName
        End If
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("Title")
        ResultStr = GetXmlNodeText(GetExtraXmlNode("Title"))
        ' This pattern repeats throughout: the element is always appended and gets text only when
        ' the value is non-empty, so readers see empty elements rather than missing ones.
        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("Author")
        ResultStr = GetXmlNodeText(GetExtraXmlNode("Author"))
        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("Company")
        ResultStr = GetXmlNodeText(GetExtraXmlNode("Company"))
        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("Comments")
        ResultStr = GetXmlNodeText(GetExtraXmlNode("Comments"))
        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("CropFieldAreaUnits")
        ' Both unit labels are fixed; the ACRES and SPRD_ACRE values below are copied as they
        ' stand, with no conversion.
        XmlNe_F_Tmp.InnerText = "Acres"
        XmlNe_F.AppendChild(XmlNe_F_Tmp)
        XmlNe_F_Tmp = XmlDoc.CreateElement("SetbackDistanceUnits")
        XmlNe_F_Tmp.InnerText = "Feet"
        XmlNe_F.AppendChild(XmlNe_F_Tmp)

        'Create the CropFields node and children
        XmlNe_Cf = XmlDoc.CreateElement("CropFields")
        ' The fields layer is read through its handle and cast to a shapefile so that attribute
        ' cells and shapes can be read.
        Dim FieldLayer As MapWinGIS.Shapefile = CType(MapWinIntf.Layers(GetFieldsHandle).GetObject, MapWinGIS.Shapefile)
        ' A column that is absent returns a negative index, and its element is then written empty
        ' for every field.
        FieldNameCol = FindShpCol(FieldLayer, "FIELD_NAME")
        SubfieldNameCol = FindShpCol(FieldLayer, "SUBFLD_NAM")
        CountyCol = FindShpCol(FieldLayer, "COUNTY")
        WatershedHUCCol = FindShpCol(FieldLayer, "WTRSHD_HUC")
        FieldAreaCol = FindShpCol(FieldLayer, "ACRES")
        SpreadAreaCol = FindShpCol(FieldLayer, "SPRD_ACRE")

        ' Writes one CropField per shape, in shape-index order.
        For I As Integer = 0 To FieldLayer.NumShapes - 1

            XmlNe_Cf_Cfld = XmlDoc.CreateElement("CropField")

            'Add the field name
            XmlNe_F_Tmp = XmlDoc.CreateElement("FieldName")
            ' The empty Then branch leaves the element without text when the column is missing.
            If FieldNameCol < 0 Then
            Else
                ResultStr = FieldLayer.CellValue(FieldNameCol, I)
                If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the subfiled name
            XmlNe_F_Tmp = XmlDoc.CreateElement("SubfieldName")
            If SubfieldNameCol < 0 Then
            Else
                ResultStr = FieldLayer.CellValue(SubfieldNameCol, I)
                If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the mmp field number
            XmlNe_F_Tmp = XmlDoc.CreateElement("MmpFieldNum")
            ' A field number needs both name columns and an open, state-matched plan; if any is
            ' missing, the element stays empty.
            If FieldNameCol < 0 Or SubfieldNameCol < 0 Or MmpPlan Is Nothing Then
            Else
                ' GetMmpFieldRowNum returns a row index, negative when no plan row matches. The
                ' element gets the plan's "Field" value for that row, not the row index itself.
                FieldNum = GetMmpFieldRowNum(MmpPlan, FieldLayer.CellValue(FieldNameCol, I), FieldLayer.CellValue(SubfieldNameCol, I))
                If FieldNum >= 0 Then
                    XmlNe_F_Tmp.InnerText = MmpPlan.Value("Field", FieldNum, "Field")
                End If
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the field county
            XmlNe_F_Tmp = XmlDoc.CreateElement("CountyFIPS")
            If Not CountyCol < 0 Then
                ' Only values exactly five characters long are written; "42001" passes, while
                ' "4201" leaves the element empty.
                If FieldLayer.CellValue(CountyCol, I).Length = 5 Then
                    ResultStr = FieldLayer.CellValue(CountyCol, I)
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                End If
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the field watershed huc
            XmlNe_F_Tmp = XmlDoc.CreateElement("WatershedHUC")
            If WatershedHUCCol < 0 Then
            Else
                ResultStr = FieldLayer.CellValue(WatershedHUCCol, I)
                If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the field size
            XmlNe_F_Tmp = XmlDoc.CreateElement("FieldArea")
            If FieldAreaCol < 0 Then
            Else
                ResultStr = FieldLayer.CellValue(FieldAreaCol, I)
                If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the spreadable area
            XmlNe_F_Tmp = XmlDoc.CreateElement("ManureSpreadableArea")
            If SpreadAreaCol < 0 Then
            Else
                ResultStr = FieldLayer.CellValue(SpreadAreaCol, I)
                If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            End If
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Add the polygon shape encoded as WKB
            XmlNe_F_Tmp = XmlDoc.CreateElement("WKBBase64Shape")
            ResultStr = ""
            ' ResultStr is cleared just before this call, so the element stays empty unless the
            ' encoder supplies text. The project projection is passed in along with the shape.
            ShapePolygonToWkb(FieldLayer.Shape(I), MapWinIntf.Project.ProjectProjection, ResultStr)
            If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
            XmlNe_Cf_Cfld.AppendChild(XmlNe_F_Tmp)

            'Append field to cropfields node
            XmlNe_Cf.AppendChild(XmlNe_Cf_Cfld)
        Next I

        XmlNe_F.AppendChild(XmlNe_Cf)
        ' Equals the number of CropField elements written, since the loop emits one for every
        ' shape.
        NumExpFields = FieldLayer.NumShapes

        'Create the GeographicFeatures node and children
        XmlNe_GF = XmlDoc.CreateElement("GeographicFeatures")
        ' Every map layer is scanned, and IsFeatureLayer picks which ones are exported. The
        ' position L is first turned into a handle because Layers is indexed by handle below.
        For L As Integer = 0 To MapWinIntf.Layers.NumLayers - 1
            LayerHandle = MapWinIntf.Layers.GetHandle(L)
            Dim shpFile As MapWinGIS.Shapefile
            If IsFeatureLayer(LayerHandle) Then

                shpFile = CType(MapWinIntf.Layers(LayerHandle).GetObject, MapWinGIS.Shapefile)
                LyrType = MapWinIntf.Layers(LayerHandle).LayerType
                ' Name and SB_DIST cells are read straight from these indexes, while IS_WATER and
                ' CLIP_FLD are checked for a negative index first.
                NameCol = FindShpCol(shpFile, "FEAT_NAME")
                ' In this section CodeCol holds the SB_DIST column, which is written as
                ' SetbackDistance.
                CodeCol = FindShpCol(shpFile, "SB_DIST")
                IsWaterCol = FindShpCol(shpFile, "IS_WATER")
                ClipFieldCol = FindShpCol(shpFile, "CLIP_FLD")

                For j As Integer = 0 To shpFile.NumShapes - 1
                    ' The counter rises once per shape, so it ends equal to the number of
                    ' GeographicFeature elements written.
                    NumExpFeats = NumExpFeats + 1

                    'Add the feature node
                    XmlNe_GF_Gfeat = XmlDoc.CreateElement("GeographicFeature")

                    'Save the feature name
                    XmlNe_F_Tmp = XmlDoc.CreateElement("Name")
                    ResultStr = shpFile.CellValue(NameCol, j)
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Save the Setback Distance
                    XmlNe_F_Tmp = XmlDoc.CreateElement("SetbackDistance")
                    ResultStr = shpFile.CellValue(CodeCol, j)
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Save the Setback ID
                    XmlNe_F_Tmp = XmlDoc.CreateElement("SetbackID")
                    ' SetbackID is always written as an empty element.
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Save the IsWater string
                    XmlNe_F_Tmp = XmlDoc.CreateElement("IsWater")
                    If IsWaterCol < 0 Then
                    Else
                        ResultStr = shpFile.CellValue(IsWaterCol, j)
                        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    End If
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Save the ClipField string
                    XmlNe_F_Tmp = XmlDoc.CreateElement("ClipField")
                    If ClipFieldCol < 0 Then
                    Else
                        ResultStr = shpFile.CellValue(ClipFieldCol, j)
                        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    End If
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Add the polygon shape encoded as WKB
                    XmlNe_F_Tmp = XmlDoc.CreateElement("WKBBase64Shape")
                    ResultStr = ""
                    ' The encoder is chosen by layer type. A layer of any other type gets an empty
                    ' WKBBase64Shape element, because ResultStr was cleared.
                    If LyrType = MapWindow.Interfaces.eLayerType.PolygonShapefile Then
                        ShapePolygonToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    ElseIf LyrType = MapWindow.Interfaces.eLayerType.PointShapefile Then
                        ShapePointToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    ElseIf LyrType = MapWindow.Interfaces.eLayerType.LineShapefile Then
                        ShapeLineToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    End If
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_GF_Gfeat.AppendChild(XmlNe_F_Tmp)

                    'Append feature to GeographicFeatures node
                    XmlNe_GF.AppendChild(XmlNe_GF_Gfeat)
                Next j
            End If
        Next L
        XmlNe_F.AppendChild(XmlNe_GF)

        'Create the ConservationPractice node and children
        XmlNe_Pr = XmlDoc.CreateElement("ConservationPractices")
        ' This second pass over the same layer list uses IsPracticeLayer instead. A layer that
        ' passed both tests would appear in both sections.
        For L As Integer = 0 To MapWinIntf.Layers.NumLayers - 1
            LayerHandle = MapWinIntf.Layers.GetHandle(L)
            Dim shpFile As MapWinGIS.Shapefile
            If IsPracticeLayer(LayerHandle) Then

                shpFile = CType(MapWinIntf.Layers(LayerHandle).GetObject, MapWinGIS.Shapefile)
                LyrType = MapWinIntf.Layers(LayerHandle).LayerType
                NameCol = FindShpCol(shpFile, "PRAC_NAME")
                CodeCol = FindShpCol(shpFile, "PRAC_CODE")
                ' A separate SetbackCol is needed here because CodeCol holds PRAC_CODE in this
                ' section; SetbackDistance is filled only when SB_DIST exists.
                SetbackCol = FindShpCol(shpFile, "SB_DIST")
                IsWaterCol = FindShpCol(shpFile, "IS_WATER")
                ClipFieldCol = FindShpCol(shpFile, "CLIP_FLD")

                For j As Integer = 0 To shpFile.NumShapes - 1
                    NumExpPracs = NumExpPracs + 1

                    'Add the Practice node
                    XmlNe_Pr_Prac = XmlDoc.CreateElement("ConservationPractice")

                    'Save the Practice name
                    XmlNe_F_Tmp = XmlDoc.CreateElement("Name")
                    ResultStr = shpFile.CellValue(NameCol, j)
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Save the Practice code
                    XmlNe_F_Tmp = XmlDoc.CreateElement("Code")
                    ResultStr = shpFile.CellValue(CodeCol, j)
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Save the Setback Distance
                    XmlNe_F_Tmp = XmlDoc.CreateElement("SetbackDistance")
                    If SetbackCol >= 0 Then
                        ResultStr = shpFile.CellValue(SetbackCol, j)
                        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    End If
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Save the Setback ID
                    XmlNe_F_Tmp = XmlDoc.CreateElement("SetbackID")
                    ' As with features, SetbackID is always empty.
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Save the IsWater string
                    XmlNe_F_Tmp = XmlDoc.CreateElement("IsWater")
                    If IsWaterCol < 0 Then
                    Else
                        ResultStr = shpFile.CellValue(IsWaterCol, j)
                        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    End If
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Save the ClipField string
                    XmlNe_F_Tmp = XmlDoc.CreateElement("ClipField")
                    If ClipFieldCol < 0 Then
                    Else
                        ResultStr = shpFile.CellValue(ClipFieldCol, j)
                        If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    End If
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Add the polygon shape encoded as WKB
                    XmlNe_F_Tmp = XmlDoc.CreateElement("WKBBase64Shape")
                    ResultStr = ""
                    If LyrType = MapWindow.Interfaces.eLayerType.PolygonShapefile Then
                        ' Same type-based choice of encoder as for features; unsupported layer
                        ' types leave the shape element empty.
                        ShapePolygonToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    ElseIf LyrType = MapWindow.Interfaces.eLayerType.PointShapefile Then
                        ShapePointToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    ElseIf LyrType = MapWindow.Interfaces.eLayerType.LineShapefile Then
                        ShapeLineToWkb(shpFile.Shape(j), MapWinIntf.Project.ProjectProjection, ResultStr)
                    End If
                    If ResultStr <> "" Then XmlNe_F_Tmp.InnerText = ResultStr
                    XmlNe_Pr_Prac.AppendChild(XmlNe_F_Tmp)

                    'Append practice to ConservationPractices node
                    XmlNe_Pr.AppendChild(XmlNe_Pr_Prac)
                Next j
            End If
        Next L
        ' The practices section is attached last, after CropFields and GeographicFeatures.
        XmlNe_F.AppendChild(XmlNe_Pr)

        XmlNe_Farms.AppendChild(XmlNe_F)
        XmlNe_Root.AppendChild(XmlNe_Farms)

        ' Save writes to XmlFileName, and no error from it is caught here.
        XmlDoc.Save(XmlFileName)

        ExportGISDataToXML = True
    End Function

    ''' <summary>
    ''' For each handle, copies the layer's .shp, .shx, .dbf and any .prj into a temporary folder
    ''' and adds a color column to the copy. It then zips the folder and deletes it. ErrMsg is set
    ''' only when zip creation fails.
    ''' </summary>
    Private Function CreateiGISZipFile(ByVal ZipFileName As String, ByVal LayerHandles() As Integer, _
                                     ByRef ErrMsg As String) As Boolean

        Dim NewShpFile As MapWinGIS.Shapefile
        Dim MyColorScheme As MapWinGIS.ShapefileColorScheme
        Dim outName, inName, ProjDir, ProjName, LyrName As String
        Dim ShpColName As String
        Dim ResultString As String
        Dim LyrColor As System.Drawing.Color
        Dim i, k, j, ColorCol, SchemeCol As Integer

        ' A single Shapefile object is reused, opened and closed once per layer.
        NewShpFile = New MapWinGIS.Shapefile
        Dim Zipper As New ICSharpCode.SharpZipLib.Zip.FastZip
        CreateiGISZipFile = False

        ' ProjDir and ProjName come from the project file path, so a project that has never been
        ' saved gives no usable folder.
        ProjDir = System.IO.Path.GetDirectoryName(MapWinIntf.Project.FileName)
        ProjName = System.IO.Path.GetFileNameWithoutExtension(MapWinIntf.Project.FileName)
        ' GetTempFileName creates a uniquely named empty file. Deleting it and creating a
        ' directory under the same name gives a fresh folder that no other run shares.
        Dim DirTemp As String = System.IO.Path.GetTempFileName
        System.IO.File.Delete(DirTemp)
        System.IO.Directory.CreateDirectory(DirTemp)

        For LayerIndex As Integer = 0 To LayerHandles.Length - 1
            LyrName = System.IO.Path.GetFileNameWithoutExtension(MapWinIntf.Layers(LayerHandles(LayerIndex)).FileName)
            ' Source files are looked up in the project folder, not in the layer's own folder. The
            ' .dbf, .shp and .shx must all exist there, or File.Copy throws; a missing .prj is left out.
            inName = ProjDir & System.IO.Path.DirectorySeparatorChar & LyrName
            outName = DirTemp & System.IO.Path.DirectorySeparatorChar & ProjName & "_" & LyrName
            ' The copy is named ProjName_LyrName with every hyphen replaced; project "farm-a" and
            ' layer "roads-1" become "farm_a_roads_1".
            outName = DirTemp & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileName(outName).Replace("-", "_")
            ' If two handles map to the same output name, the second skips the copy but still adds
            ' another color column to the existing file.
            If Not File.Exists(outName & ".dbf") Then
                File.Copy(inName & ".dbf", outName & ".dbf")
                File.Copy(inName & ".shp", outName & ".shp")
                File.Copy(inName & ".shx", outName & ".shx")
                If File.Exists(inName & ".prj") Then File.Copy(inName & ".prj", outName & ".prj")
            End If
            ' If Open fails, the copied files are still zipped, just without a color column.
            If NewShpFile.Open(outName & ".shp", Nothing) Then
                NewShpFile.StartEditingTable(Nothing)
                ShpColName = "COLOR"
                ' Finds the first free column name: COLOR, then COLOR2, COLOR3 and so on. If COLOR
                ' and COLOR2 both exist, COLOR3 is used.
                k = 1
                Do While FindShpCol(NewShpFile, ShpColName) >= 0
                    k = k + 1
                    ShpColName = "COLOR" & k
                Loop
                ' A six-character string field holds exactly one RRGGBB hex value.
                AddShpCol(NewShpFile, ShpColName, MapWinGIS.FieldType.STRING_FIELD, 6, 0)
                ' The new column is taken to be the last one, index NumFields - 1.
                ColorCol = NewShpFile.NumFields - 1
                MyColorScheme = CType(MapWinIntf.Layers(LayerHandles(LayerIndex)).ColoringScheme, MapWinGIS.ShapefileColorScheme)

                ' With no color scheme, every shape gets one color: polygons use the outline color
                ' and other layers the fill color. For example, R=255, G=128, B=0 becomes
                ' "ff8000".
                If MyColorScheme Is Nothing Then
                    If NewShpFile.ShapefileType = MapWinGIS.ShpfileType.SHP_POLYGON Then
                        LyrColor = MapWinIntf.Layers(LayerHandles(LayerIndex)).OutlineColor
                    Else
                        LyrColor = MapWinIntf.Layers(LayerHandles(LayerIndex)).Color
                    End If
                    ResultString = LyrColor.R.ToString("x2") & LyrColor.G.ToString("x2") & LyrColor.B.ToString("x2")
                    For i = 0 To NewShpFile.NumShapes - 1
                        NewShpFile.EditCellValue(ColorCol, i, ResultString)
                    Next
                Else
                    ' Each shape's value in the scheme's field is compared with every break. A
                    ' later matching break overwrites an earlier one. A shape with an empty value
                    ' or no matching break gets no color written.
                    SchemeCol = MyColorScheme.FieldIndex
                    For i = 0 To NewShpFile.NumShapes - 1
                        For j = 0 To MyColorScheme.NumBreaks - 1
                            If Not (NewShpFile.CellValue(SchemeCol, i)).ToString = "" _
                            AndAlso (NewShpFile.CellValue(SchemeCol, i) >= CDbl(MyColorScheme.ColorBreak(j).StartValue) _
                            And NewShpFile.CellValue(SchemeCol, i) <= CDbl(MyColorScheme.ColorBreak(j).EndValue)) Then
                                'If this is the break range we want then do stuff
                                ResultString = MyColorScheme.ColorBreak(j).StartColor.ToString("x6")
                                ' Swaps the first and last hex pairs so the lowest byte comes
                                ' first. A StartColor of &H0080FF formats as "0080ff" and becomes
                                ' "ff8000", the same R,G,B order as the branch above.
                                ResultString = Mid(ResultString, 5, 2) & Mid(ResultString, 3, 2) & Mid(ResultString, 1, 2)
                                NewShpFile.EditCellValue(ColorCol, i, ResultString)
                            End If
                        Next
                    Next
                End If
                ' Ending the edit session before closing writes the new column out, and closing
                ' releases the files so they can be zipped.
                NewShpFile.StopEditingTable()
                NewShpFile.Close()
            End If
        Next
        ' The outer Finally deletes the temporary folder whether zipping succeeds, fails, or
        ' leaves through Exit Function.
        Try
            Zipper.CreateEmptyDirectories = True
            Try
                ' Recursive is True and the file filter is empty, so the archive holds the whole
                ' temporary folder's contents.
                Zipper.CreateZip(ZipFileName, DirTemp, True, "")
            Catch
                ' Returns False with this message, and the Finally block still removes the
                ' temporary folder.
                ErrMsg = "Unable to create .zip file. Make sure none of the files in project folder are in use by other software."
                Exit Function
            End Try
        Finally
            System.IO.Directory.Delete(DirTemp, True)
        End Try
        ' True is reached only after the zip was created and the temporary folder deleted.
        CreateiGISZipFile = True

    End Function

End Class
