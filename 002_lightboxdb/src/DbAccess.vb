' Wraps an OLE DB connection to a Jet database file behind DbInterface, keeping one connection,
' one reusable query command and the current reader as shared state. A caller builds it with a
' file path, calls Connect, then runs Query or QueryAndRead, loops on Read and takes column values
' from the current row with GetValue or GetDate. Execute handles statements that return a count.
' Connect, Query and Execute catch provider exceptions and report them as False or -2, with the
' text in myError and the last SQL in SqlString. Close or CloseAndDispose ends the session.
Imports System.Data.OleDb


Public Class DbAccess
    Implements DbInterface

    ''' <summary>
    ''' Built once by the constructor and reused by every Connect; Connect's failure message quotes
    ''' it in full.
    ''' </summary>
    Public  _myConnectString As String = Nothing
    Public  myCon As OleDbConnection = Nothing
    ''' <summary>
    ''' Shared by every Query; a successful Connect binds it to the new connection, while Execute
    ''' uses a command of its own.
    ''' </summary>
    Public  myCommand As New OleDbCommand()
    ''' <summary>
    ''' Holds the result of the latest Query; GetValue and GetDate read its current row, so Read or
    ''' QueryAndRead must have returned True first.
    ''' </summary>
    Public  myReader As OleDbDataReader = Nothing
    ''' <summary>
    ''' Holds the most recent failure message; no method here clears it, so an old message can
    ''' remain after later calls succeed.
    ''' </summary>
    Public  _myError As String = ""
    Public  _SqlString As String = ""
    ''' <summary>
    ''' Free-form label for the database kind, readable and writable through Rdbms; nothing in this
    ''' class branches on it.
    ''' </summary>
    Public  _Rdbms As String = "Mdb"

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


    Public Sub New(ByVal dbpath As String)
        ' Only builds the string; nothing is opened until Connect.
        _myConnectString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + dbpath + ";"
    End Sub

    Public Function Connect() As Boolean Implements DbInterface.Connect
        'Connection オブジェクトを作成
        If Not myCon Is Nothing Then myCon.Close()
        ' Any earlier connection has just been closed, and a new object is made on each call, so
        ' calling Connect twice leaves one open connection.
        myCon = New OleDbConnection()
        myCon.ConnectionString = myConnectString

        '接続
        Try
            myCon.Open()
            ' The shared command is bound only after Open succeeds, so Query works only after
            ' Connect has returned True.
            myCommand.Connection = myCon
            Connect = True
        Catch ex As Exception
            ' Clearing the field lets Close and CloseAndDispose skip the connection; the message
            ' joins a fixed heading, the connection string and the provider message on separate
            ' lines.
            myCon = Nothing
            _myError = "接続エラーです" + vbCrLf
            _myError += "接続文字列=" + myConnectString + vbCrLf
            _myError += "システムのメッセージ=" + ex.Message + vbCrLf
            Connect = False
        End Try

    End Function

    Public Function Query(ByVal SQL As String) As Boolean Implements DbInterface.Query

        ' Recorded before running, so SqlString shows the statement even when it fails.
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
            ' On failure myReader still refers to the previous, now closed reader, so a following
            ' Read returns False with the closed-reader message; if no query ever succeeded, Read
            ' reports that none has run.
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
                ' The first True places the reader on the first row; False means no rows remain.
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

        ' True only when the query ran and returned at least one row; after True the reader
        ' already sits on the first row, so read its values before calling Read again or that row
        ' is skipped.
        QueryAndRead = Query(SQL)
        If (QueryAndRead = True) Then
            QueryAndRead = Read()
        End If

    End Function

    Public Function Execute(ByVal SQL As String) As Integer Implements DbInterface.Execute

        _SqlString = SQL

        ' A separate command leaves the text held by myCommand unchanged.
        Dim Command As New OleDbCommand()

        'コマンドテキストをセット
        Command.CommandText = SQL
        ' If Connect failed, myCon is Nothing and ExecuteNonQuery throws, which the Catch turns
        ' into -2.
        Command.Connection = myCon

        'UPDATE の実行し、レコード数を数える
        Try
            ' Returns the provider's count of affected rows; -2 marks a thrown error, so callers
            ' test for -2 rather than for 0.
            Execute = Command.ExecuteNonQuery()
        Catch ex As Exception
            '-2 は値が返らなかったことを示す
            Execute = -2
            _myError = ex.Message
        End Try

        Command.Dispose()

    End Function

    Public Function GetValue(ByVal ColumnName As String) As String Implements DbInterface.GetValue

        Dim ret As String = ""
        Dim index As Integer = 0

        index = myReader.GetOrdinal(ColumnName)

        ' A database NULL becomes an empty string, so callers cannot tell NULL from an empty text
        ' value.
        If myReader.IsDBNull(index) Then
            ret = ""
        Else
            ret = myReader.GetValue(index).ToString()
        End If
        Return ret

    End Function

    Public Function GetValue(ByVal ColumnIndex As Integer) As String Implements DbInterface.GetValue

        Dim ret As String = ""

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
                ' The "d" format gives the current culture's short date; a column that is not a
                ' date throws, which yields an empty string with the message in myError.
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
            ' Only an open connection is closed and the object stays assigned, so a later Connect
            ' closes and replaces it.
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
            ' command is not disposed here; myCon is cleared, so a second call finds nothing left
            ' to do.
            myCon.Dispose()
            myCommand.Dispose()
            myCon = Nothing
        End If

    End Sub


    Public Overrides Function ToString() As String Implements DbInterface.ToString
        ' Returns a fixed type label instead of the default full type name.
        Return "DbAccess"
    End Function

End Class
