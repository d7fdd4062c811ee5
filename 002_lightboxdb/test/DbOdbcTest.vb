''' <summary>
''' Runs DbOdbc through DbInterface on a database reached by the ODBC driver named in NewDb. Execute
''' returns the affected rows: 0 for CREATE, and -2 on failure with myError set. Query and Read walk
''' the rows, GetValue and GetDate turn NULL into "", and QueryAndRead tells whether any row came
''' back. A wrong password makes Connect fail with the connection string and the server message in
''' myError.
''' </summary>
Public Class DbOdbcTest
    Private Function NewDb(ByVal pass As String) As DbInterface
        Return New DbOdbc("MariaDB Unicode", "localhost", "lightbox", "lightbox", pass)
    End Function

    <Fact>
    Public Sub QueriesAndChangesTheDatabase()
        Dim db As DbInterface = NewDb("lightbox")
        Assert.True(db.Connect(), db.myError)
        ' The result is not checked, since the table may not exist yet.
        db.Execute("DROP TABLE IF EXISTS odbc_t")
        Assert.Equal(0, db.Execute("CREATE TABLE odbc_t (id INT, name VARCHAR(20), born DATE)"))
        Assert.Equal(1, db.Execute("INSERT INTO odbc_t VALUES (1, 'あい', '2024-02-29')"))
        Assert.Equal(1, db.Execute("INSERT INTO odbc_t VALUES (2, NULL, NULL)"))
        Assert.Equal(2, db.Execute("UPDATE odbc_t SET id = id + 10"))
        Assert.Equal(-2, db.Execute("UPDATE no_such_table SET x = 1"))
        Assert.Contains("no_such_table", db.myError)

        Assert.True(db.Query("SELECT id, name, born FROM odbc_t ORDER BY id"))
        Assert.True(db.Read())
        Assert.Equal("11", db.GetValue("id"))
        Assert.Equal("あい", db.GetValue(1))
        ' GetDate formats with the current culture's short date pattern.
        Assert.Equal(New Date(2024, 2, 29).ToString("d"), db.GetDate("born"))
        Assert.True(db.Read())
        Assert.Equal("", db.GetValue("name"))
        Assert.Equal("", db.GetDate(2))
        Assert.False(db.Read())

        Assert.True(db.QueryAndRead("SELECT name FROM odbc_t WHERE id = 11"))
        Assert.False(db.QueryAndRead("SELECT name FROM odbc_t WHERE id = 99"))
        db.Close()
        Assert.False(db.Read())
        ' After Close, Read fails and leaves a reader-closed message in myError.
        Assert.Equal("Reader は閉じられています", db.myError)
        db.CloseAndDispose()
    End Sub

    <Fact>
    Public Sub ConnectWithWrongPasswordFails()
        Dim db As DbInterface = NewDb("wrong")
        Assert.False(db.Connect())
        Assert.Contains("接続文字列=" & db.myConnectString, db.myError)
        Assert.Contains("Access denied", db.myError)
    End Sub
End Class
