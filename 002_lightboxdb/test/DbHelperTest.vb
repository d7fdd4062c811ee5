''' <summary>
''' Writes SQL into temp files and checks DbHelper's two readers. GetSql cuts each "--" comment to
''' the end of its line, keeping the text before it and the newline, and fills {n} placeholders from
''' an array. GetSqlDic takes its values from a dictionary, or from the shared dic filled by
''' AddValue when none is given.
''' </summary>
Public Class DbHelperTest
    Private Function WriteSql(ByVal text As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub GetSqlDropsCommentsAndFillsArray()
        Dim path As String = WriteSql("select a -- first" & vbLf & "-- whole line" & vbLf & "from {0} where b = '{1}'" & vbLf)
        Assert.Equal("select a " & vbLf & vbLf & "from {0} where b = '{1}'" & vbLf, DbHelper.GetSql(path))
        Assert.Equal("select a " & vbLf & vbLf & "from t where b = 'x'" & vbLf, DbHelper.GetSql(path, New String() {"t", "x"}))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub GetSqlDicFillsFromDictionaryAndSharedDic()
        Dim path As String = WriteSql("select {0} from {1} -- note" & vbLf)
        Dim rpl As New Dictionary(Of Object, Object)
        rpl.Add("col", "a")
        rpl.Add("table", "t")
        ' The values fill {0} and {1} in the order they were added.
        Assert.Equal("select a from t " & vbLf, DbHelper.GetSqlDic(path, rpl))

        ' dic is Shared, so it is cleared first to drop values left by earlier calls.
        DbHelper.dic.Clear()
        DbHelper.AddValue("b")
        DbHelper.AddValue("u")
        Assert.Equal("select b from u " & vbLf, DbHelper.GetSqlDic(path))
        File.Delete(path)
    End Sub
End Class
