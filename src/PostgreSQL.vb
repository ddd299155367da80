' Gives the program PostgreSQL access through Npgsql, built from server, port, database, user and
' password properties that the caller fills before any call. Every method creates its own
' connection from them, runs the given SQL text, closes the connection and reports "SUKSES" or the
' caught exception's message through a string. Nothing stays open between calls.
Imports Npgsql
Imports System.Data

Public Class PostgreSQL
    Private _Server As String
    Private _Database As String
    Private _UserID As String
    Private _Password As String
    ''' <summary>
    ''' Held as text and copied into the connection string unchanged, so it must be a value Npgsql
    ''' can read as a port number.
    ''' </summary>
    Private _Port As String

    Public Property Server() As String
        Get
            Return _Server
        End Get
        Set(ByVal value As String)
            _Server = value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return _Database
        End Get
        Set(ByVal value As String)
            _Database = value
        End Set
    End Property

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

    Public Property Port() As String
        Get
            Return _Port
        End Get
        Set(ByVal value As String)
            _Port = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt on each call from the current fields, with values inserted unquoted; with Server
    ''' "db1" and Port "5432" the string begins SERVER=db1; PORT=5432; DATABASE=.
    ''' </summary>
    Private Function GetConnectionString() As String
        Return "SERVER=" & _Server & "; PORT=" & _Port & "; DATABASE=" & _Database & "; USER ID=" & _UserID & "; PASSWORD=" & _Password & ";"
    End Function

    ''' <summary>
    ''' Checks the settings: "SUKSES" when a new connection opens and is closed again, "GAGAL" if
    ''' Open leaves it in another state, otherwise the exception message.
    ''' </summary>
    Public Function TestKoneksi() As String
        Try
            Dim pgConnection As NpgsqlConnection = New NpgsqlConnection(GetConnectionString())
            If pgConnection.State = ConnectionState.Open Then pgConnection.Close()
            pgConnection.Open()
            If pgConnection.State = ConnectionState.Open Then
                pgConnection.Close()
                Return "SUKSES"
            Else
                Return "GAGAL"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' For statements without a result set; the row count is dropped and only "SUKSES" or the error
    ''' text comes back. CommandTimeout 0 removes the time limit on the statement.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim pgConnection As NpgsqlConnection = New NpgsqlConnection(GetConnectionString())
        Dim pgCommand As NpgsqlCommand = New NpgsqlCommand()
        Try
            If pgConnection.State = ConnectionState.Closed Then pgConnection.Open()
            pgCommand.Connection = pgConnection
            pgCommand.CommandTimeout = 0
            pgCommand.CommandType = CommandType.Text
            pgCommand.CommandText = Query
            pgCommand.ExecuteNonQuery()
            pgCommand = Nothing
            If pgConnection.State = ConnectionState.Open Then pgConnection.Close()
            StringResult = "SUKSES"
        Catch ex As Exception
            StringResult = ex.Message
            If pgConnection.State = ConnectionState.Open Then pgConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the query's rows as the MyTable table of a new DataSet; when the query or connection
    ''' fails, TabelResult becomes Nothing and StringResult carries the message, so check
    ''' StringResult before using the table.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim pgConnection As NpgsqlConnection = New NpgsqlConnection(GetConnectionString())
        Dim pgCommand As NpgsqlCommand = New NpgsqlCommand()
        Dim pgDataAdapter As NpgsqlDataAdapter = New NpgsqlDataAdapter()
        Dim pgDataSet As DataSet = New DataSet()
        Try
            If pgConnection.State = ConnectionState.Closed Then pgConnection.Open()
            pgCommand.Connection = pgConnection
            pgCommand.CommandTimeout = 0
            pgCommand.CommandType = CommandType.Text
            pgCommand.CommandText = Query
            pgDataAdapter.SelectCommand = pgCommand
            pgDataAdapter.Fill(pgDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = pgDataSet.Tables("MyTable")
            pgDataAdapter = Nothing
            pgDataSet = Nothing
            pgCommand = Nothing
            If pgConnection.State = ConnectionState.Open Then pgConnection.Close()
        Catch ex As Exception
            StringResult = ex.Message
            TabelResult = Nothing
            If pgConnection.State = ConnectionState.Open Then pgConnection.Close()
        End Try
    End Sub

End Class
