' Gives the program MySQL access through four settings the caller assigns before any call: server,
' database, user and password. Every method builds a connection string from those settings, opens
' its own new connection, runs the given SQL text and closes that connection, so no connection is
' kept between calls. Outcomes are reported as strings rather than exceptions: the literal
' "SUKSES" on success, or the caught exception's message, which callers must compare against.
Imports MySql.Data.MySqlClient
Imports System.Data

Public Class MySQL
    Private _Server As String
    Private _Database As String
    Private _UserID As String
    Private _Password As String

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

    ''' <summary>
    ''' Rebuilt on each call from the current fields, so changing a property affects only later
    ''' calls. Each value is wrapped in single quotes; with Server "db1" and UserId "app" the result
    ''' begins SERVER='db1'; USER='app';.
    ''' </summary>
    Private Function GetConnectionString() As String
        Return "SERVER='" & _Server & "'; USER='" & _UserID & "'; PASSWORD='" & _Password & "'; DATABASE='" & _Database & "';"
    End Function

    ''' <summary>
    ''' Opens and closes a throwaway connection to check the settings. Returns "SUKSES" when the
    ''' connection reaches the Open state, "GAGAL" if Open returns without reaching it, or the
    ''' exception message when building or opening the connection fails.
    ''' </summary>
    Public Function TestKoneksi() As String
        Try
            Dim myConnection As MySqlConnection = New MySqlConnection(GetConnectionString())
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
            myConnection.Open()
            If myConnection.State = ConnectionState.Open Then
                myConnection.Close()
                Return "SUKSES"
            Else
                Return "GAGAL"
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement that returns no rows, such as INSERT, UPDATE or DELETE; the affected-row
    ''' count from ExecuteNonQuery is discarded. StringResult is the only outcome: "SUKSES", or the
    ''' exception message.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim myConnection As MySqlConnection = New MySqlConnection(GetConnectionString())
        Dim myCommand As MySqlCommand = New MySqlCommand()
        Try
            If myConnection.State = ConnectionState.Closed Then myConnection.Open()
            myCommand.Connection = myConnection
            ' A timeout of zero lets the command wait without limit, so a long statement blocks
            ' the caller until the server finishes.
            myCommand.CommandTimeout = 0
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Query
            myCommand.ExecuteNonQuery()
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
            StringResult = "SUKSES"
        Catch ex As Exception
            StringResult = ex.Message
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
    End Sub

    Public Sub GetExecute(ByVal Query As String, ByVal ArrayImage() As Byte, ByRef StringResult As String)
        Dim myConnection As MySqlConnection = New MySqlConnection(GetConnectionString())
        Dim myCommand As MySqlCommand = New MySqlCommand()
        Try
            If myConnection.State = ConnectionState.Closed Then myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 0
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Query
            myCommand.Parameters.AddWithValue("@Picture", ArrayImage)
            myCommand.ExecuteNonQuery()
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
            StringResult = "SUKSES"
        Catch ex As Exception
            StringResult = ex.Message
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Runs a query and hands its rows back through TabelResult, read from the DataSet table the
    ''' adapter fills under the name MyTable. On any exception TabelResult is set to Nothing and
    ''' StringResult carries the message, so callers should check StringResult before using the
    ''' table.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim myConnection As MySqlConnection = New MySqlConnection(GetConnectionString())
        Dim myCommand As MySqlCommand = New MySqlCommand()
        Dim myDataAdapter As MySqlDataAdapter = New MySqlDataAdapter()
        Dim myDataSet As DataSet = New DataSet()
        Try
            If myConnection.State = ConnectionState.Closed Then myConnection.Open()
            myCommand.Connection = myConnection
            myCommand.CommandTimeout = 0
            myCommand.CommandType = CommandType.Text
            myCommand.CommandText = Query
            myDataAdapter.SelectCommand = myCommand
            myDataAdapter.Fill(myDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = myDataSet.Tables("MyTable")
            myDataAdapter = Nothing
            myDataSet = Nothing
            myCommand = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        Catch ex As Exception
            StringResult = ex.Message
            TabelResult = Nothing
            If myConnection.State = ConnectionState.Open Then myConnection.Close()
        End Try
    End Sub

End Class
