' Runs SQL Server statements for callers through SqlClient, using a connection string built from
' Server, Database, UserId and Password. Every method opens a fresh connection per call and closes
' it before returning, so the four properties must be set first. Overloads of GetExecute cover
' statements with no result, a statement with one binary @Picture parameter, and row-returning
' queries. Each reports "SUKSES" or the exception message through StringResult, and TestKoneksi
' returns the same kind of string.
Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.VisualBasic

Public Class MsSQL

    Public Property Server As String
    Public Property Database As String
    Public Property UserId As String
    Public Property Password As String

    ''' <summary>
    ''' INTEGRATED SECURITY=false makes the server authenticate with the UID and PWD values rather
    ''' than the Windows account running the process.
    ''' </summary>
    Private Function GetConnectionString() As String
        Return "SERVER=" + _Server + "; UID=" + _UserID + "; PWD=" + _Password + "; INTEGRATED SECURITY=false; DATABASE=" + _Database + ";"
    End Function

    ''' <summary>
    ''' Returns "SUKSES", "GAGAL" or the exception message, like the Access version, so callers can
    ''' treat both back ends alike.
    ''' </summary>
    Public Function TestKoneksi() As String
        Dim MsKoneksi As SqlConnection
        Try
            MsKoneksi = New SqlConnection(GetConnectionString)
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
            MsKoneksi.Open()
            If MsKoneksi.State = ConnectionState.Open Then
                MsKoneksi.Close()
                Return "SUKSES"
            Else
                Return "GAGAL"
            End If
        Catch Ex As Exception
            Return Ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The row count returned by ExecuteNonQuery is discarded; only success or the error text
    ''' reaches the caller.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String)
        Dim MsKoneksi As New SqlConnection(GetConnectionString)
        Dim MsCmd As New SqlCommand
        Try
            If MsKoneksi.State = ConnectionState.Closed Then MsKoneksi.Open()
            With MsCmd
                .Connection = MsKoneksi
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = Query
                .ExecuteNonQuery()
            End With
            MsCmd = Nothing
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
            StringResult = "SUKSES"
        Catch Ex As Exception
            StringResult = Ex.Message
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
        End Try
    End Sub

    Public Sub GetExecute(ByVal Query As String, ByVal ArrayImage As Byte(), ByRef StringResult As String)
        Dim MsKoneksi As New SqlConnection(GetConnectionString)
        Dim MsCmd As New SqlCommand
        Try
            If MsKoneksi.State = ConnectionState.Closed Then MsKoneksi.Open()
            With MsCmd
                .Connection = MsKoneksi
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = Query
                ' SqlDbType.Image sends the bytes as a binary large object, so the array can be
                ' larger than 8,000 bytes.
                .Parameters.Add(New SqlParameter("@Picture", SqlDbType.Image)).Value = ArrayImage
                .ExecuteNonQuery()
            End With
            MsCmd = Nothing
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
            StringResult = "SUKSES"
        Catch Ex As Exception
            StringResult = Ex.Message
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Rows are filled into a DataSet table named "MyTable" and handed back through TabelResult. On
    ''' failure TabelResult is set to Nothing.
    ''' </summary>
    Public Sub GetExecute(ByVal Query As String, ByRef StringResult As String, ByRef TabelResult As DataTable)
        Dim MsKoneksi As New SqlConnection(GetConnectionString)
        Dim MsCmd As New SqlCommand
        Dim MsDataAdapter As New SqlDataAdapter
        Dim MsDataSet As New DataSet
        Try
            If MsKoneksi.State = ConnectionState.Closed Then MsKoneksi.Open()
            With MsCmd
                .Connection = MsKoneksi
                .CommandTimeout = 0
                .CommandType = CommandType.Text
                .CommandText = Query
            End With
            MsDataAdapter.SelectCommand = MsCmd
            MsDataAdapter.Fill(MsDataSet, "MyTable")
            StringResult = "SUKSES"
            TabelResult = MsDataSet.Tables("MyTable")
            ' Clearing these locals does not affect TabelResult, which still refers to the table
            ' taken from the DataSet.
            MsDataAdapter = Nothing
            MsDataSet = Nothing
            MsCmd = Nothing
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
        Catch Ex As Exception
            StringResult = Ex.Message
            TabelResult = Nothing
            If MsKoneksi.State = ConnectionState.Open Then MsKoneksi.Close()
        End Try
    End Sub

End Class
