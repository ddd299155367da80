''' <summary>
''' Tests the MsAccess class against a fresh .mdb name in the temp folder for each test. The
''' constructor writes the file empty and Dispose deletes it, and xUnit makes a new instance for
''' every test.
''' </summary>
Public Class MsAccessTests
    Implements IDisposable

    Private ReadOnly Db As New MsAccess With {.Location = IO.Path.Combine(IO.Path.GetTempPath(), $"actdb-{Guid.NewGuid():N}.mdb"), .Password = "rahasia"}

    Public Sub New()
        ' The Jet path opens only a file that already exists, and it reads an empty file as an
        ' empty database.
        IO.File.WriteAllBytes(Db.Location, {})
    End Sub

    <Fact>
    Sub TestKoneksi_OpensAnEmptyFile()
        Assert.Equal("SUKSES", Db.TestKoneksi())
    End Sub

    <Fact>
    Sub TestKoneksi_MissingFile_GivesMessageAndMakesNoFile()
        Db.Location &= ".missing"
        Assert.Contains("Could not find file", Db.TestKoneksi())
        Assert.False(IO.File.Exists(Db.Location))
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery()
        AssertRoundTrip(Db, "items")
    End Sub

    <Fact>
    Sub GetExecute_Failures_CloseTheFile()
        AssertFailuresCloseTheConnection(Db, Function() FileHandles(Db.Location))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Db.Location)
    End Sub

End Class
