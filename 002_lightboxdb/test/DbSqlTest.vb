' DbSql against the SQL Server stand-in (stubs/tds) started by stubs/setup.sh
Public Class DbSqlTest
    Private Function NewDb(ByVal database As String) As DbInterface
        ' Data Source takes host and port joined by a comma, and the same value serves as user and
        ' password.
        Return New DbSql("127.0.0.1,14330", database, "lightbox", "lightbox")
    End Function

    <Fact>
    Public Sub QueriesAndChangesTheDatabase()
        Dim db As DbInterface = NewDb("lightbox")
        Assert.True(db.Connect(), db.myError)
        db.Execute("DROP TABLE IF EXISTS sqlserver_t")
        ' CREATE gives -1 here, where ODBC gave 0, because no row count comes back for statements
        ' other than INSERT, UPDATE and DELETE.
        Assert.Equal(-1, db.Execute("CREATE TABLE sqlserver_t (id INT, name NVARCHAR(20), score REAL, born DATE)"))
        Assert.Equal(1, db.Execute("INSERT INTO sqlserver_t VALUES (1, 'あい', 1.5, '2024-02-29')"))
        Assert.Equal(1, db.Execute("INSERT INTO sqlserver_t VALUES (2, NULL, NULL, NULL)"))
        Assert.Equal(2, db.Execute("UPDATE sqlserver_t SET id = id + 10"))

        Assert.True(db.Query("SELECT id, name, score, born FROM sqlserver_t ORDER BY id"))
        Assert.True(db.Read())
        Assert.Equal("11", db.GetValue("id"))
        Assert.Equal("あい", db.GetValue(1))
        ' The expected value goes through ToString, so the current culture's decimal separator
        ' applies.
        Assert.Equal((1.5).ToString(), db.GetValue("score"))
        Assert.Equal(New Date(2024, 2, 29).ToString("d"), db.GetDate("born"))
        Assert.True(db.Read())
        Assert.Equal("", db.GetValue("name"))
        Assert.Equal("", db.GetDate(3))
        Assert.False(db.Read())

        Assert.True(db.QueryAndRead("SELECT name FROM sqlserver_t WHERE id = 11"))
        Assert.Equal(1, db.Execute("DELETE FROM sqlserver_t WHERE id = 12"))
        Assert.False(db.QueryAndRead("SELECT name FROM sqlserver_t WHERE id = 99"))
        db.Close()
        Assert.False(db.Read())
        Assert.Equal("Reader は閉じられています", db.myError)
        db.CloseAndDispose()
    End Sub

    <Fact>
    Public Sub ErrorsGoToMyError()
        Dim db As DbInterface = NewDb("lightbox")
        ' Read before any Query fails with a never-queried message, and needs no connection.
        Assert.False(db.Read())
        Assert.Equal("Query が一度も実行されていません", db.myError)
        Assert.True(db.Connect(), db.myError)
        Assert.Equal(-2, db.Execute("UPDATE no_such_table SET x = 1"))
        Assert.Contains("no_such_table", db.myError)
        ' Query on a missing table returns False rather than throwing.
        Assert.False(db.Query("SELECT * FROM no_such_table"))
        db.CloseAndDispose()

        db = NewDb("no_such_db")
        Assert.False(db.Connect())
        ' The message carries the connection string with the password masked as ****.
        Assert.Contains("接続文字列=Data Source=127.0.0.1,14330;Initial Catalog=no_such_db;User ID=lightbox;Password=****;", db.myError)
        Assert.Contains("Cannot open database", db.myError)
    End Sub
End Class
