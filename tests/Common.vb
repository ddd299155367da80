''' <summary>
''' What the tests of every class share: settings from the environment with the test script's
''' defaults, and the statement, query and image jobs run on a class as a calling program runs them.
''' </summary>
Module Common

    Function Env(Name As String, DefaultValue As String) As String
        Dim Value = Environment.GetEnvironmentVariable(Name)
        Return If(String.IsNullOrEmpty(Value), DefaultValue, Value)
    End Function

    ''' <summary>Makes a table, inserts two rows and reads them back through the query overload.</summary>
    Function AssertRoundTrip(Db As Object, Table As String) As DataTable
        Dim Result = "", Rows As DataTable = Nothing
        Db.GetExecute("DROP TABLE IF EXISTS " & Table, Result)
        Db.GetExecute("CREATE TABLE " & Table & " (id INTEGER, name VARCHAR(20), price REAL)", Result)
        Assert.Equal("SUKSES", Result)
        Db.GetExecute("INSERT INTO " & Table & " (id, name, price) VALUES (1, 'satu', 1.5)", Result)
        Db.GetExecute("INSERT INTO " & Table & " (id, name, price) VALUES (2, 'dua', NULL)", Result)
        Assert.Equal("SUKSES", Result)
        Db.GetExecute("SELECT id, name, price FROM " & Table & " ORDER BY id", Result, Rows)
        Assert.Equal("SUKSES", Result)
        Assert.Equal({"1 satu 1.5", "2 dua "}, Rows.AsEnumerable().Select(Function(R) $"{R(0)} {R(1)} {R(2)}"))
        Assert.Equal(DBNull.Value, Rows.Rows(1)("price"))
        Return Rows
    End Function

    ''' <summary>Binds an image of every byte value as @Picture and reads it back byte for byte.</summary>
    Sub AssertImageRoundTrip(Db As Object, Table As String, ImageType As String)
        Dim Result = "", Rows As DataTable = Nothing
        Dim Image = Enumerable.Range(0, 10000).Select(Function(I) CByte(I Mod 256)).ToArray()
        Db.GetExecute("DROP TABLE IF EXISTS " & Table, Result)
        Db.GetExecute("CREATE TABLE " & Table & " (id INTEGER, picture " & ImageType & ")", Result)
        Db.GetExecute("INSERT INTO " & Table & " (id, picture) VALUES (1, @Picture)", Image, Result)
        Assert.Equal("SUKSES", Result)
        Db.GetExecute("SELECT picture FROM " & Table & " WHERE id = 1", Result, Rows)
        Assert.Equal("SUKSES", Result)
        Assert.Equal(Image, Rows.Rows(0)("picture"))
    End Sub

End Module
