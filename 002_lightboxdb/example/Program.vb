''' <summary>
''' Runs the SQL of a file on an ODBC database and prints each row's values.
''' Arguments: driver server database user password sqlfile
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 6 Then
            Console.WriteLine("usage: driver server database user password sqlfile")
            Return 2
        End If

        Dim db As New lightbox.db.DbOdbc(args(0), args(1), args(2), args(3), args(4))
        If Not db.Connect() Then
            Console.WriteLine(db.myError)
            Return 1
        End If

        If Not db.Query(lightbox.db.DbHelper.GetSql(args(5))) Then
            Console.WriteLine(db.myError)
            db.CloseAndDispose()
            Return 1
        End If

        While db.Read()
            Dim values(db.myReader.FieldCount - 1) As String
            For i As Integer = 0 To values.Length - 1
                values(i) = db.GetValue(i)
            Next
            Console.WriteLine(String.Join(vbTab, values))
        End While

        db.CloseAndDispose()
        Return 0
    End Function
End Module
