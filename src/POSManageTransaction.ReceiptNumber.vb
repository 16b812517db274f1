' Allocates and formats receipt numbers for order transactions stored in MySQL.
' InsertReceiptHeader reads the transaction's sale date. If the transaction already has a receipt
' for that year and month, it reuses it. Otherwise it takes the next value from a counter row in
' MaxTransactionReceiptID, and when that row is absent it seeds it from the highest ReceiptID
' already stored in OrderTransaction and, for non-auto-closed transactions, OrderTransactionFront.
' resetReceiptType picks the counter key, giving daily, yearly, never-resetting or monthly
' numbering. Every query in the allocation path receives the caller's objTrans, so the counter
' lookup, counter write and transaction update share one transaction; GetTransactionReceiptNo
' later rebuilds the formatted number from the stored columns.
Imports Microsoft.VisualBasic
Imports System
Imports POSTypeClass
Imports POSMySQL
Imports POSMySQL.POSControl
Imports pRoMiSeUtil
Imports MySql.Data.MySqlClient


Partial Public Class POSManageTransaction


    ''' <summary>
    ''' Returns the formatted receipt number for one transaction, first writing ReceiptID,
    ''' ReceiptYear, ReceiptMonth and DocType when the row has no receipt for its sale year and
    ''' month. The transaction row must exist in the chosen table, because row 0 of the first lookup
    ''' is read directly. A second call for a transaction that already has a receipt in the same
    ''' year and month returns the same number and moves no counter.
    ''' </summary>
    Public Shared Function InsertReceiptHeader(ByVal dbUtil As CDBUtil, _
                                                 ByVal objCnn As MySqlConnection, _
                                                 ByVal objTrans As MySqlTransaction, _
                                                 ByVal transID As Integer, _
                                                 ByVal transComID As Integer, _
                                                 ByVal yearType As Integer, _
                                                 ByVal fSystemType As Integer, _
                                                 ByVal autoCloseTrans As Integer, _
                                                 ByVal productLevelID As Integer, _
                                                 ByVal receiptHeaderID As Integer, _
                                                 ByVal resetReceiptType As Integer, _
                                                 ByVal isInTempTable As Boolean) As String
        Dim counterComID As Integer
        Dim objTbl As DataTable
        Dim month As Integer
        Dim year As Integer
        Dim receiptMonth As Integer
        Dim receiptYear As Integer
        Dim myFormat As System.Globalization.CultureInfo
        Dim receiptID As Integer
        Dim saleDate As DateTime
        Dim receiptIDReset As Integer
        Dim receiptHeader As String
        Dim receiptIDStr As String
        Dim sqlStr As String
        Dim tableName As String
        ' isInTempTable only chooses where the transaction itself is read and updated; the seeding
        ' queries below name their tables explicitly. The names carry spaces because they are
        ' concatenated straight against "From", "Where" and "Set".
        If isInTempTable = True Then
            tableName = " OrderTransactionFront "
        Else
            tableName = " OrderTransaction "
        End If
        sqlStr = "Select SaleDate, CloseComputerID From " & tableName & "Where TransactionID = " & transID & _
                 " AND ComputerID = " & transComID
        objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
        saleDate = CDate(objTbl.Rows(0).Item("SaleDate"))


        ' With fSystemType 1 numbering is split by closing computer, so that computer's ID keys
        ' the counter for doc types 4 and 8; any other value uses 0 for a single shared counter.
        If fSystemType = 1 Then
            counterComID = CInt(objTbl.Rows(0).Item("CloseComputerID"))
        Else
            counterComID = 0
        End If

        myFormat = System.Globalization.CultureInfo.InvariantCulture
        month = saleDate.Month
        ' Formatting with the invariant culture gives the Gregorian four-digit year whatever the
        ' thread culture. yearType 1 then adds 543, and that shifted value is what is stored,
        ' counted and matched everywhere below.
        year = CInt(saleDate.ToString("yyyy", myFormat))
        If yearType = 1 Then
            year = year + 543
        End If

        ' ReceiptID 0 counts as "no receipt yet". A match means a number was already issued for
        ' this sale year and month, so it is reused and neither the counter nor the transaction
        ' row is written.
        sqlStr = "Select ReceiptID From " & tableName & "Where ReceiptYear = " & year & _
                " AND ReceiptMonth = " & month & " AND  TransactionID = " & transID & _
                " AND ComputerID = " & transComID & " AND ReceiptID <> 0 "
        objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
        If objTbl.Rows.Count <> 0 Then
            receiptID = CInt(objTbl.Rows(0).Item("ReceiptID"))
        Else
            ' Sets the counter key (receiptYear, receiptMonth) and the base number after a reset.
            ' For type 1, numbering is per day: a sale on the 7th of March gives receiptMonth 307
            ' and receiptIDReset 70000, so that day's first receipt is 70001. For type 2,
            ' numbering is per year with month 0. Types 5 to 20 never reset, with year and month
            ' both 0. All other types number per month, starting at 1.
            Select Case resetReceiptType
                Case 1
                    receiptMonth = saleDate.Month * 100 + saleDate.Day
                    receiptYear = year
                    receiptIDReset = saleDate.Day * 10000
                Case 2
                    receiptMonth = 0
                    receiptYear = year
                    receiptIDReset = 0
                Case 5 To 20
                    receiptMonth = 0
                    receiptYear = 0
                    receiptIDReset = 0
                Case Else
                    receiptMonth = saleDate.Month
                    receiptYear = year
                    receiptIDReset = 0
            End Select
            ' Document types 4 and 8 are counted per computer. counterComID is the closing computer when
            ' fSystemType is 1, and 0 otherwise, which gives one shared counter. Every other type
            ' is counted per productLevelID, which is kept in the ComputerID column of
            ' MaxTransactionReceiptID.
            Select Case receiptHeaderID
                Case 4, 8
                    sqlStr = "Select MaxReceiptID From MaxTransactionReceiptID Where ReceiptYear = " & receiptYear & _
                                " AND ReceiptMonth = " & receiptMonth & " AND  DocType = " & receiptHeaderID & _
                                " AND ComputerID = " & counterComID
                    ' An existing counter row gives the next number directly. Without one, the
                    ' number is seeded from receipts already stored, so numbering continues rather
                    ' than restarting when a new key appears or a row has been removed by
                    ' DeleteMaxReceiptID.
                    objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                    If objTbl.Rows.Count = 0 Then
                        ' The seeding filters follow the counter key. fSystemType 0 scans every
                        ' computer; fSystemType 1 scans only rows closed on counterComID. Type 2
                        ' filters by year, types 5 to 20 by nothing, and the rest by year and
                        ' month, with the daily type also narrowed to the exact SaleDate.
                        If fSystemType = 0 Then
                            Select Case resetReceiptType
                                Case 2
                                    ' Count(*) with no GROUP BY always returns one row, so Rows(0)
                                    ' exists below even when nothing matches. In that case NewID
                                    ' is NULL, which is why NumRow is checked first.
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where " & _
                                                "ReceiptYear = " & year & " AND DocType = " & receiptHeaderID
                                Case 5 To 20
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where DocType = " & _
                                             receiptHeaderID
                                Case Else
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where " & _
                                                "ReceiptYear = " & year & " AND ReceiptMonth = " & month & " AND DocType = " & receiptHeaderID
                                    If resetReceiptType = 1 Then
                                        sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                    End If
                            End Select

                            objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                        ElseIf fSystemType = 1 Then
                            Select Case resetReceiptType
                                Case 2
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where ReceiptYear = " & _
                                             year & " AND  CloseComputerID = " & counterComID & " AND DocType = " & receiptHeaderID
                                Case 5 To 20
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where CloseComputerID = " & _
                                          counterComID & " AND DocType = " & receiptHeaderID
                                Case Else
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where ReceiptYear = " & _
                                             year & " AND ReceiptMonth = " & month & " AND CloseComputerID = " & counterComID & " AND DocType = " & receiptHeaderID
                                    If resetReceiptType = 1 Then
                                        sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                    End If
                            End Select

                            objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                        End If
                        ' NumRow 0 means no receipt exists yet in the period, so the reset base
                        ' plus one is used. Otherwise NewID continues after the highest stored
                        ' number: a highest ReceiptID of 41 gives 42.
                        If objTbl.Rows(0).Item("NumRow") = 0 Then
                            receiptID = receiptIDReset + 1
                        Else
                            receiptID = objTbl.Rows(0).Item("NewID")
                        End If

                        ' When transactions are not auto-closed, issued receipts may still sit in
                        ' OrderTransactionFront, so its next value is also computed and the larger
                        ' one wins. For example, 42 from OrderTransaction and 45 from the front
                        ' table gives 45.
                        If autoCloseTrans = 0 Then
                            If fSystemType = 0 Then
                                Select Case resetReceiptType
                                    Case 2
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where " & _
                                                  "ReceiptYear = " & year & " AND DocType = " & receiptHeaderID
                                    Case 5 To 20
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where DocType = " & _
                                                 receiptHeaderID
                                    Case Else
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where " & _
                                                "ReceiptYear = " & year & " AND ReceiptMonth = " & month & " AND  DocType = " & receiptHeaderID
                                        If resetReceiptType = 1 Then
                                            sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                        End If
                                End Select

                                objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                            ElseIf fSystemType = 1 Then
                                Select Case resetReceiptType
                                    Case 2
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where ReceiptYear = " & _
                                                 year & " AND CloseComputerID = " & counterComID & " AND DocType = " & receiptHeaderID
                                    Case 5 To 20
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where CloseComputerID = " & _
                                                 counterComID & " AND DocType = " & receiptHeaderID
                                    Case Else
                                        sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where ReceiptYear = " & _
                                                 year & " AND ReceiptMonth = " & month & " AND CloseComputerID = " & counterComID & " AND DocType = " & receiptHeaderID
                                        If resetReceiptType = 1 Then
                                            sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                        End If
                                End Select

                                objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                            End If
                            If objTbl.Rows(0).Item("NumRow") <> 0 Then
                                If receiptID < objTbl.Rows(0).Item("NewID") Then
                                    receiptID = objTbl.Rows(0).Item("NewID")
                                End If
                            End If
                        End If
                        ' addNew True inserts the counter row holding the number just issued, so
                        ' the next call for this key finds the row and increments it instead of
                        ' seeding again.
                        InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, counterComID, receiptHeaderID, receiptYear, receiptMonth, receiptID, True)
                    Else
                        ' MaxReceiptID holds the last number issued, so adding 1 gives the next;
                        ' the same row is then overwritten with that value.
                        receiptID = objTbl.Rows(0).Item("MaxReceiptID") + 1
                        InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, counterComID, receiptHeaderID, receiptYear, receiptMonth, receiptID, False)
                    End If

                Case Else
                    ' Same lookup-or-seed flow, keyed by productLevelID. The seeding queries match
                    ' it against ShopID in the transaction tables and do not depend on
                    ' fSystemType.
                    sqlStr = "Select MaxReceiptID From MaxTransactionReceiptID Where ReceiptYear = " & receiptYear & _
                                " AND ReceiptMonth = " & receiptMonth & " AND  DocType = " & receiptHeaderID & _
                                " AND ComputerID = " & productLevelID
                    objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                    If objTbl.Rows.Count = 0 Then
                        Select Case resetReceiptType
                            Case 2
                                sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where " & _
                                        "ReceiptYear = " & year & " AND  DocType = " & receiptHeaderID & " AND ShopID = " & productLevelID
                            Case 5 To 20
                                sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where DocType = " & _
                                         receiptHeaderID & " AND ShopID = " & productLevelID
                            Case Else
                                sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransaction Where " & _
                                        "ReceiptYear = " & year & " AND ReceiptMonth = " & month & " AND  DocType = " & _
                                        receiptHeaderID & " AND ShopID = " & productLevelID
                                If resetReceiptType = 1 Then
                                    sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                End If
                        End Select
                        objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                        If objTbl.Rows(0).Item("NumRow") = 0 Then
                            receiptID = receiptIDReset + 1
                        Else
                            receiptID = objTbl.Rows(0).Item("NewID")
                        End If

                        ' Applies the same front-table check as for types 4 and 8, filtered by
                        ' ShopID instead of by closing computer.
                        If autoCloseTrans = 0 Then
                            Select Case resetReceiptType
                                Case 2
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where ReceiptYear = " & _
                                               year & " AND  DocType = " & receiptHeaderID & " AND ShopID = " & productLevelID
                                Case 5 To 20
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where DocType = " & _
                                               receiptHeaderID & " AND ShopID = " & productLevelID
                                Case Else
                                    sqlStr = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From OrderTransactionFront Where " & _
                                               "ReceiptYear = " & year & " AND ReceiptMonth = " & month & " AND  DocType = " & receiptHeaderID & _
                                               " AND ShopID = " & productLevelID
                                    If resetReceiptType = 1 Then
                                        sqlStr += " AND SaleDate = " & FormatDateForMySQL(saleDate)
                                    End If
                            End Select

                            objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
                            If objTbl.Rows(0).Item("NumRow") <> 0 Then
                                If receiptID < objTbl.Rows(0).Item("NewID") Then
                                    receiptID = objTbl.Rows(0).Item("NewID")
                                End If
                            End If
                        End If
                        InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptYear, receiptMonth, receiptID, True)

                    Else
                        receiptID = objTbl.Rows(0).Item("MaxReceiptID") + 1
                        InsertOrUpdateMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptYear, receiptMonth, receiptID, False)
                    End If
            End Select
            ' The row receives the sale year and month, not the counter key. A daily or
            ' never-reset receipt therefore still records its real period, and that period is what
            ' the reuse check at the top compares against.
            sqlStr = "Update " & tableName & "Set ReceiptID = " & receiptID & ", ReceiptYear = " & year & " , ReceiptMonth = " & month & _
                       ", DocType = " & receiptHeaderID & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
            dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        End If

        ' Type 8 with fSystemType 0 uses the shared header row (ComputerID 0, ShopID 0). With any
        ' other fSystemType, the transaction is joined to read the header for its closing
        ' computer. Every other type reads the shop-level header for productLevelID.
        If receiptHeaderID = 8 Then
            If fSystemType = 0 Then
                sqlStr = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptHeaderID & _
                    " AND ComputerID = 0 AND ShopID = 0 "
            Else
                sqlStr = "Select DocumentTypeHeader From DocumentType dt, " & tableName & " ot Where dt.DocumentTypeID = " & receiptHeaderID & _
                    " AND dt.ComputerID = ot.CloseComputerID AND   dt.ShopID = 0 AND TransactionID = " & transID & " AND ot.ComputerID = " & transComID
            End If
        Else
            sqlStr = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptHeaderID & " AND ComputerID = 0 AND " & _
            "  ShopID = " & productLevelID
        End If

        ' Starts empty so that a missing DocumentType row or a NULL header still formats as a bare
        ' number.
        receiptHeader = ""
        objTbl = dbUtil.List(sqlStr, objCnn, objTrans)
        If objTbl.Rows.Count <> 0 Then
            If Not IsDBNull(objTbl.Rows(0).Item("DocumentTypeHeader")) Then receiptHeader = objTbl.Rows(0).Item("DocumentTypeHeader")
        End If

        ' Relies on implicit Integer-to-String conversion; the formatting call then receives the
        ' header, the reset type and the sale year and month along with the number.
        receiptIDStr = receiptID
        InsertReceiptHeader = GetReceiptHeader(receiptHeader, resetReceiptType, year, month, receiptIDStr)
    End Function
    ''' <summary>
    ''' Removes one counter row, so the next InsertReceiptHeader call for that key reseeds from
    ''' stored transactions. comID carries whatever value the counter was keyed by, a computer ID or
    ''' productLevelID. The function value is never assigned, so it returns the Integer default 0.
    ''' </summary>
    Private Shared Function DeleteMaxReceiptID(ByVal dbUtil As CDBUtil, _
                                             ByVal objCnn As MySqlConnection, _
                                             ByVal objTrans As MySqlTransaction, _
                                             ByVal comID As Integer, _
                                             ByVal docType As Integer, _
                                             ByVal receiptYear As Integer, _
                                             ByVal receiptMonth As Integer) As Integer
        Dim sqlStr As String

        sqlStr = "Delete From MaxTransactionReceiptID Where ComputerID = " & comID & _
                 " AND DocType = " & docType & " AND  ReceiptYear = " & receiptYear & _
                 " AND ReceiptMonth = " & receiptMonth

        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)

    End Function
    ''' <summary>
    ''' Rebuilds the formatted number for an existing transaction from its stored columns, without
    ''' allocating anything. It runs on the connection alone, with no transaction, and returns ""
    ''' when the transaction is not in the chosen table.
    ''' </summary>
    Public Shared Function GetTransactionReceiptNo( _
                                          ByVal dbUtil As CDBUtil, _
                                          ByVal objCnn As MySqlConnection, _
                                          ByVal transID As Integer, _
                                          ByVal transComID As Integer, _
                                          ByVal isFrontTable As Boolean) As String
        Dim objTbl As DataTable
        Dim sqlStr As String
        Dim tableName As String
        If isFrontTable = True Then
            tableName = "OrderTransactionFront"
        Else
            tableName = "OrderTransaction"
        End If

        ' The LEFT OUTER JOIN keeps the transaction when no header row matches. Type 8 takes the
        ' closing computer's header, or the shared row with ComputerID 0 when that computer has
        ' none, as InsertReceiptHeader does with fSystemType 0. Other types take the shop's row
        ' with ComputerID 0. Only LangID 1 headers are used.
        sqlStr = "Select dt.DocumentTypeHeader, ot.ReceiptYear, ot.ReceiptMonth, ot.ReceiptID, ot.TransactionID, ot.ComputerID From " & tableName _
                 & " ot LEFT OUTER JOIN DocumentType dt ON dt.DocumentTypeID = ot.DocType" & _
                 " AND dt.LangID = 1 AND  ((ot.DocType = 8 AND dt.ShopID = 0 AND dt.ComputerID IN (0, ot.CloseComputerID)) OR (ot.DocType <> 8 AND dt.ComputerID = 0 AND dt.ShopID = ot.ShopID)) " & _
                 "Where  TransactionID = " & transID & _
                 " AND ot.ComputerID = " & transComID & " Order by dt.ComputerID DESC"
        ' Ordering by dt.ComputerID descending puts a row for a nonzero closing computer ahead of
        ' the shared ComputerID 0 row, so Rows(0) gives the specific header when both exist.
        objTbl = dbUtil.List(sqlStr, objCnn)
        If objTbl.Rows.Count = 0 Then
            Return ""
        Else
            ' A NULL header, as the outer join yields when no DocumentType row matches, is
            ' replaced in the in-memory row only, so a string reaches the formatting call.
            If IsDBNull(objTbl.Rows(0).Item("DocumentTypeHeader")) Then
                objTbl.Rows(0).Item("DocumentTypeHeader") = ""
            End If
            ' Uses the overload without resetReceiptType. The year and month passed are the
            ' sale-period values that InsertReceiptHeader stored.
            GetTransactionReceiptNo = GetReceiptHeader(objTbl.Rows(0).Item("DocumentTypeHeader"), objTbl.Rows(0).Item("ReceiptYear"), _
                                                objTbl.Rows(0).Item("ReceiptMonth"), objTbl.Rows(0).Item("ReceiptID"))
            Return GetTransactionReceiptNo
        End If
       
    End Function
    ''' <summary>
    ''' Records the last issued number for one counter key. Callers pass addNew True only after
    ''' their lookup found no row for that key, so the insert does not duplicate a row; otherwise
    ''' the existing row is updated. Like DeleteMaxReceiptID, it returns the default 0.
    ''' </summary>
    Private Shared Function InsertOrUpdateMaxReceiptID(ByVal dbUtil As CDBUtil, _
                                         ByVal objCnn As MySqlConnection, _
                                         ByVal objTrans As MySqlTransaction, _
                                         ByVal comID As Integer, _
                                         ByVal docType As Integer, _
                                         ByVal receiptYear As Integer, _
                                         ByVal receiptMonth As Integer, _
                                         ByVal maxReceiptID As Integer, _
                                         ByVal addNew As Boolean) As Integer
        Dim sqlStr As String
        If addNew = True Then
            sqlStr = "Insert INTO MaxTransactionReceiptID(ComputerID, DocType, ReceiptYear, ReceiptMonth, MaxReceiptID) VALUES(" & _
                     comID & ", " & docType & ", " & receiptYear & "," & receiptMonth & "," & maxReceiptID & ")"
        Else
            sqlStr = "Update MaxTransactionReceiptID Set MaxReceiptID = " & maxReceiptID & " Where ComputerID = " & comID & _
                         " AND DocType = " & docType & " AND  ReceiptYear = " & receiptYear & _
                         " AND ReceiptMonth = " & receiptMonth
        End If
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Clears the redeem document's counter row for the redeem date's period. The year is computed
    ''' the same way as in InsertReceiptHeader: invariant four-digit year, plus 543 when yearType is
    ''' 1. The calendar month then forms a monthly key, so a May redeem date targets ReceiptMonth 5.
    ''' shopID is matched against the counter's ComputerID column.
    ''' </summary>
    Public Shared Function DeleteMaxReceiptIDForRedeemTransaction(ByVal dbUtil As CDBUtil, _
                                                                ByVal objCnn As MySqlConnection, _
                                                                ByVal objTrans As MySqlTransaction, _
                                                                ByVal redeemDate As DateTime, _
                                                                ByVal shopID As Integer, _
                                                                ByVal yearType As Integer, _
                                                                ByVal receiptDocType As Integer) As Integer
        Dim myFormat As System.Globalization.CultureInfo
        Dim relativeYear As Integer

        myFormat = System.Globalization.CultureInfo.InvariantCulture
        relativeYear = CInt(redeemDate.ToString("yyyy", myFormat))

        If yearType = 1 Then
            relativeYear = relativeYear + 543
        End If

        Return DeleteMaxReceiptID(dbUtil, objCnn, objTrans, shopID, receiptDocType, relativeYear, redeemDate.Month)
    End Function

    Public Shared Function GetReceiptHeaderDetailForRedeemTransaction(ByVal dbUtil As CDBUtil, _
                                                                 ByVal objCnn As MySqlConnection, _
                                                                 ByVal objTrans As MySqlTransaction, _
                                                                 ByVal redeemDate As DateTime, _
                                                                 ByVal shopID As Integer, _
                                                                 ByVal yearType As Integer, _
                                                                 ByVal receiptDocType As Integer, _
                                                                 ByRef receiptHeader As String, _
                                                                 ByRef receiptYear As Integer, _
                                                                 ByRef receiptMonth As Integer, _
                                                                 ByRef receiptID As Integer) As String

        ' Passes the ByRef arguments straight through, so whatever the shared routine assigns to
        ' receiptHeader, receiptYear, receiptMonth and receiptID reaches the caller; the only
        ' input it adds is the RedeemPointOrderTransaction table name.
        Return GetReceiptHeaderDetailByShopForAnyTableName(dbUtil, objCnn, objTrans, "RedeemPointOrderTransaction", redeemDate, shopID, yearType, receiptDocType, receiptHeader, receiptYear, receiptMonth, receiptID)

    End Function

    Public Shared Function GetReceiptHeaderDetailForReFundPrepaidTransaction(ByVal dbUtil As CDBUtil, _
                                                                 ByVal objCnn As MySqlConnection, _
                                                                 ByVal objTrans As MySqlTransaction, _
                                                                 ByVal refundDate As DateTime, _
                                                                 ByVal shopID As Integer, _
                                                                 ByVal yearType As Integer, _
                                                                 ByVal receiptDocType As Integer, _
                                                                 ByRef receiptHeader As String, _
                                                                 ByRef receiptYear As Integer, _
                                                                 ByRef receiptMonth As Integer, _
                                                                 ByRef receiptID As Integer) As String
      
        ' Identical delegation, differing only in the PrepaidCardRefundDetail table name and in
        ' taking the refund date.
        Return GetReceiptHeaderDetailByShopForAnyTableName(dbUtil, objCnn, objTrans, "PrepaidCardRefundDetail", refundDate, shopID, yearType, receiptDocType, receiptHeader, receiptYear, receiptMonth, receiptID)

    End Function
End Class
