' Gives the program access to a SQLite database file named by Location, which must be set before
' any call. Each method opens a new connection to that file, runs the SQL text, closes it and
' reports "SUKSES" or the exception message through a string.
Imports System.Data.SQLite

Public Class SQLite

	Private _Location As String

	Public Property Location() As String
		Get
			Return _Location
		End Get
		Set(ByVal value As String)
			_Location = value
		End Set
	End Property

	''' <summary>
	''' Location is used directly as the data source; with Location "data\app.db" the result is Data
	''' Source=data\app.db;.
	''' </summary>
	Private Function GetConnectionString() As String
		Return "Data Source=" & _Location & ";"
	End Function

	''' <summary>
	''' Returns "SUKSES" when a connection to the file reaches the Open state, "GAGAL" if not, or
	''' the message of any exception thrown while opening.
	''' </summary>
	Public Function TestKoneksi() As String
		Try
			Dim liteConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
			If liteConnection.State = ConnectionState.Open Then liteConnection.Close()
			liteConnection.Open()
			If liteConnection.State = ConnectionState.Open Then
				liteConnection.Close()
				Return "SUKSES"
			Else
				Return "GAGAL"
			End If
		Catch ex As Exception
			Return ex.Message
		End Try
	End Function

    ''' <summary>
    ''' Runs a statement with no result rows, discarding the affected-row count, and sets
    ''' StringResult to "SUKSES" or the error text; CommandTimeout 0 means no time limit.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim liteConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
        Dim liteCommand As SQLiteCommand = New SQLiteCommand()
        Try
            If liteConnection.State = ConnectionState.Closed Then liteConnection.Open()
            liteCommand.Connection = liteConnection
            liteCommand.CommandTimeout = 0
            liteCommand.CommandType = CommandType.Text
            liteCommand.CommandText = Query
            liteCommand.ExecuteNonQuery()
            liteCommand = Nothing
            If liteConnection.State = ConnectionState.Open Then liteConnection.Close()
            StringResult = "SUKSES"
        Catch ex As Exception
            StringResult = ex.Message
            If liteConnection.State = ConnectionState.Open Then liteConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Fills a DataSet table named MyTable and returns it through TabelResult, or Nothing with the
    ''' message in StringResult when anything throws.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim liteConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
        Dim liteCommand As SQLiteCommand = New SQLiteCommand()
        Dim liteDataAdapter As SQLiteDataAdapter = New SQLiteDataAdapter()
        Dim liteDataSet As DataSet = New DataSet()
        Try
            If liteConnection.State = ConnectionState.Closed Then liteConnection.Open()
            liteCommand.Connection = liteConnection
            liteCommand.CommandTimeout = 0
            liteCommand.CommandType = CommandType.Text
            liteCommand.CommandText = Query
            liteDataAdapter.SelectCommand = liteCommand
            liteDataAdapter.Fill(liteDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = liteDataSet.Tables("MyTable")
            liteDataAdapter = Nothing
            liteDataSet = Nothing
            liteCommand = Nothing
            If liteConnection.State = ConnectionState.Open Then liteConnection.Close()
        Catch ex As Exception
            StringResult = ex.Message
            TabelResult = Nothing
            If liteConnection.State = ConnectionState.Open Then liteConnection.Close()
        End Try
    End Sub

End Class
