''' <summary>
''' Runs on Mono's own registry; each test makes its keys under a new test key and removes it.
''' </summary>
Public Class LboxRegTest
	Private ReadOnly name As String = "lbox-reg-" & Guid.NewGuid().ToString("N")

	<Fact>
	Public Sub OpensEachRoot()
		Dim roots() As RegistryKey = {Registry.CurrentUser, Registry.LocalMachine, Registry.ClassesRoot}
		Dim subs() As String = {"cu", "lm", "cr"}
		Try
			For i As Integer = 0 To 2
				roots(i).CreateSubKey(name & "\" & subs(i)).Close()
			Next
			Dim regs() As LboxRegClass = {New LboxRegCurrent(name), New LboxRegLocal(name), New LboxRegClass(name)}
			For i As Integer = 0 To 2
				Assert.Equal({subs(i)}, regs(i).GetAll().Keys)
				regs(i).Close()
			Next
		Finally
			For Each root As RegistryKey In roots
				root.DeleteSubKeyTree(name, False)
			Next
		End Try
	End Sub

	<Fact>
	Public Sub ListsSubkeysAndValues()
		' Mono drops an empty binary value when it saves the key to disk, so the key stays
		' open (and in memory) while it is read.
		Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey(name)
		Try
			Dim child As RegistryKey = key.CreateSubKey("named")
			child.SetValue("", "default text")
			child.Close()
			key.CreateSubKey("plain").Close()
			key.SetValue("s", "text")
			key.SetValue("e", "%HOME%/x", RegistryValueKind.ExpandString)
			key.SetValue("d", &HFFFFFFFF, RegistryValueKind.DWord)
			key.SetValue("b", New Byte() {1, 255})
			key.SetValue("empty", New Byte() {})
			key.SetValue("m", New String() {"x", "y"})

			Dim r As New LboxRegCurrent(name)
			Dim all As Dictionary(Of String, String) = r.GetAll()
			Assert.Equal(2, all.Count)
			Assert.Equal("default text", all("named"))
			Assert.Null(all("plain"))

			Dim v As Dictionary(Of String, String) = r.GetAllValue()
			Assert.Equal(6, v.Count)
			Assert.Equal("text", v("s"))
			Assert.Equal(Environment.ExpandEnvironmentVariables("%HOME%/x"), v("e"))
			Assert.Equal("-1", v("d"))
			Assert.Equal("1 255", v("b"))
			Assert.Equal("", v("empty"))
			Assert.Equal("", v("m"))
			r.Close()
		Finally
			key.Close()
			Registry.CurrentUser.DeleteSubKeyTree(name, False)
		End Try
	End Sub

	<Fact>
	Public Sub MissingKeyGivesNothing()
		Dim r As New LboxRegCurrent(name)
		Assert.Null(r.GetAll())
		Assert.Null(r.GetAllValue())
		r.Close()
	End Sub
End Class
