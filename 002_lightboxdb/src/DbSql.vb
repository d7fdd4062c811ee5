Imports System
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions


''' <summary>
''' Keeps one SqlConnection and one SqlDataReader at a time. Failures come back as return values,
''' and the message is kept in myError, which is never cleared, so check the result before reading
''' it.
''' </summary>
Public Class DbSql : Implements lightbox.db.DbInterface

    Public _myConnectString As String = Nothing
    ''' <summary>
    ''' Nothing until Connect succeeds, and set back to Nothing when opening fails or
    ''' CloseAndDispose runs.
    ''' </summary>
    Public myCon As SqlConnection = Nothing
    Public myCommand As SqlCommand = New SqlCommand
    ''' <summary>
    ''' Reader from the latest Query; Read, GetValue and GetDate all work on it.
    ''' </summary>
    Public myReader As SqlDataReader = Nothing
    Public _myError As String = ""
    Public _SqlString As String = ""
    Public _Rdbms As String = "Sqlserver"


    Public Property Rdbms() As String Implements DbInterface.Rdbms
        Get
            Return _Rdbms
        End Get
        Set(ByVal value As String)
            _Rdbms = value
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

    '-------------------------------------------------------------
    'コンストラクタ
    '-------------------------------------------------------------
    Sub New(ByVal sv As String, ByVal db As String, ByVal user As String, ByVal pass As String)
        ' Builds a SqlClient connection string only; nothing connects until Connect is called.
        _myConnectString = "Data Source=" & sv & ";Initial Catalog=" & db & ";User ID=" & user & ";Password=" & pass & ";"
    End Sub

    '-------------------------------------------------------------
    'DBに接続
    'エラー時はmyErrorに処理コードを格納しFalseを返す
    '-------------------------------------------------------------
    Function Connect() As Boolean Implements DbInterface.Connect
        ' コネクションの設定
        If myCon IsNot Nothing Then myCon.Close()
        ' The old connection was closed just above and a new object is made each time, so calling
        ' Connect again starts fresh.
        myCon = New SqlConnection
        myCon.ConnectionString = myConnectString
        ' コネクションのオープン
        Try
            myCon.Open()
            myCommand.Connection = myCon
            Connect = True
        Catch ex As Exception
            myCon = Nothing
            _myError = "接続エラーです" & vbCrLf
            ' The password is masked before the string goes into the message, so "Password=abc;"
            ' becomes "Password=****;".
            _myError &= "接続文字列=" & Regex.Replace(myConnectString, "Password=[^;]*", "Password=****") & vbCrLf
            _myError &= "システムのメッセージ=" & ex.Message & vbCrLf
            Connect = False
        End Try

    End Function

    '-------------------------------------------------------------
    '指定されたSQLを発行する
    '-------------------------------------------------------------
    Public Function Query(ByVal SQL As String) As Boolean Implements DbInterface.Query
        _SqlString = SQL
        ' SqlConnection allows only one open reader by default, so the previous reader must be
        ' closed before a new command runs on the same connection.
        If myReader IsNot Nothing Then
            If Not myReader.IsClosed Then
                myReader.Close()
            End If
        End If
        myCommand.CommandText = SQL
        Try
            ' On failure myReader keeps the earlier, already closed reader (or Nothing), so a
            ' following Read returns False with the matching message.
            myReader = myCommand.ExecuteReader()
            Query = True

        Catch ex As Exception
            _myError = ex.Message
            Query = False
        End Try
    End Function

    '-------------------------------------------------------------
    'Query実行後に読み取りを行う。
    '一度もQueryを実行していなかったり、読み込みをEOFまで
    '行っていない場合に、ReaderがClose状態だとEXCEPTIONするため
    'SELECT解析後ならばいつでも実行可能なように
    '読み取り不可の場合にEXCEPTIONとならない親切設計
    '-------------------------------------------------------------
    Public Function Read() As Boolean Implements DbInterface.Read
        ' Guards the two states in which calling myReader.Read directly would throw, and notes
        ' them in myError instead; True means another row is now current.
        If myReader IsNot Nothing Then
            If myReader.IsClosed = False Then
                Return myReader.Read()
            Else
                _myError = "Reader は閉じられています"
                Return False
            End If
        Else
            _myError = "Query が一度も実行されていません"
            Return False
        End If
    End Function

    '-------------------------------------------------------------
    '指定されたSQLを発行し、リーダーを読み進める
    '-------------------------------------------------------------
    Public Function QueryAndRead(ByVal SQL As String) As Boolean Implements DbInterface.QueryAndRead
        ' Runs the query and moves to the first row, so True means it ran and returned at least
        ' one row. False covers both an error and an empty result.
        QueryAndRead = Query(SQL)
        If QueryAndRead = True Then
            QueryAndRead = Read()
        End If
    End Function

    '-------------------------------------------------------------
    '読み取りを行わないSQLの発行時の実行行数などを返す
    '-------------------------------------------------------------
    Public Function Execute(ByVal SQL As String) As Integer Implements DbInterface.Execute
        _SqlString = SQL
        If myReader IsNot Nothing Then
            If Not myReader.IsClosed Then
                myReader.Close()
            End If
        End If
        ' A separate command leaves myCommand's text untouched. It still shares myCon, which is
        ' why the reader was closed above.
        Dim executeCommand As SqlCommand = New SqlCommand
        executeCommand.CommandText = SQL
        executeCommand.Connection = myCon
        Try
            ' ExecuteNonQuery returns rows affected, or -1 for statements other than INSERT,
            ' UPDATE and DELETE. -2 marks an exception, so callers can tell failure apart from -1.
            Execute = executeCommand.ExecuteNonQuery()
        Catch ex As Exception
            Execute = -2
            _myError = ex.Message
        End Try
        executeCommand.Dispose()
    End Function
    '-------------------------------------------------------------
    ' 指定されたフィールドのバリューを返す
    '-------------------------------------------------------------
    Function GetValue(ByVal ColumnName As String) As String Implements DbInterface.GetValue
        Dim p As Integer
        GetValue = ""
        p = 0
        ' GetOrdinal throws if the name is absent, and reading before a successful Read throws;
        ' neither is caught here, unlike in GetDate.
        p = myReader.GetOrdinal(ColumnName)
        ' A database NULL comes back as an empty string, so NULL and empty text look the same to
        ' callers.
        If myReader.IsDBNull(p) = True Then
            GetValue = ""
        Else
            GetValue = myReader.GetValue(p).ToString
        End If
    End Function
    '-------------------------------------------------------------
    ' 指定されたフィールドのバリューを返す 添字指定版
    '-------------------------------------------------------------
    Function GetValue(ByVal ColumnIndex As Integer) As String Implements DbInterface.GetValue
        GetValue = ""
        If myReader.IsDBNull(ColumnIndex) = True Then
            GetValue = ""
        Else
            GetValue = myReader.GetValue(ColumnIndex).ToString
        End If
    End Function
    '-------------------------------------------------------------
    '指定されたカラムの値をデータタイプDateに変換して返す
    '-------------------------------------------------------------
    Function GetDate(ByVal ColumnName As String) As String Implements DbInterface.GetDate
        Dim p As Integer
        GetDate = ""
        p = 0
        p = myReader.GetOrdinal(ColumnName)
        If myReader.IsDBNull(p) = True Then
            GetDate = ""
        Else

            Try
                ' Format "d" is the current culture's short date pattern. A non-date column throws
                ' InvalidCastException, which is caught and turned into an empty string with the
                ' message kept in myError.
                GetDate = myReader.GetDateTime(p).ToString("d")
            Catch ex As Exception
                GetDate = ""
                _myError = ex.Message
            End Try
        End If
    End Function
    '-------------------------------------------------------------
    '指定されたカラムインデックスの値をデータタイプDateに変換して返す
    '-------------------------------------------------------------
    Function GetDate(ByVal ColumnIndex As Integer) As String Implements DbInterface.GetDate
        GetDate = ""
        ' NULL gives an empty string without touching myError, the same result as a failed
        ' conversion.
        If myReader.IsDBNull(ColumnIndex) = True Then
            GetDate = ""
        Else
            Try
                GetDate = myReader.GetDateTime(ColumnIndex).ToString("d")
            Catch ex As Exception
                GetDate = ""
                _myError = ex.Message
            End Try
        End If
    End Function
    '-------------------------------------------------------------
    'データベースの接続を切断する
    '-------------------------------------------------------------
    Sub Close() Implements DbInterface.Close
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then myReader.Close()
        End If

        ' Close leaves myCon and myCommand as live objects; only CloseAndDispose disposes them.
        If Not myCon Is Nothing AndAlso myCon.State = ConnectionState.Open Then
            myCon.Close()
        End If
    End Sub
    Public Sub CloseAndDispose() Implements DbInterface.CloseAndDispose
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then myReader.Close()
        End If
        If Not myCon Is Nothing Then
            If myCon.State = ConnectionState.Open Then myCon.Close()
            ' Disposal happens only while a connection exists; myCon is then Nothing, so a second
            ' call skips this block.
            myCon.Dispose()
            myCommand.Dispose()
            myCon = Nothing
        End If

    End Sub

    Public Overrides Function ToString() As String Implements DbInterface.ToString
        ' Returns the backend's name, so a caller holding a DbInterface can see which backend it
        ' has.
        Return "DbSql"
    End Function

End Class
