' These methods build SQL text by concatenation and run it through the CDBUtil helper on the given
' MySQL connection. They cover links between changed and source order lines, lookups of
' other-income, seat, order-group, loyalty-card and voucher rows, and receipt numbering for pick
' transactions. Most readers catch failures and hand back an empty DataTable or False, so callers
' see "nothing found" rather than an exception. Several methods use a Boolean flag to choose
' between a table and its "Front" twin. The pick-transaction methods take a MySqlTransaction: a
' counter row in PickTransactionMaxReceiptID is read or seeded and then advanced, and the detail
' rows written by TransactionToReportedDB_InsertNewPickTransactionDetail are what seed a counter
' when none exists yet.
Imports POSTypeClass
Imports POSMySQL
Imports MySql.Data
Imports MySql.Data.MySqlClient

Partial Public Class POSManageTransaction

    ''' <summary>
    ''' Writes one ChangeReturnOrderDetailLink row tying a changed order line to the line it came
    ''' from, and returns whatever sqlExecute returns. Only otherProductName is quoted and passed
    ''' through ReplaceSuitableStringForSQL, so every other value must already be numeric.
    ''' </summary>
    Public Shared Function InsertChangeTransactionOrderLink(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                              ByVal orderID As Integer, ByVal fromTransID As Integer, ByVal fromTransComID As Integer, ByVal fromOrderID As String, _
                                              ByVal productID As Integer, ByVal otherProductName As String, ByVal amount As Decimal, ByVal salePrice As Decimal) As Integer
        Dim ret As Integer
        Dim sSQL As String
        ' The invariant culture keeps the decimal separator a dot, so 12.5 is written as "12.5"
        ' and never as "12,5", which would add a column to the VALUES list.
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        ' fromOrderID is a String but goes in unquoted, so it must already hold numeric text for
        ' the statement to parse.
        sSQL = "Insert INTO ChangeReturnOrderDetailLink(ChangeTransactionID, ChangeComputerID, ChangeOrderDetailID, FromTransactionID, FromComputerID, FromOrderDetailID, ProductID, OtherProductName, Amount, SalePrice) VALUES(" & transID & ", " & _
                                    transComID & ", " & _
                                    orderID & ", " & _
                                    fromTransID & ", " & _
                                    fromTransComID & ", " & _
                                    fromOrderID & ", " & _
                                    productID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(otherProductName) & "', " & _
                                    amount.ToString(ci) & ", " & _
                                    salePrice.ToString(ci) & ")"

        ret = dbUtil.sqlExecute(sSQL, objCnn)

        Return ret
    End Function

#Region "List OtherIncomeDetail"
    ''' <summary>
    ''' Joins each income detail row to OtherIncomeType to add its code, names and default flag,
    ''' ordered by IncomeDetailID. Because the join is an inner join in the WHERE clause, a detail
    ''' row whose IncomeTypeID has no matching type is left out.
    ''' </summary>
    Public Shared Function ListOtherIncomeDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim tablename As String
        Dim sSQL As String
        Dim dtIncomeDetail As DataTable

        If isFrontTable Then
            tablename = "OrderTransactionOtherIncomeDetailFront"
        Else
            tablename = "OrderTransactionOtherIncomeDetail"
        End If

        sSQL = "Select oo.*, oi.IncomeCode, oi.IncomeName, oi.DisplayName, oi.IsDefaultIncome From " & tablename & " oo, OtherIncomeType oi Where oo.TransactionID = " & transID & _
                " AND oo.ComputerID = " & transComID & _
                " AND  oo.IncomeTypeID = oi.IncomeTypeID" & _
                " Order By oo.IncomeDetailID "


        ' On any failure the result is a new DataTable with no columns, so callers that read
        ' columns by name should check the row count first.
        Try
            dtIncomeDetail = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            dtIncomeDetail = New DataTable
        End Try

        Return dtIncomeDetail
    End Function

    ''' <summary>
    ''' Same join and ordering as ListOtherIncomeDetail, but read from DepositOtherIncomeDetail,
    ''' which has no Front variant here.
    ''' </summary>
    Public Shared Function ListDepositOtherIncomeDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As DataTable
        Dim sSQL As String
        Dim dtIncomeDetail As DataTable

        sSQL = "Select oo.*, oi.IncomeCode, oi.IncomeName, oi.DisplayName, oi.IsDefaultIncome From DepositOtherIncomeDetail oo, OtherIncomeType oi Where oo.TransactionID = " & transID & _
                " AND oo.ComputerID = " & transComID & _
                " AND  oo.IncomeTypeID = oi.IncomeTypeID" & _
                " Order By oo.IncomeDetailID "

        Try
            dtIncomeDetail = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            dtIncomeDetail = New DataTable
        End Try

        Return dtIncomeDetail
    End Function

