''' <summary>
''' Contract for a database connection wrapper: construct it, call Connect, then either Query and
''' Read rows through the GetValue and GetDate accessors or Execute non-queries, reporting failure
''' through return values and myError, and finally Close.
''' </summary>
Public Interface DbInterface

    ReadOnly Property myError As String
    ReadOnly Property myConnectString As String
    ReadOnly Property SqlString As String
    Property Rdbms As String
    Function Connect() As Boolean
    Function Query(ByVal SQL As String) As Boolean

    Function Read() As Boolean
    Function QueryAndRead(ByVal SQL As String) As Boolean
    Function Execute(ByVal SQL As String) As Integer


    Function GetValue(ByVal ColumnName As String) As String
    Function GetValue(ByVal ColumnIndex As Integer) As String
    Function GetDate(ByVal ColumnName As String) As String
    Function GetDate(ByVal ColumnIndex As Integer) As String

    Sub Close()
    Sub CloseAndDispose()


    Function ToString() As String
End Interface
