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

    ''' <summary>
    ''' A failing statement, image statement (where the class has one) and query each give a message
    ''' and leave no more connections open than a successful call does.
    ''' </summary>
    Sub AssertFailuresCloseTheConnection(Db As Object, OpenConnections As Func(Of Integer), Optional WithImage As Boolean = False)
        Dim Result = "", Rows As DataTable = Nothing
        Assert.Equal("SUKSES", CStr(Db.TestKoneksi()))
        Dim Before = OpenConnections()
        Db.GetExecute("DELETE FROM no_such_table", Result)
        Assert.Contains("no_such_table", Result)
        Assert.Equal(Before, OpenConnections())
        If WithImage Then
            Db.GetExecute("INSERT INTO no_such_table VALUES (@Picture)", New Byte() {1}, Result)
            Assert.Contains("no_such_table", Result)
            Assert.Equal(Before, OpenConnections())
        End If
        Db.GetExecute("SELECT * FROM no_such_table", Result, Rows)
        Assert.Contains("no_such_table", Result)
        Assert.Equal(Before, OpenConnections())
    End Sub

    ''' <summary>Established connections from this machine to a server's port.</summary>
    Function ServerConnections(Port As String) As Integer
        Dim RemotePort = ":" & CInt(Port).ToString("X4")
        Return {"/proc/net/tcp", "/proc/net/tcp6"}.SelectMany(Function(F) IO.File.ReadAllLines(F).Skip(1)) _
            .Select(Function(L) L.Split(" "c, StringSplitOptions.RemoveEmptyEntries)) _
            .Count(Function(F) F(2).EndsWith(RemotePort) AndAlso F(3) = "01")
    End Function

    ''' <summary>This process's open handles on a file.</summary>
    Function FileHandles(File As String) As Integer
        Return IO.Directory.GetFiles("/proc/self/fd").Count(Function(F) New IO.FileInfo(F).LinkTarget = File)
    End Function

End Module
