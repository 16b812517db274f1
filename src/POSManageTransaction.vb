' Shared helpers that read and write POS order transactions by building SQL text and passing it to
' the CDBUtil object, using List for queries and sqlExecute for writes. Each transaction row is
' keyed by the pair TransactionID and ComputerID, and most methods take a flag that chooses
' between the Front table and the non-Front table of the same family. A new order normally takes
' its number from GetNewTransactionID, gets its row from AddNewTransaction or
' CopyTransactionToNewTransaction, and may then get a delivery row built from that Front row.
' GetNewOrderID numbers order lines inside an existing transaction.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSTypeClass.POSType
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class POSManageTransaction

	''' <summary>
	''' Joins the transaction row to Staffs through PaidStaffID and returns code, first name and
	''' last name. The result has no rows when the transaction is missing or its PaidStaffID matches
	''' no staff.
	''' </summary>
	Public Shared Function GetPaidStaffName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal isTempTable As Boolean) As DataTable
		Dim sql As String

		Dim tableName As String

		' Here isTempTable True reads OrderTransactionFront, as in GetOpenTableTime.
		If isTempTable Then
			tableName = "OrderTransactionFront "
		Else
			tableName = "OrderTransaction "
		End If

		' The table name keeps a trailing space, so the text after it reads "OrderTransactionFront
		' ot", which is a valid alias.
		sql = "Select s.StaffCode, s.StaffFirstName, s.StaffLastName From " & tableName & " ot, Staffs s Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & comID & " AND  ot.PaidStaffID = s.StaffID "

		Return dbUtil.List(sql, objCnn)
		
	End Function

    'The function is used to get the Front Table Number of Transaction
    Public Shared Function GetTtransactionTableName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As String
        Dim sql As String
        Dim dt As DataTable
		Dim transTable As String

		If isFrontTable Then
            transTable = "OrderTransactionFront"
        Else
			transTable = "OrderTransaction"
		End If

		sql = "Select t.TableID, t.TableName From " & transTable & " ot, TableNo t Where ot.TransactionID = " & transID & " AND ot.ComputerID = " & transComID & " AND ot.TableID = t.TableID "
		dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count > 0 Then
			Return dt.Rows(0).Item("TableName")
		Else
			Return ""
		End If
	End Function

    'The function is used to get name of the table
    Public Shared Function GetTableName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableID As Integer) As String
        Dim sql As String
        Dim dt As DataTable
        sql = "Select TableID, TableName From TableNo Where TableID = " & tableID
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("TableName")
        Else
            Return ""
        End If
    End Function

    'The function is used to get from table OrderTransactionFront the information
    '1. Transaction Name
    '2. No of customer
	'3. Member Price ID
	'4. Set Up is commission or not

	Public Shared Function GetTransactionDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal isFrontTable As Boolean) As DataTable
		Dim sql As String
		Dim transTablename As String

		If isFrontTable Then
			transTablename = " OrderTransactionFront "
		Else
			transTablename = " OrderTransaction "
		End If
		' The table name is padded with spaces on both sides because "Where" is appended with no
		' space of its own. For example, True, 5 and 2 give "Select * From  OrderTransactionFront
		' Where TransactionID = 5 AND ComputerID = 2".
		sql = "Select * From " & transTablename & "Where TransactionID = " & transID & " AND ComputerID = " & comID
		Return dbUtil.List(sql, objCnn)

	End Function

    ''' <summary>
    ''' Same query as the overload above, but it runs through the given MySqlTransaction. Callers
    ''' can then read rows that their own uncommitted statements on that connection have written.
    ''' </summary>
    Public Shared Function GetTransactionDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sql As String
        Dim transTablename As String

        If isFrontTable Then
            transTablename = " OrderTransactionFront "
        Else
            transTablename = " OrderTransaction "
        End If
        sql = "Select * From " & transTablename & "Where TransactionID = " & transID & " AND ComputerID = " & comID
        Return dbUtil.List(sql, objCnn, objTrans)

    End Function

	'Get Transaction from OrderAPI with bill detail new
    Public Shared Function GetTransactionWebOrderAPIDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal comID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sql As String
        Dim transTablename As String

        If isFrontTable Then
            transTablename = " OrderTransactionOrderAPIFront "
        Else
            transTablename = " OrderTransactionOrderAPI "
        End If
        sql = "Select * From " & transTablename & "Where TransactionID = " & transID & " AND ComputerID = " & comID
        Return dbUtil.List(sql, objCnn)

    End Function

	''' <summary>
	''' Deposit transactions have a single table with no Front variant, so there is no table flag
	''' here.
	''' </summary>
	Public Shared Function GetDepositTransactionDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer) As DataTable
		Dim sql As String

		sql = "Select * From DepositTransaction Where TransactionID = " & transID & " AND ComputerID = " & comID
		Return dbUtil.List(sql, objCnn)

	End Function

	''' <summary>
	''' This shorter overload always reads OrderTransactionFront.
	''' </summary>
	Public Shared Function GetNameAndNumberOfCustomer(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As DataTable
		Return GetNameAndNumberOfCustomer(dbUtil, objCnn, transID, transComID, True)
	End Function

	''' <summary>
	''' This shorter overload always reads OrderTransactionFront.
	''' </summary>
	Public Shared Function GetTransactionName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As String
		Return GetTransactionName(dbUtil, objCnn, transID, transComID, True)
	End Function

	Public Shared Function GetNameAndNumberOfCustomer(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sql As String
        Dim transTablename As String

        If isFrontTable Then
            transTablename = " OrderTransactionFront "
        Else
            transTablename = " OrderTransaction "
        End If
        ' Besides the name and customer count, it returns the member discount id, commission staff
        ' id and two bill options, so one query serves several screen fields.
        sql = "Select TransactionName, NoCustomer, MemberDiscountID, CommStaffID, " & _
              " CalculateProductFromMainPrice, NoPrintBillDetail From " & transTablename & _
              "Where TransactionID = " & transID & _
              " AND ComputerID = " & transComID

		Return dbUtil.List(sql, objCnn)

	End Function

	Public Shared Function GetTransactionName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As String
		Dim sql As String
		Dim transTablename As String
		Dim dt As DataTable

		If isFrontTable Then
			transTablename = " OrderTransactionFront "
		Else
			transTablename = " OrderTransaction "
		End If

		' Here the padded table name is followed by " Where", which gives a harmless double space.
		sql = "Select TransactionName From " & transTablename & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
		dt = dbUtil.List(sql, objCnn)
		' An empty string stands for both "no such transaction" and "name is NULL", so callers
		' cannot tell the two apart.
		If dt.Rows.Count = 0 Then
			Return ""
		End If

		If IsDBNull(dt.Rows(0).Item("TransactionName")) Then
			Return ""
		Else
			Return dt.Rows(0).Item("TransactionName")
		End If

	End Function

	''' <summary>
	''' Returns the TableNo rows linked to the transaction at its newest HistoryTrack only, ordered
	''' by TableNumber. It does this in two queries: the first finds the highest track and the
	''' second filters on it.
	''' </summary>
	Public Shared Function GetTableNoForTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As DataTable
		Dim sql As String
		Dim dt As DataTable
		Dim maxHist As Integer
		sql = "Select Max(HistoryTrack) as MaxHist From TableNoForOrder tfo " & _
				" Where tfo.TransactionID = " & transID & _
				" AND tfo.ComputerID = " & transComID
		dt = dbUtil.List(sql, objCnn)
		' MAX over no rows still returns one row holding NULL, so the DBNull branch is the case
		' that actually handles a transaction with no links. maxHist then becomes 0, and the
		' second query only returns rows stored with HistoryTrack 0.
		If dt.Rows.Count = 0 Then
			maxHist = 0
		Else
			If IsDBNull(dt.Rows(0).Item("MaxHist")) Then
				maxHist = 0
			Else
				maxHist = dt.Rows(0).Item("MaxHist")
			End If
		End If
		' Example: links with HistoryTrack 1, 1 and 2 give maxHist 2, so only the tables linked at
		' track 2 are returned and the older links are ignored.
		sql = "Select t.*, tfo.HistoryTrack " & _
				" From TableNo t, TableNoForOrder tfo " & _
				" Where tfo.TransactionID = " & transID & _
				" AND tfo.ComputerID = " & transComID & _
				" AND  t.TableID = tfo.TableNo AND HistoryTrack = " & maxHist & " Order by TableNumber "
		Return dbUtil.List(sql, objCnn)
	End Function

    ''' <summary>
    ''' Only OrderTransactionFront is read. When the row is missing or SaleDate is NULL, the current
    ''' local time is returned instead, so callers always get a date.
    ''' </summary>
    Public Shared Function GetTransactionSaleDate(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As DateTime
        Dim sql As String
        Dim dt As DataTable
        sql = "Select SaleDate From OrderTransactionFront Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then
            Return Now
        Else
            If IsDBNull(dt.Rows(0).Item("SaleDate")) Then
                Return Now
            Else
                Return dt.Rows(0).Item("SaleDate")
            End If
        End If
    End Function

    'The function is used to get BillDetailReferenceNo of this transaction
    Public Shared Function GetBillDetailReferenceNo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As Integer
        Dim sql As String
        Dim dt As DataTable
        Dim transTable As String
        If isFrontTable Then
            transTable = "OrderTransactionFront"
        Else
            transTable = "OrderTransaction"
        End If
        ' There is no DBNull check, so a NULL BillDetailReferenceNo reaches the Integer
        ' conversion. Only a missing row gives the fallback 0.
        sql = "Select BillDetailReferenceNo From " & transTable & _
                " Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID
        dt = dbUtil.List(sql, objCnn)
        If dt.Rows.Count = 0 Then
            Return 0
        Else
            Return dt.Rows(0).Item("BillDetailReferenceNo")
        End If
    End Function

	Public Shared Function GetOpenTableTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isTempTable As Boolean) As DateTime
		Dim sql As String
		Dim dt As DataTable
		Dim transTbl As String

		If isTempTable Then
			transTbl = "OrderTransactionFront "
		Else
			transTbl = "OrderTransaction "
		End If

		sql = "Select OpenTime From " & transTbl & "Where TransactionID = " & transID & " AND ComputerID = " & transComID
		dt = dbUtil.List(sql, objCnn)
		' As with the sale date, a missing row or NULL OpenTime falls back to Now instead of
		' signalling an error.
		If dt.Rows.Count = 0 Then
			Return Now
		Else
			If IsDBNull(dt.Rows(0).Item("OpenTime")) Then
				Return Now
			Else
				Return dt.Rows(0).Item("OpenTime")
			End If
		End If

	End Function

    ''' <summary>
    ''' Gives the next OrderDetailID for a transaction. The number is one more than the highest id
    ''' found in either OrderDetailFront or KDS_OrderProcessDetailFront, so a new line never reuses
    ''' a number still present in the KDS table. Both reads run inside objTrans.
    ''' </summary>
    Public Shared Function GetNewOrderID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal transID As Integer, ByVal transComID As Integer) As Integer
        Dim sql As String
        Dim dt As DataTable
        sql = "Select Max(OrderDetailID) as NewOrderID From OrderDetailFront " & _
                " Where ComputerID = " & transComID & _
                " AND TransactionID = " & transID
        dt = dbUtil.List(sql, objCnn, objTrans)
        If dt.Rows.Count = 0 Then
            ' The function name serves as the working variable here, and it starts at 1 when the
            ' transaction has no order lines yet.
            GetNewOrderID = 1
        Else
            If IsDBNull(dt.Rows(0).Item("NewOrderID")) Then
                GetNewOrderID = 1
            Else
                GetNewOrderID = dt.Rows(0).Item("NewOrderID") + 1
            End If
        End If

        'Ticket Number in KDS_OrderProcessDetailFront
        sql = "Select Max(OrderDetailID) as NewOrderID From KDS_OrderProcessDetailFront " & _
                " Where ComputerID = " & transComID & _
                " AND TransactionID = " & transID
        dt = dbUtil.List(sql, objCnn, objTrans)
        If dt.Rows.Count = 0 Then
            Return GetNewOrderID
        Else
            If IsDBNull(dt.Rows(0).Item("NewOrderID")) Then
                Return GetNewOrderID
            Else
                ' Example: OrderDetailFront max 7 gives 8. If KDS max is 10, then 8 <= 10 and 11
                ' is returned. If KDS max is 5, 8 is kept.
                If GetNewOrderID <= dt.Rows(0).Item("NewOrderID") Then
                    Return (dt.Rows(0).Item("NewOrderID") + 1)
                Else
                    Return GetNewOrderID
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Gives the next TransactionID for a computer from the per-computer counter row in
    ''' MaxTransactionNo and writes the number it returns back to that row. When the counter row is
    ''' missing, it seeds the number from the highest id in the Front, posted and deposit tables.
    ''' </summary>
    Public Shared Function GetNewTransactionID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal comID As Integer) As Integer
        Dim sql As String
        Dim dt As DataTable

        sql = "Select MaxTransactionNo From MaxTransactionNo Where ComputerID = " & comID
        dt = dbUtil.List(sql, objCnn)
		If dt.Rows.Count = 0 Then
			' RowCount is read with the MAX because MAX alone is NULL on an empty table. A count
			' of 0 means the MaxTrans value must not be used.
			sql = "Select Max(TransactionID) as MaxTrans, Count(TransactionID) as RowCount From OrderTransactionFront Where ComputerID = " & comID
			dt = dbUtil.List(sql, objCnn)

			If dt.Rows(0).Item("RowCount") <> 0 Then
				GetNewTransactionID = dt.Rows(0).Item("MaxTrans") + 1
			Else
				GetNewTransactionID = 1  'Start Transaction 1
			End If

			sql = "Select Max(TransactionID) as MaxTrans, Count(TransactionID) as RowCount From OrderTransaction Where ComputerID = " & comID
			dt = dbUtil.List(sql, objCnn)
			If dt.Rows(0).Item("RowCount") <> 0 Then
				' Each later table can only raise the candidate, never lower it. Example: Front
				' max 4 gives 5; OrderTransaction max 9 gives 10; Deposit max 6 leaves 10. The row
				' inserted for the computer then holds 10.
				If GetNewTransactionID <= dt.Rows(0).Item("MaxTrans") Then
					GetNewTransactionID = dt.Rows(0).Item("MaxTrans") + 1
				End If
			End If

			sql = "Select Max(TransactionID) as MaxTrans, Count(TransactionID) as RowCount From DepositTransaction Where ComputerID = " & comID
			dt = dbUtil.List(sql, objCnn)
			If dt.Rows(0).Item("RowCount") <> 0 Then
				If GetNewTransactionID <= dt.Rows(0).Item("MaxTrans") Then
					GetNewTransactionID = dt.Rows(0).Item("MaxTrans") + 1
				End If
			End If

			' The seeded value is stored as the counter itself, so the next call takes the Else
			' branch and returns that value plus 1.
			sql = "Insert INTO MaxTransactionNo(MaxTransactionNo, ComputerID) VALUES(" & GetNewTransactionID & ", " & comID & ")"
			Call dbUtil.sqlExecute(sql, objCnn)
		Else
			' Normal path: the stored value is the last number handed out. The new number is that
			' value plus 1, and it is written back right after it is read.
			GetNewTransactionID = dt.Rows(0).Item("MaxTransactionNo") + 1
			sql = " Update MaxTransactionNo Set MaxTransactionNo = " & GetNewTransactionID & " Where ComputerID = " & comID
			Call dbUtil.sqlExecute(sql, objCnn)
		End If
    End Function

	''' <summary>
	''' Sets the computer's counter to the given id without reading it first. The next
	''' GetNewTransactionID call then returns newTransID + 1. The update touches nothing when the
	''' computer has no counter row yet.
	''' </summary>
	Public Shared Function UpdateTransactionIDInMaxTransactionNo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal comID As Integer, ByVal newTransID As Integer) As Integer
		Dim sql As String

		sql = " Update MaxTransactionNo Set MaxTransactionNo = " & newTransID & " Where ComputerID = " & comID
        dbUtil.sqlExecute(sql, objCnn)

	End Function

    Public Shared Function SetEndTimeInTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal endTime As String) As Integer
        Dim sql As String

        ' endTime is put into the SQL as given, with no quotes added. The caller must pass text
        ' that is already a complete SQL value, including any quoting.
        sql = "Update OrderTransactionFront Set EndTime = " & endTime & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    Public Shared Function SetBeginTimeInTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal beginTime As String) As Integer
        Dim sql As String

        ' Same rule as SetEndTimeInTransaction: beginTime must already be a complete SQL value
        ' expression.
        sql = "Update OrderTransactionFront Set BeginTime = " & beginTime & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function

	''' <summary>
	''' Inserts a new open transaction into OrderTransactionFront and returns the sqlExecute result.
	''' The id should come from GetNewTransactionID, because the row is keyed by newTransID and
	''' transComID.
	''' </summary>
	Public Shared Function AddNewTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
											 ByVal newTransID As Integer, ByVal transComID As Integer, ByVal staffID As Integer, _
											 ByVal customerName As String, ByVal saleMode As Integer, ByVal noCustomer As Integer, _
											 ByVal saleDate As DateTime, ByVal openTime As String, ByVal shopID As Integer, _
											 ByVal memberID As Integer, ByVal memberPriceID As Integer) As Integer
		Dim sql As String
        ' The status is always written as 1. noCustomer fills both NoCustomer and
        ' NoCustomerWhenOpen, so the opening count is kept after NoCustomer changes. customerName
        ' becomes TransactionName, memberID becomes MemberDiscountID and memberPriceID becomes
        ' MemberPriceGroupID. Like the time setters, openTime is spliced in unquoted.
        sql = "Insert INTO OrderTransactionFront(TransactionID, ComputerID, OpenStaffID, " & _
                " OpenTime, TransactionName, TransactionStatusID, SaleMode, " & _
                "NoCustomer, NoCustomerWhenOpen, SaleDate, ShopID, " & _
                " MemberDiscountID, MemberPriceGroupID ) Values(" & _
                newTransID & ", " & _
                transComID & ", " & _
                staffID & ", " & _
                openTime & ", '" & _
                ReplaceSuitableStringForSQL(customerName) & "', " & _
                "1, " & _
                saleMode & ", " & _
                noCustomer & ", " & _
                noCustomer & ", " & _
                FormatDateForMySQL(saleDate) & ", " & _
                shopID & ", " & _
                memberID & ", " & _
                memberPriceID & _
                " )"
		Return dbUtil.sqlExecute(sql, objCnn)
    End Function

    'The purpose of Copy Transaction is copy the information from the old transaction to new transaction
    'The neew transaction is the new order of the customer with a new time, new staff, new transaction no
	Public Shared Function CopyTransactionToNewTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
														   ByVal fromTransID As Integer, ByVal fromTransComID As Integer, ByVal toTransID As Integer, _
														   ByVal toTransComID As Integer, ByVal staffID As Integer, ByVal saleMode As Integer, _
														   ByVal saleDate As DateTime, ByVal openTime As String, ByVal shopID As Integer, _
														   ByVal tableID As Integer, ByVal transNote As String, ByVal currentComID As Integer, _
														   ByVal transStatusID As Integer, ByVal fromTempTable As Boolean) As Integer
		Return CopyTransactionToNewTransaction(dbUtil, objCnn, fromTransID, fromTransComID, toTransID, toTransComID, staffID, _
												saleMode, saleDate, openTime, shopID, tableID, transNote, currentComID, _
												transStatusID, fromTempTable, True)
	End Function

	''' <summary>
	''' Copies one transaction row into a new one with INSERT ... SELECT. The source row keeps its
	''' discounts, price groups, name, queue name, customer count and flags. The new id, computer,
	''' open time, staff, status, sale mode, sale date, shop, note, current computer and table all
	''' come from the arguments.
	''' </summary>
	Public Shared Function CopyTransactionToNewTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
														   ByVal fromTransID As Integer, ByVal fromTransComID As Integer, ByVal toTransID As Integer, _
														   ByVal toTransComID As Integer, ByVal staffID As Integer, ByVal saleMode As Integer, _
														   ByVal saleDate As DateTime, ByVal openTime As String, ByVal shopID As Integer, _
														   ByVal tableID As Integer, ByVal transNote As String, ByVal currentComID As Integer, _
														   ByVal transStatusID As Integer, ByVal fromTempTable As Boolean, ByVal copyToTempTable As Boolean) As Integer
		Dim sql As String
		Dim fromTransTable As String
		Dim toTransTable As String

		If fromTempTable = False Then
			fromTransTable = "OrderTransaction"
		Else
			fromTransTable = "OrderTransactionFront"
		End If

		If copyToTempTable = False Then
			toTransTable = "OrderTransaction"
		Else
			toTransTable = "OrderTransactionFront"
		End If

		' Because the values come from a SELECT on the source row, a missing source transaction
		' inserts nothing and raises no error. The caller has to check the returned sqlExecute
		' result to tell that case apart.
		sql = "Insert INTO " & toTransTable & "(TransactionID, ComputerID, OpenTime, OpenStaffID, CommStaffID, " & _
				" OtherPercentDiscount, OtherAmountDiscount, TransactionStatusID, SaleMode, TransactionName, QueueName, " & _
				"Deleted, NoCustomer, " & _
				" SaleDate, ShopID, IsCalculateServiceCharge, MemberDiscountID, MemberPriceDiscountID, " & _
				"StaffDiscountID, CouponDiscountID, " & _
				" CouponDiscountTypeID, MemberPriceGroupID, StaffPriceGroupID, " & _
				"CalculateProductFromMainPrice, HasOrder, TransactionNote, " & _
				" CurrentAccessComputer, TableID) Select " & _
				toTransID & ", " & toTransComID & ", " & openTime & ", " & staffID & ", CommStaffID, " & _
				" OtherPercentDiscount, OtherAmountDiscount, " & transStatusID & ", " & saleMode & ", TransactionName, QueueName, " & _
				" Deleted, NoCustomer, " & FormatDateForMySQL(saleDate) & ", " & shopID & ", IsCalculateServiceCharge, MemberDiscountID, MemberPriceDiscountID, " & _
				" StaffDiscountID, CouponDiscountID, CouponDiscountTypeID, MemberPriceGroupID, StaffPriceGroupID, " & _
				" CalculateProductFromMainPrice, HasOrder, '" & ReplaceSuitableStringForSQL(transNote) & "', " & _
				currentComID & ", " & tableID & " From " & fromTransTable & " Where TransactionID = " & fromTransID & _
				" AND ComputerID = " & fromTransComID
		Return dbUtil.sqlExecute(sql, objCnn)
	End Function

    'The function is used to add the Delivery transaction into OrderTransactionDeliveryDetailFront if OrderTransactionDeliveryDetailFront contruct Transaction and Computer is not exist
	Public Shared Function AddNewDeliveryTransactionIfNotExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Integer
		Dim sql As String
		Dim dt As DataTable

		sql = "Select TransactionID, ComputerID From OrderTransactionDeliveryDetailFront Where TransactionID = " & transID & " AND ComputerID = " & transComID
		dt = dbUtil.List(sql, objCnn)
		If dt.Rows.Count = 0 Then
			Call AddNewDeliveryTransaction(dbUtil, objCnn, transID, transComID)
		End If


	End Function

	''' <summary>
	''' Builds the delivery row from the transaction's Front row. OpenTime becomes OrderDateTime,
	''' SaleDate becomes DeliveryDate, TransactionName becomes DeliveryName, MemberDiscountID
	''' becomes MemberID and TransactionStatusID becomes DeliveryStatus. If the Front row is
	''' missing, nothing is inserted.
	''' </summary>
	Public Shared Function AddNewDeliveryTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Integer
		Dim sql As String

		sql = "Insert INTO OrderTransactionDeliveryDetailFront(TransactionID, ComputerID, OrderDateTime, " & _
				" DeliveryDate, DeliveryName, MemberID, DeliveryStatus, SaleMode) Select TransactionID, ComputerID, OpenTime, SaleDate, " & _
				"TransactionName, MemberDiscountID, TransactionStatusID, SaleMode From OrderTransactionFront Where TransactionID = " & transID & _
				" AND ComputerID = " & transComID

		Return dbUtil.sqlExecute(sql, objCnn)

	End Function

	''' <summary>
	''' First stores memberID on the Front transaction, then inserts a delivery row whose address,
	''' phones and note are copied from that member's Members row. Unlike
	''' AddNewDeliveryTransactionIfNotExist, it does not check for an existing delivery row.
	''' </summary>
	Public Shared Function AddNewDeliveryTransactionAddressBaseOnMemberID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal memberID As Integer) As Integer
		Dim sql As String
		sql = "Update OrderTransactionFront Set MemberDiscountID = " & memberID & _
				" Where TransactionID = " & transID & _
				" AND ComputerID = " & transComID

		Call dbUtil.sqlExecute(sql, objCnn)

		' The insert joins the Front row and Members by the two filters only. If either the
		' transaction or the member is missing, no delivery row is inserted, but the
		' MemberDiscountID update above has already run. MemberAdditional is copied into
		' DeliveryNote.
		sql = "Insert INTO OrderTransactionDeliveryDetailFront(TransactionID, ComputerID, OrderDateTime, " & _
				" DeliveryDate, DeliveryName, MemberID, DeliveryAddress1, DeliveryAddress2, DeliveryCity, DeliveryProvince, " & _
				" DeliveryZipCode, DeliveryTelephone, DeliveryMobile, DeliveryNote, DeliveryStatus, SaleMode) " & _
				"Select ot.TransactionID, ot.ComputerID, ot.OpenTime, ot.SaleDate, " & _
				"ot.TransactionName, m.MemberID, " & _
				" m.MemberAddress1, m.MemberAddress2, m.MemberCity, m.MemberProvince, " & _
				"m.MemberZipCode, m.MemberTelephone, " & _
				" m.MemberMobile, m.MemberAdditional, " & _
				"ot.TransactionStatusID, ot.SaleMode From OrderTransactionFront ot, Members m Where ot.TransactionID = " & transID & _
				" AND ot.ComputerID = " & transComID & _
				" AND m.MemberID = " & memberID
		Return dbUtil.sqlExecute(sql, objCnn)
	End Function

End Class
