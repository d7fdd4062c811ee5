''' <summary>
''' Wraps the folder, open-file and save-file dialogs behind one object. The caller sets path,
''' title, Filter and FilterIndex, then calls one of the methods. Each method creates its dialog and
''' applies only the settings that are set. It shows the dialog modally and copies the chosen path
''' into SelectedPath only on OK, then disposes the dialog. The Boolean methods signal success, and
''' the caller reads SelectedPath afterwards; GetFolderName2 returns the path itself and the
''' StringBuilder overload also writes it into the caller's buffer.
''' </summary>
Public Class LboxCommdlg
	Public path As String = Nothing
	Public title As String
	Public fbd As FolderBrowserDialog
	Public SelectedPath As String = ""

	Public Filter As String = Nothing
	Public FilterIndex As Integer = Nothing

	Public ofd As OpenFileDialog
	Public sfd As SaveFileDialog

	Public Sub New()
	End Sub

	''' <summary>
	''' パスを指定して、利用する場合のコンストラクタ。
	''' </summary>
	''' <param name="path">ディレクトリパス</param>
	Public Sub New(ByVal path As String)
		Me.path = path
	End Sub

	Public Sub New(ByVal path As String, ByVal title As String)
		Me.path = path
		Me.title = title
	End Sub

	''' <summary>
	''' フォルダを選択するダイアログを開く。
	''' </summary>
	''' <returns>見つかった場合は、true を返す。</returns>
	Public Function GetFolderName() As Boolean
		fbd = New FolderBrowserDialog

		' In VB a String compared with Nothing is also equal to "", so an unset or empty path
		' leaves the dialog's default start folder.
		If Me.path <> Nothing Then
			fbd.SelectedPath = path
		End If

		If Me.title <> Nothing Then
			fbd.Description = title
		End If

		' SelectedPath is overwritten only on OK; on cancel it keeps whatever an earlier call
		' stored.
		If fbd.ShowDialog = DialogResult.OK Then
			SelectedPath = fbd.SelectedPath
			GetFolderName = True
		Else
			GetFolderName = False
		End If

		' The field fbd still refers to this dialog after it is disposed, so it must not be shown
		' again; each call creates a new one.
		fbd.Dispose()

	End Function

	''' <summary>
	''' 開くファイルの選択するダイアログを開く。
	''' </summary>
	''' <returns>見つかった場合は、true を返す。</returns>
	Public Function OpenFileName() As Boolean
		ofd = New OpenFileDialog

		If Me.path <> Nothing Then
			ofd.InitialDirectory = path
		End If

		If Me.title <> Nothing Then
			ofd.Title = title
		End If

		If Me.Filter <> Nothing Then
			ofd.Filter = Filter
		End If

		' Nothing for an Integer is 0, so a FilterIndex of 0 is never passed and the dialog keeps
		' its own default index.
		If Me.FilterIndex <> Nothing Then
			ofd.FilterIndex = FilterIndex
		End If

		' Makes the dialog put the process's current directory back when it closes, so browsing
		' does not change how relative paths resolve.
		ofd.RestoreDirectory = True

		If ofd.ShowDialog = DialogResult.OK Then
			SelectedPath = ofd.FileName
			OpenFileName = True
		Else
			OpenFileName = False
		End If

		ofd.Dispose()

	End Function

	''' <summary>
	''' 保存するファイルの選択するダイアログを開く。
	''' </summary>
	''' <returns>見つかった場合は、true を返す。</returns>
	Public Function SaveFileName() As Boolean
		sfd = New SaveFileDialog

		If Me.path <> Nothing Then
			sfd.InitialDirectory = path
		End If

		If Me.title <> Nothing Then
			sfd.Title = title
		End If

		If Me.Filter <> Nothing Then
			sfd.Filter = Filter
		End If

		If Me.FilterIndex <> Nothing Then
			sfd.FilterIndex = FilterIndex
		End If

		sfd.RestoreDirectory = True

		If sfd.ShowDialog = DialogResult.OK Then
			SelectedPath = sfd.FileName
			SaveFileName = True
		Else
			SaveFileName = False
		End If

		sfd.Dispose()

	End Function

	''' <summary>
	''' Returns the chosen folder directly, or "" on cancel, and also updates SelectedPath on OK.
	''' </summary>
	Public Function GetFolderName2() As String
		fbd = New FolderBrowserDialog

		If Me.path <> Nothing Then
			fbd.SelectedPath = path
		End If

		If Me.title <> Nothing Then
			fbd.Description = title
		End If

		If fbd.ShowDialog = DialogResult.OK Then
			GetFolderName2 = fbd.SelectedPath
			SelectedPath = fbd.SelectedPath
		Else
			GetFolderName2 = ""
		End If

		fbd.Dispose()

	End Function

	''' <summary>
	''' The parameter named path hides the field, so the start folder comes from Me.path and the
	''' result goes into the caller's StringBuilder.
	''' </summary>
	Public Function GetFolderName(ByVal path As System.Text.StringBuilder) As Boolean
		fbd = New FolderBrowserDialog

		If Me.path <> Nothing Then
			fbd.SelectedPath = Me.path
		End If

		If Me.title <> Nothing Then
			fbd.Description = title
		End If

		If fbd.ShowDialog = DialogResult.OK Then
			' Clears the builder first so it holds only the chosen folder, not text appended to
			' old content.
			path.Remove(0, path.Length)
			path.Append(fbd.SelectedPath)

			SelectedPath = fbd.SelectedPath
			GetFolderName = True
		Else
			GetFolderName = False
		End If

		fbd.Dispose()

	End Function

End Class
