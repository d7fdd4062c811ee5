''' <summary>
''' Checks LboxIni against a new ini file in a random temp folder that NewIni seeds with two
''' sections. Section and key lookups ignore case, and a missing section or key reads as "". A
''' Nothing value deletes that key, and a Nothing key deletes the whole section. Each test deletes
''' the folder through the ini field.
''' </summary>
Public Class LboxIniTest
    Private Function NewIni() As LboxIni
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim ini As New LboxIni(Path.Combine(dir, "test.ini"))
        ini.SetValue("Window", "Width", "640")
        ini.SetValue("Window", "Height", "480")
        ini.SetValue("Recent", "Folder", "/tmp/日本語")
        Return ini
    End Function

    <Fact>
    Public Sub SetValueThenGetValue()
        Dim ini As LboxIni = NewIni()
        Assert.Equal("640", ini.GetValue("window", "WIDTH"))
        Assert.Equal("480", ini.GetValue("Window", "Height"))
        Assert.Equal("/tmp/日本語", ini.GetValue("Recent", "Folder"))
        ini.SetValue("Window", "Width", "800")
        Assert.Equal("800", ini.GetValue("Window", "Width"))
        Assert.Equal("", ini.GetValue("Window", "Depth"))
        Assert.Equal("", ini.GetValue("Missing", "Width"))

        ini.SetValue("Window", "Long", New String("x"c, 600))
        ' 600 characters are written but only the first 511 come back.
        Assert.Equal(New String("x"c, 511), ini.GetValue("Window", "Long"))
        Directory.Delete(Path.GetDirectoryName(ini.ini), True)
        ' The folder is gone, so the lookup finds no file and falls back to "".
        Assert.Equal("", ini.GetValue("Window", "Width"))
    End Sub

    <Fact>
    Public Sub SetValueNothingDeletesKeyThenSection()
        Dim ini As LboxIni = NewIni()
        ini.SetValue("Window", "Width", Nothing)
        Assert.Equal("", ini.GetValue("Window", "Width"))
        Assert.Equal("480", ini.GetValue("Window", "Height"))
        ini.SetValue("Window", Nothing, Nothing)
        Assert.Equal("", ini.GetValue("Window", "Height"))
        Assert.Equal("/tmp/日本語", ini.GetValue("Recent", "Folder"))
        Directory.Delete(Path.GetDirectoryName(ini.ini), True)
    End Sub
End Class
