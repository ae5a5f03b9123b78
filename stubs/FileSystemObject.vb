' Stand-in for the Windows Scripting Runtime's Scripting.FileSystemObject (no COM here).
Namespace Scripting

    Public Class FileSystemObject

        Public Function FileExists(filePath As String) As Boolean
            Return File.Exists(Local(filePath))
        End Function

        ''' <summary>
        ''' Copies what source holds, sub-folders included, into destination, creating what is
        ''' missing and overwriting files that exist.
        ''' </summary>
        Public Sub CopyFolder(source As String, destination As String)
            source = Local(source)
            destination = Local(destination)
            Directory.CreateDirectory(destination)
            For Each sourceFile As String In Directory.GetFiles(source)
                File.Copy(sourceFile, Path.Combine(destination, Path.GetFileName(sourceFile)), True)
            Next
            For Each folder As String In Directory.GetDirectories(source)
                CopyFolder(folder, Path.Combine(destination, Path.GetFileName(folder)))
            Next
        End Sub

        ''' <summary>
        ''' A Windows path with this machine's separator.
        ''' </summary>
        Friend Shared Function Local(windowsPath As String) As String
            Return windowsPath.Replace("\"c, Path.DirectorySeparatorChar)
        End Function

    End Class

End Namespace
