' Test helper: answers the modal boxes and forms that the plug-in opens, as a user would, by finding the open
' form on a timer of the calling thread and filling or clicking it. Answers are taken in order; a box with no
' answer left, or still open 5 s after its answer, is closed with its Cancel/No/OK button and counted in Unanswered.
Imports System.Reflection

Public Class Ui
    Public Shared Answers As New Queue(Of Func(Of Form, Boolean))
    Public Shared Seen As New List(Of String)
    Public Shared Unanswered As New List(Of String)
    Private Shared Handled As New Dictionary(Of Form, DateTime)

    ''' <summary>Runs a call of the plug-in with a timer answering the forms it opens.</summary>
    Public Shared Sub Run(ByVal Action As Action)
        Dim Tmr As New Timer()
        Seen.Clear()
        Unanswered.Clear()
        Tmr.Interval = 50
        AddHandler Tmr.Tick, AddressOf Tick
        Tmr.Start()
        Try
            Action()
        Finally
            Tmr.Stop()
            Tmr.Dispose()
            Answers.Clear()
            Handled.Clear()
        End Try
    End Sub

    Private Shared Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        For Each Frm As Form In Handled.Keys.Where(Function(H) Not H.Visible).ToList()
            Handled.Remove(Frm) ' a form shown again (a dialog repeated after a refusal) is a new box
        Next
        For Each Frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Handled.ContainsKey(Frm) AndAlso Frm.Visible AndAlso Frm.Modal AndAlso (DateTime.Now - Handled(Frm)).TotalSeconds > 5 Then
                Unanswered.Add("still open: " & BoxText(Frm))
                Frm.DialogResult = DialogResult.Cancel ' Mono's Close keeps an earlier OK
            End If
            If Not Frm.Visible OrElse Handled.ContainsKey(Frm) OrElse Not (Frm.Modal OrElse Frm.GetType.Assembly Is GetType(mwMmpTools).Assembly) Then Continue For
            Handled(Frm) = DateTime.Now
            Dim Text As String = BoxText(Frm)
            Seen.Add(Text)
            If Answers.Count > 0 AndAlso Answers.Peek()(Frm) Then
                Answers.Dequeue()
            ElseIf Frm.Modal Then
                Unanswered.Add(Text)
                If Not (Click(Frm, "Cancel") OrElse Click(Frm, "No") OrElse Click(Frm, "OK")) Then Frm.Close()
            Else
                Handled.Remove(Frm)
            End If
        Next
    End Sub

    ''' <summary>The title and message of a message box, or the title of another form.</summary>
    Public Shared Function BoxText(ByVal Frm As Form) As String
        Dim Fld As FieldInfo = Frm.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        If Fld IsNot Nothing Then Return Frm.Text & ": " & CStr(Fld.GetValue(Frm))
        Dim Lbl As String = String.Join(" ", AllControls(Frm).OfType(Of Label).Select(Function(L) L.Text))
        Return Frm.Text & ": " & Lbl
    End Function

    Public Shared Function AllControls(ByVal Parent As Control) As List(Of Control)
        Dim Found As New List(Of Control)
        For Each Ctl As Control In Parent.Controls
            Found.Add(Ctl)
            Found.AddRange(AllControls(Ctl))
        Next
        Return Found
    End Function

    Public Shared Function Click(ByVal Frm As Form, ByVal Caption As String) As Boolean
        Dim Btn As Button = AllControls(Frm).OfType(Of Button).FirstOrDefault(Function(B) B.Text.Replace("&", "") = Caption)
        If Btn Is Nothing Then Return False
        StopThumbnails(Frm)
        Btn.PerformClick()
        Return True
    End Function

    ''' <summary>Clicks the button of that caption on the next box (a message box, or a form's OK/Cancel).</summary>
    Public Shared Sub Button(ByVal Caption As String)
        Answers.Enqueue(Function(F) Click(F, Caption))
    End Sub

    ''' <summary>Types the value into the next InputBox and clicks OK.</summary>
    Public Shared Sub Input(ByVal Value As String)
        Answers.Enqueue(Function(F)
                            AllControls(F).OfType(Of TextBox).First().Text = Value
                            Return Click(F, "OK")
                        End Function)
    End Sub

    ''' <summary>Types a full path into the next open or save file dialog and clicks Open or Save.</summary>
    Public Shared Sub File(ByVal FullPath As String)
        Answers.Enqueue(Function(F)
                            AllControls(F).OfType(Of ComboBox).First(Function(C) C.GetType Is GetType(ComboBox) AndAlso C.DropDownStyle = ComboBoxStyle.DropDown).Text = FullPath
                            Return Click(F, "Open") OrElse Click(F, "Save")
                        End Function)
    End Sub

    ''' <summary>Fills the next form of that type and clicks its button (OK unless given).</summary>
    Public Shared Sub Fill(Of T As Form)(ByVal Setter As Action(Of T), Optional ByVal Caption As String = "OK")
        Answers.Enqueue(Function(F)
                            If Not TypeOf F Is T Then Return False
                            Setter(DirectCast(F, T))
                            Return Click(F, Caption)
                        End Function)
    End Sub

    ''' <summary>Stops a Mono file dialog's thumbnail thread before a click closes the dialog: closing it while the
    ''' thread waits on this thread, holding its lock, deadlocks (it happens where the folder holds pictures).</summary>
    Public Shared Sub StopThumbnails(ByVal Frm As Form)
        Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        For Each View As Control In AllControls(Frm).Where(Function(C) C.GetType.Name = "MWFFileView")
            Dim Fld As FieldInfo = View.GetType.GetField("thumbCreator", Flags)
            Dim Creator As Object = If(Fld Is Nothing, Nothing, Fld.GetValue(View))
            If Creator Is Nothing Then Continue For
            Dim Lock As Object = Creator.GetType.GetField("lockobject", Flags).GetValue(Creator)
            Do Until Threading.Monitor.TryEnter(Lock, 20)
                Application.DoEvents()
            Loop
            Creator.GetType.GetField("stopped", Flags).SetValue(Creator, True)
            Threading.Monitor.Exit(Lock)
        Next
    End Sub
End Class
