''' <summary>
''' Checks that the plug-in adds its menus with the recalc item disabled, then makes a new project
''' with no unanswered boxes and a fields layer.
''' </summary>
Public Class SmokeTests
    <Fact>
    Public Sub BlankProjectIsMade()
        Using F As New Farm
            Assert.NotNull(F.Host.Menus("MMP Tools"))
            Assert.False(F.Host.Menus("Recalc and Relabel Fields").Enabled)
            Dim Prj As String = F.NewProject()
            Assert.Empty(Ui.Unanswered)
            Assert.True(File.Exists(Prj), String.Join(" | ", Ui.Seen))
            ' The layer may be named in either case; a negative handle means it was not found, and
            ' the boxes seen become the failure message.
            Assert.True(F.Handle("Fields") >= 0 Or F.Handle("fields") >= 0, String.Join(" | ", Ui.Seen))
        End Using
    End Sub
End Class
