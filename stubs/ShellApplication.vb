' Stand-in for the Windows shell's Shell.Application (no COM here). Its class is not named Shell:
' a namespace Shell would hide Visual Basic's Shell function from the tool.
<ProgId("Shell.Application")>
Public Class ShellApplication

    ''' <summary>
    ''' A folder picker that starts at the current directory: the chosen folder, or Nothing when
    ''' it is cancelled.
    ''' </summary>
    Public Function BrowseForFolder(hwnd As Object, title As String, options As Object) As Object
        Using picker As New FolderBrowserDialog With {.Description = title, .SelectedPath = Directory.GetCurrentDirectory()}
            If picker.ShowDialog() <> DialogResult.OK Then Return Nothing
            Return New Folder With {.Self = New FolderItem With {.Path = picker.SelectedPath}}
        End Using
    End Function

    Public Class Folder
        Public Property Self As FolderItem
    End Class

    Public Class FolderItem
        Public Property Path As String
    End Class

End Class
