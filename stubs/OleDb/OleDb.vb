' Stand-in for System.Data.OleDb, which works on Windows only, and for its two OLE DB providers that
' ActDatabase names: Microsoft.Jet.OLEDB.4.0 (MsAccess) and OraOLEDB.Oracle.1 (Oracle). It holds only
' the members that MsAccess.vb and Oracle.vb call, and hands all the work to SQLite through
' System.Data.SQLite:
' - Jet: Data Source is the database file, which must exist (Jet makes no new file); an empty file
'   opens as an empty database. SQLite cannot check the Jet database password, so it is not read.
' - Oracle: the connection names no data source, so the database is the machine's default: the
'   SQLite file that the environment variable TWO_TASK names. The user and password are not checked.

Namespace Global.System.Data.OleDb

    ''' <summary>Reads the OLE DB connection string, and opens the provider's database on SQLite.</summary>
    Public Class OleDbConnection
        Private ReadOnly ConnectionString As String
        Friend Sqlite As SQLiteConnection

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return If(Sqlite Is Nothing, ConnectionState.Closed, Sqlite.State)
            End Get
        End Property

        Public Sub Open()
            ' DbConnectionStringBuilder reads it as OLE DB does: keys are case-insensitive, values
            ' may stand in single quotes, and keys such as "Jet Oledb:Database Password" are kept whole.
            Dim Settings As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim Provider As Object = ""
            Settings.TryGetValue("Provider", Provider)
            Dim File As String
            Select Case CStr(Provider).ToUpperInvariant()
                Case "MICROSOFT.JET.OLEDB.4.0"
                    File = CStr(Settings("Data Source"))
                    If Not IO.File.Exists(File) Then Throw New IO.FileNotFoundException($"Could not find file '{File}'.", File)
                Case "ORAOLEDB.ORACLE.1"
                    File = Environment.GetEnvironmentVariable("TWO_TASK")
                    If String.IsNullOrEmpty(File) OrElse Not IO.File.Exists(File) Then
                        Throw New InvalidOperationException($"No default Oracle database: TWO_TASK ('{File}') must name an existing SQLite file.")
                    End If
                Case Else
                    Throw New InvalidOperationException($"The '{Provider}' provider is not registered on the local machine.")
            End Select
            Sqlite = New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = File, .FailIfMissing = True}.ConnectionString)
            Sqlite.Open()
        End Sub

        Public Sub Close()
            Sqlite?.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandTimeout As Integer = 30
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandText As String

        Public Function ExecuteNonQuery() As Integer
            Using Command = ToSQLite()
                Return Command.ExecuteNonQuery()
            End Using
        End Function

        Friend Function ToSQLite() As SQLiteCommand
            Return New SQLiteCommand(CommandText, Connection.Sqlite) With {.CommandTimeout = CommandTimeout, .CommandType = CommandType}
        End Function
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(DataSet As DataSet, SrcTable As String) As Integer
            Using Adapter As New SQLiteDataAdapter(SelectCommand.ToSQLite())
                Return Adapter.Fill(DataSet, SrcTable)
            End Using
        End Function
    End Class

End Namespace
