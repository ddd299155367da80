' Gives the program Oracle access through the OLE DB provider, using only a user name and password
' that the caller sets first. Each call opens its own connection from those values, runs the SQL
' text, closes the connection and reports "SUKSES" or the exception message through a string
' instead of throwing.
Imports System.Data.OleDb

Public Class Oracle
    Private _UserID As String
    Private _Password As String

    Public Property UserId() As String
        Get
            Return _UserID
        End Get
        Set(ByVal value As String)
            _UserID = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' The string names no server or data source, so which Oracle database is reached is left to
    ''' the provider. PERSIST SECURITY INFO=False keeps the password out of the connection's
    ''' ConnectionString once it is open.
    ''' </summary>
    Private Function GetConnectionString() As String
        Return "PROVIDER=OraOLEDB.Oracle.1; PERSIST SECURITY INFO=False; USER ID=" & _UserID & "; PASSWORD=" & _Password & ";"
    End Function

    ''' <summary>
    ''' Returns "SUKSES" if a fresh connection reaches the Open state and is closed again, "GAGAL"
    ''' if it does not, or the exception message when opening fails, for example on a wrong
    ''' password.
    ''' </summary>
    Public Function TestKoneksi() As String
        Try
            Dim oraConnection As OleDbConnection = New OleDbConnection(GetConnectionString())
            If oraConnection.State = ConnectionState.Open Then oraConnection.Close()
            oraConnection.Open()
            If oraConnection.State = ConnectionState.Open Then
                oraConnection.Close()
                Return "SUKSES"
            Else
                Return "GAGAL"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement with no result set and discards the affected-row count; a zero
    ''' CommandTimeout lets the statement wait without limit. StringResult is "SUKSES" or the
    ''' exception message.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim oraConnection As OleDbConnection = New OleDbConnection(GetConnectionString())
        Dim oraCommand As OleDbCommand = New OleDbCommand()
        Try
            If oraConnection.State = ConnectionState.Closed Then oraConnection.Open()
            oraCommand.Connection = oraConnection
            oraCommand.CommandTimeout = 0
            oraCommand.CommandType = CommandType.Text
            oraCommand.CommandText = Query
            oraCommand.ExecuteNonQuery()
            oraCommand = Nothing
            If oraConnection.State = ConnectionState.Open Then oraConnection.Close()
            StringResult = "SUKSES"
        Catch ex As Exception
            StringResult = ex.Message
            If oraConnection.State = ConnectionState.Open Then oraConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills a DataSet table named MyTable and returns it in TabelResult; on failure TabelResult is
    ''' Nothing and StringResult holds the message, so check StringResult first.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim oraConnection As OleDbConnection = New OleDbConnection(GetConnectionString())
        Dim oraCommand As OleDbCommand = New OleDbCommand()
        Dim oraDataAdapter As OleDbDataAdapter = New OleDbDataAdapter()
        Dim oraDataSet As DataSet = New DataSet()
        Try
            If oraConnection.State = ConnectionState.Closed Then oraConnection.Open()
            oraCommand.Connection = oraConnection
            oraCommand.CommandTimeout = 0
            oraCommand.CommandType = CommandType.Text
            oraCommand.CommandText = Query
            oraDataAdapter.SelectCommand = oraCommand
            oraDataAdapter.Fill(oraDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = oraDataSet.Tables("MyTable")
            oraDataAdapter = Nothing
            oraDataSet = Nothing
            oraCommand = Nothing
            If oraConnection.State = ConnectionState.Open Then oraConnection.Close()
        Catch ex As Exception
            StringResult = ex.Message
            TabelResult = Nothing
            If oraConnection.State = ConnectionState.Open Then oraConnection.Close()
        End Try
    End Sub

End Class
