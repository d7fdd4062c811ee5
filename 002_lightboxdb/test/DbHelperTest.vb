Imports System.IO
Imports Xunit

Public Class DbHelperTest
    Private Function WriteSql(ByVal text As String) As String
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, text)
        Return path
    End Function

    <Fact>
    Public Sub GetSqlDropsCommentsAndFillsArray()
        Dim path As String = WriteSql("select a -- first" & vbLf & "from {0} where b = '{1}'" & vbLf)
        Assert.Equal("select a " & vbLf & "from t where b = 'x'" & vbLf, lightbox.db.DbHelper.GetSql(path, New String() {"t", "x"}))
        File.Delete(path)
    End Sub
End Class
