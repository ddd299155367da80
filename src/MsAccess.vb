''' <summary>
''' Wraps a Jet OLEDB (Access) database file named by Location and Password. Each public method
''' builds a new connection from those properties, does one piece of work and closes it, so nothing
''' is held between calls. Results come back as strings: the literal "SUKSES" on success, otherwise
''' the caught exception's Message.
''' </summary>
Public Class MsAccess

    Public Property Location As String
    Public Property Password As String

    ''' <summary>
    ''' Both property values are inserted verbatim, with Location and Password each enclosed in
    ''' single quotes.
    ''' </summary>
    Private Function GetConnectionString() As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0; Data Source='" + _Location + "'; Jet Oledb:Database Password='" + _Password + "'"
    End Function

    ''' <summary>
    ''' Returns "SUKSES" if Open leaves the connection open, "GAGAL" if it does not, and the
    ''' exception text if construction or Open throws.
    ''' </summary>
    Public Function TestKoneksi() As String
        Dim AccessKoneksi As OleDb.OleDbConnection
        Try
            AccessKoneksi = New OleDb.OleDbConnection(GetConnectionString)
            If AccessKoneksi.State = ConnectionState.Open Then AccessKoneksi.Close()
            AccessKoneksi.Open()
            If AccessKoneksi.State = ConnectionState.Open Then
                AccessKoneksi.Close()
                Return "SUKSES"
            Else
                Return "GAGAL"
            End If
        Catch Ex As Exception
            Return Ex.Message
        End Try
    End Function

    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim AccessKoneksi As New OleDb.OleDbConnection(GetConnectionString)
        Dim AccessCmd As New OleDb.OleDbCommand
        Try
            If AccessKoneksi.State = ConnectionState.Closed Then AccessKoneksi.Open()
            With AccessCmd
                .Connection = AccessKoneksi
                ' A CommandTimeout of zero lets the statement wait with no time limit.
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = Query
                .ExecuteNonQuery()
            End With
            AccessCmd = Nothing
            If AccessKoneksi.State = ConnectionState.Open Then AccessKoneksi.Close()
            StringResult = "SUKSES"
        Catch Ex As Exception
            StringResult = Ex.Message
            If AccessKoneksi.State = ConnectionState.Open Then AccessKoneksi.Close()
        End Try
    End Sub

    ''' <summary>
    ''' On failure TabelResult is set to Nothing, so callers should check StringResult before using
    ''' the table.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim AccessKoneksi As New OleDb.OleDbConnection(GetConnectionString)
        Dim AccessCmd As New OleDb.OleDbCommand
        Dim AccessDataAdapter As New OleDb.OleDbDataAdapter
        Dim AccessDataSet As New DataSet
        Try
            If AccessKoneksi.State = ConnectionState.Closed Then AccessKoneksi.Open()
            With AccessCmd
                .Connection = AccessKoneksi
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = Query
            End With
            AccessDataAdapter.SelectCommand = AccessCmd
            ' Fill leaves an already-open connection open, so the explicit close below is still
            ' needed. Rows land in a table named "MyTable".
            AccessDataAdapter.Fill(AccessDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = AccessDataSet.Tables("MyTable")
            AccessDataAdapter = Nothing
            AccessDataSet = Nothing
            AccessCmd = Nothing
            If AccessKoneksi.State = ConnectionState.Open Then AccessKoneksi.Close()
        Catch Ex As Exception
            StringResult = Ex.Message
            TabelResult = Nothing
            If AccessKoneksi.State = ConnectionState.Open Then AccessKoneksi.Close()
        End Try
    End Sub

End Class
