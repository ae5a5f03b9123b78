' Applies a patch to an installed application: after the user confirms, it locates the install
' folder, copies the version-named patch folder that sits beside this tool over it, runs the
' patch's SQL scripts against the configured database, then records the new version and deletes
' the patch's helper files. main drives the steps in a fixed order, and each later step reads
' Shared fields set by an earlier one, such as the install path, patch version, SQL type and
' settings path. Database work shares one ADO connection held in a Shared field across Connection,
' DBUpdate and the callers that close it. Unexpected errors show a message box and end the process
' with End, so no step returns a failure to main. Trace output goes to a size-capped log file in
' the install folder.
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions

''' <summary>
''' All members are Shared, and main is the STA entry point.
''' </summary>
Public Class MainClass

#Region "定数宣言"
    ''' <summary>
    ''' These values are matched against the CPUMode element of Settings.xml; x64 is also the name
    ''' of the patch subfolder copied in 64-bit mode and of the folder removed from the install
    ''' folder.
    ''' </summary>
    Private Const CPUMode_x86 As String = "x86"
    Private Const CPUMode_x64 As String = "x64"
#End Region

#Region "変数宣言"
    ''' <summary>
    ''' Stays x86 unless CopyFile finds x64 in Settings.xml, and it decides which patch folder gets
    ''' copied.
    ''' </summary>
    Private Shared CPUMode As String = CPUMode_x86
    ''' <summary>
    ''' Install folder chosen by GetFolderPath; every later path, including the trace log, is built
    ''' from it, so GetFolderPath must run first.
    ''' </summary>
    Private Shared strFolderPath As String
    ''' <summary>
    ''' Set by CopyFile from the patch folder it finds; the folder name must consist of digits and
    ''' dots and is later written to the database and to ClientVersion.
    ''' </summary>
    Private Shared SetupFolderpath As String
    Private Shared SetupFolderVer As String

    ''' <summary>
    ''' Created by Connection and closed or released by RunUpBatch, EndProcess or the error paths;
    ''' only one connection is held at a time.
    ''' </summary>
    Private Shared Conn As Object
    ''' <summary>
    ''' Holds the last connection string built by Connection; DBUpdate logs it with passwords
    ''' masked.
    ''' </summary>
    Private Shared Conn_String As String = String.Empty
    Private Shared Rs As Object
    ''' <summary>
    ''' Settings.xml path, set in RunUpBatch and reused by EndProcess to save the new version.
    ''' </summary>
    Private Shared Config As String


    Private Shared xmlDocument As Xml.XmlDocument
    Private Shared xmlNodeList As Xml.XmlNodeList
    ''' <summary>
    ''' Read from Settings.xml in RunUpBatch: "0" selects the Access databases and any other value
    ''' selects SQL Server; EndProcess reuses it.
    ''' </summary>
    Private Shared SQLType As String
    ''' <summary>
    ''' Set when a connection or script pass fails; it makes RunUpBatch run UpBatch.bat and
    ''' EndProcess close the connection.
    ''' </summary>
    Private Shared DBUpdateNGFlg As Boolean = False
#End Region

#Region "定数宣言"
    ''' <summary>
    ''' Serves both as the retry count of the delete helpers and as their sleep in milliseconds
    ''' between attempts.
    ''' </summary>
    Private Const RETRY_LIMIT As Integer = 100
    ''' <summary>
    ''' The first name is the log being written; the second holds the previous contents after a
    ''' rotation.
    ''' </summary>
    Private Const _FILE_NAME As String = "yprverapp"
    Private Const _FILE_NAME2 As String = "yprverapp2"
    Private Const LOG_BOUNDARY As String = "====================  "
    Private Const LOG_BOUNDARY2 As String = "  ===================="
    ''' <summary>
    ''' 1 MiB; once the log reaches this size, it is rotated before the next write.
    ''' </summary>
    Private Const MAXFILESIZE As Integer = 1048576
