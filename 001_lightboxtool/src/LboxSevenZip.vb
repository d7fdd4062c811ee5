' Loads 7-zip32.dll at run time and exposes its archive functions as delegates. Load must run
' first. It stores the module handle and resolves each export separately, so any delegate whose
' export is absent stays Nothing. Callers pass INDIVIDUALINFO objects to FindFirst and FindNext,
' which fill them. ConvDateTime turns an entry's DOS date and time into calendar fields in the
' shared st field. Dispose frees the library.
Imports System.Runtime.InteropServices

Public Class LboxSevenZip
	''' <summary>
	''' Zero until Load succeeds; ConvDateTime and Dispose check it before touching the library.
	''' </summary>
	Private hModule As IntPtr
	Public OpenArchive As SevenZipOpenArchive
	Public CloseArchive As SevenZipCloseArchive
	Public FindFirst As SevenZipFindFirst
	Public FindNext As SevenZipFindNext
	Public GetRunning As SevenZipGetRunning
	Public DoSevenZip As SevenZip
	''' <summary>
	''' Shared output buffers: each ConvDateTime call overwrites ft and st, so read st before
	''' converting the next entry.
	''' </summary>
	Public ft As New FILETIME
	Public st As New SYSTEMTIME
	''' <summary>
	''' Ansi because GetProcAddress takes export names as single-byte strings.
	''' </summary>
	<DllImport("Kernel32.dll", CharSet:=CharSet.Ansi)> _
	Private Shared Function LoadLibrary(ByVal lpDllName As String) As IntPtr
	End Function
	<DllImport("Kernel32.dll", CharSet:=CharSet.Auto)> _
	Private Shared Function FreeLibrary(ByVal hModule As IntPtr) As Integer
	End Function
	<DllImport("Kernel32.dll", CharSet:=CharSet.Ansi)> _
	Private Shared Function GetProcAddress(ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
	End Function
	<DllImport("Kernel32.dll", CharSet:=CharSet.Ansi)> _
	Private Shared Function DosDateTimeToFileTime(ByVal wFatDate As Short, ByVal wFatTime As Short, <[In](), Out()> ByVal lpFileTime As FILETIME) As Boolean
	End Function
	<DllImport("Kernel32.dll", CharSet:=CharSet.Ansi)> _
	Private Shared Function FileTimeToSystemTime(<[In](), Out()> ByVal lpFileTime As FILETIME, <[In](), Out()> ByVal lpSystemTime As SYSTEMTIME) As Boolean
	End Function

	Public Function Load() As Boolean
		Dim lpReturnValue As IntPtr

		' If the DLL cannot be found, Load returns False and every delegate stays Nothing.
		hModule = LoadLibrary("7-zip32.dll")
		If hModule = IntPtr.Zero Then Return False

		' A missing export leaves only that delegate Nothing while Load still returns True, so
		' check a delegate before invoking it.
		lpReturnValue = GetProcAddress(hModule, "SevenZipOpenArchive")
		If lpReturnValue <> IntPtr.Zero Then OpenArchive = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZipOpenArchive)), SevenZipOpenArchive)

		lpReturnValue = GetProcAddress(hModule, "SevenZipCloseArchive")
		If lpReturnValue <> IntPtr.Zero Then CloseArchive = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZipCloseArchive)), SevenZipCloseArchive)

		lpReturnValue = GetProcAddress(hModule, "SevenZipFindFirst")
		If lpReturnValue <> IntPtr.Zero Then FindFirst = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZipFindFirst)), SevenZipFindFirst)

		lpReturnValue = GetProcAddress(hModule, "SevenZipFindNext")
		If lpReturnValue <> IntPtr.Zero Then FindNext = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZipFindNext)), SevenZipFindNext)

		lpReturnValue = GetProcAddress(hModule, "SevenZipGetRunning")
		If lpReturnValue <> IntPtr.Zero Then GetRunning = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZipGetRunning)), SevenZipGetRunning)

		lpReturnValue = GetProcAddress(hModule, "SevenZip")
		If lpReturnValue <> IntPtr.Zero Then DoSevenZip = CType(Marshal.GetDelegateForFunctionPointer(lpReturnValue, GetType(SevenZip)), SevenZip)

		Return True
	End Function

	Public Sub ConvDateTime(ByVal target As INDIVIDUALINFO)
		If hModule <> IntPtr.Zero Then
			' Chains two conversions, DOS date/time into ft and then ft into st; both Boolean
			' results are ignored.
			DosDateTimeToFileTime(target.wDate, target.wTime, ft)
			FileTimeToSystemTime(ft, st)
		End If
	End Sub

	''' <summary>
	''' After this, delegates obtained in Load point into unloaded code and must not be called.
	''' </summary>
	Public Sub Dispose()
		If hModule <> IntPtr.Zero Then FreeLibrary(hModule)
	End Sub

	''' <summary>
	''' Declared as a class with sequential layout so it is passed to native code as a pointer, and
	''' In/Out copies the filled fields back. Field order and SizeConst sizes must match the native
	''' structure, or later fields land at wrong offsets.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> Public Class INDIVIDUALINFO
		Public dwOriginalSize As Integer = 0
		Public dwCompressedSize As Integer = 0
		Public dwCRC As Integer = 0
		Public uFlag As Integer = 0
		Public uOSType As Integer = 0
		Public wRatio As Short = 0
		Public wDate As Short = 0
		Public wTime As Short = 0
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=513)> Public szFileName As String = Nothing
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=3)> Public dummy1 As String = Nothing
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szAttribute As String = Nothing
		<MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szMode As String = Nothing
	End Class

	''' <summary>
	''' The two 32-bit halves of a Windows FILETIME, filled by DosDateTimeToFileTime.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> Public Class FILETIME
		Public dwLowDateTime As Integer = 0
		Public dwHighDateTime As Integer = 0
	End Class

	''' <summary>
	''' Eight 16-bit fields filled by FileTimeToSystemTime; read them from st after ConvDateTime.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)> Public Class SYSTEMTIME
		Public wYear As Short = 0
		Public wMonth As Short = 0
		Public wDayOfWeek As Short = 0
		Public wDay As Short = 0
		Public wHour As Short = 0
		Public wMinute As Short = 0
		Public wSecond As Short = 0
		Public wMilliseconds As Short = 0
	End Class

	''' <summary>
	''' Native signatures for the loaded exports; strings go as single-byte LPStr. SevenZip writes
	''' its text output into the StringBuilder, and dwSize tells it how much room the builder has.
	''' </summary>
	Delegate Function SevenZip(ByVal hwnd As IntPtr, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal szCmdLine As String, <MarshalAs(UnmanagedType.LPStr), [In](), Out()> ByVal szOutput As System.Text.StringBuilder, ByVal dwSize As Integer) As Integer
	Delegate Function SevenZipCloseArchive(ByVal harc As IntPtr) As Integer
	Delegate Function SevenZipFindFirst(ByVal harc As IntPtr, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal szWildName As String, <[In](), Out()> ByVal lpSubInfo As INDIVIDUALINFO) As Integer
	Delegate Function SevenZipFindNext(ByVal harc As IntPtr, <[In](), Out()> ByVal lpSubInfo As INDIVIDUALINFO) As Integer
	Delegate Function SevenZipGetRunning() As Boolean
	''' <summary>
	''' The returned handle is the harc argument that FindFirst, FindNext and CloseArchive expect.
	''' </summary>
	Delegate Function SevenZipOpenArchive(ByVal hwnd As IntPtr, <[In](), MarshalAs(UnmanagedType.LPStr)> ByVal szFileName As String, ByVal dwMode As Integer) As IntPtr
End Class
