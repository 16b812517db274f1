' Works out the next receipt or full-tax-invoice number and its printed header, reads the sale
' mode and status of a single transaction, and lists order details for several transactions at
' once. Numbering reads a running counter from MaxTransactionReceiptID; when no counter row
' exists, it falls back to Max(ReceiptID)+1 over the stored documents, then writes the counter
' back through InsertOrUpdateMaxReceiptID. The group listings fill a scratch table named
' SelectTransactionForOrder plus posComID, call ListCurrentOrderDetail with transaction 0/0 and
' its grouping flag True, and then drop the table. StringForCurrentOrderDetail adds one SQL VALUES
' tuple per order row to an array of StringBuilders and starts a new builder every 200 rows.
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL
Imports MySql.Data.MySqlClient
Imports System.Text
Imports System.Globalization

Partial Public Class POSManageTransaction

    ''' <summary>
    ''' Numbers receipts per shop and calendar month. The counter row's ComputerID column is given
    ''' the shopID, while the fallback query filters the receipt table's ShopID column. All queries
    ''' run on the caller's connection and transaction, so the counter write commits or rolls back
    ''' with the caller's work.
    ''' </summary>
    Private Shared Function GetReceiptHeaderDetailByShopForAnyTableName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection _
   , ByVal objTrans As MySqlTransaction, ByVal receiptTableName As String, ByVal receiptDate As Date, ByVal shopID As Integer, _
    ByVal yearType As Integer, ByVal receiptDocType As Integer, ByRef receiptHeader As String, ByRef receiptYear As Integer, _
   ByRef receiptMonth As Integer, ByRef receiptID As Integer) As String
        Dim transInfo As DataTable
        Dim receiptFullYear As Integer
        Dim headerDateFormatInfo As IFormatProvider = CultureInfo.InvariantCulture
        ' InvariantCulture formats with the Gregorian calendar, so "yyyy" gives the same base year
        ' whatever the machine culture is. With yearType 1 the year is then shifted by 543, so
        ' 2024 becomes 2567.
        receiptFullYear = CInt(receiptDate.ToString("yyyy", headerDateFormatInfo))
        If yearType = 1 Then
            receiptFullYear = receiptFullYear + 543
        End If
        Dim strSQL As String
        Dim newID As Integer

        strSQL = "Select MaxReceiptID From MaxTransactionReceiptID Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & receiptDate.Month & " AND " & _
       " DocType = " & receiptDocType & " AND ComputerID = " & shopID
        transInfo = dbUtil.List(strSQL, objCnn, objTrans)
        ' No counter row exists for this year, month, doc type and shop, so the next number is
        ' taken from the receipts already stored.
        If transInfo.Rows.Count = 0 Then
            strSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From " & receiptTableName & " Where ReceiptYear = " & receiptFullYear & _
            " AND ReceiptMonth = " & receiptDate.Month & " AND " & _
           " DocType = " & receiptDocType & " AND ShopID = " & shopID
            transInfo = dbUtil.List(strSQL, objCnn, objTrans)
            ' Max(ReceiptID)+1 is NULL when no rows match, so the count is checked first. For
            ' example, stored receipts 1 to 57 give NewID 58, and an empty month gives 1.
            If transInfo.Rows(0).Item("NumRow") = 0 Then
                newID = 1
            Else
                newID = transInfo.Rows(0).Item("NewID")
            End If
            ' The last argument is True here, when no counter row was found, and False in the
            ' branch below, where one already exists.
            InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, shopID, receiptDocType, receiptFullYear, receiptDate.Month, newID, True)
        Else
            ' A counter holding 120 yields receipt 121, and 121 is written back as the new counter
            ' value.
            newID = transInfo.Rows(0).Item("MaxReceiptID") + 1
            InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, shopID, receiptDocType, receiptFullYear, receiptDate.Month, newID, False)
        End If

        ' The header text comes from the shop-level DocumentType row with ComputerID 0. A missing
        ' row or a NULL header leaves receiptHeader empty.
        strSQL = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptDocType & " AND ComputerID = 0 AND ShopID = " & shopID
        transInfo = dbUtil.List(strSQL, objCnn, objTrans)
        receiptHeader = ""
        If transInfo.Rows.Count <> 0 Then
            If Not IsDBNull(transInfo.Rows(0).Item("DocumentTypeHeader")) Then
                receiptHeader = transInfo.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        receiptYear = receiptFullYear
        receiptMonth = receiptDate.Month
        receiptID = newID
        ' Reset type 0 is passed, matching the monthly numbering used above.
        GetReceiptHeaderDetailByShopForAnyTableName = GetReceiptHeader(receiptHeader, 0, receiptFullYear, receiptMonth, newID)
    End Function

    '-- -- -- --
    Public Shared Function GetCloneFromTransactionDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection _
    , ByVal transID As Integer, ByVal transComID As Integer) As DataTable
        Dim orderInfo As DataTable
        Dim strSQL As String

        ' Returns the OrderTransaction rows of the voided transaction that the given transaction
        ' was created from, linked through HistoryOfCreateTransactionFromVoidTransaction. The
        ' query runs outside any transaction. It returns no rows when no history link exists.
        strSQL = "Select ot.* From OrderTransaction ot, HistoryOfCreateTransactionFromVoidTransaction h Where ot.TransactionID = h.FromVoidTransactionID AND " & _
        "ot.ComputerID = h.FromVoidComputerID AND  h.TransactionID = " & transID & " AND h.ComputerID = " & transComID
        orderInfo = dbUtil.List(strSQL, objCnn)
        Return orderInfo
    End Function
    '-- -- -- --
    Public Shared Function GetReceiptHeaderDetailForFullTaxInvoiceTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection _
    , ByVal objTrans As MySqlTransaction, ByVal invoiceDate As Date, ByVal fullTaxComputerID As Integer, _
   ByVal yearType As Integer, ByVal fSystemType As Integer, ByVal fullTaxDocType As Integer, ByVal isUpdateInMaxTable As Boolean, _
    ByRef receiptHeader As String, ByRef receiptYear As Integer, ByRef receiptMonth As Integer, ByRef receiptID As Integer) As String
        ' Passes resetReceiptType 0, which falls into the Case Else branch below and gives monthly
        ' numbering.
        Return GetReceiptHeaderDetailForFullTaxInvoiceTransaction(dbUtil, objCnn, objTrans, 0, invoiceDate, fullTaxComputerID, yearType, fSystemType _
        , fullTaxDocType, isUpdateInMaxTable, receiptHeader, receiptYear, receiptMonth, receiptID)
    End Function
    Public Shared Function GetReceiptHeaderDetailForFullTaxInvoiceTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection _
    , ByVal objTrans As MySqlTransaction, ByVal resetReceiptType As Integer, ByVal invoiceDate As Date, ByVal fullTaxComputerID As Integer, _
   ByVal yearType As Integer, ByVal fSystemType As Integer, ByVal fullTaxDocType As Integer, ByVal isUpdateInMaxTable As Boolean, _
    ByRef receiptHeader As String, ByRef receiptYear As Integer, ByRef receiptMonth As Integer, ByRef receiptID As Integer) As String
        Dim counterComID As Integer
        ' With fSystemType 1, each computer keeps its own counter and header. Otherwise every
        ' computer shares the counter and header keyed by ComputerID 0.
        If fSystemType = 1 Then
            counterComID = fullTaxComputerID
        Else
            counterComID = 0
        End If
        Dim transInfo As DataTable
        Dim receiptFullYear As Integer
        Dim receiptMonthNumber As Integer
        Dim counterYear As Integer
        Dim headerDateFormatInfo As IFormatProvider = CultureInfo.InvariantCulture
        receiptMonthNumber = invoiceDate.Month
        receiptFullYear = CInt(invoiceDate.ToString("yyyy", headerDateFormatInfo))
        If yearType = 1 Then
            receiptFullYear = receiptFullYear + 543
        End If
        Dim strSQL As String
        Dim newID As Integer
        Dim counterMonth As Integer

        ' Chooses the counter key and the starting base. Case 1 (daily): 15 March gives
        ' counterMonth 315 and base 150000, so the day's first number is 150001. Case 2 (yearly):
        ' month key 0. Above 5: year and month keys both 0, so numbering never resets. Any other
        ' value, including 0, numbers by month.
        Select Case resetReceiptType
            Case 1
                counterMonth = receiptMonthNumber * 100 + invoiceDate.Day
                counterYear = receiptFullYear
                newID = invoiceDate.Day * 10000
            Case 2
                counterMonth = 0
                counterYear = receiptFullYear
                newID = 0
            Case Is > 5
                counterMonth = 0
                counterYear = 0
                newID = 0
            Case Else
                counterMonth = receiptMonthNumber
                counterYear = receiptFullYear
                newID = 0
        End Select
        ' Looks up the counter with the derived keys, not with the raw invoice year and month.
        strSQL = "Select MaxReceiptID From MaxTransactionReceiptID Where ReceiptYear = " & counterYear & " AND ReceiptMonth = " & counterMonth & " AND " & _
        " DocType = " & fullTaxDocType & " AND ComputerID = " & counterComID
        transInfo = dbUtil.List(strSQL, objCnn, objTrans)
        If transInfo.Rows.Count = 0 Then
            ' The fallback scan narrows the rows to match the reset period: by year for type 2, by
            ' doc type only above 5, by year and month otherwise, and also by the exact
            ' InvoiceDate for daily reset.
            Select Case resetReceiptType
                Case 2
                    strSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFullTaxInvoice Where ReceiptYear = " & receiptFullYear & _
                    " AND DocType = " & fullTaxDocType
                Case Is > 5
                    strSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFullTaxInvoice Where DocType = " & fullTaxDocType
                Case Else
                    strSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFullTaxInvoice Where ReceiptYear = " & receiptFullYear & _
                    " AND ReceiptMonth = " & invoiceDate.Month & " AND " & _
                    " DocType = " & fullTaxDocType
                    If resetReceiptType = 1 Then
                        strSQL = strSQL & " AND InvoiceDate = " & FormatDateForMySQL(invoiceDate)
                    End If
            End Select
            ' In per-computer mode, only invoices closed on this computer count towards the
            ' fallback maximum.
            If fSystemType = 1 Then
                strSQL = strSQL & " AND CloseComputerID = " & counterComID
            End If
            transInfo = dbUtil.List(strSQL, objCnn, objTrans)
            ' NewID is NULL when nothing matches, so the count is checked first and the first
            ' number of a period is the start plus one: 1, or day*10000+1 with daily reset.
            If transInfo.Rows(0).Item("NumRow") = 0 Then
                newID = newID + 1
            Else
                newID = transInfo.Rows(0).Item("NewID")
            End If
            ' With isUpdateInMaxTable False, the counter is left unchanged. A later call with the
            ' same data then returns the same number, so the number is only a preview.
            If isUpdateInMaxTable Then
                InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, counterComID, fullTaxDocType, counterYear, counterMonth, newID, True)
            End If
        Else
            ' An existing counter wins over the invoice table, even if stored invoices hold higher
            ' numbers.
            newID = transInfo.Rows(0).Item("MaxReceiptID") + 1
            If isUpdateInMaxTable Then
                InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, counterComID, fullTaxDocType, counterYear, counterMonth, newID, False)
            End If
        End If

        ' The full-tax header is keyed by counterComID with ShopID 0, unlike the shop receipt
        ' above, which uses ComputerID 0 and a ShopID.
        strSQL = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & fullTaxDocType & _
        " AND ComputerID = " & counterComID & " AND   ShopID = 0 "
        transInfo = dbUtil.List(strSQL, objCnn, objTrans)

        receiptHeader = ""
        If transInfo.Rows.Count <> 0 Then
            If Not IsDBNull(transInfo.Rows(0).Item("DocumentTypeHeader")) Then
                receiptHeader = transInfo.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        ' The month passed back is the real invoice month (3 for 15 March), not the combined day
        ' key 315.
        receiptYear = receiptFullYear
        receiptMonth = invoiceDate.Month
        receiptID = newID
        ' The reset type is passed through so GetReceiptHeader can format the number for its
        ' period.
        GetReceiptHeaderDetailForFullTaxInvoiceTransaction = GetReceiptHeader(receiptHeader, resetReceiptType, receiptFullYear, receiptMonth, newID)
    End Function
    '------
    Public Shared Function GetTransactionSaleMode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, _
    ByVal transComID As Integer, ByVal isTempTable As Boolean) As Integer
        Dim tableName As String
        Dim transInfo As DataTable
        Dim strSQL As String

        ' The trailing space in each table name keeps the following "Where" separate in the
        ' concatenated SQL.
        If isTempTable Then
            tableName = "OrderTransactionFront "
        Else
            tableName = "OrderTransaction "
        End If

        strSQL = "Select SaleMode From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        transInfo = dbUtil.List(strSQL, objCnn)
        ' When the transaction is not found, sale mode 0 is returned.
        If transInfo.Rows.Count = 0 Then
            GetTransactionSaleMode = 0
        Else
            GetTransactionSaleMode = transInfo.Rows(0).Item("SaleMode")
        End If
    End Function
    '------
    Public Shared Function GetTransactionStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
    ByVal transID As Integer, ByVal transComID As Integer, ByVal isTempTable As Boolean) As Integer
        Dim tableName As String
        Dim transInfo As DataTable
        Dim strSQL As String

        If isTempTable Then
            tableName = "OrderTransactionFront "
        Else
            tableName = "OrderTransaction "
        End If

        strSQL = "Select TransactionStatusID From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        transInfo = dbUtil.List(strSQL, objCnn)
        ' When the transaction is not found, 0 is returned, which cannot be told apart from a
        ' stored status of 0.
        If transInfo.Rows.Count = 0 Then
            GetTransactionStatus = 0
        Else
            GetTransactionStatus = transInfo.Rows(0).Item("TransactionStatusID")
        End If
    End Function
    '------
    Public Shared Function GetCurrentTransactionStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
    ByVal transID As Integer, ByVal transComID As Integer, ByVal isTempTable As Boolean) As Integer
        Dim tableName As String
        Dim transInfo As DataTable
        Dim strSQL As String

        If isTempTable Then
            tableName = "OrderTransactionFront "
        Else
            tableName = "OrderTransaction "
        End If

        strSQL = " Select TransactionStatusID From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        transInfo = dbUtil.List(strSQL, objCnn)
        ' When the transaction is not found, -100 is returned, so callers can tell a missing row
        ' from any stored status, including 0.
        If transInfo.Rows.Count = 0 Then
            GetCurrentTransactionStatus = -100
        Else
            GetCurrentTransactionStatus = transInfo.Rows(0).Item("TransactionStatusID")
        End If
    End Function

    '------
    Public Shared Function GetGroupOfTransactionOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID() As Integer, _
    ByVal transComID() As Integer, ByVal langIDForProductName As Integer, ByVal posComID As Integer) As DataTable
        Dim dtProductNameField As DataTable
        ' Reads the Products table layout once and uses the same language for both the product
        ' name and the screen name.
        dtProductNameField = GetTableInfo(dbUtil, objCnn, "Products")
        GetGroupOfTransactionOrderDetail = GetGroupOfTransactionOrderDetail(dbUtil, objCnn, transID, transComID, _
        langIDForProductName, langIDForProductName, dtProductNameField, posComID)
    End Function

    Public Shared Function GetGroupOfTransactionOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID() As Integer, _
    ByVal transComID() As Integer, ByVal langIDForProductName As Integer, ByVal langIDForProductScreenName As Integer, ByVal dtProductNameField As DataTable, ByVal posComID As Integer) As DataTable
        Dim orderInfo As DataTable
        Dim strSQL As String
        Dim iCount As Integer

        ' The table name carries posComID, so each POS computer works in its own scratch table.
        ' Dropping it first removes rows left behind by an earlier call that stopped before its
        ' final drop.
        strSQL = "Drop Table If Exists SelectTransactionForOrder" & posComID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists SelectTransactionForOrder" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' transID and transComID are read in parallel by index. transComID must be at least as
        ' long as transID, or indexing throws. Empty arrays leave the table empty but still
        ' created.
        For iCount = 0 To transID.Length - 1
            strSQL = "Insert INTO SelectTransactionForOrder" & posComID & "(TransactionID, ComputerID) VALUES(" & transID(iCount) & ", " & transComID(iCount) & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        Next

        ' Transaction 0/0 with the fifth argument True directs the listing at the group just
        ' inserted. Here the eighth and ninth flags are True and False, the reverse of the deposit
        ' listings.
        orderInfo = ListCurrentOrderDetail(dbUtil, objCnn, 0, 0, "", True, 1, True, False, langIDForProductName, langIDForProductScreenName, dtProductNameField, posComID)

        ' If ListCurrentOrderDetail throws, this drop is skipped, and the table stays until the
        ' next group call drops it at the start.
        strSQL = "Drop Table If Exists SelectTransactionForOrder" & posComID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        GetGroupOfTransactionOrderDetail = orderInfo
    End Function

    Public Shared Function GetDepositOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
    ByVal transID As Integer, ByVal transComID As Integer, ByVal posComID As Integer) As DataTable
        ' Uses language 0 for product names.
        GetDepositOrderDetail = GetDepositOrderDetail(dbUtil, objCnn, transID, transComID, 0, posComID)
    End Function

    Public Shared Function GetDepositOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
    ByVal transID As Integer, ByVal transComID As Integer, ByVal langIDForProductName As Integer, ByVal posComID As Integer) As DataTable
        Dim dtProductNameField As DataTable
        dtProductNameField = GetTableInfo(dbUtil, objCnn, "Products")
        GetDepositOrderDetail = GetDepositOrderDetail(dbUtil, objCnn, transID, transComID, langIDForProductName, langIDForProductName, dtProductNameField, posComID)
    End Function

    Public Shared Function GetDepositOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
   ByVal transID As Integer, ByVal transComID As Integer, ByVal langIDForProductName As Integer, ByVal langIDForProductScreenName As Integer, ByVal dtProductNameField As DataTable, ByVal posComID As Integer) As DataTable
        ' Same listing as a single order, but with the eighth and ninth flags False and True, the
        ' pattern every deposit listing in this file shares.
        GetDepositOrderDetail = ListCurrentOrderDetail(dbUtil, objCnn, transID, transComID, "", False, 1, False, True, langIDForProductName, langIDForProductScreenName, dtProductNameField, posComID)
    End Function

    Public Shared Function GetGroupOfDepositTransactionOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID() As Integer, _
    ByVal transComID() As Integer, ByVal posComID As Integer) As DataTable
        GetGroupOfDepositTransactionOrderDetail = GetGroupOfDepositTransactionOrderDetail(dbUtil, objCnn, transID, transComID, 0, posComID)
    End Function

    Public Shared Function GetGroupOfDepositTransactionOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID() As Integer, _
   ByVal transComID() As Integer, ByVal langIDForProductName As Integer, ByVal posComID As Integer) As DataTable
        Dim dtProductNameField As DataTable
        dtProductNameField = GetTableInfo(dbUtil, objCnn, "Products")
        GetGroupOfDepositTransactionOrderDetail = GetGroupOfDepositTransactionOrderDetail(dbUtil, objCnn, transID, transComID, langIDForProductName, langIDForProductName, dtProductNameField, posComID)
    End Function

    ''' <summary>
    ''' Follows the same create, fill, list and drop sequence as GetGroupOfTransactionOrderDetail.
    ''' It differs only in the False and True flags passed to ListCurrentOrderDetail.
    ''' </summary>
    Public Shared Function GetGroupOfDepositTransactionOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID() As Integer, _
   ByVal transComID() As Integer, ByVal langIDForProductName As Integer, ByVal langIDForProductScreenName As Integer, ByVal dtProductNameField As DataTable, ByVal posComID As Integer) As DataTable
        Dim orderInfo As DataTable
        Dim strSQL As String
        Dim iCount As Integer

        strSQL = "Drop Table If Exists SelectTransactionForOrder" & posComID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        strSQL = "Create Table If Not Exists SelectTransactionForOrder" & posComID & " (TransactionID int NOT NULL, ComputerID int NOT NULL); "
        dbUtil.sqlExecute(strSQL, objCnn)

        For iCount = 0 To transID.Length - 1
            strSQL = "Insert INTO SelectTransactionForOrder" & posComID & "(TransactionID, ComputerID) VALUES(" & transID(iCount) & ", " & transComID(iCount) & ") "
            dbUtil.sqlExecute(strSQL, objCnn)
        Next

        ' Grouping is on, with the deposit flag pattern of False and True.
        orderInfo = ListCurrentOrderDetail(dbUtil, objCnn, 0, 0, "", True, 1, False, True, langIDForProductName, langIDForProductScreenName, dtProductNameField, posComID)

        strSQL = "Drop Table If Exists SelectTransactionForOrder" & posComID & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        GetGroupOfDepositTransactionOrderDetail = orderInfo
    End Function

    Private Shared Function StringForCurrentOrderDetail(ByVal rOrder As DataRow, ByVal orderingNo As Integer, _
     ByVal subOrderingNo As Integer, ByVal splitNo As Integer, _
     ByVal isParent As Integer, ByVal isComment As Integer, _
        ByVal isCommentRequireAmount As Integer, ByVal orderLinkID As Integer, _
     ByRef noAddInBuilder As Integer, ByRef strBuild() As StringBuilder) As Boolean
        ' NULLs are replaced inside the caller's DataRow itself, so the source table keeps the
        ' empty strings after this call.
        If IsDBNull(rOrder.Item("ProductCode")) Then
            rOrder.Item("ProductCode") = ""
        End If
        If IsDBNull(rOrder.Item("ProductName")) Then
            rOrder.Item("ProductName") = ""
        End If
        If IsDBNull(rOrder.Item("ProductScreenName")) Then
            rOrder.Item("ProductScreenName") = ""
        End If
        If IsDBNull(rOrder.Item("ProductName1")) Then
            rOrder.Item("ProductName1") = ""
        End If
        If IsDBNull(rOrder.Item("ProductName2")) Then
            rOrder.Item("ProductName2") = ""
        End If
        If IsDBNull(rOrder.Item("ProductName3")) Then
            rOrder.Item("ProductName3") = ""
        End If

        ' For ProductSetType 16, each non-empty name is wrapped, so "Coffee" becomes "*(Coffee)".
        ' Empty names stay empty.
        If rOrder.Item("ProductSetType") = 16 Then
            If rOrder.Item("ProductName") <> "" Then rOrder.Item("ProductName") = "*(" & rOrder.Item("ProductName") & ")"
            If rOrder.Item("ProductScreenName") <> "" Then rOrder.Item("ProductScreenName") = "*(" & rOrder.Item("ProductScreenName") & ")"
            If rOrder.Item("ProductName1") <> "" Then rOrder.Item("ProductName1") = "*(" & rOrder.Item("ProductName1") & ")"
            If rOrder.Item("ProductName2") <> "" Then rOrder.Item("ProductName2") = "*(" & rOrder.Item("ProductName2") & ")"
            If rOrder.Item("ProductName3") <> "" Then rOrder.Item("ProductName3") = "*(" & rOrder.Item("ProductName3") & ")"
        End If
        ' Appends one 17-value tuple to the last builder, ending with ", ". The builder that
        ' finally receives the SQL has to drop the trailing separator. Text fields go through
        ' ReplaceSuitableStringForSQL, while numbers are inserted as they are.
        strBuild(strBuild.Length - 1).Append("(" & rOrder.Item("TransactionID") & ", " & rOrder.Item("ComputerID") & ", " & _
        rOrder.Item("OrderDetailID") & ", " & rOrder.Item("ProductSetType") & ", " & orderingNo & ", " & _
        subOrderingNo & ", " & splitNo & ", '" & ReplaceSuitableStringForSQL(rOrder.Item("ProductCode")) & "', '" & _
        ReplaceSuitableStringForSQL(rOrder.Item("ProductName")) & "', '" & _
         ReplaceSuitableStringForSQL(rOrder.Item("ProductScreenName")) & "', '" & _
         ReplaceSuitableStringForSQL(rOrder.Item("ProductName1")) & "', '" & _
         ReplaceSuitableStringForSQL(rOrder.Item("ProductName2")) & "', '" & _
         ReplaceSuitableStringForSQL(rOrder.Item("ProductName3")) & "', " & _
      isParent & ", " & isComment & ", " & isCommentRequireAmount & ", " & orderLinkID & "), ")

        ' After the 200th tuple, the array grows by one and a fresh builder is started, so no
        ' builder holds more than 200 tuples. If no rows follow, the last builder stays empty.
        noAddInBuilder = noAddInBuilder + 1
        If noAddInBuilder >= 200 Then
            ReDim Preserve strBuild(strBuild.Length)
            strBuild(strBuild.Length - 1) = New StringBuilder
            noAddInBuilder = 0
        End If

    End Function

End Class
