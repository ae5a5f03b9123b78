''' <summary>
''' The folders the tests run the tool on: an installed folder, and a version folder beside a
''' folder for the tool.
''' </summary>
Public Module Fixture

    ''' <summary>
    ''' The endings of the four file databases and of the scripts that go with them.
    ''' </summary>
    Public ReadOnly Suffixes As String() = {"", "01", "02", "03"}

    ''' <summary>
    ''' An installed folder: the marker file, Configuration/Settings.xml, and labelprint.accdb to
    ''' labelprint03.accdb as SQLite files, each holding T070VerInf with a row '06'.
    ''' </summary>
    Public Function Installed(cpuMode As String, sqlType As String) As String
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "420107K01P01V01.exe"), "")
        Directory.CreateDirectory(Path.Combine(folder, "Configuration"))
        Dim settings As XElement =
            <Settings>
                <CPUMode><%= cpuMode %></CPUMode>
                <SQLType><%= sqlType %></SQLType>
                <ClientVersion>2.0.0</ClientVersion>
                <SqlServerDataSource>localhost</SqlServerDataSource>
                <SqlServerCatalog>patchtest</SqlServerCatalog>
                <SqlServerUserID>patchtest</SqlServerUserID>
                <SqlServerPass>patchtest</SqlServerPass>
            </Settings>
        settings.Save(Path.Combine(folder, "Configuration", "Settings.xml"))
        For Each suffix As String In Suffixes
            Sql(Database(folder, suffix), "create table T070VerInf (ver_sbt text, download_ver text, update_ver text)")
            Sql(Database(folder, suffix), "insert into T070VerInf values ('06', '2.0.0', '2.0.0')")
        Next
        Return folder
    End Function

    Public Function ClientVersion(installedFolder As String) As String
        Return XElement.Load(Path.Combine(installedFolder, "Configuration", "Settings.xml")).<ClientVersion>.Value
    End Function

    ''' <summary>
    ''' The ODBC connection string of labelprint{suffix}.accdb in the installed folder.
    ''' </summary>
    Public Function Database(installedFolder As String, suffix As String) As String
        Return "Driver=SQLite3;Database=" & Path.Combine(installedFolder, "labelprint" & suffix & ".accdb")
    End Function

    ''' <summary>
    ''' A version folder named name in a new folder for the tool: readme.txt, sqlcmd.vbs,
    ''' x64/lib64.dll, mscript.sql to mscript03.sql and UpBatchAl.bat.
    ''' </summary>
    Public Function Version(name As String) As String
        Dim folder As String = Path.Combine(NewFolder(), name)
        Directory.CreateDirectory(Path.Combine(folder, "x64"))
        File.WriteAllText(Path.Combine(folder, "x64", "lib64.dll"), "")
        File.WriteAllText(Path.Combine(folder, "readme.txt"), name)
        File.WriteAllText(Path.Combine(folder, "sqlcmd.vbs"), "")
        For Each suffix As String In Suffixes
            Script(folder, "mscript" & suffix & ".sql", "create table T100", "(name text)", "GO", "insert into T100 values ('ゆうパック" & suffix & "')", "GO",
                   "insert into NoSuchTable values (1)", "GO", "QUIT", "insert into T100 values ('after QUIT')", "GO")
        Next
        Batch(folder, "UpBatchAl.bat")
        Return folder
    End Function

    ''' <summary>
    ''' A script of these lines, in Shift-JIS.
    ''' </summary>
    Public Sub Script(folder As String, name As String, ParamArray lines As String())
        File.WriteAllText(Path.Combine(folder, name), String.Join(vbCrLf, lines) & vbCrLf, Encoding.GetEncoding("Shift-JIS"))
    End Sub

    ''' <summary>
    ''' A batch file, here a shell script, that writes its argument to its own path plus ".out".
    ''' </summary>
    Public Sub Batch(folder As String, name As String)
        Dim script As String = Path.Combine(folder, name)
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" > ""$0.out""" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
    End Sub

    ''' <summary>
    ''' Runs one statement through ODBC and returns the first column of its first row.
    ''' </summary>
    Public Function Sql(connectionString As String, statement As String) As Object
        Using connection As New OdbcConnection(connectionString)
            connection.Open()
            Return New OdbcCommand(statement, connection).ExecuteScalar()
        End Using
    End Function

End Module
