Imports System
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Collections.Generic

Public Class DbHelper

    ''' <summary>
    ''' Shared by all callers: AddValue fills it and the one-argument GetSqlDic reads it. Neither
    ''' clears it, so values pile up from call to call until the caller empties it.
    ''' </summary>
    Public Shared dic As Dictionary(Of Object, Object) = New Dictionary(Of Object, Object)

    Public Shared Sub AddValue(ByVal str As String)
        ' The key is the current count, so the first value fills {0} and the next fills {1}. After
        ' a removal the count can repeat a key: with keys 0, 1 and 2, removing 0 leaves a count of
        ' 2, and Add then throws.
        dic.Add(dic.Count, str)
    End Sub

    Public Shared Function GetSql(ByVal path As String) As String
        Dim aReader As New StreamReader(path, System.Text.Encoding.Default)
        Dim str As String
        str = aReader.ReadToEnd()
        aReader.Close()
        ' Strips each -- comment to the end of its line and keeps the text before it, so "SELECT a
        ' -- note" plus a line feed becomes "SELECT a " plus a line feed. A comment on a last line
        ' with no line feed stays.
        str = Regex.Replace(str, "([^\n-]*)--[^\n]*\n", "$1" & vbLf)
        Return str
    End Function
    Public Shared Function GetSql(ByVal path As String, ByVal rpl() As String) As String
        Dim aReader As New StreamReader(path, System.Text.Encoding.Default)
        Dim str As String
        str = aReader.ReadToEnd()
        aReader.Close()
        str = Regex.Replace(str, "([^\n-]*)--[^\n]*\n", "$1" & vbLf)
        If rpl Is Nothing Then Return str
        ' String.Format puts rpl(0) into {0} and so on. Literal braces in the SQL must be doubled,
        ' and a placeholder past the end of rpl throws FormatException.
        Return String.Format(str, rpl)
    End Function
    Public Shared Function GetSqlDic(ByVal path As String, ByVal rpl As Dictionary(Of Object, Object)) As String
        Dim aReader As New StreamReader(path, System.Text.Encoding.Default)
        Dim str As String
        Dim a As Integer
        str = aReader.ReadToEnd()
        aReader.Close()
        str = Regex.Replace(str, "([^\n-]*)--[^\n]*\n", "$1" & vbLf)
        If rpl Is Nothing Then Return str
        Dim b(rpl.Count - 1) As String

        ' Values go into the format array in the order the dictionary enumerates them, not in key
        ' order.
        Dim vc As Dictionary(Of Object, Object).ValueCollection = rpl.Values
        a = 0
        For Each v As Object In vc
            b(a) = v.ToString
            a += 1
        Next
        Return String.Format(str, b)
    End Function
    Public Shared Function GetSqlDic(ByVal path As String) As String
        Dim aReader As New StreamReader(path, System.Text.Encoding.Default)
        Dim str As String
        Dim a As Integer
        str = aReader.ReadToEnd()
        aReader.Close()
        str = Regex.Replace(str, "([^\n-]*)--[^\n]*\n", "$1" & vbLf)
        ' With dic empty the array has no elements, so any {0} in the file throws FormatException.
        Dim b(dic.Count - 1) As String

        Dim vc As Dictionary(Of Object, Object).ValueCollection = dic.Values
        a = 0
        For Each v As Object In vc
            b(a) = v.ToString
            a += 1
        Next
        Return String.Format(str, b)
    End Function
End Class
