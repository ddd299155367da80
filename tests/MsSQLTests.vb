''' <summary>Runs against stubs/SqlServer, which the test script starts.</summary>
Public Class MsSQLTests

    ''' <summary>
    ''' Server is host and port joined by a comma, as SqlClient takes it. A given Password replaces
    ''' the environment's, so Db("wrong") makes the login fail.
    ''' </summary>
    Private Shared Function Db(Optional Password As String = Nothing) As MsSQL
        Return New MsSQL With {.Server = Env("ACTDB_HOST", "127.0.0.1") & "," & Env("ACTDB_MSSQL_PORT", "1433"), .Database = Env("ACTDB_DATABASE", "actdb"),
            .UserId = Env("ACTDB_USER", "actdb"), .Password = If(Password, Env("ACTDB_PASSWORD", "actdb"))}
    End Function

    <Fact>
    Sub TestKoneksi_Sukses()
        Assert.Equal("SUKSES", Db().TestKoneksi())
    End Sub

    <Fact>
    Sub TestKoneksi_WrongPassword_GivesLoginFailed()
        Assert.Equal($"Login failed for user '{Env("ACTDB_USER", "actdb")}'.", Db("wrong").TestKoneksi())
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery_KeepColumnTypes()
        Dim Rows = AssertRoundTrip(Db(), "mssql_items")
        ' The TDS server types each column by its values. Integer ids go as bigint and names as
        ' nvarchar. Price goes as float even with one NULL, since NULLs are left out of the type
        ' check. So the columns come back as Long, String and Double.
        Assert.Equal({GetType(Long), GetType(String), GetType(Double)}, Rows.Columns.Cast(Of DataColumn).Select(Function(C) C.DataType))
    End Sub

    <Fact>
    Sub GetExecute_Image_ReadsBackByteForByte()
        AssertImageRoundTrip(Db(), "mssql_images", "IMAGE")
    End Sub

    <Fact>
    Sub GetExecute_Failures_CloseTheConnection()
        AssertFailuresCloseTheConnection(Db(), Function() ServerConnections(Env("ACTDB_MSSQL_PORT", "1433")), WithImage:=True)
    End Sub

End Class
