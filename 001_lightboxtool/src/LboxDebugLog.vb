''' <summary>
''' The constructor, Write and Quit contain no statements, so calling them has no effect and the
''' fields stay unset.
''' </summary>
Public Class LboxDebugLog
	Public path As String
	Public handle As System.IO.StreamWriter
	Public handleRead As System.IO.StreamReader

	Public Sub New(ByVal Messaege As String)
	End Sub

	Public Sub Write(Optional ByVal Messaege As String = "")
	End Sub
	Public Sub Quit()

	End Sub

End Class
