' Stand-in for ComponentAce ZipForge (commercial, not served): only the members Form1 calls,
' handing on to System.IO.Compression.
Imports System.IO.Compression

Namespace ComponentAce.Compression.ZipForge
    Public Class ZipForge
        Private zipArchivo As ZipArchive
        Private strRutaZip As String
        Public Property FileName As String
        Public Property BaseDir As String

        Public Sub OpenArchive(ByVal modo As FileMode)
            strRutaZip = Path.GetFullPath(FileName)
            zipArchivo = New ZipArchive(New FileStream(strRutaZip, modo), ZipArchiveMode.Create)
        End Sub

        ''' <summary>Adds one file, named relative to BaseDir; the archive never adds itself.</summary>
        Public Sub AddFiles(ByVal strArchivo As String)
            Dim strCompleto As String = Path.GetFullPath(strArchivo)
            If strCompleto = strRutaZip Then Exit Sub
            Dim strNombre As String = strCompleto
            Dim strBase As String = Path.GetFullPath(BaseDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            If strCompleto.StartsWith(strBase) Then strNombre = strCompleto.Substring(strBase.Length)
            zipArchivo.CreateEntryFromFile(strCompleto, strNombre.Replace("\", "/"))
        End Sub

        Public Sub CloseArchive()
            If zipArchivo IsNot Nothing Then zipArchivo.Dispose()
            zipArchivo = Nothing
        End Sub
    End Class
End Namespace
