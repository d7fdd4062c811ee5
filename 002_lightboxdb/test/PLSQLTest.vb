' PLSQL and DbOracle.QueryProcText against the Oracle client stand-in (stubs/oci)
Public Class PLSQLTest
    <Fact>
    Public Sub RunsBlocksReadsOutputAndCallsProcedures()
        ' The shared NewServer file lets PLSQL and the later DbOracle open the same database.
        Dim server As String = DbOracleTest.NewServer()
        Dim pl As New PLSQL(server, "scott", "tiger")
        Assert.True(pl.Connect(), pl.myError)
        Dim proc As String = "CREATE OR REPLACE PROCEDURE hello (who IN VARCHAR2) IS" & vbLf &
                             "BEGIN" & vbLf & "  DBMS_OUTPUT.PUT_LINE('Hello, ' || who);" & vbLf & "END hello;"
        Assert.True(pl.Build(proc), pl.myError)
        ' Output is enabled before the blocks whose lines are read back.
        Assert.True(pl.Enable_DBMS_OUTPUT(), pl.myError)
        Assert.True(pl.Build("BEGIN DBMS_OUTPUT.PUT_LINE('one'); DBMS_OUTPUT.PUT_LINE('it''s two'); END;"), pl.myError)

        Assert.True(pl.Start_DBMS_OUTPUT(100), pl.myError)
        Assert.Equal("one", pl.Get_DBMS_OUTPUT())
        ' EOD stays False while a line is still waiting.
        Assert.False(pl.EOD)
        Assert.Equal("it's two", pl.Get_DBMS_OUTPUT())
        ' Once the lines are used up, Get gives "" and EOD turns True.
        Assert.Equal("", pl.Get_DBMS_OUTPUT())
        Assert.True(pl.EOD)

        ' PrepareProc readies myCommand. Parameters are added to it by name, and CallProc runs the
        ' procedure.
        pl.PrepareProc("hello")
        pl.myCommand.Parameters.Add(New OracleParameter("who", "あい"))
        Assert.True(pl.CallProc(), pl.myError)
        Assert.True(pl.Start_DBMS_OUTPUT(100), pl.myError)
        Assert.Equal("Hello, あい", pl.Get_DBMS_OUTPUT())
        Assert.True(pl.Build("BEGIN NULL; END;"), pl.myError)
        ' Start still succeeds after a block that wrote nothing.
        Assert.True(pl.Start_DBMS_OUTPUT(100), pl.myError)
        Assert.True(pl.Enable_DBMS_OUTPUT(), pl.myError)

        ' A syntax error and an unknown procedure both make Build return False, with a PLS- code
        ' in myError.
        Assert.False(pl.Build("BEGIN DBMS_OUTPUT.PUT_LINE('x' END;"))
        Assert.Contains("PLS-", pl.myError)
        Assert.False(pl.Build("BEGIN no_such_proc(1); END;"))
        Assert.Contains("PLS-00201", pl.myError)
        pl.Close()
        Assert.Equal(ConnectionState.Closed, pl.myCon.State)
        pl.CloseAndDispose()
        Assert.Null(pl.myCon)

        Dim db As New DbOracle(server, "scott", "tiger")
        Assert.True(db.Connect(), db.myError)
        ' QueryProcText returns the stored source without its leading "CREATE OR REPLACE ".
        Assert.Equal(proc.Substring("CREATE OR REPLACE ".Length), db.QueryProcText("hello"))
        Assert.True(db.Connect(), db.myError)
        Assert.True(db.QueryAndRead(DbOracle._SQL_ORA_PROC))
        ' The procedure also appears in the object catalog, under its upper-case name.
        Assert.Equal("HELLO", db.GetValue("OBJECT_NAME"))
        db.CloseAndDispose()
    End Sub
End Class
