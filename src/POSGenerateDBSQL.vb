' Turns MySQL table data into SQL script text appended to a file. WriteDataSetToSQLScript reads
' each table's column list from the server with "Show FIELDS", builds an INSERT header from it,
' and renders every row through GenerateAddSQL, which formats each field by its declared column
' type. In batched mode rows are merged into multi-row INSERT statements kept below the server's
' max_allowed_packet. Otherwise one INSERT per row is written between AutoCommit off and a final
' Commit. GenerateAllColumnSQL builds the same kind of column list with exclusions and a prefix,
' and WriteUpdateScriptArrayInventoryToSQLScript appends lines that are already prepared.
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSTypeClass.POSType
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.IO
Imports System.Text

Public Class POSGenerateDBSQL


    ''' <summary>
    ''' Appends each string as its own line to outputFile, creating the file if it is absent. An
    ''' empty array returns True without touching the file, and any exception in the Try gives
    ''' False. updateScript must not be Nothing, because its Length is read before the Try.
    ''' </summary>
    Public Shared Function WriteUpdateScriptArrayInventoryToSQLScript(ByVal outputFile As String, ByVal updateScript As String()) As Boolean
        If updateScript.Length = 0 Then Return True

        Dim inventoryFileStream As FileStream
        Dim inventoryStreamWriter As StreamWriter

        Dim countLoop As Integer
        Try
            ' Append mode keeps earlier content, so several calls can build one script file.
            ' Encoding.Default writes text in the system's ANSI code page.
            inventoryFileStream = New FileStream(outputFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            inventoryStreamWriter = New StreamWriter(inventoryFileStream, System.Text.Encoding.Default)


            For countLoop = 0 To updateScript.Length - 1
                inventoryStreamWriter.WriteLine(updateScript(countLoop))
            Next

            inventoryStreamWriter.Close()
            inventoryFileStream.Close()
        Catch ex As System.Exception
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' The column list comes from the live database table named like each DataTable, not from the
    ''' DataTable itself. Every database column must therefore exist in the DataTable, since values
    ''' are looked up by those names. optOption True batches rows into large statements; False
    ''' writes one statement per row inside a single transaction.
    ''' </summary>
    Public Shared Function WriteDataSetToSQLScript(ByVal dbUtil As CDBUtil, _
                                                    ByVal objCnn As MySqlConnection, _
                                                    ByVal outputFile As String, _
                                                    ByVal dsData As DataSet, _
                                                    ByVal optOption As Boolean) As Boolean

        If dsData.Tables.Count = 0 Then Return True


        Dim dataTableFileStream As FileStream
        Dim dataTableStreamWriter As StreamWriter
        Dim tempTable As DataTable

        Dim countLoop As Integer
        Try
            Dim dtTableInfo As DataTable
            dataTableFileStream = New FileStream(outputFile, FileMode.Append, FileAccess.Write, FileShare.Write)
            dataTableStreamWriter = New StreamWriter(dataTableFileStream, System.Text.Encoding.Default)

            Dim commandString As String
            dtTableInfo = New DataTable

            Dim isFlushNeeded As Boolean
            Dim allowByteLength As Integer
            Dim isFirstTuple As Boolean
            ' Batched mode caps each statement at 90% of max_allowed_packet and falls back to
            ' 1048000 when the variable is not found. With the fallback the cap is 1048000 * 0.9 =
            ' 943200 characters.
            If optOption = True Then
                commandString = "Show Variables "
                tempTable = dbUtil.List(commandString, objCnn)
                Dim loopCount As Integer
                allowByteLength = 1048000
                For loopCount = 0 To tempTable.Rows.Count - 1
                    If tempTable.Rows(loopCount)("Variable_Name") = "max_allowed_packet" Then
                        allowByteLength = tempTable.Rows(loopCount)("Value")
                        Exit For
                    End If
                Next
                allowByteLength = allowByteLength * 0.9
            Else
                ' Unbatched mode needs no size cap. It turns autocommit off so that all the
                ' script's inserts run as one transaction, closed by the Commit written after the
                ' loop.
                allowByteLength = 0
                dataTableStreamWriter.WriteLine("Set AutoCommit = 0;")
            End If


            Dim rowIndex As Integer
            For countLoop = 0 To dsData.Tables.Count - 1
                ' Both the header and each value tuple follow the row order of this SHOW FIELDS
                ' result, which keeps columns and values aligned.
                dtTableInfo = GetTableInfo(dbUtil, dsData.Tables(countLoop).TableName, objCnn)
                Dim stringAddColumn As String
                stringAddColumn = GenerateAddColumnSQL(dtTableInfo)

                Dim stringAddHeader As String
                stringAddHeader = "Insert INTO " & dsData.Tables(countLoop).TableName & " (" & stringAddColumn & ") values "
                Dim stringAdd As String
                If optOption = True Then
                    Dim stringBuilderCommand As New System.Text.StringBuilder(stringAddHeader)
                    Dim stringBuilderLen As Integer
                    stringBuilderLen = Len(stringAddHeader)
                    isFirstTuple = True
                    For rowIndex = 0 To dsData.Tables(countLoop).Rows.Count - 1


                        stringAdd = "(" & GenerateAddSQL(dtTableInfo, dsData.Tables(countLoop), rowIndex) & ")"

                        ' The running length counts the header, each tuple and 2 characters for
                        ' the ", " separator. Example with a 40-character header, 100-character
                        ' tuples and a 943200 cap: after n tuples the length is 40 + 102n. At n =
                        ' 9247 it reaches 943234, so the first 9246 tuples are written and the
                        ' 9247th starts a new statement.
                        stringBuilderLen = stringBuilderLen + Len(stringAdd) + 2
                        If stringBuilderLen >= allowByteLength Then
                            isFlushNeeded = True
                        Else
                            isFlushNeeded = False
                        End If
                        If isFlushNeeded = True Then
                            stringBuilderCommand.Append(";")
                            dataTableStreamWriter.WriteLine(stringBuilderCommand.ToString)
                            stringBuilderCommand = New System.Text.StringBuilder(stringAddHeader)
                            ' After a flush the new statement holds only the header and the
                            ' current tuple, so the count restarts from those two lengths. No
                            ' separator is counted because the first tuple gets none.
                            stringBuilderLen = Len(stringAddHeader) + Len(stringAdd)
                            isFirstTuple = True
                        End If

                        If isFirstTuple = True Then
                            stringBuilderCommand.Append(stringAdd)
                            isFirstTuple = False
                        Else
                            stringBuilderCommand.Append(", " & stringAdd)
                        End If

                    Next

                    ' Empty tables are skipped so that no bare header without values is written.
                    If dsData.Tables(countLoop).Rows.Count > 0 Then
                        stringBuilderCommand.Append(";")
                        dataTableStreamWriter.WriteLine(stringBuilderCommand.ToString)
                    End If
                Else
                    For rowIndex = 0 To dsData.Tables(countLoop).Rows.Count - 1
                        ' Each row becomes its own complete statement ending in "; ".
                        dataTableStreamWriter.WriteLine(stringAddHeader & "(" & GenerateAddSQL(dtTableInfo, dsData.Tables(countLoop), rowIndex) & "); ")
                    Next
                End If

            Next
            If optOption = False Then
                dataTableStreamWriter.WriteLine("Commit;")
            End If
            dataTableStreamWriter.Close()
            dataTableFileStream.Close()
        Catch ex As System.Exception
            ' The streams are closed on failure. Whatever was written before the exception stays
            ' in the file.
            If dataTableStreamWriter IsNot Nothing Then dataTableStreamWriter.Close()
            If dataTableFileStream IsNot Nothing Then dataTableFileStream.Close()
            Return False
        End Try

        Return True
    End Function


    ''' <summary>
    ''' Same as the main overload with an empty column prefix.
    ''' </summary>
    Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As CDBUtil, _
                                                  ByVal objCnn As MySqlConnection, _
                                                  ByVal objTrans As MySqlTransaction, _
                                                  ByVal tableName As String, _
                                                  ByVal notIncludeColumnName() As String, _
                                                  ByRef isTableExist As Boolean) As String

        Return GenerateAllColumnSQL(dbUtil, objCnn, objTrans, tableName, "", notIncludeColumnName, isTableExist)
    End Function

    ''' <summary>
    ''' Returns the comma-separated column names of tableName, each prefixed with frontColumnPart,
    ''' skipping names listed in notIncludeColumnName; a prefix "a." would give "a.id,a.name". If
    ''' SHOW FIELDS fails for any reason, such as a missing table, isTableExist is set False and ""
    ''' is returned.
    ''' </summary>
    Public Shared Function GenerateAllColumnSQL(ByVal dbUtil As CDBUtil, _
                                                  ByVal objCnn As MySqlConnection, _
                                                  ByVal objTrans As MySqlTransaction, _
                                                  ByVal tableName As String, _
                                                  ByVal frontColumnPart As String, _
                                                  ByVal notIncludeColumnName() As String, _
                                                  ByRef isTableExist As Boolean) As String
        Dim dtStructure As DataTable
        Try
            dtStructure = dbUtil.List("Show FIELDS From " & tableName, objCnn, objTrans)
        Catch ex As System.Exception
            isTableExist = False
            Return ""
        End Try

        Dim str As String

        str = GenerateAddColumnSQLString(dtStructure, notIncludeColumnName, frontColumnPart)

        isTableExist = True

        Return str
    End Function
    ''' <summary>
    ''' An exclusion must match the Field value exactly. The array grows by one slot for each kept
    ''' column, and if every column is excluded the result is an empty string.
    ''' </summary>
    Private Shared Function GenerateAddColumnSQLString(ByVal dtStructure As DataTable, _
                                                        ByVal notIncludeColumnName() As String, _
                                                        ByVal frontColumnPart As String) As String
        Dim loopColumn As Integer
        Dim loopColumnExcludeField As Integer
        Dim addColumnString(-1) As String
        Dim isAddColumn As Boolean

        For loopColumn = 0 To dtStructure.Rows.Count - 1

            isAddColumn = True
            For loopColumnExcludeField = 0 To notIncludeColumnName.Length - 1
                If dtStructure.Rows(loopColumn)("Field") = notIncludeColumnName(loopColumnExcludeField) Then
                    isAddColumn = False
                    Exit For
                End If
            Next
            If isAddColumn = True Then
                ' Using the current Length as the new upper bound adds exactly one slot, which
                ' becomes the last element.
                ReDim Preserve addColumnString(addColumnString.Length)
                addColumnString(addColumnString.Length - 1) = frontColumnPart & dtStructure.Rows(loopColumn)("Field")
            End If
        Next

        Dim str As String
        str = String.Join(",", addColumnString)
        Return str
    End Function

    Public Shared Function GenerateAddColumnSQL(ByVal TableStructure As DataTable) As String
        Dim notIncludeColumnName(-1) As String

        Return GenerateAddColumnSQLString(TableStructure, notIncludeColumnName, "")

    End Function

    ''' <summary>
    ''' Builds the comma-separated value list for one row, one entry per structure row. The order is
    ''' the same as GenerateAddColumnSQL, so the values line up with the INSERT header.
    ''' </summary>
    Public Shared Function GenerateAddSQL(ByVal TableStructure As DataTable, _
                                           ByVal UpdateData As DataTable, _
                                           ByVal RowIndex As Integer) As String
        Dim countColumn As Integer
        Dim addColumnString(TableStructure.Rows.Count - 1) As String

        For countColumn = 0 To TableStructure.Rows.Count - 1
            addColumnString(countColumn) = GetStringDataFieldForAddSQL(TableStructure, UpdateData, RowIndex, countColumn)
        Next

        Dim str As String
        str = String.Join(",", addColumnString)
        Return str
    End Function

    ''' <summary>
    ''' DBNull becomes unquoted NULL, datetime and timestamp become ODBC { ts '...' } escapes, and
    ''' date becomes a { d '...' } escape. The invariant culture keeps formatting independent of the
    ''' machine locale, so 3.5 stays "3.5" rather than "3,5".
    ''' </summary>
    Public Shared Function GetStringDataFieldForAddSQL(ByVal TableStructure As DataTable, _
                                                        ByVal UpdateData As DataTable, _
                                                        ByVal RowIndex As Integer, _
                                                        ByVal columnIndex As Integer) As String
        Dim dataString As String
        Dim dateValue As Date
        Dim cultureInfo As System.Globalization.CultureInfo
        cultureInfo = System.Globalization.CultureInfo.InvariantCulture

        Dim columnName As String
        columnName = TableStructure.Rows(columnIndex)("Field")

        If (IsDBNull(UpdateData.Rows(RowIndex).Item(columnName))) Then
            dataString = "NULL"
        Else
            ' This is an exact match on the Type text. Types such as "datetime(3)" take the
            ' quoted-string branch.
            If TableStructure.Rows(columnIndex)("Type") = "datetime" OrElse TableStructure.Rows(columnIndex)("Type") = "timestamp" Then
                dateValue = CDate(UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex)("Field")))
                dataString = "{ ts '" & dateValue.ToString("yyyy-MM-dd HH:mm:ss", cultureInfo) & "' }"
            ElseIf TableStructure.Rows(columnIndex)("Type") = "date" Then
                dateValue = CDate(UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex)("Field")))
                ' Only the date part of the value is written; the time of day is dropped.
                dataString = "{ d '" & dateValue.ToString("yyyy-MM-dd ", cultureInfo) & "' }"
            Else
                Dim tValue As String
                ' All other types are converted to invariant text, booleans as 1 or 0, and written
                ' as a quoted literal.
                tValue = Convert.ToString(UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex)("Field")), cultureInfo)
                ' Convert.ToString gives "True" or "False" for a Boolean, so it is mapped to "1"
                ' or "0".
                If TypeOf UpdateData.Rows(RowIndex).Item(TableStructure.Rows(columnIndex)("Field")) Is Boolean Then tValue = If(CBool(tValue), "1", "0")
                ' Numbers are quoted as well. Text passes through ReplaceSuitableStringForSQL
                ' before it is wrapped in single quotes.
                dataString = "'" & ReplaceSuitableStringForSQL(tValue) & "'"
            End If
        End If

        Return dataString
    End Function

    ''' <summary>
    ''' Runs SHOW FIELDS outside any transaction. The formatters read the Field and Type columns of
    ''' the result. Exceptions reach the caller, and WriteDataSetToSQLScript turns them into False.
    ''' </summary>
    Public Shared Function GetTableInfo(ByVal dbUtil As CDBUtil, ByVal TableName As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim tempTable As DataTable
        tempTable = dbUtil.List("Show FIELDS From " & TableName, objCnn)
        Return tempTable
    End Function

End Class
