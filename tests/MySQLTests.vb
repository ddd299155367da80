''' <summary>
''' Tests the MySQL class against a server whose host, database and login come from ACTDB_
''' variables, with the test script's defaults. Only the password can be overridden, for the
''' failed-login test.
''' </summary>
Public Class MySQLTests

    Private Shared Function Db(Optional Password As String = Nothing) As MySQL
        Return New MySQL With {.Server = Env("ACTDB_HOST", "127.0.0.1"), .Database = Env("ACTDB_DATABASE", "actdb"),
            .UserId = Env("ACTDB_USER", "actdb"), .Password = If(Password, Env("ACTDB_PASSWORD", "actdb"))}
    End Function

    <Fact>
    Sub TestKoneksi_Sukses()
        Assert.Equal("SUKSES", Db().TestKoneksi())
    End Sub

    <Fact>
    Sub TestKoneksi_WrongPassword_GivesServerMessage()
        Assert.Contains("Access denied for user", Db("wrong").TestKoneksi())
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery()
        AssertRoundTrip(Db(), "mysql_items")
    End Sub

    <Fact>
    Sub GetExecute_Image_ReadsBackByteForByte()
        AssertImageRoundTrip(Db(), "mysql_images", "LONGBLOB")
    End Sub

    <Fact>
    Sub GetExecute_Failures_CloseTheConnection()
        ' Port 3306 is fixed here because Db sets no port.
        AssertFailuresCloseTheConnection(Db(), Function() ServerConnections("3306"), WithImage:=True)
    End Sub

End Class
