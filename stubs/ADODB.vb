' Stand-in for ADO's ADODB.Connection and ADODB.Recordset (no COM here). The Access engine can't be
' had: an Access file is an SQLite database, reached through ODBC.
Namespace ADODB

    Public Class Connection

        Private odbc As OdbcConnection

        ''' <summary>
        ''' An Access provider string opens its Data Source file as an SQLite database, which must
        ''' exist; a Driver= string goes to ODBC as it is, less the blanks after each ";".
        ''' </summary>
        Public Sub Open(connectionString As String)
            Dim dataSource As Match = Regex.Match(connectionString, "^Provider=Microsoft\.ACE\.OLEDB\.12\.0;\s*Data Source=([^;]*)", RegexOptions.IgnoreCase)
            If dataSource.Success Then
                connectionString = "Driver=SQLite3;NoCreat=1;Database=" & Scripting.FileSystemObject.Local(dataSource.Groups(1).Value)
            Else
                connectionString = Regex.Replace(connectionString, ";\s+", ";")
            End If
            odbc = New OdbcConnection(connectionString)
            odbc.Open()
        End Sub

        ''' <summary>
        ''' Runs the batch; recordsAffected is the driver's count, negative where it gives none.
        ''' </summary>
        Public Sub Execute(commandText As String, ByRef recordsAffected As Integer)
            Using command As New OdbcCommand(commandText, odbc)
                recordsAffected = command.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' 1 (adStateOpen) while open, else 0 (adStateClosed).
        ''' </summary>
        Public ReadOnly Property State As Integer
            Get
                Return If(odbc IsNot Nothing AndAlso odbc.State = System.Data.ConnectionState.Open, 1, 0)
            End Get
        End Property

        ''' <summary>
        ''' As in ADO, closing a connection that isn't open is an error.
        ''' </summary>
        Public Sub Close()
            If State = 0 Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
            odbc.Close()
        End Sub

    End Class

    ''' <summary>
    ''' Nothing opens a recordset here, so it stays closed and, as in ADO, can't be closed.
    ''' </summary>
    Public Class Recordset

        Public ReadOnly Property State As Integer
            Get
                Return 0
            End Get
        End Property

        Public Sub Close()
            Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        End Sub

    End Class

End Namespace