#End Region

#Region "SeatNo"
    ''' <summary>
    ''' A seatID of zero or less returns every SeatNoMapping row; a positive ID narrows it to that
    ''' seat, and an unknown ID gives an empty table.
    ''' </summary>
    Public Shared Function GetSeatName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal seatID As Integer) As DataTable
        Dim sSQL As String
        Dim dtTable As DataTable

        ' The trailing space matters because the Where clause is appended without a leading space.
        sSQL = "Select * From SeatNoMapping "

        If seatID > 0 Then
            sSQL = sSQL & "Where SeatID = " & seatID
        End If
        Try
            dtTable = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        Return dtTable
    End Function
#End Region

#Region "OrderGroupNo"
    ''' <summary>
    ''' Works like GetSeatName: groupNo of zero or less lists every mapping, a positive value
    ''' filters to that group, and a failure yields an empty table.
    ''' </summary>
    Public Shared Function GetOrderGroupNoMapping(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupNo As Integer) As DataTable
        Dim sSQL As String
        Dim dtTable As DataTable

        sSQL = "Select * From OrderGroupNoMapping "

        If groupNo > 0 Then
            sSQL = sSQL & "Where GroupNo = " & groupNo
        End If
        Try
            dtTable = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        Return dtTable
    End Function
#End Region


