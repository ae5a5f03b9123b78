Public Class StartTests

    <Fact>
    Public Sub CancelAtTheFirstDialogEndsWithNothingChanged()
        Dim installed As String = NewFolder(), toolFolder As String = NewFolder()
        File.WriteAllText(Path.Combine(installed, "420107K01P01V01.exe"), "")
        Directory.CreateDirectory(Path.Combine(toolFolder, "2.1.0"))
        Dim before As String = Snapshot(installed)
        Run(toolFolder, installed, "Escape")
        Assert.Equal(before, Snapshot(installed))
    End Sub

End Class
