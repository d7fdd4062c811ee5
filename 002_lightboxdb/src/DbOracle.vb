' Gives Oracle access through System.Data.OracleClient with the same connect, query, read and
' execute flow as the other DbInterface classes, plus Oracle-only helpers. Shared SQL strings
' select from Oracle data-dictionary views for tables, views, users, comments, directories,
' synonyms, sequences and objects, while QueryTableInfo and QueryProcText build dictionary queries
' for one table or stored routine. ExecuteTransaction runs a statement inside a transaction the
' caller holds, and the small Is and Get methods expose reader and connection state. All of these
' share one connection, one query command and one reader, so each new query replaces the reader
' the last one left.
Imports System.Data.OracleClient

Public Class DbOracle
    Implements DbInterface

    ''' <summary>
    ''' Built by the constructor; Connect's failure message quotes it.
    ''' </summary>
    Public  _myConnectString As String = Nothing
    Public  myCon As OracleConnection = Nothing
    ''' <summary>
    ''' Reused by Query, QueryTableInfo and QueryProcText; Execute and ExecuteTransaction make their
    ''' own commands.
    ''' </summary>
    Public  myCommand As New OracleCommand()
    Public  myReader As OracleDataReader = Nothing
    ''' <summary>
    ''' Last failure text; no method here resets it.
    ''' </summary>
    Public  _myError As String = ""
    Public  _SqlString As String = ""
    ''' <summary>
    ''' Label only; this class never reads it.
    ''' </summary>
    Public  _Rdbms As String = "Oracle"

    ''' <summary>
    ''' Ready-made dictionary queries for callers to pass to Query; USER_ views list the current
    ''' user's own objects, ALL_DIRECTORIES those the user can access, and DBA_USERS every user.
    ''' </summary>
    Public Shared _SQLTables As String = "select * from USER_TABLES"
    Public Shared _SQLViews As String = "select * from USER_VIEWS"
    Public Shared _SQLUsers As String = "select * from DBA_USERS"

    Public Shared _SQL_ORA_TABLE_COMMENT As String =  _
                    "select * from USER_TAB_COMMENTS"
    Public Shared _SQL_ORA_DIR As String = _
                    "select * from ALL_DIRECTORIES"
    Public Shared _SQL_ORA_SYNONYM As String = _
                    "select * from USER_SYNONYMS"
    Public Shared _SQL_ORA_SEQ As String = _
                    "select * from USER_SEQUENCES"
    Public Shared _SQL_ORA_OBJECT As String = _
                    "select * from USER_OBJECTS"
    ''' <summary>
    ''' Restricts USER_OBJECTS to functions and procedures.
    ''' </summary>
    Public Shared _SQL_ORA_PROC As String = _
                    "select * from USER_OBJECTS  where OBJECT_TYPE in ('FUNCTION','PROCEDURE')"

    Public Property Rdbms() As String Implements DbInterface.Rdbms
        Get
            Return _Rdbms
        End Get
        Set(ByVal Value As String)
            _Rdbms = Value
        End Set
    End Property

    Public ReadOnly Property myConnectString() As String Implements DbInterface.myConnectString
        Get
            Return _myConnectString
        End Get
    End Property

    Public ReadOnly Property myError() As String Implements DbInterface.myError
        Get
            Return _myError
        End Get
    End Property

    Public ReadOnly Property SqlString() As String Implements DbInterface.SqlString
        Get
            Return _SqlString
        End Get
    End Property


    ''' <summary>
    ''' Server, user and password go in as given; nothing connects until Connect.
    ''' </summary>
    Public Sub New(ByVal sv As String, ByVal user As String, ByVal pass As String)
        '接続文字列を作成
        _myConnectString = "Server=" + sv + ";User ID=" + user + ";Password=" + pass + ";"
    End Sub

    Public Function Connect() As Boolean Implements DbInterface.Connect
        'Connection オブジェクトを作成
        If Not myCon Is Nothing Then myCon.Close()
        ' Any previous connection was closed just above; each call makes a new object.
        myCon = New OracleConnection()
        myCon.ConnectionString = myConnectString

        '接続
        Try
            myCon.Open()
            ' Bound only after Open succeeds, so every query method depends on a True result here.
            myCommand.Connection = myCon
            Connect = True
        Catch ex As Exception
            ' Cleared so Close and CloseAndDispose skip it; the error text joins a heading, the
            ' connection string and the provider message.
            myCon = Nothing
            _myError = "接続エラーです" + vbCrLf
            _myError += "接続文字列=" + myConnectString + vbCrLf
            _myError += "システムのメッセージ=" + ex.Message + vbCrLf
            Connect = False
        End Try

    End Function

    Public Function QueryTableInfo(ByVal table As String) As Boolean

        ' The name is upper-cased because the dictionary stores unquoted names in upper case, and
        ' each single quote is doubled to stay inside the literal: "emp" gives TABLE_NAME = 'EMP'
        ' and "a'b" gives 'A''B'; ordering by COLUMN_ID keeps columns in definition order.
        _SqlString = String.Format("select * from USER_TAB_COLUMNS where TABLE_NAME = '{0}' order by COLUMN_ID ", table.ToUpper().Replace("'", "''"))

        '既にクローズされていなかったらリーダー閉じる
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then
                myReader.Close()
            End If
        End If

        'コマンドテキストをセット
        myCommand.CommandText = _SqlString

        'データリーダーを作成
        Try
            ' On success the caller walks the column rows with Read and GetValue, as after Query.
            myReader = myCommand.ExecuteReader()
            Return True
        Catch ex As Exception
            _myError = ex.Message
            Return False
        End Try

    End Function


    Public Function QueryProcText(ByVal proc As String) As String

        ' Same name handling as QueryTableInfo; USER_SOURCE holds one row per source line, sorted
        ' here by LINE.
        _SqlString = String.Format("select * from USER_SOURCE where NAME = '{0}' order by LINE ", proc.ToUpper().Replace("'", "''"))

        '既にクローズされていなかったらリーダー閉じる
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then
                myReader.Close()
            End If
        End If

        'コマンドテキストをセット
        myCommand.CommandText = _SqlString

        'データリーダーを作成
        Try
            ' On failure the literal "ERROR" is returned and, unlike the success path, the
            ' connection stays open.
            myReader = myCommand.ExecuteReader()
        Catch ex As Exception
            _myError = ex.Message
            Return "ERROR"
        End Try

        Dim text As String = ""
        ' TEXT values are joined with nothing added between them and NULL lines add nothing, so a
        ' routine with no rows yields an empty string.
        While (Read())
            text = text + GetValue("TEXT")
        End While

        ' Close shuts the connection as well as the reader, so Connect must be called again before
        ' the next query.
        Close()
        Return text

    End Function

    Public Function Query(ByVal SQL As String) As Boolean Implements DbInterface.Query

        _SqlString = SQL

        '既にクローズされていなかったらリーダー閉じる
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then
                myReader.Close()
            End If
        End If

        'コマンドテキストをセット
        myCommand.CommandText = SQL

        'データリーダーを作成
        Try
            ' If this throws, myReader keeps the previous closed reader and Read then reports it
            ' closed.
            myReader = myCommand.ExecuteReader()
            Query = True
        Catch ex As Exception
            _myError = ex.Message
            Query = False
        End Try

    End Function

    Public Function Read() As Boolean Implements DbInterface.Read

        'データリーダーはできてますか?
        If Not myReader Is Nothing Then
            'データリーダーは閉じられてませんか?
            If myReader.IsClosed = False Then
                Read = myReader.Read()
            Else
                _myError = "Reader は閉じられています"
                Read = False
            End If
        Else
            _myError = "Query が一度も実行されていません"
            Read = False
        End If

    End Function

    Public Function QueryAndRead(ByVal SQL As String) As Boolean Implements DbInterface.QueryAndRead

        ' True only when the query ran and has a first row; the reader is then on that row, so
        ' read it before calling Read.
        QueryAndRead = Query(SQL)
        If (QueryAndRead = True) Then
            QueryAndRead = Read()
        End If

    End Function

    Public Function Execute(ByVal SQL As String) As Integer Implements DbInterface.Execute

        _SqlString = SQL

        Dim Command As New OracleCommand()

        'コマンドテキストをセット
        Command.CommandText = SQL
        ' After a failed Connect myCon is Nothing, ExecuteNonQuery throws and -2 is returned.
        Command.Connection = myCon

        'UPDATE の実行し、レコード数を数える
        Try
            ' -2 marks a thrown error so it cannot be mistaken for a count of 0 rows.
            Execute = Command.ExecuteNonQuery()
        Catch ex As Exception
            '-2 は値が返らなかったことを示す
            Execute = -2
            _myError = ex.Message
        End Try

        Command.Dispose()

    End Function

    Public Function ExecuteTransaction(ByVal SQL As String, ByVal tr As OracleTransaction) As Integer

        _SqlString = SQL

        Dim Command As New OracleCommand()

        'コマンドテキストをセット
        Command.CommandText = SQL
        Command.Connection = myCon
        ' The command runs on myCon, so tr has to be a transaction begun on that connection; the
        ' caller commits or rolls back, and nothing here rolls back after a -2.
        Command.Transaction = tr

        'UPDATE の実行し、レコード数を数える
        Try
            ExecuteTransaction = Command.ExecuteNonQuery()
        Catch ex As Exception
            '-2 は値が返らなかったことを示す
            ExecuteTransaction = -2
            _myError = ex.Message
        End Try

        Command.Dispose()

    End Function


    Public Function GetFieldCount() As Integer
        ' Needs a reader from an earlier query, since myReader starts as Nothing.
        Return myReader.FieldCount
    End Function


    Public Function IsConnectClosed() As Boolean

        ' Only the Closed state counts, so this is True after Close or QueryProcText; after a
        ' failed Connect myCon is Nothing and the State check cannot run.
        If (myCon.State = ConnectionState.Closed) Then
            Return True
        End If
        Return False

    End Function

    Public Function IsReaderClosed() As Boolean
        Return myReader.IsClosed

    End Function
    Public Function IsRow() As Boolean
        ' HasRows tells whether the result has any row at all, however far Read has moved.
        Return myReader.HasRows
    End Function

    Public Function IsNull(ByVal ColumnName As String) As Boolean
        Dim index As Integer = 0
        index = myReader.GetOrdinal(ColumnName)
        ' Lets callers tell a NULL from a real empty string, which GetValue cannot.
        Return myReader.IsDBNull(index)
    End Function

    Public Function IsNull(ByVal ColumnIndex As Integer) As Boolean
        Return myReader.IsDBNull(ColumnIndex)
    End Function

    Public Function GetName(ByVal ColumnIndex As Integer) As String
        ' Column name at a zero-based position, useful with GetFieldCount to list the columns of
        ' an ad hoc query.
        Return myReader.GetName(ColumnIndex)
    End Function

    Public Function GetValue(ByVal ColumnName As String) As String Implements DbInterface.GetValue

        Dim ret As String = ""
        Dim index As Integer = 0

        ' Throws for a column name not in the result; nothing here catches it.
        index = myReader.GetOrdinal(ColumnName)

        If myReader.IsDBNull(index) Then
            ret = ""
        Else
            ret = myReader.GetValue(index).ToString()
        End If
        Return ret

    End Function

    Public Function GetValue(ByVal ColumnIndex As Integer) As String Implements DbInterface.GetValue

        Dim ret As String = ""

        ' NULL gives an empty string; the reader must be on a row.
        If myReader.IsDBNull(ColumnIndex) Then
            ret = ""
        Else
            ret = myReader.GetValue(ColumnIndex).ToString()
        End If

        Return ret

    End Function

    Public Function GetDate(ByVal ColumnName As String) As String Implements DbInterface.GetDate
        Dim ret As String = ""
        Dim index As Integer = 0

        index = myReader.GetOrdinal(ColumnName)

        If myReader.IsDBNull(index) Then
            ret = ""
        Else
            Try
                ' Short date of the current culture; a non-date column throws, returning an empty
                ' string with the message in myError.
                ret = myReader.GetDateTime(index).ToString("d")
            Catch ex As Exception
                ret = ""
                _myError = ex.Message
            End Try
        End If

        Return ret
    End Function

    Public Function GetDate(ByVal ColumnIndex As Integer) As String Implements DbInterface.GetDate

        Dim ret As String = ""

        If myReader.IsDBNull(ColumnIndex) Then
            ret = ""
        Else
            Try
                ' An empty result can mean NULL or a failed conversion; only myError separates
                ' them.
                ret = myReader.GetDateTime(ColumnIndex).ToString("d")
            Catch ex As Exception
                ret = ""
                _myError = ex.Message
            End Try
        End If

        Return ret

    End Function


    Public Sub Close() Implements DbInterface.Close

        '念のため、Reader の状態をチェックしておく
        If Not myReader Is Nothing Then
            If myReader.IsClosed = False Then
                myReader.Close()
            End If
        End If

        '念のため、Connection の状態をチェックしておく
        If Not myCon Is Nothing Then
            ' The connection object stays assigned, so IsConnectClosed still works and a later
            ' Connect replaces it.
            If (myCon.State = ConnectionState.Open) Then
                myCon.Close()
            End If
        End If

    End Sub

    Public Sub CloseAndDispose() Implements DbInterface.CloseAndDispose

        '念のため、Reader の状態をチェックしておく
        If Not myReader Is Nothing Then
            If myReader.IsClosed = False Then
                myReader.Close()
            End If
        End If

        '念のため、Connection の状態をチェックしておく
        If Not myCon Is Nothing Then
            If (myCon.State = ConnectionState.Open) Then
                myCon.Close()
            End If
            ' Disposal happens only when a connection exists, so after a failed Connect the shared
            ' command is left as is; clearing myCon makes a second call do nothing.
            myCon.Dispose()
            myCommand.Dispose()
            myCon = Nothing
        End If

    End Sub


    Public Overrides Function ToString() As String Implements DbInterface.ToString
        ' Fixed label returned through DbInterface instead of the full type name.
        Return "DbOracle"
    End Function

End Class
