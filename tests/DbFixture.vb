Imports System.IO

''' <summary>
''' Builds a fresh database from src/schema.sql on the MariaDB named by POS_DB_SERVER, POS_DB_PORT,
''' POS_DB_USER, POS_DB_PASSWORD and POS_DB_NAME (default localhost, 3306, pos, pos, posdbtest),
''' and hands the tests a CDBUtil and an open connection.
''' </summary>
Public Class DbFixture
    Implements IDisposable

    Public ReadOnly Db As New CDBUtil
    Public ReadOnly Cnn As MySqlConnection

    Public Sub New()
        Dim server As String = If(Environment.GetEnvironmentVariable("POS_DB_SERVER"), "localhost")
        Dim port As String = If(Environment.GetEnvironmentVariable("POS_DB_PORT"), "3306")
        Dim user As String = If(Environment.GetEnvironmentVariable("POS_DB_USER"), "pos")
        Dim password As String = If(Environment.GetEnvironmentVariable("POS_DB_PASSWORD"), "pos")
        Dim dbName As String = If(Environment.GetEnvironmentVariable("POS_DB_NAME"), "posdbtest")
        Cnn = New MySqlConnection("Server=" & server & ";Port=" & port & ";User Id=" & user & ";Password=" & password &
                                  ";SslMode=Disabled;AllowPublicKeyRetrieval=True;CharSet=utf8mb4;Allow User Variables=True")
        Cnn.Open()
        Db.sqlExecute("DROP DATABASE IF EXISTS `" & dbName & "`", Cnn)
        Db.sqlExecute("CREATE DATABASE `" & dbName & "` CHARACTER SET utf8mb4", Cnn)
        Cnn.ChangeDatabase(dbName)
        Dim schema As String = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "schema.sql"))
        Call New MySqlScript(Cnn, schema).Execute()
    End Sub

    ''' <summary>Empties the given tables, so that each test starts from its own rows.</summary>
    Public Sub Clear(ParamArray tables() As String)
        For Each table As String In tables
            Db.sqlExecute("DELETE FROM " & table, Cnn)
        Next
    End Sub

    ''' <summary>Inserts one row: Insert("Staffs", "StaffID", 2, "StaffCode", "S2").</summary>
    Public Sub Insert(ByVal table As String, ParamArray columnsAndValues() As Object)
        Dim names As New List(Of String), marks As New List(Of String)
        Using cmd As New MySqlCommand("", Cnn)
            For i As Integer = 0 To columnsAndValues.Length - 1 Step 2
                names.Add(CStr(columnsAndValues(i)))
                marks.Add("@p" & i)
                cmd.Parameters.AddWithValue("@p" & i, columnsAndValues(i + 1))
            Next
            cmd.CommandText = "INSERT INTO " & table & "(" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The first column of the first row of a query.</summary>
    Public Function Scalar(ByVal sql As String) As Object
        Using cmd As New MySqlCommand(sql, Cnn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The rows of a query, each as its values joined by "|".</summary>
    Public Function Rows(ByVal sql As String) As String()
        Return Db.List(sql, Cnn).AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    ''' <summary>The rows as Rows gives them, with dates as yyyy-MM-dd HH:mm and decimals without trailing zeros.</summary>
    Public Function FormattedRows(ByVal sql As String) As String()
        Return Db.List(sql, Cnn).AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm"), If(TypeOf v Is Decimal, CDec(v).ToString("0.##"), v.ToString()))))).ToArray()
    End Function

    ''' <summary>Runs the action under a culture that writes decimals with a comma, as a caller's machine may.</summary>
    Public Sub WithCommaDecimals(ByVal action As Action)
        Dim saved As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            action()
        Finally
            Globalization.CultureInfo.CurrentCulture = saved
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Cnn.Dispose()
    End Sub
End Class

<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class
