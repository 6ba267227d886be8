' Reacts to MapWindow shape-editor messages and shows the plugin's About box. DoMessage runs only
' when a project state is set. It reads the layer handle and the add or delete event from the
' message text. For an added shape it works out the layer's kind from its attribute columns,
' checks the geometry, and asks the user for names through a dialog; a rejected or cancelled shape
' is deleted again. It then writes the attributes inside one editing session and regenerates the
' layer labels, which deletions also do. DoAboutCmd reports the plugin version and probes MMP
' through COM and Irris Scheduler through the registry.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic

Imports MMP.Interop
Imports System.Runtime.InteropServices

Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    Private Const MaxMmpPhoneLen As Integer = 14

#Region "Command Handlers"

    ''' <summary>
    ''' Builds one information box from three sources: the MMP COM server, the Irris Scheduler
    ''' uninstall registry entry and this assembly's file version resource. If either product is
    ''' missing, a "not installed" line takes the place of its version.
    ''' </summary>
    Private Sub DoAboutCmd()
        Dim strMmpVersion As String = ""
        Try
            ' Creating the COM application raises COMException when MMP is not registered, and the
            ' Catch below turns that into the "not installed" text.
            Dim MMPIntf As New MMP.Application
            strMmpVersion = "  - " & MMPIntf.VersionInfo.InternalName & " version " & MMPIntf.VersionInfo.FileVersion
            MMPIntf = Nothing
            GC.Collect() ' Required to allow the underlying COM object to close.
        Catch e As COMException
            strMmpVersion = "MMP is not installed."
        End Try
        strMmpVersion &= vbCrLf

        Dim strIrrisVersion As String = "  - Irris Scheduler"
        ' Registry.GetValue returns Nothing when the key is missing, and the default passed here
        ' is also Nothing when only the value is missing, so both cases take the "not installed"
        ' branch.
        Dim strVersion As String = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\Irris Scheduler_is1", "DisplayVersion", Nothing)
        If strVersion Is Nothing Then
            strIrrisVersion &= " is not installed"
        Else
            strIrrisVersion &= " version " & strVersion
        End If
        strIrrisVersion &= vbCrLf

        MsgBox(Name & " - a plugin for MapWindow GIS that adds tools for:" & vbCrLf & _
               vbCrLf & _
               "  - Nutrient management planning with MMP" & vbCrLf & _
               "  - Irrigation and nitrogen scheduling with Irris Scheduler" & vbCrLf & _
               "  - Designing research plots" & vbCrLf & _
               vbCrLf & _
               FileVersionInfo.GetVersionInfo(Me.GetType().Assembly.Location).LegalCopyright & vbCrLf & _
               vbCrLf & _
               Name & " plugin version:  " & Version & vbCrLf & _
               Name & " plugin build date:  " & BuildDate & vbCrLf & _
               vbCrLf & _
               "Other installed software that can be used with " & Name & ":" & vbCrLf & _
               strMmpVersion & _
               strIrrisVersion, MsgBoxStyle.Information, MmpMenu)
    End Sub

    ''' <summary>
    ''' Handles only "ShapefileEditor:" messages that end in ": New Shape Added" or ": Shape
    ''' Deleted" and name a layer as "Layer&lt;handle&gt;". It always treats the newly added shape
    ''' as the last one, index NumShapes - 1. Any rejection deletes that shape again, and any
    ''' StartEditingShapes is closed by StopEditingShapes(True, True) before each exit.
    ''' </summary>
    Private Sub DoMessage(ByVal msg As String)
        Dim ErrMsg As String = ""

        ' With no project state loaded, editor messages are ignored completely, and even labels
        ' are not regenerated.
        If ProjState = "" Then Exit Sub

#Region "Edit Shapefile Messages"

        If Mid(msg, 1, 16) = "ShapefileEditor:" Then
            Dim IsAdd As Boolean
            Dim LayerDescr As String
            ' Mid is 1-based, so starting at Length - 16 takes the last 17 characters, which is
            ' exactly the length of ": New Shape Added". The delete test takes the last 15
            ' characters in the same way.
            If Mid(msg, msg.Length - 16) = ": New Shape Added" Then
                IsAdd = True
                ' The 16-character prefix plus the 17-character suffix give the length Length -
                ' 33. For "ShapefileEditor: Layer3: New Shape Added" (40 characters) that is
                ' Mid(msg, 17, 7) = " Layer3", which trims to "Layer3". The delete case subtracts
                ' 16 + 15 = 31.
                LayerDescr = Trim(Mid(msg, 17, msg.Length - 33))
            ElseIf Mid(msg, msg.Length - 14) = ": Shape Deleted" Then
                IsAdd = False
                LayerDescr = Trim(Mid(msg, 17, msg.Length - 31))
            Else
                Exit Sub
            End If
            If Mid(LayerDescr, 1, 5) <> "Layer" Then Exit Sub

            ' "Layer3" gives handle 3. CInt throws when the text after "Layer" is not numeric.
            Dim layerHandle As Integer = CInt(Mid(LayerDescr, 6))
            Dim mwLayer As MapWindow.Interfaces.Layer = MapWinIntf.Layers.Item(layerHandle)
            Dim sf As MapWinGIS.Shapefile = mwLayer.GetObject

            If Not IsAdd Then
                ' After a delete only the labels are rebuilt, with no attribute or geometry work.
                GenerateLabels(layerHandle, False)
            Else
                Dim labelCol As Integer
                Dim nameCol As Integer
                Dim labelType As Integer

                ' The layer kind is chosen by which columns exist. The fields layer gives type 1.
                ' FEAT_NAME gives 2 and PRAC_NAME gives 3. DIST_WATER, DIST_STOR and SLOPE_LEN
                ' give 4, 5 and 6, and all three use DIST_LBL as their label. The first match
                ' wins. If none matches, labelCol stays negative and labelType ends at 6.
                If layerHandle = GetFieldsHandle() Then
                    labelType = 1
                    labelCol = FindShpCol(sf, "FIELD_NAME")
                    nameCol = FindShpCol(sf, "SUBFLD_NAM")
                Else
                    ' Only fields have a sub-name column, so -1 stops the sub-name write further
                    ' down.
                    nameCol = -1

                    labelType = 2
                    labelCol = FindShpCol(sf, "FEAT_NAME")
                    If labelCol < 0 Then
                        labelType = 3
                        labelCol = FindShpCol(sf, "PRAC_NAME")
                    End If

                    If labelCol < 0 Then
                        labelType = 4
                        If FindShpCol(sf, "DIST_WATER") >= 0 Then
                            labelCol = FindShpCol(sf, "DIST_LBL")
                        End If
                    End If
                    If labelCol < 0 Then
                        labelType = 5
                        If FindShpCol(sf, "DIST_STOR") >= 0 Then
                            labelCol = FindShpCol(sf, "DIST_LBL")
                        End If
                    End If
                    If labelCol < 0 Then
                        labelType = 6
                        If FindShpCol(sf, "SLOPE_LEN") >= 0 Then
                            labelCol = FindShpCol(sf, "DIST_LBL")
                        End If
                    End If
                End If

                ' No recognised label column: soils and setbacks shapes get a delete prompt, and
                ' for any other layer the new shape is left as it is without relabelling. Only Yes
                ' deletes the shape; No and Cancel keep it.
                If labelCol < 0 Then
                    If layerHandle = GetSoilsHandle() Then
                        If MsgBox("You have added a shape to the soils layer, which should not be edited." & vbCrLf & vbCrLf & _
                                  "Okay to delete shape?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, MmpMenu) = MsgBoxResult.Yes Then
                            sf.StartEditingShapes()
                            ' This removes the shape the editor just appended, which is assumed to
                            ' be the last index.
                            sf.EditDeleteShape(sf.NumShapes - 1)
                            sf.StopEditingShapes(True, True)
                        End If
                    ElseIf layerHandle = GetSetbacksHandle() Then
                        If MsgBox("You have added a shape to the setbacks layer, which should not be edited." & vbCrLf & vbCrLf & _
                                  "Okay to delete shape?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, MmpMenu) = MsgBoxResult.Yes Then
                            sf.StartEditingShapes()
                            sf.EditDeleteShape(sf.NumShapes - 1)
                            sf.StopEditingShapes(True, True)
                        End If
                    End If
                ElseIf sf.CellValue(labelCol, sf.NumShapes - 1) <> "" Then
                    ' do nothing
                ElseIf MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.LineShapefile And _
                     sf.Shape(sf.NumShapes - 1).numPoints < 2 Then
                    If MsgBox("You have added a line that does not have at least 2 points." & vbCrLf & vbCrLf & _
                              "Okay to delete line?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, MmpMenu) = MsgBoxResult.Yes Then
                        sf.StartEditingShapes()
                        sf.EditDeleteShape(sf.NumShapes - 1)
                        sf.StopEditingShapes(True, True)
                    End If
                ElseIf MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And _
                    sf.Shape(sf.NumShapes - 1).numPoints < 4 Then
                    If MsgBox("You have added a polygon that does not have at least 3 points." & vbCrLf & vbCrLf & _
                              "Okay to delete polygon?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, MmpMenu) = MsgBoxResult.Yes Then
                        sf.StartEditingShapes()
                        sf.EditDeleteShape(sf.NumShapes - 1)
                        sf.StopEditingShapes(True, True)
                    End If
                Else
                    ' A new field is clipped against existing shapes before the user is asked for
                    ' a name, so a field left with no area is removed without a prompt. The shape
                    ' is deleted while editing is still open, then the session is committed.
                    If labelType = 1 Then
                        sf.StartEditingShapes()
                        If Not ClipField(sf, sf.NumShapes - 1, CalcSoilsNever) Then
                            sf.EditDeleteShape(sf.NumShapes - 1)
                            sf.StopEditingShapes(True, True)
                            MsgBox("Field has no area due to overlapping shapes - field not added.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, MmpMenu)
                            Exit Sub
                        End If
                        sf.StopEditingShapes(True, True)
                    End If

                    Dim fldLbl As String = ""
                    Dim subLbl As String = ""
                    Dim setback As String = ""

                    ' These defaults ("N" for not water, "C" for clip) stay in force for fields
                    ' and distance layers, because only the feature and practice dialogs change
                    ' them.
                    Dim isWater As String = "N"
                    Dim isWaterCol As Integer = FindShpCol(sf, "IS_WATER")

                    Dim clipType As String = "C"
                    Dim clipFieldCol As Integer = FindShpCol(sf, "CLIP_FLD")

                    Dim pracCode As String = ""

                    If labelType = 1 Then
                        Dim newFieldForm As NewFieldForm = New NewFieldForm
                        Try
                            newFieldForm.FldNameEdit.MaxLength = MaxFieldNameLen
                            newFieldForm.FldSubNameEdit.MaxLength = MaxFieldSubnameLen
                            newFieldForm.MsgTitle = MmpMenu

                            Dim fldOkay As Boolean = False
                            ' The dialog is shown again until FieldNameIsValid accepts the trimmed
                            ' name and sub-name. Cancelling at any point deletes the new field.
                            While Not fldOkay
                                If newFieldForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                    fldLbl = Trim(newFieldForm.FldNameEdit.Text)
                                    subLbl = Trim(newFieldForm.FldSubNameEdit.Text)
                                    If FieldNameIsValid(fldLbl, subLbl, -1) Then
                                        fldOkay = True
                                    Else
                                        MsgBox("That name is already used or is invalid.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, MmpMenu)
                                    End If
                                Else
                                    sf.StartEditingShapes()
                                    sf.EditDeleteShape(sf.NumShapes - 1)
                                    sf.StopEditingShapes(True, True)
                                    Exit Sub
                                End If
                            End While
                        Finally
                            ' The Finally disposes the form on both paths, including the Exit Sub
                            ' after a cancel.
                            newFieldForm.Dispose()
                        End Try

                    ElseIf labelType = 2 Then
                        Dim newFeatureForm As NewFeatureForm = New NewFeatureForm
                        Try
                            newFeatureForm.FeatNameEdit.MaxLength = MaxFeatNameLen
                            newFeatureForm.SetbackEdit.MaxLength = 4
                            newFeatureForm.MsgTitle = MmpMenu
                            ' The dialog receives the state FIPS code worked out from the
                            ' project's state abbreviation.
                            newFeatureForm.StateFips = StateAbbrToFips(ProjState)
                            ' The water checkbox shows only when the layer has an IS_WATER column.
                            ' The clip options show only for polygon layers with a CLIP_FLD
                            ' column. Clip is preselected, so hidden options leave clipType at
                            ' "C".
                            newFeatureForm.IsWaterCheckBox.Visible = isWaterCol >= 0
                            newFeatureForm.ClipRadioBtn.Checked = True
                            newFeatureForm.ClipGroupBox.Visible = MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And clipFieldCol >= 0

                            If newFeatureForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                fldLbl = Trim(newFeatureForm.FeatNameEdit.Text)
                                setback = Trim(newFeatureForm.SetbackEdit.Text)

                                If newFeatureForm.IsWaterCheckBox.Checked Then
                                    isWater = "Y"
                                Else
                                    isWater = "N"
                                End If

                                ' Three radio choices map to codes C, N and S. S is the fallback
                                ' whenever neither Clip nor NonSpread is checked.
                                If newFeatureForm.ClipRadioBtn.Checked Then
                                    clipType = "C"
                                ElseIf newFeatureForm.NonSpreadRadioBtn.Checked Then
                                    clipType = "N"
                                Else
                                    clipType = "S"
                                End If
                            Else
                                sf.StartEditingShapes()
                                sf.EditDeleteShape(sf.NumShapes - 1)
                                sf.StopEditingShapes(True, True)
                                Exit Sub
                            End If
                        Finally
                            newFeatureForm.Dispose()
                        End Try

                    ElseIf labelType = 3 Then
                        ' Practices take the same path as features, plus a practice code limited
                        ' to MaxPracCodeLen characters.
                        Dim newPracticeForm As NewPracticeForm = New NewPracticeForm
                        Try
                            newPracticeForm.PracNameEdit.MaxLength = MaxPracNameLen
                            newPracticeForm.SetbackEdit.MaxLength = 4
                            newPracticeForm.PracCodeEdit.MaxLength = MaxPracCodeLen
                            newPracticeForm.MsgTitle = MmpMenu
                            newPracticeForm.StateFips = StateAbbrToFips(ProjState)
                            newPracticeForm.IsWaterCheckBox.Visible = isWaterCol >= 0
                            newPracticeForm.ClipRadioBtn.Checked = True
                            newPracticeForm.ClipGroupBox.Visible = MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And clipFieldCol >= 0

                            If newPracticeForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                fldLbl = Trim(newPracticeForm.PracNameEdit.Text)
                                setback = Trim(newPracticeForm.SetbackEdit.Text)
                                pracCode = Trim(newPracticeForm.PracCodeEdit.Text)

                                If newPracticeForm.IsWaterCheckBox.Checked Then
                                    isWater = "Y"
                                Else
                                    isWater = "N"
                                End If

                                If newPracticeForm.ClipRadioBtn.Checked Then
                                    clipType = "C"
                                ElseIf newPracticeForm.NonSpreadRadioBtn.Checked Then
                                    clipType = "N"
                                Else
                                    clipType = "S"
                                End If
                            Else
                                sf.StartEditingShapes()
                                sf.EditDeleteShape(sf.NumShapes - 1)
                                sf.StopEditingShapes(True, True)
                                Exit Sub
                            End If
                        Finally
                            newPracticeForm.Dispose()
                        End Try
                    End If

                    ' Check features and practices that cross fields for validity
                    If (labelType = 2 Or labelType = 3) And _
                       MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And _
                       clipType = "C" AndAlso _
                       Not OkayToClipFields(sf.Shape(sf.NumShapes - 1)) Then
                        ' Only polygon features or practices set to clip reach OkayToClipFields,
                        ' because AndAlso skips that call when the earlier conditions are false.
                        ' If clipping would remove a whole field, the shape is dropped.
                        sf.StartEditingShapes()
                        sf.EditDeleteShape(sf.NumShapes - 1)
                        sf.StopEditingShapes(True, True)
                        MsgBox("Shape would delete a field - shape not added.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, MmpMenu)
                        Exit Sub
                    End If

                    ' Set the attributes now as relevant to the attribute table
                    sf.StartEditingShapes()
                    ' Distance layers never open a dialog, so fldLbl stays empty for them and
                    ' their label column is not written here.
                    If fldLbl <> "" Then
                        sf.EditCellValue(labelCol, sf.NumShapes - 1, fldLbl)
                    End If
                    If nameCol >= 0 And subLbl <> "" Then
                        sf.EditCellValue(nameCol, sf.NumShapes - 1, subLbl)
                    End If

                    If labelType = 1 Then
                        ' The last shape gets its derived label, soils and watershed values while
                        ' the editing session is still open.
                        CalcFieldLabels(sf, sf.NumShapes - 1)
                        CalcFieldSoils(sf, sf.NumShapes - 1)
                        CalcFieldWatershed(sf, sf.NumShapes - 1)

                    ElseIf labelType = 2 Then

                        Dim featLabelCol As Integer = FindShpCol(sf, "FEAT_LBL")
                        If featLabelCol >= 0 Then
                            sf.EditCellValue(featLabelCol, sf.NumShapes - 1, fldLbl)
                        End If

                    ElseIf labelType = 3 Then

                        Dim pracCodeCol As Integer = FindShpCol(sf, "PRAC_CODE")
                        If pracCodeCol >= 0 Then
                            sf.EditCellValue(pracCodeCol, sf.NumShapes - 1, pracCode)
                        End If

                        Dim pracLabelCol As Integer = FindShpCol(sf, "PRAC_LBL")
                        If pracLabelCol >= 0 Then
                            ' The practice label joins name and code, so name "Pond" with code
                            ' "378" gives "Pond (378)".
                            sf.EditCellValue(pracLabelCol, sf.NumShapes - 1, fldLbl & " (" & pracCode & ")")
                        End If

                    Else

                        ' On failure editing is still open, so the shape is deleted before
                        ' StopEditingShapes. ErrMsg is included in the message.
                        If Not CalcDistance(sf, sf.NumShapes - 1, ErrMsg) Then
                            sf.EditDeleteShape(sf.NumShapes - 1)
                            sf.StopEditingShapes(True, True)
                            MsgBox(ErrMsg & vbCrLf & vbCrLf & "Unable to set distance for field.", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, MmpMenu)
                            Exit Sub
                        End If

                    End If
                    ' Features and practices store the water flag and the clip code only where
                    ' those columns exist. A setback is written and built only when the layer has
                    ' SB_DIST.
                    If labelType = 2 Or labelType = 3 Then

                        If isWaterCol >= 0 Then sf.EditCellValue(isWaterCol, sf.NumShapes - 1, isWater)
                        If MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And clipFieldCol >= 0 Then
                            sf.EditCellValue(clipFieldCol, sf.NumShapes - 1, clipType)
                        End If

                        Dim SbDistCol As Integer = FindShpCol(sf, "SB_DIST")
                        If SbDistCol >= 0 Then
                            ' The setback text, at most 4 characters, is stored after conversion
                            ' by StrToInt, and then AddSetback builds the setback for this shape.
                            sf.EditCellValue(SbDistCol, sf.NumShapes - 1, StrToInt(setback))
                            AddSetback(sf, sf.NumShapes - 1)
                        End If

                        Dim CalcSoils As Integer
                        ' Clipping polygons pass CalcSoilsIfClipped; lines and non-clipping shapes pass CalcSoilsNever.
                        If MapWinIntf.Layers.Item(layerHandle).LayerType = MapWindow.Interfaces.eLayerType.PolygonShapefile And clipType = "C" Then
                            CalcSoils = CalcSoilsIfClipped
                        Else
                            CalcSoils = CalcSoilsNever
                        End If
                        ' Fields are recalculated and relabelled after every feature or practice
                        ' change. Soils are recomputed only when a polygon clips fields.
                        CalcAndLabelFields(CalcSoils, False, False)
                    End If

                    ' One commit covers every attribute edit made since StartEditingShapes above,
                    ' and the layer's labels are then regenerated to show the new values.
                    sf.StopEditingShapes(True, True)

                    GenerateLabels(layerHandle, False)
                End If
            End If

        End If
#End Region

    End Sub
#End Region

End Class
