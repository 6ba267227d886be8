' Stand-in for MapWinGeoProc.DataManagement: deletes a shapefile or grid with its companion files.
Imports System.IO

Namespace MapWinGeoProc
    Public NotInheritable Class DataManagement
        Private Shared ReadOnly ShapefileParts As String() = {".shp", ".shx", ".dbf", ".prj", ".cpg", ".sbn", ".sbx", ".qix", ".mwsr", ".lbl"}
        Private Shared ReadOnly GridParts As String() = {".prj", ".hdr", ".mwleg"}

        Private Sub New()
        End Sub

        ''' <summary>Deletes the named file and the shapefile files beside it that share its name; True when none is left.</summary>
        Public Shared Function DeleteShapefile(ByVal FileName As String) As Boolean
            Return DeleteWith(FileName, ShapefileParts, FileName & ".xml")
        End Function

        ''' <summary>Deletes a grid file with its projection, header and legend files; True when none is left.</summary>
        Public Shared Function DeleteGrid(ByVal FileName As String) As Boolean
            Return DeleteWith(FileName, GridParts, FileName & ".aux.xml")
        End Function

        Private Shared Function DeleteWith(ByVal FileName As String, ByVal Exts As String(), ByVal Extra As String) As Boolean
            Dim ok As Boolean = True
            If String.IsNullOrEmpty(FileName) Then Return False
            Dim files As New List(Of String) From {FileName, Extra}
            For Each e As String In Exts
                files.Add(Path.ChangeExtension(FileName, e))
            Next
            For Each f As String In files
                Try
                    If File.Exists(f) Then File.Delete(f)
                Catch
                    ok = False
                End Try
            Next
            Return ok
        End Function
    End Class
End Namespace
