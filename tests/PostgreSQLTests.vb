''' <summary>
''' Tests the PostgreSQL class against a server at ACTDB_HOST and ACTDB_PGPORT, with its other
''' settings from ACTDB_ variables. Db("wrong") swaps only the password.
''' </summary>
Public Class PostgreSQLTests

    Private Shared Function Db(Optional Password As String = Nothing) As PostgreSQL
        Return New PostgreSQL With {.Server = Env("ACTDB_HOST", "127.0.0.1"), .Port = Env("ACTDB_PGPORT", "5432"),
            .Database = Env("ACTDB_DATABASE", "actdb"), .UserId = Env("ACTDB_USER", "actdb"),
            .Password = If(Password, Env("ACTDB_PASSWORD", "actdb"))}
    End Function

    <Fact>
    Sub TestKoneksi_Sukses()
        Assert.Equal("SUKSES", Db().TestKoneksi())
    End Sub

    <Fact>
    Sub TestKoneksi_WrongPassword_GivesServerMessage()
        Assert.Contains("password authentication failed", Db("wrong").TestKoneksi())
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery()
        AssertRoundTrip(Db(), "pg_items")
    End Sub

    <Fact>
    Sub GetExecute_FailingQuery_GivesMessageAndNoTable()
        ' Rows starts as a table, so the Nothing checked below must come from the failed query.
        Dim Result = "", Rows As New DataTable
        Db().GetExecute("SELECT * FROM no_such_table", Result, Rows)
        Assert.Contains("no_such_table", Result)
        Assert.Null(Rows)
    End Sub

    <Fact>
    Sub GetExecute_Failures_CloseTheConnection()
        ' WithImage stays False, so only the failing statement and query are counted.
        AssertFailuresCloseTheConnection(Db(), Function() ServerConnections(Env("ACTDB_PGPORT", "5432")))
    End Sub

End Class
