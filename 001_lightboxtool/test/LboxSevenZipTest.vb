''' <summary>
''' Builds a zip of two files with a fixed write time through DoSevenZip, then walks it with
''' FindFirst and FindNext. It checks each entry's name, sizes, method and the date that
''' ConvDateTime puts into the st field. A search returns 0 while it finds an entry and -1 after the
''' last one. OpenArchive gives IntPtr.Zero for a missing file and for a non-archive. Load comes
''' first, and the handle goes back through CloseArchive before Dispose.
''' </summary>
Public Class LboxSevenZipTest
    <Fact>
    Public Sub MakeArchiveThenListEntriesWithDates()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "a.txt"), "hello")
        File.WriteAllText(Path.Combine(dir, "b c.txt"), New String("z"c, 1000))
        Dim modified As New DateTime(2023, 7, 14, 9, 30, 20)
        File.SetLastWriteTime(Path.Combine(dir, "a.txt"), modified)
        File.SetLastWriteTime(Path.Combine(dir, "b c.txt"), modified)
        Dim arc As String = Path.Combine(dir, "t.zip")

        Dim sz As New LboxSevenZip
        Assert.True(sz.Load())
        Dim output As New StringBuilder(4096)
        ' The paths are quoted because "b c.txt" holds a space. The output buffer and its capacity
        ' go in together, and 0 means success.
        Assert.Equal(0, sz.DoSevenZip(IntPtr.Zero, "a -tzip """ & arc & """ """ & Path.Combine(dir, "a.txt") & """ """ & Path.Combine(dir, "b c.txt") & """", output, output.Capacity))
        Assert.Contains("Everything is Ok", output.ToString())
        Assert.False(sz.GetRunning())

        Dim h As IntPtr = sz.OpenArchive(IntPtr.Zero, arc, 0)
        Assert.NotEqual(IntPtr.Zero, h)
        Dim info As New LboxSevenZip.INDIVIDUALINFO
        Assert.Equal(0, sz.FindFirst(h, "*", info))
        Assert.Equal("a.txt", info.szFileName)
        Assert.Equal(5, info.dwOriginalSize)
        sz.ConvDateTime(info)
        ' Zip stores times in 2-second steps, so the even seconds survive the round trip
        ' unchanged.
        Assert.Equal(modified, New DateTime(sz.st.wYear, sz.st.wMonth, sz.st.wDay, sz.st.wHour, sz.st.wMinute, sz.st.wSecond))
        Assert.Equal(CShort(modified.DayOfWeek), sz.st.wDayOfWeek)
        Assert.Equal(0, sz.FindNext(h, info))
        Assert.Equal("b c.txt", info.szFileName)
        Assert.Equal(1000, info.dwOriginalSize)
        ' A thousand identical characters compress to fewer bytes.
        Assert.True(info.dwCompressedSize < 1000)
        Assert.Equal("Deflate", info.szMode)
        Assert.Equal(-1, sz.FindNext(h, info))
        ' A new pattern restarts the search, so "b*" skips a.txt.
        Assert.Equal(0, sz.FindFirst(h, "b*", info))
        Assert.Equal("b c.txt", info.szFileName)
        Assert.Equal(0, sz.CloseArchive(h))

        Assert.Equal(IntPtr.Zero, sz.OpenArchive(IntPtr.Zero, Path.Combine(dir, "missing.zip"), 0))
        Assert.Equal(IntPtr.Zero, sz.OpenArchive(IntPtr.Zero, Path.Combine(dir, "a.txt"), 0))
        ' Extracting a missing archive gives a nonzero result.
        Assert.NotEqual(0, sz.DoSevenZip(IntPtr.Zero, "x """ & Path.Combine(dir, "missing.zip") & """", output, output.Capacity))
        sz.Dispose()
        Directory.Delete(dir, True)
    End Sub
End Class
