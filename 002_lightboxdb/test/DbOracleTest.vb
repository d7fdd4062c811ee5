' DbOracle against the Oracle client stand-in (stubs/oci, libclntsh.so on LD_LIBRARY_PATH):
' the server name is an empty SQLite file made by the test
Public Class DbOracleTest
    ''' <summary>
    ''' Each call makes a new empty file in temp. DbOracle takes its path as the server name, so
    ''' every test starts from an empty database. It is Public Shared so PLSQLTest can use it.
    ''' </summary>
    Public Shared Function NewServer() As String
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "ora" & Guid.NewGuid().ToString("N") & ".db")
        File.WriteAllBytes(path, New Byte() {})
        Return path
    End Function

    <Fact>
    Public Sub QueriesChangesAndReadsTheCatalog()
        Dim ora As New DbOracle(NewServer(), "scott", "tiger")
        Dim db As DbInterface = ora
        Assert.True(db.Connect(), db.myError)
        Assert.Equal(0, db.Execute("CREATE TABLE t (id NUMBER(10), name VARCHAR2(20), born DATE)"))
        Assert.Equal(1, db.Execute("INSERT INTO t VALUES (1, 'あい', '2024-02-29')"))
        Assert.Equal(1, db.Execute("INSERT INTO t VALUES (2, NULL, NULL)"))
        Assert.Equal(2, db.Execute("UPDATE t SET id = id + 10"))
        ' A missing table gives -2, and the Oracle error code lands in myError.
        Assert.Equal(-2, db.Execute("UPDATE no_such_table SET x = 1"))
        Assert.Contains("ORA-00942", db.myError)

        Assert.True(db.Query("SELECT id, name, born FROM t ORDER BY id"))
        ' Field count and column names are known right after Query, before any Read. The names
        ' come back upper case, and IsRow is True since the result has rows.
        Assert.Equal(3, ora.GetFieldCount())
        Assert.Equal("NAME", ora.GetName(1))
        Assert.True(ora.IsRow())
        Assert.True(db.Read())
        Assert.Equal("11", db.GetValue("id"))
        Assert.Equal("あい", db.GetValue(1))
        Assert.Equal(New Date(2024, 2, 29).ToString("d"), db.GetDate("born"))
        Assert.True(db.Read())
        ' IsNull works by column name or by index.
        Assert.True(ora.IsNull("name"))
        Assert.True(ora.IsNull(2))
        Assert.Equal("", db.GetValue("name"))
        Assert.Equal("", db.GetDate(2))
        Assert.False(db.Read())
        Assert.True(db.QueryAndRead("SELECT name FROM t WHERE id = 11"))
        Assert.False(db.QueryAndRead("SELECT name FROM t WHERE id = 99"))

        ' QueryTableInfo leaves the column list open for Read. Columns come in declared order,
        ' upper case, with bare type names and no sizes.
        Assert.True(ora.QueryTableInfo("t"))
        Dim columns As String = ""
        While db.Read()
            columns &= db.GetValue("COLUMN_NAME") & ":" & db.GetValue("DATA_TYPE") & " "
        End While
        Assert.Equal("ID:NUMBER NAME:VARCHAR2 BORN:DATE ", columns)

        ' Each catalog query only has to run; the content of tables and users is checked below.
        For Each sql As String In {DbOracle._SQLTables, DbOracle._SQLViews, DbOracle._SQLUsers, DbOracle._SQL_ORA_TABLE_COMMENT,
                                   DbOracle._SQL_ORA_DIR, DbOracle._SQL_ORA_SYNONYM, DbOracle._SQL_ORA_SEQ, DbOracle._SQL_ORA_OBJECT, DbOracle._SQL_ORA_PROC}
            Assert.True(db.Query(sql), sql & ": " & db.myError)
        Next
        Assert.True(db.QueryAndRead(DbOracle._SQLTables))
        Assert.Equal("T", db.GetValue("TABLE_NAME"))
        Assert.True(db.QueryAndRead(DbOracle._SQLUsers))
        Assert.Equal("SCOTT", db.GetValue("USERNAME"))

        ' Both transactions come from myCon. The commit keeps 'x' and the rollback drops 'y', as
        ' the read-back shows.
        Dim tr = ora.myCon.BeginTransaction()
        Assert.Equal(1, ora.ExecuteTransaction("UPDATE t SET name = 'x' WHERE id = 11", tr))
        tr.Commit()
        tr = ora.myCon.BeginTransaction()
        Assert.Equal(1, ora.ExecuteTransaction("UPDATE t SET name = 'y' WHERE id = 11", tr))
        tr.Rollback()
        Assert.True(db.QueryAndRead("SELECT name FROM t WHERE id = 11"))
        Assert.Equal("x", db.GetValue(0))

        Assert.False(ora.IsReaderClosed())
        db.Close()
        ' Close shuts both the reader and the connection.
        Assert.True(ora.IsReaderClosed())
        Assert.True(ora.IsConnectClosed())
        Assert.False(db.Read())
        db.CloseAndDispose()
        ' CloseAndDispose also clears myCon.
        Assert.Null(ora.myCon)
    End Sub

    <Fact>
    Public Sub ConnectToMissingServerFails()
        Dim db As DbInterface = New DbOracle(IO.Path.Combine(IO.Path.GetTempPath(), "no-such.db"), "scott", "tiger")
        Assert.False(db.Connect())
        Assert.Contains("接続文字列=" & db.myConnectString, db.myError)
        ' A missing server file fails Connect with the connection string and ORA-12154 in myError.
        Assert.Contains("ORA-12154", db.myError)
    End Sub
End Class
