''' <summary>
''' Cancelling the tool's first dialog must end the tool and leave every file in the installed
''' folder unchanged.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub CancelAtTheFirstDialogEndsWithNothingChanged()
        Dim installed As String = Fixture.Installed("x86", "0"), version As String = Fixture.Version("2.1.0")
        Dim before As String = Snapshot(installed)
        ' Run also fails unless the tool exits after this single key has been used.
        Run(Path.GetDirectoryName(version), installed, "Escape")
        Assert.Equal(before, Snapshot(installed))
    End Sub

End Class