#End Region

    'メイン処理
    <System.STAThread()>
    Public Shared Sub main()
        ' Order matters: later steps read fields set by earlier ones (strFolderPath,
        ' SetupFolderVer, CPUMode, Config, SQLType), and any step may end the process itself.
        StartProcess()
        GetFolderPath()
        CopyFile()
        RunUpBatch()
        EndProcess()
    End Sub

    'スタート処理
    Public Shared Sub StartProcess()
        Try
            ' Only Cancel stops the run; any other answer falls through and main continues.
            Dim res As DialogResult = MsgBox("差分ファイルの適用を行います。よろしいですか？" & vbCrLf & vbCrLf & "※ゆうプリRを終了した状態で開始して下さい※", MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "ゆうプリR")
            If res = DialogResult.Yes Then
            ElseIf res = DialogResult.Cancel Then
                End
            End If
        Catch ex As Exception
            MsgBox("※異常終了※　差分ファイルの適用に失敗しました。", MsgBoxStyle.Critical, "ゆうプリR")
            End
        End Try
    End Sub

    'フォルダパス取得
    Public Shared Sub GetFolderPath()
        Dim objShell As Object
        Dim objFolder As Object
        Dim oFileSystemObject As Object
        Try
            ' This default is kept when the application executable is found there; otherwise the
            ' user is asked to pick the folder.
            strFolderPath = "C:\ゆうプリR"

            oFileSystemObject = CreateObject("Scripting.FileSystemObject")
            If oFileSystemObject.FileExists(strFolderPath & "\420107K01P01V01.exe") Then
            Else
                MsgBox("ゆうプリRのインストール先が変更されています。" & vbCrLf & _
                "インストールしたフォルダを選択して下さい。", MsgBoxStyle.Information, "ゆうプリR")

                objShell = CreateObject("Shell.Application")
                ' BrowseForFolder returns Nothing when the dialog is cancelled, and the path is
                ' then set to empty.
                objFolder = objShell.BrowseForFolder(0, "ゆうプリRのインストールフォルダを選択して下さい。", 0)
                oFileSystemObject = Nothing

                If Not objFolder Is Nothing Then
                    strFolderPath = objFolder.Self.Path
                Else
                    strFolderPath = String.Empty
                End If

                objShell = Nothing

            End If
        Catch ex As Exception
            '失敗
            MsgBox("※異常終了※　差分ファイルの適用に失敗しました。", MsgBoxStyle.Critical, "ゆうプリR")
            End
        End Try
    End Sub

    'ファイルコピー処理
    Public Shared Sub CopyFile()

        Dim filePath As String
        Dim setupB As Boolean = False
        Dim strFind As String = "*"
        Dim oFileSystemObject As Object
        Dim xmlDocument As New Xml.XmlDocument
        Dim xmlNodeList As Xml.XmlNodeList
        Dim di As IO.DirectoryInfo
        Try
            '「ゆうプリR」が正常にインストールされているかチェック
            oFileSystemObject = CreateObject("Scripting.FileSystemObject")
            ' The check is repeated because the user may have picked a folder without the
            ' executable.
            If Not (oFileSystemObject.FileExists(strFolderPath & "\420107K01P01V01.exe")) Then
                MsgBox("ゆうプリRが見つかりませんでした。" & vbCrLf & _
                         "処理を中断します。", MsgBoxStyle.Exclamation, "ゆうプリR")
                oFileSystemObject = Nothing

                End
            End If

            '実行ファイルパス取得
            filePath = System.Reflection.Assembly.GetExecutingAssembly.Location

            '実行ファイルディレクトリ取得
            ' Folder of the running tool, e.g. C:\work\patch.exe gives C:\work.
            Dim myPath As String = Left(filePath, InStrRev(filePath, Path.DirectorySeparatorChar) - 1)


            ' Only the top-level subfolders of this tool's own folder are scanned; if several
            ' exist, the last one enumerated becomes the patch folder, since each pass overwrites
            ' SetupFolderVer and SetupFolderpath.
            Dim dirInfo As New IO.DirectoryInfo(myPath)
            Dim dirs As IO.DirectoryInfo() = dirInfo.GetDirectories(strFind, IO.SearchOption.TopDirectoryOnly)

            '差分フォルダのチェック
            For Each di In dirs
                setupB = True

                '差分フォルダのバージョンを変数へ格納
                SetupFolderVer = di.Name

                '差分フォルダのフルパスを変数へ格納
                SetupFolderpath = di.FullName

            Next

            oFileSystemObject = CreateObject("Scripting.FileSystemObject")

            If (setupB) Then
                'フォルダ存在
            Else
                MsgBox("差分フォルダが存在しません。" & vbCrLf & _
                         "ファイルの解凍が正しく行われているか確認して下さい。", MsgBoxStyle.Exclamation, "ゆうプリR")
                oFileSystemObject = Nothing

                End
            End If

            ' For example, a folder named 1.2.0 passes, while v1.2 or 1.2_fix is rejected and the
            ' run ends.
            If (IsVersionName(SetupFolderVer)) Then
                'バリデーション問題なし
            Else
                MsgBox("差分フォルダが存在しません。" & vbCrLf & _
                         "ファイルの解凍が正しく行われているか確認して下さい。", MsgBoxStyle.Exclamation, "ゆうプリR")
                End
            End If

            'FolderName(F:\ゆうプリR\x64) が存在している場合に削除される。
            If System.IO.Directory.Exists(Path.Combine(strFolderPath, CPUMode_x64)) Then
                ' Leftovers from an earlier run are removed before copying; DeleteDirectory and
                ' DeleteFile retry while files are locked.
                DeleteDirectory(Path.Combine(strFolderPath, CPUMode_x64))
            End If

            DeleteFile(Path.Combine(strFolderPath, "UpBatch.bat"))

        Catch ex As Exception
            MsgBox("※異常終了※　差分ファイルの適用に失敗しました。", MsgBoxStyle.Critical, "ゆうプリR")
            End
        End Try

        Try
            ' The list is requested before Load and read only after it; when the CPUMode element
            ' is missing or not exactly x64, the default x86 stays.
            xmlNodeList = xmlDocument.GetElementsByTagName("CPUMode")

            xmlDocument.Load(Path.Combine(strFolderPath, "Configuration", "Settings.xml"))
            If xmlNodeList.Count > 0 AndAlso xmlNodeList.Item(0).InnerText.Equals(CPUMode_x64) Then
                CPUMode = CPUMode_x64
            End If

            If CPUMode = CPUMode_x64 Then
                ' In x64 mode only the patch's x64 subfolder is copied over the install folder;
                ' otherwise the whole patch folder is copied, including any x64 subfolder, which
                ' then lands in the install folder and is deleted by EndProcess. CopyFolder
                ' overwrites existing files by default.
                oFileSystemObject.CopyFolder(SetupFolderpath & "\x64", strFolderPath)
            Else
                oFileSystemObject.CopyFolder(SetupFolderpath, strFolderPath)
            End If

            oFileSystemObject = Nothing

        Catch ex As Exception
            ' After a copy failure, the x64 folder and UpBatch.bat are removed before ending;
            ' other files already copied stay in place.
            MsgBox("ファイルのコピーに失敗しました。" & vbCrLf & _
                 "ゆうプリRが終了されていることを確認して下さい。",
                 MsgBoxStyle.Exclamation, "ゆうプリR")

            If System.IO.Directory.Exists(Path.Combine(strFolderPath, CPUMode_x64)) Then
                DeleteDirectory(Path.Combine(strFolderPath, CPUMode_x64))
            End If

            DeleteFile(Path.Combine(strFolderPath, "UpBatch.bat"))

            End
        End Try

    End Sub

    'UpBatch実行処理
    Public Shared Sub RunUpBatch()
        Dim fname1 As String = "UpBatch.bat"
        Dim fname2 As String = "UpBatchAl.bat"

        Dim fname3 As String = "Settings.xml"
        Dim fpass3 As String = "Configuration"

        Dim xmlDocument As New Xml.XmlDocument
        Dim iMax As Integer = 0

        Try
            'configフォルダのXmlパスを設定。
            Config = Path.Combine(Path.Combine(strFolderPath, fpass3), fname3)

            'xml読込 
            If Not (File.Exists(Config)) Then
                MsgBox("ゆうプリRが見つかりませんでした。" & vbCrLf & _
                         "処理を中断します。", MsgBoxStyle.Exclamation, "ゆうプリR")

                End
            End If

            'xmlのロード
            xmlDocument.Load(Config)
            ' Item(0) throws when SQLType is missing, which lands in the catch below and ends the
            ' run.
            SQLType = xmlDocument.GetElementsByTagName("SQLType").Item(0).InnerText

            ' Database passes run only when mscript.sql was copied in; otherwise only
            ' UpBatchAl.bat may run.
            If (File.Exists(Path.Combine(strFolderPath, "mscript.sql"))) Then

                If SQLType.Equals("0") Then
                    ' Access mode runs four passes (indexes 0 to 3), one per database file and
                    ' script; any other type runs a single pass 0 against SQL Server with
                    ' sscript.sql.
                    iMax = 3
                End If

                For i As Integer = 0 To iMax
                    ' Each pass opens its own connection, runs its script and closes it. The first
                    ' failure stops the remaining passes, so a failure at pass 2 leaves pass 3
                    ' unrun.
                    If Connection(SQLType, i, False) = False Then
                        DBUpdateNGFlg = True
                        Exit For
                    End If

                    If DBUpdate(SQLType, i) = False Then
                        DBUpdateNGFlg = True
                        Exit For
                    End If

                    'DBクローズ
                    Conn.Close()
                    Conn = Nothing

                Next

                'DBロールバック
                If DBUpdateNGFlg = True And File.Exists(Path.Combine(strFolderPath, fname1)) Then
                    'UpBatch実行
                    Shell(Path.Combine(strFolderPath, fname1) & " " & SQLType, AppWinStyle.MinimizedFocus, True)
                    ' The Shell call above waits for the batch to exit before this pause; that
                    ' batch runs only after a failed pass and receives SQLType as its argument.
                    Thread.Sleep(300)
                End If
            End If

            ' UpBatchAl.bat runs whenever it is present, whether the scripts ran, failed or were
            ' skipped.
            If (File.Exists(Path.Combine(strFolderPath, fname2))) Then
                'UpBatchAl実行
                Shell(Path.Combine(strFolderPath, fname2) & " " & SQLType, AppWinStyle.MinimizedFocus, True)
                Thread.Sleep(300)
            End If
        Catch ex As Exception
            MsgBox("※異常終了※　差分ファイルの適用に失敗しました。", MsgBoxStyle.Critical, "ゆうプリR")
            End
        End Try

    End Sub

    'エンド処理
    Public Shared Sub EndProcess()
        Try

            ' Index 0 with the test flag opens the first database and writes SetupFolderVer into
            ' T070VerInf; a failure there only sets the flag, so the version is still saved to
            ' Settings.xml below.
            Dim result As Boolean = Connection(SQLType, 0, True)
            If result = False Then
                DBUpdateNGFlg = True
            End If


            If DBUpdateNGFlg = True Then
                Conn.Close()
                Conn = Nothing

                Rs.Close()
                Rs = Nothing
            End If

            ' Config is reloaded fresh so that ClientVersion takes the folder name of the applied
            ' patch, for example 1.2.0.
            xmlDocument = New XmlDocument
            xmlDocument.Load(Config)

            xmlNodeList = xmlDocument.GetElementsByTagName("ClientVersion")

            '更新するバージョンをセット
            xmlNodeList(0).InnerText = SetupFolderVer

            'xmlを保存
            xmlDocument.Save(Config)

            '.\ゆうプリR\x64 ⇒ ゆうプリR\x64が存在している場合に削除される。
            If System.IO.Directory.Exists(Path.Combine(strFolderPath, CPUMode_x64)) Then
                DeleteDirectory(Path.Combine(strFolderPath, CPUMode_x64))
            End If

            '.\ゆうプリR\UpBatch.bat
            '.\ゆうプリR\UpBatchAl.bat
            '.\ゆうプリR\sqlcmd.vbs
            '.\ゆうプリR\mscript.sql
            '.\ゆうプリR\mscript01.sql
            '.\ゆうプリR\mscript02.sql
            '.\ゆうプリR\mscript03.sql
            DeleteFile(Path.Combine(strFolderPath, "UpBatch.bat"))
            ' File.Delete does not fail on a missing file, so helper files the patch never shipped
            ' are passed over quietly.
            DeleteFile(Path.Combine(strFolderPath, "UpBatchAl.bat"))
            DeleteFile(Path.Combine(strFolderPath, "sqlcmd.vbs"))
            DeleteFile(Path.Combine(strFolderPath, "mscript.sql"))
            DeleteFile(Path.Combine(strFolderPath, "mscript01.sql"))
            DeleteFile(Path.Combine(strFolderPath, "mscript02.sql"))
            DeleteFile(Path.Combine(strFolderPath, "mscript03.sql"))
            DeleteFile(Path.Combine(strFolderPath, "sscript.sql"))

        Catch ex As Exception
            MsgBox("※異常終了※　差分ファイルの適用に失敗しました。", MsgBoxStyle.Critical, "ゆうプリR")
            End
        End Try


        '完了メッセージ表示
        MsgBox("差分ファイルの適用が完了しました。", MsgBoxStyle.Information, "ゆうプリR")
        End

    End Sub

    'MDB接続チェック
    Private Shared Function Connection(ByVal SQLType As String, ByVal passIndex As Integer, ByVal ConnTestFlg As Boolean) As Boolean
        ' Returns True once the connection opens, even if the version update below fails, because
        ' that inner failure is only logged.
        Dim ret As Boolean = False

        Dim file_name As String = String.Empty
        Dim CONNECT_PROVIDER As String = "Provider=Microsoft.ACE.OLEDB.12.0; Data Source="
        Dim CONNECT_PROVIDER_Password As String = ";Jet OLEDB:Database Password=YOUR_DB_PASSWORD"
        Dim Connt_string_SQL As String = String.Empty

        Dim SqlServerDataSource As String
        Dim SqlServerCatalog As String
        Dim SqlServerUserID As String
        Dim SqlServerPass As String

        Dim xmlDocument As New Xml.XmlDocument
        Try
            file_name = String.Empty

            Dim ret2 As Integer = 0

            Conn = CreateObject("ADODB.Connection")
            Rs = CreateObject("ADODB.Recordset")

            ' The index picks the Access file in the install folder; for example, 2 gives
            ' labelprint02.accdb, and an out-of-range index leaves an empty name, so the open
            ' fails and False is returned.
            If SQLType.Equals("0") Then
                Select Case passIndex
                    Case 0 : file_name = "labelprint.accdb"
                    Case 1 : file_name = "labelprint01.accdb"
                    Case 2 : file_name = "labelprint02.accdb"
                    Case 3 : file_name = "labelprint03.accdb"
                    Case Else : file_name = String.Empty
                End Select

                Conn_String = CONNECT_PROVIDER & strFolderPath & "\" & file_name & CONNECT_PROVIDER_Password
            Else
                ' Server, catalog, user and password come from Settings.xml; a missing element
                ' throws and the function returns False.
                xmlDocument.Load(Path.Combine(strFolderPath, "Configuration", "Settings.xml"))
                SqlServerDataSource = xmlDocument.GetElementsByTagName("SqlServerDataSource").Item(0).InnerText
                SqlServerCatalog = xmlDocument.GetElementsByTagName("SqlServerCatalog").Item(0).InnerText
                SqlServerUserID = xmlDocument.GetElementsByTagName("SqlServerUserID").Item(0).InnerText
                SqlServerPass = xmlDocument.GetElementsByTagName("SqlServerPass").Item(0).InnerText

                Conn_String = "Driver={SQL Server}; server=" & SqlServerDataSource & "; database=" & _
                            SqlServerCatalog & "; uid=" & SqlServerUserID & "; pwd=" & SqlServerPass & ";"
            End If


            Conn.Open(Conn_String)

            'Executeコマンド実施が正常かチェック
            Try
                ' Only the EndProcess call (index 0, flag True) runs the version update; calls
                ' from RunUpBatch only open the connection.
                If passIndex = 0 And ConnTestFlg = True Then

                    Connt_string_SQL = "update T070VerInf set download_ver = '" & SetupFolderVer & "',update_ver ='" & SetupFolderVer & "' where ver_sbt = '06'"

                    WriteTraceDBLog("Execute ", "")
                    WriteTraceDBLog(Connt_string_SQL, "")
                    Conn.Execute(Connt_string_SQL, ret2)
                    ' ret2 receives the affected-record count; ADO reports -1 for commands with no
                    ' count, which is logged as completed.
                    If ret2 >= 0 Then
                        WriteTraceDBLog("-> ", ret2.ToString + " record processing")
                        WriteTraceDBLog("", "")
                    Else
                        WriteTraceDBLog("-> ", "The command was completed.")
                        WriteTraceDBLog("", "")
                    End If

                End If
            Catch ex As Exception
                WriteTraceDBLog("-> ", "Command failure")
                WriteTraceDBLog("", "")
            End Try

            ret = True

        Catch ex As Exception
            ' Only what is open can be closed (State 0 is adStateClosed).
            If Conn.State <> 0 Then
                Conn.Close()
            End If
            ' Conn and Rs are released here, so callers see Nothing after a failed open.
            Conn = Nothing

            If Rs.State <> 0 Then
                Rs.Close()
            End If
            Rs = Nothing
        End Try

        Return ret

    End Function

    'DB更新
    Private Shared Function DBUpdate(ByVal SQLType As String, ByVal passIndex As Integer) As Boolean
        ' Runs the script for this pass over the connection opened by Connection; True means the
        ' file was read through, not that every batch succeeded.
        Dim ret As Boolean = False

        Dim strLine As String

        Dim file_name As String = String.Empty
        Dim Connt_string_SQL As String = String.Empty
        Dim Connt_string_KEY As String = String.Empty

        Dim file_name_mdb As String = "mscript.sql"
        Dim file_name_mdb01 As String = "mscript01.sql"
        Dim file_name_mdb02 As String = "mscript02.sql"
        Dim file_name_mdb03 As String = "mscript03.sql"

        Dim file_name_sql As String = "sscript.sql"

        Try
            file_name = String.Empty
            Connt_string_SQL = String.Empty
            Connt_string_KEY = String.Empty

            If passIndex = 0 Then
                WriteTraceDBLog("差分適用:", "----------------------Start----------------------   ")
            End If

            ' For Access, indexes 0 to 3 map to mscript.sql through mscript03.sql; any other SQL
            ' type always uses sscript.sql.
            If SQLType.Equals("0") Then
                WriteTraceDBLog("mdb", "")
                Select Case passIndex
                    Case 0 : file_name = file_name_mdb
                    Case 1 : file_name = file_name_mdb01
                    Case 2 : file_name = file_name_mdb02
                    Case 3 : file_name = file_name_mdb03
                    Case Else : file_name = String.Empty
                End Select
            Else
                WriteTraceDBLog("sql", "")
                file_name = file_name_sql
            End If

            ' Password values are masked before logging; for example, "uid=u; pwd=abc;" becomes
            ' "uid=u; pwd=****;".
            WriteTraceDBLog(Regex.Replace(Conn_String, "(pwd=|Password=)[^;]*", "$1****", RegexOptions.IgnoreCase), "")
            ' Scripts are read as Shift-JIS.
            Dim objReader As StreamReader = New StreamReader(Path.Combine(strFolderPath, file_name), System.Text.Encoding.GetEncoding("Shift-JIS"))
            Try
                Connt_string_SQL = String.Empty
                Connt_string_KEY = String.Empty
                ' Lines are joined with CRLF into one batch until a line that is GO (any case,
                ' surrounding spaces ignored) sends it; text after the last GO is never executed.
                While objReader.Peek() > -1
                    strLine = objReader.ReadLine()

                    Dim ret2 As Integer = 0

                    If strLine.Trim.ToUpper = "GO" Then
                        Try
                            WriteTraceDBLog("Execute ", "")
                            WriteTraceDBLog(Connt_string_SQL, "")
                            Conn.Execute(Connt_string_SQL, ret2)
                            If ret2 >= 0 Then
                                WriteTraceDBLog("-> ", ret2.ToString + " record processing")
                                WriteTraceDBLog("", "")
                            Else
                                WriteTraceDBLog("-> ", "The command was completed.")
                                WriteTraceDBLog("", "")
                            End If
                        Catch ex As Exception
                            ' A failing batch is logged and skipped, and later batches still run.
                            WriteTraceDBLog("-> ", "Command failure")
                            WriteTraceDBLog("", "")
                        End Try

                        Connt_string_SQL = String.Empty
                        Connt_string_KEY = String.Empty
                    ElseIf strLine.Trim.ToUpper = "QUIT" Then
                        ' QUIT stops reading, and any batch still pending is dropped.
                        Exit While
                    Else
                        Connt_string_SQL = Connt_string_SQL & Connt_string_KEY & strLine
                        Connt_string_KEY = vbCrLf
                    End If
                End While

            Catch ex As Exception
                ' Read errors surface as a generic exception, so the outer catch closes the
                ' connection and returns False.
                Throw New Exception("DBUpdate:sql失敗")
            Finally
                objReader.Close()
            End Try



            ' The end marker follows the single SQL Server pass (type "1") or the last Access
            ' pass.
            If SQLType.Equals("1") Or passIndex = 3 Then
                WriteTraceDBLog("差分適用:", "----------------------End ----------------------   ")
            End If

            ret = True
        Catch ex As Exception
            ' On failure the connection is closed and released here, so RunUpBatch leaves its loop
            ' before reaching its own Close.
            Conn.Close()
            Conn = Nothing

            If Rs.State <> 0 Then
                Rs.Close()
            End If
            Rs = Nothing
        End Try
        Return ret
    End Function

    'ファイル削除
    Public Shared Sub DeleteFile(ByVal path As String)
        ' Makes up to 101 attempts: count starts at 1, and the exception is rethrown only once
        ' count exceeds 100, with a 100 ms sleep between attempts, about 10 seconds in all.
        Dim count As Integer = 1
        While True
            Try
                System.IO.File.Delete(path)
                Exit While
            Catch ex As Exception
                If count > RETRY_LIMIT Then
                    Throw ex
                End If
            End Try
            Thread.Sleep(RETRY_LIMIT)
            count += 1
        End While
    End Sub

    ''' <summary>
    ''' Uses the same retry scheme as DeleteFile and deletes the folder recursively.
    ''' </summary>
    Public Shared Sub DeleteDirectory(ByVal path As String)
        Dim count As Integer = 1
        While True
            Try
                IO.Directory.Delete(path, True)
                Exit While
            Catch ex As Exception
                If count > RETRY_LIMIT Then
                    Throw ex
                End If
            End Try
            Thread.Sleep(RETRY_LIMIT)
            count += 1
        End While
    End Sub

    ''' <summary>
    ''' FileInfo overload with the same retry scheme.
    ''' </summary>
    Public Shared Sub DeleteFile(ByVal flInfo As FileInfo)
        Dim count As Integer = 1
        While True
            Try
                flInfo.Delete()
                Exit While
            Catch ex As Exception
                If count > RETRY_LIMIT Then
                    Throw ex
                End If
            End Try
            Thread.Sleep(RETRY_LIMIT)
            count += 1
        End While
    End Sub

    ''' <summary>
    ''' Appends a timestamped separator line and "id:message" to the log in the install folder.
    ''' </summary>
    Public Shared Sub WriteTraceLog(ByVal argMessageId As String, ByVal argMessage As String)
        Dim filepath As String = Path.Combine(strFolderPath, _FILE_NAME)
        Dim filepath2 As String = Path.Combine(strFolderPath, _FILE_NAME2)

        Try
            Dim fs As FileStream = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
            Dim w As StreamWriter = New StreamWriter(fs)

            'ファイルシーク最後
            fs.Seek(0, SeekOrigin.End)

            ' Rotation: at 1048576 bytes or more, the current log is copied over the second file,
            ' which it replaces, then deleted and reopened empty, so only one older generation is
            ' kept.
            If fs.Length >= MAXFILESIZE Then
                If File.Exists(filepath2) Then
                    File.Delete(filepath2)
                End If
                File.Copy(filepath, filepath2)

                w.Close()
                fs.Close()

                If File.Exists(filepath) Then
                    File.Delete(filepath)
                End If

                fs = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                w = New StreamWriter(fs)
                fs.Seek(0, SeekOrigin.End)
            End If

            'ファイルシーク最後
            fs.Seek(0, SeekOrigin.End)

            ' Date.Now is written in the current culture's format.
            w.WriteLine(LOG_BOUNDARY & Date.Now & LOG_BOUNDARY2)
            w.WriteLine(argMessageId + ":" + argMessage)
            w.Flush()
            w.Close()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same file and rotation as WriteTraceLog but writes the id and message joined
    ''' directly, with no separator line; Connection and DBUpdate use it for SQL traces.
    ''' </summary>
    Public Shared Sub WriteTraceDBLog(ByVal argMessageId As String, ByVal argMessage As String)
        Dim filepath As String = Path.Combine(strFolderPath, _FILE_NAME)
        Dim filepath2 As String = Path.Combine(strFolderPath, _FILE_NAME2)

        Try
            Dim fs As FileStream = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
            Dim w As StreamWriter = New StreamWriter(fs)

            'ファイルシーク最後
            fs.Seek(0, SeekOrigin.End)

            If fs.Length >= MAXFILESIZE Then
                If File.Exists(filepath2) Then
                    File.Delete(filepath2)
                End If
                File.Copy(filepath, filepath2)

                w.Close()
                fs.Close()

                If File.Exists(filepath) Then
                    File.Delete(filepath)
                End If

                fs = New FileStream(filepath, FileMode.OpenOrCreate, FileAccess.Write, FileShare.ReadWrite)
                w = New StreamWriter(fs)
                fs.Seek(0, SeekOrigin.End)
            End If

            'ファイルシーク最後
            fs.Seek(0, SeekOrigin.End)

            w.WriteLine(argMessageId + argMessage)
            w.Flush()
            w.Close()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' True only for a non-empty name made of digits and dots, such as 1.0.2 or even "."; 1.0a or
    ''' an empty name fails.
    ''' </summary>
    Private Shared Function IsVersionName(SetupFolderVer As String) As Boolean
        Dim r As New Regex("^[.0-9]+$")
        Dim m As Match = r.Match(SetupFolderVer)
        Return m.Success
    End Function

End Class
