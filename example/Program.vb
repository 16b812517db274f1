Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront

' Usage: dotnet run --project example -- "<connection string>" [computerID]
Module Program
    ''' <summary>
    ''' args(0) must be the MySQL connection string. args(1) is optional and goes through CInt as
    ''' the computer ID, so a non-numeric value throws; without it the ID is 1.
    ''' </summary>
    Sub Main(args As String())
        Dim computerID As Integer = If(args.Length > 1, CInt(args(1)), 1)
        Using cnn As New MySqlConnection(args(0))
            cnn.Open()
            Dim dbUtil As New CDBUtil
            ' Nothing is passed as the third argument, and the same call is repeated on one open
            ' connection so the two printed values can be compared.
            Console.WriteLine("Cash-out number: " & POSCreateIDSQL.GetNewCashOutTransactionID(dbUtil, cnn, Nothing, computerID))
            Console.WriteLine("Cash-out number: " & POSCreateIDSQL.GetNewCashOutTransactionID(dbUtil, cnn, Nothing, computerID))
            ' HH formats the server time on a 24-hour clock.
            Console.WriteLine("Server time: " & POSUtilSQL.GetServerCurrentDateTime(dbUtil, cnn).ToString("yyyy-MM-dd HH:mm:ss"))
        End Using
    End Sub
End Module
