' Read registry keys through a shared base class. LboxRegClass opens a subkey of HKEY_CLASSES_ROOT
' read-only. LboxRegCurrent opens one under the current user writable, and LboxRegLocal opens one
' under the local machine read-only. GetAll maps each child key's name to its default value, and
' GetAllValue maps each value name to text. Close releases the key.
Imports Microsoft.Win32

Public Class LboxRegCurrent
	Inherits LboxRegClass

	''' <summary>
	''' The base's parameterless constructor runs first, so HKEY_CLASSES_ROOT is not opened; a
	''' missing subkey leaves regkey Nothing.
	''' </summary>
	Public Sub New(ByVal key As String)
		subkey = key
		regkey = Registry.CurrentUser.OpenSubKey(subkey, True)
	End Sub
End Class

Public Class LboxRegLocal
	Inherits LboxRegClass

	Public Sub New(ByVal key As String)
		subkey = key
		regkey = Registry.LocalMachine.OpenSubKey(subkey, False)
	End Sub
End Class

Public Class LboxRegClass
	Public subkey As String
	Public regkey As RegistryKey

	Public Sub New()
	End Sub

	Public Sub New(ByVal key As String)
		subkey = key
		regkey = Registry.ClassesRoot.OpenSubKey(subkey, False)
	End Sub

	Public Function GetAll() As Dictionary(Of String, String)
		Dim list As New Dictionary(Of String, String)

		If regkey Is Nothing Then
			GetAll = Nothing
		Else
			Dim names() As String = regkey.GetSubKeyNames()
			Dim name As String
			Dim child As RegistryKey

			' Names are pre-filled with "" and then replaced with each child key's default value.
			For Each name In names
				list.Add(name, "")
			Next

			For Each name In names
				child = regkey.OpenSubKey(name, False)
				list(name) = CStr(child.GetValue(""))
				child.Close()
			Next

			GetAll = list
		End If
	End Function

	Public Function GetAllValue() As Dictionary(Of String, String)
		Dim bin() As Byte
		Dim list As New Dictionary(Of String, String)

		If regkey Is Nothing Then
			GetAllValue = Nothing
		Else
			Dim name As String
			Dim kind As RegistryValueKind
			Dim names() As String = regkey.GetValueNames()
			Dim str As String
			Dim i As Integer

			For Each name In names
				list.Add(name, "")
			Next

			' Only String, ExpandString, DWord and Binary values are converted; every other kind
			' keeps "".
			For Each name In names
				kind = regkey.GetValueKind(name)

				If kind = RegistryValueKind.String Then
					list(name) = CStr(regkey.GetValue(name))
				End If

				If kind = RegistryValueKind.ExpandString Then
					list(name) = CStr(regkey.GetValue(name))
				End If

				If kind = RegistryValueKind.DWord Then
					list(name) = CStr(regkey.GetValue(name))
				End If

				' Bytes are written as decimal numbers separated by spaces, e.g. bytes 1, 255, 16
				' give "1 255 16".
				If kind = RegistryValueKind.Binary Then
					bin = CType(regkey.GetValue(name), Byte())
					str = ""
					For i = 0 To bin.Length - 1
						If i <> 0 Then
							str &= " "
						End If
						str &= bin(i).ToString()
					Next
					list(name) = str
				End If
			Next

			GetAllValue = list
		End If
	End Function

	Public Sub Close()
		' Returns early when no key was opened, so Close can follow a failed open.
		If regkey Is Nothing Then Return

		regkey.Close()
	End Sub
End Class
