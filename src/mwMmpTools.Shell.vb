' Opens a web address or document with the desktop's handler (Mono's shell execute does not reach xdg-open).
Partial Public Class mwMmpTools
    Implements MapWindow.Interfaces.IPlugin

    Private Sub ShellOpen(ByVal Target As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start(New ProcessStartInfo("xdg-open", """" & Target & """") With {.UseShellExecute = False})
        Else
            Process.Start(Target)
        End If
    End Sub

End Class
