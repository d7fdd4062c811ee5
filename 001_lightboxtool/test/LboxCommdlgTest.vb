''' <summary>
''' Drives Mono's dialogs under Xvfb. Mono's folder dialog finds only folders below the home
''' folder, so the test folder lives there.
''' </summary>
Public Class LboxCommdlgTest
	Implements IDisposable

	''' <summary>
	''' xUnit makes a new instance for each test, so every test gets its own folder. The hex GUID
	''' suffix keeps runs apart, and it lives below the home folder where Mono's folder dialog can
	''' reach it.
	''' </summary>
	Private ReadOnly dir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "lbox-dlg-" & Guid.NewGuid().ToString("N"))

	Public Sub New()
		' CreateDirectory also makes dir itself, since it creates missing parents. PickFolder
		' selects "pick", and ChoosesAFileToOpen types a.txt.
		IO.Directory.CreateDirectory(IO.Path.Combine(dir, "pick"))
		IO.File.WriteAllText(IO.Path.Combine(dir, "a.txt"), "")
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		' The True argument deletes the folder recursively, so files the tests created go too.
		IO.Directory.Delete(dir, True)
	End Sub

	''' <summary>
	''' Runs job on its own STA thread; act gets the dialog's form from a timer inside the
	''' dialog's loop. A failure in act cancels the dialog and is thrown here.
	''' </summary>
	Private Function Run(Of T)(ByVal job As Func(Of T), ByVal act As Action(Of Form)) As T
		' If job throws, this keeps its default and err carries the exception.
		Dim result As T
		Dim err As Exception = Nothing
		Dim th As New Threading.Thread(
			Sub()
				' The timer is made on the STA thread, so its Tick runs inside that thread's
				' message loop while the modal dialog is open. It polls every 100 ms until a form
				' appears.
				Dim tm As New Timer With {.Interval = 100}
				AddHandler tm.Tick,
					Sub()
						Dim forms As New List(Of Form)(Application.OpenForms.Cast(Of Form)())
						If forms.Count = 0 Then Return
						' The timer stops before act, so act runs only once, on the first form
						' found.
						tm.Stop()
						Try
							act(forms(0))
						Catch ex As Exception
							err = ex
							' Cancelling closes the dialog so job returns and the thread ends;
							' without it, Join would wait out its full 30 seconds.
							CType(forms(0).CancelButton, Button).PerformClick()
						End Try
					End Sub
				tm.Start()
				Try
					result = job()
				Catch ex As Exception
					err = ex
				End Try
				' The timer is disposed on the thread that made it, after the dialog has returned.
				tm.Dispose()
			End Sub)
		th.SetApartmentState(Threading.ApartmentState.STA)
		' It is a background thread, so a dialog that never closes does not keep the test process
		' alive after Join gives up.
		th.IsBackground = True
		th.Start()
		Assert.True(th.Join(30000), "the dialog did not close")
		' The error from act or from job is wrapped, so the failure surfaces on the test thread.
		If err IsNot Nothing Then Throw New Exception("in the dialog", err)
		Return result
	End Function

	Private Shared Sub Cancel(ByVal form As Form)
		CType(form.CancelButton, Button).PerformClick()
	End Sub

	Private Shared Function Combo(ByVal form As Form, ByVal style As ComboBoxStyle) As ComboBox
		' Matching the exact type skips ComboBox subclasses. DropDownList is the filter box and
		' DropDown is the editable file-name box.
		Return form.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = style)
	End Function

	' Checks the description and the start folder, then chooses its subfolder "pick".
	Private Sub PickFolder(ByVal form As Form)
		Dim tree As TreeView = form.Controls.OfType(Of TreeView)().First()
		Assert.Equal("Choose", form.Controls.OfType(Of Label)().First().Text)
		' The tree starts with the start folder selected, shown by its last path part.
		Assert.Equal(IO.Path.GetFileName(dir), tree.SelectedNode.Text)
		tree.SelectedNode.Expand()
		' First throws if no child node is named "pick", which fails the dialog through Run.
		tree.SelectedNode = tree.SelectedNode.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = "pick")
		CType(form.AcceptButton, Button).PerformClick()
	End Sub

	<Fact>
	Public Sub ChoosesAFolder()
		Dim pick As String = IO.Path.Combine(dir, "pick")
		Dim c As New LboxCommdlg(dir, "Choose")
		' GetFolderName answers True or False and leaves the choice in SelectedPath.
		Assert.True(Run(AddressOf c.GetFolderName, AddressOf PickFolder))
		Assert.Equal(pick, c.SelectedPath)

		c = New LboxCommdlg(dir, "Choose")
		' GetFolderName2 returns the chosen path itself.
		Assert.Equal(pick, Run(AddressOf c.GetFolderName2, AddressOf PickFolder))
		Assert.Equal(pick, c.SelectedPath)

		c = New LboxCommdlg(dir, "Choose")
		' The StringBuilder overload replaces the old text with the chosen path.
		Dim sb As New Text.StringBuilder("old")
		Assert.True(Run(Function() c.GetFolderName(sb), AddressOf PickFolder))
		Assert.Equal(pick, sb.ToString())
		Assert.Equal(pick, c.SelectedPath)
	End Sub

	<Fact>
	Public Sub ChoosesAFileToOpen()
		Dim c As New LboxCommdlg(dir, "Open it")
		c.Filter = "Text|*.txt|All|*.*"
		' FilterIndex counts from 1, so 2 selects "All", as the filter box assertion shows.
		c.FilterIndex = 2
		Assert.True(Run(AddressOf c.OpenFileName,
			Sub(form)
				Assert.Equal("Open it", form.Text)
				Assert.Equal("All", Combo(form, ComboBoxStyle.DropDownList).Text)
				' The typed name is joined to the start folder to make SelectedPath.
				Combo(form, ComboBoxStyle.DropDown).Text = "a.txt"
				CType(form.AcceptButton, Button).PerformClick()
			End Sub))
		Assert.Equal(IO.Path.Combine(dir, "a.txt"), c.SelectedPath)
	End Sub

	' FilterIndex stays 0, so the dialog keeps its own first filter.
	<Fact>
	Public Sub ChoosesAFileToSave()
		Dim c As New LboxCommdlg(dir, "Save it")
		c.Filter = "Text|*.txt|All|*.*"
		Assert.True(Run(AddressOf c.SaveFileName,
			Sub(form)
				Assert.Equal("Save it", form.Text)
				Assert.Equal("Text", Combo(form, ComboBoxStyle.DropDownList).Text)
				Combo(form, ComboBoxStyle.DropDown).Text = "new.txt"
				CType(form.AcceptButton, Button).PerformClick()
			End Sub))
		Assert.Equal(IO.Path.Combine(dir, "new.txt"), c.SelectedPath)
	End Sub

	<Fact>
	Public Sub CancelKeepsOldValues()
		Dim c As New LboxCommdlg(dir, "Choose")
		c.SelectedPath = "old"
		Dim sb As New Text.StringBuilder("keep")
		Assert.False(Run(AddressOf c.GetFolderName, AddressOf Cancel))
		' On cancel, GetFolderName2 gives "" instead of False.
		Assert.Equal("", Run(AddressOf c.GetFolderName2, AddressOf Cancel))
		Assert.False(Run(Function() c.GetFolderName(sb), AddressOf Cancel))
		Assert.False(Run(AddressOf c.OpenFileName, AddressOf Cancel))
		Assert.False(Run(AddressOf c.SaveFileName, AddressOf Cancel))
		' No cancelled dialog touched SelectedPath or the StringBuilder.
		Assert.Equal("old", c.SelectedPath)
		Assert.Equal("keep", sb.ToString())
	End Sub
End Class
