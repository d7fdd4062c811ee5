''' <summary>
''' Reads and writes keys of one INI file through the Windows profile-string API. The constructor
''' fixes the file path in ini, which every GetValue and SetValue call passes to Kernel32. GetValue
''' fills a 512-character buffer, so longer values come back cut short. A missing section or key
''' yields "", the default it supplies. SetValue writes the string and ignores the API's result.
''' </summary>
Public Class LboxIni
	Public ini As String

	Private Declare Auto Function GetPrivateProfileString Lib "Kernel32.dll" _
	(ByVal lpAppName As String, _
	 ByVal lpKeyName As String, _
	 ByVal lpDefault As String, _
	 ByVal lpReturnedString As System.Text.StringBuilder, _
	 ByVal nSize As Integer, _
	 ByVal lpFileName As String) As Integer

	Private Declare Auto Function WritePrivateProfileString Lib "Kernel32.dll" _
	(ByVal lpAppName As String, _
	 <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpKeyName As String, _
	 <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal lpString As String, _
	 ByVal lpFileName As String) As Integer
	Public Sub New(ByVal path As String)
		Me.ini = path
	End Sub

	Public Function GetValue(ByVal Section As String, ByVal Entry As String) As String
		Dim sb As New System.Text.StringBuilder(512)

		GetPrivateProfileString(Section, Entry, "", sb, 512 , ini)

		GetValue = sb.ToString()
	End Function
	Public Sub SetValue(ByVal Section As String, ByVal Entry As String, ByVal Value As String)
		WritePrivateProfileString(Section, Entry, Value, ini)
	End Sub
End Class
