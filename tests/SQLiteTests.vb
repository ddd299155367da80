''' <summary>
''' Tests the SQLite class on a new file name in the temp folder for each test, and Dispose deletes
''' the file.
''' </summary>
Public Class SQLiteTests
    Implements IDisposable

    Private ReadOnly Db As New SQLite With {.Location = IO.Path.Combine(IO.Path.GetTempPath(), $"actdb-{Guid.NewGuid():N}.db")}

    <Fact>
    Sub TestKoneksi_OpensTheFile()
        Assert.Equal("SUKSES", Db.TestKoneksi())
    End Sub

    <Fact>
    Sub GetExecute_StatementsAndQuery()
        Dim Rows = AssertRoundTrip(Db, "items")
        Assert.Equal(GetType(Long), Rows.Columns("id").DataType)
    End Sub

    <Fact>
    Sub GetExecute_QueryOverloadOnStatementWithoutRows_GivesSuksesAndNoTable()
        Dim Result = "", Rows As New DataTable
        ' A statement with no result set, run through the query overload, is expected to report
        ' success and to set Rows to Nothing.
        Db.GetExecute("CREATE TABLE empty_one (id INTEGER)", Result, Rows)
        Assert.Equal("SUKSES", Result)
        Assert.Null(Rows)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Db.Location)
    End Sub

End Class
