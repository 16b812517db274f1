' Stand-in for the maker's pRoMiSeUtil library, which can't be had: SQL literal helpers,
' sale-mode name prefixes and the printed receipt number.
Imports System.Globalization

Namespace pRoMiSeUtil
    Public Module pRoMiSeUtil

        ''' <summary>Escapes a value for a single-quoted MariaDB literal; Nothing gives "".</summary>
        Public Function ReplaceSuitableStringForSQL(ByVal value As String) As String
            If value Is Nothing Then Return ""
            Return value.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>A complete quoted date literal, e.g. '2024-03-15'.</summary>
        Public Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>A complete quoted date-time literal, e.g. '2024-03-15 14:05:09'.</summary>
        Public Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' Puts each row's sale-mode prefix text on its name: PositionPrefix 1 before the name,
        ''' 2 after it, 0 leaves the name as it is.
        ''' </summary>
        Public Sub SetProductNameBySaleMode(ByVal table As DataTable, ByVal nameColumn As String, ByVal prefixTextColumn As String)
            For Each row As DataRow In table.Rows
                If IsDBNull(row(nameColumn)) OrElse IsDBNull(row(prefixTextColumn)) OrElse IsDBNull(row("PositionPrefix")) Then Continue For
                Select Case CInt(row("PositionPrefix"))
                    Case 1
                        row(nameColumn) = row(prefixTextColumn) & row(nameColumn)
                    Case 2
                        row(nameColumn) = row(nameColumn) & row(prefixTextColumn)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' The printed receipt number: the header, the year's last two digits, the month in two
        ''' digits and the id in at least six, e.g. "INV" 2024 3 150001 gives "INV2403150001".
        ''' The reset type decides only how the id was counted, so the number reads the same
        ''' when it is rebuilt without it.
        ''' </summary>
        Public Function GetReceiptHeader(ByVal header As String, ByVal resetReceiptType As Integer, ByVal year As Integer, ByVal month As Integer, ByVal id As String) As String
            Return GetReceiptHeader(header, year, month, id)
        End Function

        Public Function GetReceiptHeader(ByVal header As String, ByVal year As Integer, ByVal month As Integer, ByVal id As String) As String
            Return header & (year Mod 100).ToString("00") & month.ToString("00") & CLng(id).ToString("000000")
        End Function
    End Module
End Namespace
