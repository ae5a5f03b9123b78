<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built tool as its users do and answers its dialogs with xdotool.
''' </summary>
Public Module Tool

    ''' <summary>
    ''' A new empty folder under the system's temporary folder.
    ''' </summary>
    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Copies App.exe and what the build put beside it into toolFolder, starts "mono App.exe"
    ''' in the installed folder and presses keys(0), keys(1), … one at each dialog that opens
    ''' ("Return" is OK, "Escape" Cancel). Fails unless every key was used and the tool ended.
    ''' </summary>
    Public Sub Run(toolFolder As String, installed As String, ParamArray keys As String())
        For Each built As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim name As String = Path.GetFileName(built)
            If name.StartsWith("App.") OrElse name.StartsWith("Stubs.") Then File.Copy(built, Path.Combine(toolFolder, name))
        Next
        Dim tool As Process = Process.Start(New ProcessStartInfo("mono", Path.Combine(toolFolder, "App.exe")) With {.WorkingDirectory = installed, .UseShellExecute = False})
        Dim seen As New HashSet(Of String)
        Dim answered As Integer = 0
        Dim deadline As Date = Date.Now.AddSeconds(60)
        While Not tool.HasExited AndAlso Date.Now < deadline
            If Windows().Except(seen).Any() Then
                ' A dialog maps its form and its buttons one by one: let it settle first.
                Thread.Sleep(700)
                seen.UnionWith(Windows())
                If answered = keys.Length Then Exit While
                Xdotool("key " & keys(answered))
                answered += 1
            End If
            Thread.Sleep(200)
        End While
        Dim ended As Boolean = tool.WaitForExit(5000)
        If Not ended Then tool.Kill()
        Assert.True(ended, "the tool did not end after " & answered & " dialogs")
        Assert.Equal(keys.Length, answered)
    End Sub

    ''' <summary>
    ''' Each file under folder with its content, to compare a folder before and after a run.
    ''' </summary>
    Public Function Snapshot(folder As String) As String
        Return String.Join(vbLf, Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(Function(f) f).Select(Function(f) f & ":" & Convert.ToBase64String(File.ReadAllBytes(f))))
    End Function

    Private Function Windows() As String()
        Return Xdotool("search --onlyvisible --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Xdotool(arguments As String) As String
        Dim command As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim output As String = command.StandardOutput.ReadToEnd()
        command.WaitForExit()
        Return output
    End Function

End Module
