Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports System.Text.RegularExpressions


''' <summary>
''' Oracle counterpart of DbSql that does not implement the interface. Connect opens the link, then
''' Build, PrepareProc or the DBMS_OUTPUT methods reconfigure myCommand, and each clears its
''' parameters, so only the latest setup is live.
''' </summary>
Public Class PLSQL

    Public _myConnectString As String = Nothing
    Public myCon As OracleConnection = Nothing
    Public myCommand As OracleCommand = New OracleCommand
    Public myReader As OracleDataReader = Nothing
    Public _myError As String = ""
    Public _SqlString As String = ""
    ''' <summary>
    ''' PARAM and STATUS are the line and status outputs of DBMS_OUTPUT.GET_LINE. Start_DBMS_OUTPUT
    ''' creates them and Get_DBMS_OUTPUT reads them; EOD turns True once no line came back or a
    ''' fetch failed.
    ''' </summary>
    Public PARAM As OracleParameter
    Public STATUS As OracleParameter
    Public EOD As Boolean


    Public ReadOnly Property myConnectString() As String
        Get
            Return _myConnectString
        End Get
    End Property
    Public ReadOnly Property myError() As String
        Get
            Return _myError
        End Get
    End Property
    Public ReadOnly Property SqlString() As String
        Get
            Return _SqlString
        End Get
    End Property

    Sub New(ByVal sv As String, ByVal user As String, ByVal pass As String)
        _myConnectString = "Server=" & sv & ";User ID=" & user & ";Password=" & pass & ";"
    End Sub

    Function Connect() As Boolean
        ' コネクションの設定
        If Not myCon Is Nothing Then myCon.Close()
        myCon = New OracleConnection
        myCon.ConnectionString = myConnectString
        ' コネクションのオープン
        Try
            myCon.Open()
            myCommand.Connection = myCon
            Connect = True
        Catch ex As Exception
            myCon = Nothing
            _myError = "接続エラーです" & vbCrLf
            _myError &= "接続文字列=" & Regex.Replace(myConnectString, "Password=[^;]*", "Password=****") & vbCrLf
            _myError &= "システムのメッセージ=" & ex.Message & vbCrLf
            Connect = False
        End Try
    End Function

    Public Function Build(ByVal PLSQL As String) As Boolean
        Dim Flg As Boolean
        _myError = ""
        _SqlString = PLSQL
        Flg = True
        myCommand.Parameters.Clear()
        myCommand.CommandType = CommandType.Text
        myCommand.CommandText = PLSQL
        myCommand.Connection = myCon
        Try
            ' Runs the text as one statement with no parameters, such as an anonymous BEGIN ...
            ' END; block.
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            Flg = False
            _myError = ex.Message
        End Try
        Return Flg
    End Function

    Public Function Enable_DBMS_OUTPUT() As Boolean
        Dim Flg As Boolean
        _myError = ""
        ' Turns on the session output buffer, so later PUT_LINE calls keep their lines for
        ' GET_LINE to fetch.
        _SqlString = "BEGIN DBMS_OUTPUT.ENABLE(); END;"
        Flg = True
        myCommand.Parameters.Clear()
        myCommand.CommandType = CommandType.Text
        myCommand.CommandText = _SqlString
        myCommand.Connection = myCon

        Try
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            Flg = False
            _myError = ex.Message
        End Try
        Return Flg
    End Function

    Public Function Start_DBMS_OUTPUT(ByVal Size As Integer) As Boolean
        Dim Flg As Boolean
        _myError = ""
        _SqlString = "DBMS_OUTPUT.GET_LINE"
        Flg = True
        myCommand.Parameters.Clear()
        ' Relies on Connect having bound myCommand.Connection, since this method does not set it.
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandText = _SqlString

        PARAM = New OracleParameter("line", OracleType.VarChar)
        PARAM.Direction = ParameterDirection.Output
        ' Size caps the length of a line the output parameter can receive.
        PARAM.Size = Size
        myCommand.Parameters.Add(PARAM)
        STATUS = New OracleParameter("status", OracleType.Number)
        STATUS.Direction = ParameterDirection.Output
        myCommand.Parameters.Add(STATUS)

        Try
            ' This first call already fetches one line, which Get_DBMS_OUTPUT returns next.
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            Flg = False
            _myError = ex.Message
        End Try
        Return Flg
    End Function

    Public Function Get_DBMS_OUTPUT() As String
        Dim ret As String
        _myError = ""
        ' Returns the line fetched by the previous call, then fetches the next; status 0 means a
        ' line came back. With two lines buffered, Start fetches L1, Get returns L1, Get returns
        ' L2, and a third Get returns an empty string with EOD True. It must follow
        ' Start_DBMS_OUTPUT with no other setup between, since STATUS is Nothing before that and
        ' the other methods clear the parameters.
        If STATUS.Value = 0 Then
            EOD = False
            ret = PARAM.Value.ToString
        Else
            EOD = True
            ret = ""
        End If
        Try
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            EOD = True
            _myError = ex.Message

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Only sets up the call; the caller adds parameters to myCommand.Parameters before CallProc
    ''' runs it.
    ''' </summary>
    Public Sub PrepareProc(ByVal ProcName As String)
        _myError = ""
        _SqlString = ProcName
        myCommand.Parameters.Clear()
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandText = _SqlString
    End Sub

    Public Function CallProc() As Boolean
        Dim Flg As Boolean
        Flg = True
        Try
            myCommand.ExecuteNonQuery()
        Catch ex As Exception
            Flg = False
            _myError = ex.Message
        End Try
        Return Flg
    End Function

    Public Sub Close()
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then myReader.Close()
        End If

        If Not myCon Is Nothing AndAlso myCon.State = ConnectionState.Open Then
            myCon.Close()
        End If
    End Sub

    Public Sub CloseAndDispose()
        If Not myReader Is Nothing Then
            If Not myReader.IsClosed Then myReader.Close()
        End If
        If Not myCon Is Nothing Then
            If myCon.State = ConnectionState.Open Then myCon.Close()
            myCon.Dispose()
            myCommand.Dispose()
            ' myCon becomes Nothing, so a second call does nothing beyond the reader check.
            myCon = Nothing
        End If
    End Sub

End Class
