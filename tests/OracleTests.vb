''' <summary>The stand-in's default Oracle database is the file that TWO_TASK names, so these share it.</summary>
Public Class OracleTests
    Implements IDisposable

    ''' <summary>
    ''' The OLE DB layer does not check this user and password when it opens the connection.
    ''' </summary>
    Private ReadOnly Db As New Oracle With {.UserId = "scott", .Password = "tiger"}
    ''' <summary>
    ''' Each test gets its own empty file. The constructor points TWO_TASK at it, so the Oracle path
    ''' opens it as the default database.
    ''' </summary>
    Private ReadOnly File As String = IO.Path.Combine(IO.Path.GetTempPath(), $"actdb-{Guid.NewGuid():N}.ora")

    Public Sub New()
        IO.File.WriteAllBytes(File, {})
        Environment.SetEnvironmentVariable("TWO_TASK", File)
    End Sub

    <Fact>
    Sub TestKoneksi_OpensTheDefaultDatabase()
        Assert.Equal("SUKSES", Db.TestKoneksi())
    End Sub

    <Fact>
    Sub TestKoneksi_NoDefaultDatabase_GivesMessage()
        ' With TWO_TASK unset, opening fails and the message names the variable.
        Environment.SetEnvironmentVariable("TWO_TASK", Nothing)
        Assert.Contains("TWO_TASK", Db.TestKoneksi())
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery()
        AssertRoundTrip(Db, "items")
    End Sub

    <Fact>
    Sub GetExecute_Failures_CloseTheFile()
        AssertFailuresCloseTheConnection(Db, Function() FileHandles(File))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("TWO_TASK", Nothing)
        IO.File.Delete(File)
    End Sub

End Class
