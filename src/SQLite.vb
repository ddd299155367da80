Imports System.Data.SQLite

''' <summary>
''' Works on a single database file named by Location. Each call opens and closes its own connection
''' and reports errors as text.
''' </summary>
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

	Private Function GetConnectionString() As String
		' Location is used as a file path. "C:\data\app.db" gives Data Source=C:\data\app.db;. No
		' FailIfMissing option is set, so opening a path that does not exist creates a new empty
		' file.
		Return "Data Source=" & _Location & ";"
	End Function

	''' <summary>
	''' Returns "SUKSES", "GAGAL" or the exception message, in the same way as the server-based
	''' classes.
	''' </summary>
	Public Function TestKoneksi() As String
		Try
			Dim oraConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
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
    ''' For statements without rows. "SUKSES" is written only after the close succeeds.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim oraConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
        Dim oraCommand As SQLiteCommand = New SQLiteCommand()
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
    ''' The result comes back in the table "MyTable". It is Nothing on failure.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim oraConnection As SQLiteConnection = New SQLiteConnection(GetConnectionString())
        Dim oraCommand As SQLiteCommand = New SQLiteCommand()
        Dim oraDataAdapter As SQLiteDataAdapter = New SQLiteDataAdapter()
        Dim oraDataSet As DataSet = New DataSet()
        Try
            If oraConnection.State = ConnectionState.Closed Then oraConnection.Open()
            oraCommand.Connection = oraConnection
            oraCommand.CommandTimeout = 0
            oraCommand.CommandType = CommandType.Text
            oraCommand.CommandText = Query
            oraDataAdapter.SelectCommand = oraCommand
            ' The connection was opened first, so Fill leaves it open. The close below is what
            ' releases the file.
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