#Region "TelromexCard"
    
    ''' <summary>
    ''' isFrontTable False reads OrderLoyaltyCard and True reads OrderLoyaltyCardFront; all rows for
    ''' the transaction and computer come back, or an empty table if the query throws.
    ''' </summary>
    Public Shared Function TELROMEX_GetOrderLoyaltyCard(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sSQL As String
        Dim dtOrderLoyaltyCard As DataTable
        Dim tableName As String

        If isFrontTable = False Then
            tableName = "OrderLoyaltyCard"
        Else
            tableName = "OrderLoyaltyCardFront"
        End If
        sSQL = "Select * From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Try
            dtOrderLoyaltyCard = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            dtOrderLoyaltyCard = New DataTable
        End Try

        Return dtOrderLoyaltyCard
    End Function

    ''' <summary>
    ''' Reads the VSmart order master rows keyed by POS_TransactionID and POS_ComputerID. There is
    ''' no Try here, so an exception from List reaches the caller instead of becoming an empty
    ''' table.
    ''' </summary>
    Public Shared Function TELROMEX_GetVSmartLoyaltyCardDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sSQL As String
        Dim dtVSmartLoyaltyCardDetail As DataTable
        Dim TableName As String

        If isFrontTable Then
            ' The table names carry surrounding spaces because "Where" is appended directly after
            ' them.
            TableName = " VSmart_OrderMasterFront "
        Else
            TableName = " VSmart_OrderMaster "
        End If

        sSQL = "Select * From " & TableName & "Where POS_TransactionID = " & transID & " AND POS_ComputerID = " & transComID

        dtVSmartLoyaltyCardDetail = dbUtil.List(sSQL, objCnn)
        Return dtVSmartLoyaltyCardDetail

    End Function

    ''' <summary>
    ''' Runs the same query as TELROMEX_GetOrderLoyaltyCard and reduces it to whether any row
    ''' exists. An error also returns False, so False can mean either no card or a failed read.
    ''' </summary>
    Public Shared Function TELROMEX_TransactionHasLoyaltyCard(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As Boolean
        Dim sSQL As String
        Dim dtOrderLoyaltyCard As DataTable
        Dim tableName As String

        If isFrontTable = False Then
            tableName = "OrderLoyaltyCard"
        Else
            tableName = "OrderLoyaltyCardFront"
        End If
        sSQL = "Select * From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Try
            dtOrderLoyaltyCard = dbUtil.List(sSQL, objCnn)
            If dtOrderLoyaltyCard.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True when a VSmart_RedeemInfo row exists for the transaction. The statement filtered on
    ''' RedeemStatus = 2 is run first; if it succeeds, the second block runs that same statement
    ''' again and its row count decides the result.
    ''' </summary>
    Public Shared Function TELROMEX_TransactionHasRedeemLoyalty(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Boolean
        Dim sSQL As String
        Dim dtRedeemInfo As DataTable

        sSQL = "Select * From VSmart_RedeemInfo Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND RedeemStatus = 2"
        Try
            dtRedeemInfo = dbUtil.List(sSQL, objCnn)
        Catch ex As Exception
            ' Only reached when the filtered query throws: the status filter is dropped, so a
            ' redeem row of any status then counts.
            sSQL = "Select * From VSmart_RedeemInfo Where TransactionID = " & transID & " AND ComputerID = " & transComID
        End Try

        Try
            dtRedeemInfo = dbUtil.List(sSQL, objCnn)
            If dtRedeemInfo.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unlike the loyalty-card checks, this takes no isFrontTable flag and reads only
    ''' PayByVoucherFront.
    ''' </summary>
    Public Shared Function TELROMEX_TransactionHasReferenceFromTELROMEXCard(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Boolean
        Dim sSQL As String
        Dim dtPayWithVoucher As DataTable

        ' Only voucher payments flagged ReferenceFromTELROMEXCard = 1 in the Front table count.
        ' Errors return False.
        sSQL = "Select * From PayByVoucherFront Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND  ReferenceFromTELROMEXCard = 1 "
        Try
            dtPayWithVoucher = dbUtil.List(sSQL, objCnn)
            If dtPayWithVoucher.Rows.Count = 0 Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try


    End Function

#End Region

#Region "TransactionToReportedDB"

    ''' <summary>
    ''' Hands out the next receipt number for a pick document type and advances its counter in
    ''' PickTransactionMaxReceiptID. It also looks up the document header text. Results come back
    ''' through the ByRef parameters: the header, the full year, the plain month and the new ID.
    ''' Every query passes objTrans, so the counter read and its insert or update belong to the
    ''' caller's transaction.
    ''' </summary>
    Public Shared Function GetNewPickTransactionReceiptHeaderID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                ByVal yearType As Integer, ByVal fSystemType As Integer, ByVal saleDate As Date, ByVal closeComID As Integer, _
                                                                ByVal productLevelID As Integer, ByVal receiptHeaderID As Integer, ByVal resetReceiptType As Integer, _
                                                                ByRef receiptDocHeader As String, ByRef receiptYear As Integer, ByRef receiptMonth As Integer, ByRef receiptID As Integer) As Integer
        Dim Ret As Integer
        Dim sSQL As String
        Dim dtTable As DataTable
        Dim newReceiptID As Integer
        Dim receiptFullYear, counterMonth, resetFactor As Integer
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        ' With fSystemType 0 the closing computer is ignored: closeComID becomes 0, so document
        ' types 4 and 8 share one counter row across computers, and type 8's header is read with
        ' ComputerID 0.
        If fSystemType = 0 Then
            closeComID = 0
        End If
        ' Formatting with the invariant culture yields the Gregorian year whatever the thread
        ' culture is. yearType 1 then adds 543, so a 2024 sale date becomes 2567 both in the
        ' counter key and in the returned receiptYear.
        receiptFullYear = CInt(saleDate.ToString("yyyy", ci))

        If yearType = 1 Then
            'Thai Year
            receiptFullYear = (receiptFullYear + 543)
        End If

        ' Under daily reset the day goes into both the counter key and the first number. For month
        ' 3, day 15: counterMonth is 315 and resetFactor is 150000, so the first receipt of that
        ' day gets ID 150001. In any other mode the key is the plain month and numbering starts at
        ' 1.
        Select Case resetReceiptType
            Case 1
                'Reset By Day
                counterMonth = (saleDate.Month * 100) + saleDate.Day
                resetFactor = saleDate.Day * 10000
            Case Else
                counterMonth = saleDate.Month
                resetFactor = 0
        End Select


        ' Document types 4 and 8 key their counter by closing computer; every other type keys it
        ' by productLevelID. In each branch an existing counter gives MaxReceiptID + 1 and is
        ' updated. Without a counter, the next number is seeded from PickTransactionDetail and a
        ' new counter row is inserted.
        Select Case receiptHeaderID
            Case 4, 8
                'Pick Return Cash, Pick Check Return Money
                sSQL = "Select MaxReceiptID From PickTransactionMaxReceiptID Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & counterMonth & " AND  DocType = " & receiptHeaderID & " AND ComputerID = " & closeComID
                dtTable = dbUtil.List(sSQL, objCnn, objTrans)
                ' No counter row yet for this year, period, type and computer, so the next number
                ' is derived from earlier detail rows.
                If dtTable.Rows.Count = 0 Then
                    ' fSystemType 0 counts detail rows from every closing computer; fSystemType 1
                    ' counts only those whose CloseComputerID matches.
                    If fSystemType = 0 Then
                        ' PickTransactionDetail keeps the plain month, so this filter uses
                        ' saleDate.Month rather than counterMonth. The day is narrowed separately
                        ' by SaleDate.
                        sSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From PickTransactionDetail Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & saleDate.Month & " AND  DocType = " & receiptHeaderID
                        If resetReceiptType = 1 Then
                            'Reset By Day
                            sSQL = sSQL & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                        Else
                            ' In monthly mode the range runs from the first of the month up to,
                            ' but not including, the sale date. For 15 March, AddDays(1 - 15)
                            ' gives 1 March, so rows from the 1st to the 14th are counted.
                            sSQL = sSQL & " AND SaleDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate.AddDays(1 - saleDate.Day)) & " AND  SaleDate < " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                        End If
                        dtTable = dbUtil.List(sSQL, objCnn, objTrans)
                    ElseIf fSystemType = 1 Then
                        sSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From PickTransactionDetail Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & saleDate.Month & " AND CloseComputerID = " & closeComID & " AND DocType = " & receiptHeaderID
                        If resetReceiptType = 1 Then
                            'Reset By Day
                            sSQL = sSQL & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                        Else
                            sSQL = sSQL & " AND SaleDate >= " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate.AddDays(1 - saleDate.Day)) & " AND  SaleDate < " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                        End If
                        dtTable = dbUtil.List(sSQL, objCnn, objTrans)
                    End If


                    ' Count(*) without GROUP BY always returns one row, so Rows(0) exists. NumRow
                    ' 0 means no earlier document in the period, and numbering starts at
                    ' resetFactor + 1: 1 in monthly mode, or 150001 on day 15 under daily reset.
                    If dtTable.Rows(0).Item("NumRow") = 0 Then
                        newReceiptID = resetFactor + 1
                    Else
                        newReceiptID = dtTable.Rows(0).Item("NewID")
                    End If
                    'Insert New
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, closeComID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, True)
                Else
                    'Update
                    newReceiptID = dtTable.Rows(0).Item("MaxReceiptID") + 1
                    ' The counter stores the number just handed out, so the next call returns one
                    ' more than it.
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, closeComID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, False)
                End If

            ' These document types keep their counter per shop. productLevelID is stored in the
            ' ComputerID column of the counter table, and the seed query filters detail rows by
            ' ProductLevelID, where TransactionToReportedDB_InsertNewPickTransactionDetail keeps the shop.
            Case 5, 7
                'Pick Desn, Pick Trans, Purchase Person Return
                sSQL = "Select MaxReceiptID From PickTransactionMaxReceiptID Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & counterMonth & " AND  DocType = " & receiptHeaderID & " AND ComputerID = " & productLevelID
                dtTable = dbUtil.List(sSQL, objCnn, objTrans)
                If dtTable.Rows.Count = 0 Then
                    ' Here the detail rows are filtered by ProductLevelID, the column where
                    ' TransactionToReportedDB_InsertNewPickTransactionDetail keeps the shop. In
                    ' monthly mode no SaleDate range is added, so every row of that month for the
                    ' shop counts.
                    sSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From PickTransactionDetail Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & saleDate.Month & " AND  DocType = " & receiptHeaderID & " AND ProductLevelID = " & productLevelID
                    If resetReceiptType = 1 Then
                        'Reset By Day
                        sSQL = sSQL & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                    End If
                    dtTable = dbUtil.List(sSQL, objCnn, objTrans)

                    If dtTable.Rows(0).Item("NumRow") = 0 Then
                        newReceiptID = resetFactor + 1
                    Else
                        newReceiptID = dtTable.Rows(0).Item("NewID")
                    End If
                    'Insert New
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, True)
                Else
                    newReceiptID = dtTable.Rows(0).Item("MaxReceiptID") + 1
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, False)
                End If

            ' Every other document type follows the same per-shop counter and seeding logic as
            ' types 5 and 7.
            Case Else
                'Pick Return Money
                sSQL = "Select MaxReceiptID From PickTransactionMaxReceiptID Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & counterMonth & " AND  DocType = " & receiptHeaderID & " AND ComputerID = " & productLevelID
                dtTable = dbUtil.List(sSQL, objCnn, objTrans)
                If dtTable.Rows.Count = 0 Then
                    sSQL = "Select Count(*) as NumRow, Max(ReceiptID) + 1 as NewID From PickTransactionDetail Where ReceiptYear = " & receiptFullYear & " AND ReceiptMonth = " & saleDate.Month & " AND  DocType = " & receiptHeaderID & " AND ProductLevelID = " & productLevelID
                    If resetReceiptType = 1 Then
                        'Reset By Day
                        sSQL = sSQL & " AND SaleDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
                    End If
                    dtTable = dbUtil.List(sSQL, objCnn, objTrans)

                    If dtTable.Rows(0).Item("NumRow") = 0 Then
                        newReceiptID = resetFactor + 1
                    Else
                        newReceiptID = dtTable.Rows(0).Item("NewID")
                    End If
                    'Insert New
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, True)
                Else
                    newReceiptID = dtTable.Rows(0).Item("MaxReceiptID") + 1
                    InsertOrUpdatePickTransactionMaxReceiptID(dbUtil, objCnn, objTrans, productLevelID, receiptHeaderID, receiptFullYear, counterMonth, newReceiptID, False)
                End If
        End Select

        ' Type 8 takes its header from ShopID 0, shared across computers when fSystemType is 0 and
        ' per closing computer otherwise. Every other type takes it per shop with ComputerID 0.
        Select Case receiptHeaderID
            Case 8
                If fSystemType = 0 Then
                    sSQL = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptHeaderID & " AND ComputerID = 0 AND ShopID = 0 "
                Else
                    sSQL = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptHeaderID & " AND ShopID = 0 AND ComputerID = " & closeComID
                End If
            Case Else
                sSQL = "Select DocumentTypeHeader From DocumentType Where DocumentTypeID = " & receiptHeaderID & " AND ComputerID = 0 AND ShopID = " & productLevelID
        End Select

        ' The header stays an empty string when no DocumentType row matches or the stored header
        ' is NULL.
        receiptDocHeader = ""
        dtTable = dbUtil.List(sSQL, objCnn, objTrans)
        If dtTable.Rows.Count <> 0 Then
            If Not IsDBNull(dtTable.Rows(0).Item("DocumentTypeHeader")) Then
                receiptDocHeader = dtTable.Rows(0).Item("DocumentTypeHeader")
            End If
        End If
        ' receiptMonth gets the plain month even under daily reset, while the counter was keyed by
        ' counterMonth; for 15 March the caller receives 3, although the counter row holds 315.
        receiptYear = receiptFullYear
        receiptMonth = saleDate.Month
        receiptID = newReceiptID
        Return Ret
    End Function

    ''' <summary>
    ''' With addNew True it inserts a counter row; otherwise it updates MaxReceiptID on the row
    ''' matching all four key columns. comID carries either the closing computer or the shop,
    ''' depending on the caller's branch. The result of sqlExecute is not passed back.
    ''' </summary>
    Private Shared Function InsertOrUpdatePickTransactionMaxReceiptID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                      ByVal comID As Integer, ByVal docType As Integer, ByVal receiptYear As Integer, ByVal receiptMonth As Integer, ByVal maxReceiptID As Integer, ByVal addNew As Boolean) As Integer
        Dim Ret As Integer
        Dim sSQL As String

        If addNew Then
            sSQL = "Insert INTO PickTransactionMaxReceiptID(ComputerID, DocType, ReceiptYear, ReceiptMonth,  MaxReceiptID) VALUES(" & comID & ", " & docType & ", " & receiptYear & "," & receiptMonth & "," & maxReceiptID & ")"
        Else
            sSQL = "Update PickTransactionMaxReceiptID Set MaxReceiptID = " & maxReceiptID & " Where ComputerID = " & comID & " AND DocType = " & docType & " AND  ReceiptYear = " & receiptYear & " AND ReceiptMonth = " & receiptMonth
        End If

        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        Return Ret
    End Function

    ''' <summary>
    ''' Stores a transaction's pick receipt number, and its rows later seed counters in
    ''' GetNewPickTransactionReceiptHeaderID. AlreadySyncData always starts at 0. The insert's
    ''' sqlExecute result is returned.
    ''' </summary>
    Public Shared Function TransactionToReportedDB_InsertNewPickTransactionDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                                  ByVal transID As Integer, ByVal transComID As Integer, ByVal batchID As Integer, ByVal productLevelID As Integer, ByVal saleDate As String, _
                                                                                  ByVal docType As Integer, ByVal receiptYear As Integer, ByVal receiptMonth As Integer, ByVal receiptID As Integer, ByVal receiptNo As String, ByVal closeComputerID As Integer) As Integer
        Dim sSQL As String

        ' Removing any earlier row for the same transaction and computer first means a repeated
        ' call replaces the receipt data instead of adding a second row.
        sSQL = "Delete From PickTransactionDetail Where TransactionID = " & transID & " AND ComputerID = " & transComID

        dbUtil.sqlExecute(sSQL, objCnn, objTrans)

        ' saleDate is a String placed unquoted, so it must already be a ready SQL date literal,
        ' such as the text FormatDateForMySQL produces.
        sSQL = "INSERT INTO PickTransactionDetail(TransactionID, ComputerID, BatchID, ProductLevelID, SaleDate, DocType, ReceiptYear, ReceiptMonth, ReceiptID, ReceiptNumber, AlreadySyncData, CloseComputerID) VALUES(" & transID & ", " & transComID & ", " & _
                                    batchID & ", " & productLevelID & ", " & saleDate & ", " & docType & ", " & receiptYear & ", " & _
                                    receiptMonth & ", " & receiptID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(receiptNo) & "', 0, " & closeComputerID & ")"
        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Empties every counter row; after this, each counter is reseeded from PickTransactionDetail
    ''' the next time a number is requested.
    ''' </summary>
    Public Shared Function TransactionToReportedDB_ClearAllPickTransactionMaxReceipt(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As Integer

        Dim sSQL As String

        sSQL = "Delete From PickTransactionMaxReceiptID "
        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Deletes a shop's detail rows whose SaleDate lies in the inclusive range. The two dates are
    ''' raw SQL text inserted unquoted, and counters seeded later will no longer see the removed
    ''' rows.
    ''' </summary>
    Public Shared Function TransactionToReportedDB_DeletePickTransactionDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                               ByVal shopID As Integer, ByVal startSaleDate As String, ByVal endSaleDate As String) As Integer

        Dim sSQL As String

        sSQL = "Delete From PickTransactionDetail Where ProductLevelID = " & shopID & " AND SaleDate >= " & startSaleDate & " AND SaleDate <= " & endSaleDate
        Return dbUtil.sqlExecute(sSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' True only when every payment line has a matching setting row and passes that row's amount
    ''' rule. The three arrays are parallel and indexed by transactionPayTypeID's length. Empty
    ''' arrays give 0 passes out of 0 lines, which returns True.
    ''' </summary>
    Public Shared Function TransactionToReportedDB_CheckTransactionToReportedDB(ByVal transactionPayTypeID() As Integer, ByVal transactionOriginalPayTypeID() As Integer, ByVal transactionPayPrice() As Decimal, ByVal dtPickTransactionPaymentSetting As DataTable) As Boolean
        Dim pickAmount As Decimal
        Dim pickAmountType As Integer
        Dim count As Integer = 0
        Dim rowsPick() As DataRow

        For i As Integer = 0 To transactionPayTypeID.Length - 1
            ' When an original pay type is set and differs from the current one, the setting is
            ' looked up by the original type.
            If transactionOriginalPayTypeID(i) <> 0 And transactionOriginalPayTypeID(i) <> transactionPayTypeID(i) Then
                rowsPick = dtPickTransactionPaymentSetting.Select("PayTypeID = " & transactionOriginalPayTypeID(i))
            Else
                rowsPick = dtPickTransactionPaymentSetting.Select("PayTypeID = " & transactionPayTypeID(i))
            End If
            ' A line with no setting row is not counted, which alone makes the result False.
            If rowsPick.Length > 0 Then
                ' Missing PickAmount or PickAmountType columns default to 0, and a type of 0 means
                ' the amount is a minimum.
                If dtPickTransactionPaymentSetting.Columns.Contains("PickAmount") = False Then
                    pickAmount = 0
                Else
                    pickAmount = rowsPick(0).Item("PickAmount")
                End If
                If dtPickTransactionPaymentSetting.Columns.Contains("PickAmountType") = False Then
                    pickAmountType = 0
                Else
                    pickAmountType = rowsPick(0).Item("PickAmountType")
                End If
                ' Type 0 needs a price of at least PickAmount and above zero: with PickAmount 100,
                ' 150 passes, 80 fails, and 0 fails even when PickAmount is 0. Any other type
                ' needs a price from 0 up to PickAmount: with PickAmount 100, 0 and 100 pass,
                ' while 101 and -5 fail.
                Select Case pickAmountType
                    Case 0
                        If transactionPayPrice(i) >= pickAmount And transactionPayPrice(i) > 0 Then
                            count = count + 1
                        End If
                    Case Else
                        If transactionPayPrice(i) <= pickAmount And transactionPayPrice(i) >= 0 Then
                            count = count + 1

                        End If
                End Select
            End If
        Next
        ' count reaches the array length only when every line passed.
        If count < transactionPayTypeID.Length Then
            Return False
        Else
            Return True
        End If

    End Function

#End Region

End Class
