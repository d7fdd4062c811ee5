''' <summary>
''' Lists an archive's entries with their dates: the user picks the archive, and the folder it
''' was in is kept in example.ini (next to the program) as the next start folder.
''' </summary>
Module Program
	<STAThread()> Sub Main()
		Dim ini As New LboxIni(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example.ini"))
		Dim folder As String = ini.GetValue("Example", "LastFolder")
		If folder = "" Then folder = Environment.CurrentDirectory
		Dim dlg As New LboxCommdlg(folder, "Choose an archive")
		dlg.Filter = "Archives (*.zip;*.7z)|*.zip;*.7z|All files (*.*)|*.*"
		If Not dlg.OpenFileName() Then Return
		ini.SetValue("Example", "LastFolder", IO.Path.GetDirectoryName(dlg.SelectedPath))

		Dim sz As New LboxSevenZip
		If Not sz.Load() Then
			Console.WriteLine("7-zip32.dll not found")
			Return
		End If
		Dim harc As IntPtr = sz.OpenArchive(IntPtr.Zero, dlg.SelectedPath, 0)
		If harc = IntPtr.Zero Then
			Console.WriteLine("Not an archive: " & dlg.SelectedPath)
		Else
			Dim info As New LboxSevenZip.INDIVIDUALINFO
			Dim found As Integer = sz.FindFirst(harc, "*", info)
			Do While found = 0
				sz.ConvDateTime(info)
				Console.WriteLine("{0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00} {6,10} {7}", sz.st.wYear, sz.st.wMonth, sz.st.wDay, sz.st.wHour, sz.st.wMinute, sz.st.wSecond, info.dwOriginalSize, info.szFileName)
				found = sz.FindNext(harc, info)
			Loop
			sz.CloseArchive(harc)
		End If
		sz.Dispose()
	End Sub
End Module
