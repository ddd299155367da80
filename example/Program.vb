''' <summary>
''' Opens a SQLite file in the temp folder, rebuilds a two-row people table, and prints the
''' connection check, the query's status and each row.
''' </summary>
Module Program
    Sub Main()
        Dim Db As New SQLite With {.Location = IO.Path.Combine(IO.Path.GetTempPath(), "actdb-example.db")}
        Dim Result As String = "", Rows As DataTable = Nothing
        Console.WriteLine("TestKoneksi: " & Db.TestKoneksi())
        ' Dropping the table first lets the example run again on the same temp file.
        Db.GetExecute("DROP TABLE IF EXISTS people", Result)
        Db.GetExecute("CREATE TABLE people (id INTEGER, name TEXT)", Result)
        Db.GetExecute("INSERT INTO people VALUES (1, 'Andi'), (2, 'Budi')", Result)
        ' Passing Rows picks the query overload, which fills the table from the query.
        Db.GetExecute("SELECT id, name FROM people ORDER BY id", Result, Rows)
        Console.WriteLine("GetExecute: " & Result)
        For Each Row As DataRow In Rows.Rows
            Console.WriteLine($"{Row("id")} {Row("name")}")
        Next
    End Sub
End Module
