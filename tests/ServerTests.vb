Public Class ServerTests

    ''' <summary>
    ''' The database that Fixture.Installed's Settings.xml names, as the tool reaches it.
    ''' </summary>
    Private Const Server As String = "Driver={SQL Server};server=localhost;database=patchtest;uid=patchtest;pwd=patchtest"

    ''' <summary>
    ''' A server-database installation: sscript.sql runs against the server, which then holds
    ''' the version in row '06'.
    ''' </summary>
    <Fact>
    Public Sub SscriptRunsAgainstTheServerDatabase()
        Sql(Server, "drop table if exists T070VerInf, T200")
        Sql(Server, "create table T070VerInf (ver_sbt varchar(2), download_ver varchar(20), update_ver varchar(20))")
        Sql(Server, "insert into T070VerInf values ('06', '2.0.0', '2.0.0')")
        Dim installed As String = Fixture.Installed("x86", "1"), version As String = Fixture.Version("2.1.0")
        Script(version, "sscript.sql", "create table T200 (name varchar(20))", "GO", "insert into T200 values ('ゆうパック')", "GO")
        Run(Path.GetDirectoryName(version), installed, "Return", "Return", "Return", "Return")
        Assert.Equal("ゆうパック", Sql(Server, "select string_agg(name, ',') from T200"))
        Assert.Equal("2.1.0 2.1.0", Sql(Server, "select download_ver || ' ' || update_ver from T070VerInf where ver_sbt = '06'"))
        Assert.Contains("pwd=****;", File.ReadAllText(Path.Combine(installed, "yprverapp")))
    End Sub

End Class
