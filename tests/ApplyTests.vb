Public Class ApplyTests

    ''' <summary>
    ''' A version applied to a file-database installation through the folder picker: copy,
    ''' scripts, UpBatchAl.bat, the recorded version, the tidy-up and the trace log.
    ''' </summary>
    <Fact>
    Public Sub WholeRunAppliesTheVersionToTheFileDatabases()
        Dim installed As String = Fixture.Installed("x86", "0"), version As String = Fixture.Version("2.1.0")
        Dim log As String = Path.Combine(installed, "yprverapp")
        File.WriteAllText(log, New String("x"c, 1048576))
        Run(Path.GetDirectoryName(version), installed, "Return", "Return", "Return", "Return")

        Assert.Equal("2.1.0", File.ReadAllText(Path.Combine(installed, "readme.txt")))
        For Each suffix As String In Suffixes
            Assert.Equal("ゆうパック" & suffix, Sql(Database(installed, suffix), "select group_concat(name) from T100"))
        Next
        Assert.Equal("0", File.ReadAllText(Path.Combine(installed, "UpBatchAl.bat.out")).Trim())
        Assert.False(File.Exists(Path.Combine(installed, "UpBatch.bat.out")))
        Assert.Equal("2.1.0 2.1.0", Sql(Database(installed, ""), "select download_ver || ' ' || update_ver from T070VerInf where ver_sbt = '06'"))
        Assert.Equal("2.1.0", ClientVersion(installed))
        Assert.False(Directory.Exists(Path.Combine(installed, "x64")))
        For Each copied As String In {"UpBatchAl.bat", "sqlcmd.vbs", "mscript.sql", "mscript01.sql", "mscript02.sql", "mscript03.sql"}
            Assert.False(File.Exists(Path.Combine(installed, copied)), copied)
        Next

        Assert.Equal(1048576, New FileInfo(log & "2").Length)
        Dim logged As String = File.ReadAllText(log)
        Assert.StartsWith("差分適用:----------------------Start", logged)
        Assert.Contains("差分適用:----------------------End ", logged)
        Assert.Contains("Database Password=****" & Environment.NewLine, logged)
        Assert.Contains("insert into T100 values ('ゆうパック03')" & Environment.NewLine & "-> 1 record processing", logged)
        Assert.Contains("insert into NoSuchTable values (1)" & Environment.NewLine & "-> Command failure", logged)
        Assert.DoesNotContain("after QUIT", logged)
    End Sub

    <Fact>
    Public Sub X64ModeCopiesOnlyTheX64Content()
        Dim installed As String = Fixture.Installed("x64", "0"), version As String = Fixture.Version("2.1.0")
        Run(Path.GetDirectoryName(version), installed, "Return", "Return", "Return", "Return")
        Assert.True(File.Exists(Path.Combine(installed, "lib64.dll")))
        Assert.False(File.Exists(Path.Combine(installed, "readme.txt")))
        Assert.False(Directory.Exists(Path.Combine(installed, "x64")))
        Assert.Equal("2.1.0", ClientVersion(installed))
    End Sub

    ''' <summary>
    ''' Rollback: a script missing from the version, or a database missing from the installed
    ''' folder, so UpBatch.bat rolls back with the SQLType.
    ''' </summary>
    <Theory>
    <InlineData("mscript01.sql")>
    <InlineData("labelprint02.accdb")>
    Public Sub AMissingScriptOrDatabaseRunsUpBatch(missing As String)
        Dim installed As String = Fixture.Installed("x86", "0"), version As String = Fixture.Version("2.1.0")
        File.Delete(Path.Combine(version, missing))
        File.Delete(Path.Combine(installed, missing))
        Batch(version, "UpBatch.bat")
        Run(Path.GetDirectoryName(version), installed, "Return", "Return", "Return", "Return")
        Assert.Equal("0", File.ReadAllText(Path.Combine(installed, "UpBatch.bat.out")).Trim())
    End Sub

    ''' <summary>
    ''' A version name other than digits and dots, Cancel at the folder picker, and a
    ''' copy that fails (x64 mode, the version without x64/) each end the tool at its fourth dialog
    ''' with the installed folder as it was.
    ''' </summary>
    <Theory>
    <InlineData("v2.1", "x86", "Return")>
    <InlineData("2.1.0", "x86", "Escape")>
    <InlineData("2.1.0", "x64", "Return")>
    Public Sub RefusedRunsChangeNothing(versionName As String, cpuMode As String, pickerKey As String)
        Dim installed As String = Fixture.Installed(cpuMode, "0"), version As String = Fixture.Version(versionName)
        Directory.Delete(Path.Combine(version, "x64"), True)
        Dim before As String = Snapshot(installed)
        Run(Path.GetDirectoryName(version), installed, "Return", "Return", pickerKey, "Return")
        Assert.Equal(before, Snapshot(installed))
    End Sub

End Class
