Imports System
Imports System.Data
Imports System.Math
Imports System.Data.SqlTypes
Imports MySql.Data
''' <summary>
''' POSManageTransactionHistory for manage data of History, ...
''' </summary>
''' <remarks></remarks>
Public Class POSManageTransactionHistory
    ''' <summary>
    ''' Insert History Of Print Bill
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="printStaffID"></param>
    ''' <param name="printComputerID"></param>
    ''' <param name="printDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="printNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertPrintBillHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal printStaffID As Integer, _
                                                  ByVal printComputerID As Integer, ByVal printDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal printNote As String) As Integer
        Dim sSQL As String
        Dim objTrans As MySql.Data.MySqlClient.MySqlTransaction
        ' The insert runs in its own Serializable transaction on objCnn, so objCnn must not
        ' already have one open. Connector/NET refuses nested transactions, and because
        ' BeginTransaction sits outside the Try, that exception reaches the caller.
        objTrans = objCnn.BeginTransaction(IsolationLevel.Serializable)
        Try
            sSQL = "Insert INTO HistoryOfPrintBillDetail(TransactionID, ComputerID, PrintStaffID, " & _
                " PrintComputerID, PrintDateTime, FrontFunctionID, HistoryNote) VALUES(" & transID & ", " & comID & ", " & printStaffID & ", " & printComputerID & _
                 ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(printDateTime) & ", " & frontFunctionID & _
                 ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(printNote) & "' ) "
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
            objTrans.Commit()
        Catch ex As Exception
            ' Failures are rolled back and logged, not rethrown, so the caller never sees the
            ' exception. The function has no Return and always yields 0.
            objTrans.Rollback()
            ' The error row is written after the rollback, outside the ended transaction, so it is
            ' kept.
            POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, "Error At Print Bill History :" & ControlChars.Lf & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Insert History Of Change Detail Of Submit Order when change order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="productID"></param>
    ''' <param name="productName"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="ChangeAmount"></param>
    ''' <param name="changeStaffID"></param>
    ''' <param name="changeComID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="changeDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertChangeOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, _
                                                  ByVal comID As Integer, ByVal productID As Integer, ByVal productName As String, ByVal productPrice As Decimal, ByVal orderAmount As Decimal, ByVal ChangeAmount As Decimal, ByVal changeStaffID As Integer, ByVal changeComID As Integer, ByVal tableID As Integer, ByVal changeDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        Dim dt As New DataTable
        ' Passes Nothing as orderDateTime together with an empty table, so the OrderDateTime
        ' column is left out.
        Return InsertChangeOrderHistory(dbUtil, objCnn, objTrans, dt, transID, comID, productID, productName, productPrice, orderAmount, ChangeAmount, changeStaffID, changeComID, tableID, Nothing, changeDateTime, frontFunctionID, historyNote)
    End Function

    ''' <summary>
    ''' Insert History Of Change Detail Of Submit Order when change order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="productID"></param>
    ''' <param name="productName"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="ChangeAmount"></param>
    ''' <param name="changeStaffID"></param>
    ''' <param name="changeComID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="changeDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertChangeOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtChangeDetailField As DataTable, ByVal transID As Integer, _
                                                 ByVal comID As Integer, ByVal productID As Integer, ByVal productName As String, ByVal productPrice As Decimal, ByVal orderAmount As Decimal, ByVal ChangeAmount As Decimal, ByVal changeStaffID As Integer, ByVal changeComID As Integer, ByVal tableID As Integer, ByVal orderDateTime As DateTime, ByVal changeDateTime As DateTime, ByVal frontFunctionID As Integer, _
                                                 ByVal historyNote As String) As Integer
        Dim sSQL, addedFieldNameString, addedFieldValueString As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        addedFieldNameString = "" : addedFieldValueString = ""
        ' dtChangeDetailField only switches the OrderDateTime column on. It needs at least one
        ' row, and IsFieldNameExist must report that field. The overload without a table passes an
        ' empty one, so it never writes OrderDateTime.
        If dtChangeDetailField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtChangeDetailField, "OrderDateTime") = True Then
            addedFieldNameString = addedFieldNameString & ", OrderDateTime"
            ' Nothing for a DateTime equals DateTime.MinValue, so an unset orderDateTime is stored
            ' as NULL rather than as that date.
            If orderDateTime = Nothing Then
                addedFieldValueString = addedFieldValueString & ", NULL "
            Else
                addedFieldValueString = addedFieldValueString & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(orderDateTime) & " "
            End If
        End If
        ' The optional column and its value are appended at the end of their lists in matching
        ' order. FormatDateTimeForMySQL output goes in unquoted, so it must be a complete SQL
        ' value on its own. Text fields are wrapped in single quotes after
        ' ReplaceSuitableStringForSQL.
        sSQL = "Insert INTO HistoryOfChangeDetailSubmitOrder(TransactionID, ComputerID, ProductID, " & _
                " ProductName, ProductPrice, OrderAmount, ChangeAmount, StaffID, ChangeComputerID, TableID, " & _
                 " ChangeDateTime, FrontFunctionID, HistoryNote" & addedFieldNameString & _
                ") VALUES(" & transID & ", " & comID & ", " & productID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(productName) & "', " & productPrice.ToString(ci) & _
                 ", " & orderAmount.ToString(ci) & ", " & ChangeAmount.ToString(ci) & ", " & changeStaffID & ", " & changeComID & ", " & tableID & ", " & _
                 pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(changeDateTime) & ", " & frontFunctionID & _
                 ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & "'" & addedFieldValueString & _
                 " ) "
        ' Runs with the caller's objTrans and never commits or rolls back. The transaction belongs
        ' to the caller.
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Insert History Of Delete Order Detail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderDetailID"></param>
    ''' <param name="delStaffID"></param>
    ''' <param name="delComID"></param>
    ''' <param name="delTableID"></param>
    ''' <param name="delDateTime"></param>
    ''' <param name="deleteFunction"></param>
    ''' <param name="delNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertDeleteOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal orderDetailID() As Integer, ByVal delStaffID As Integer, _
                                            ByVal delComID As Integer, ByVal delTableID As Integer, ByVal delDateTime As Date, ByVal deleteFunction As Integer, ByVal delNote As String) As Integer
        Dim dt As New DataTable
        ' With an empty table, the OrderDateTime column is never written and the amount lookup
        ' does not run, so the deleted amount is also used as OrderAmount.
        InsertDeleteOrderHistory(dbUtil, objCnn, objTrans, dt, transID, comID, orderDetailID, delStaffID, _
                                            delComID, delTableID, delDateTime, deleteFunction, delNote)
    End Function

    ''' <summary>
    ''' Insert History Of Delete Order Detail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderDetailID"></param>
    ''' <param name="delStaffID"></param>
    ''' <param name="delComID"></param>
    ''' <param name="delTableID"></param>
    ''' <param name="delDateTime"></param>
    ''' <param name="deleteFunction"></param>
    ''' <param name="delNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertDeleteOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtChangeDetailField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal orderDetailID() As Integer, ByVal delStaffID As Integer, _
                                            ByVal delComID As Integer, ByVal delTableID As Integer, ByVal delDateTime As Date, ByVal deleteFunction As Integer, ByVal delNote As String) As Integer
        Dim orderAmount As Decimal
        Dim sSQL, sOrderDetailList, sProductName As String
        Dim sOtherProductNameList As String
        Dim dt, dtComment As DataTable
        Dim i As Integer
        Dim orderDateTime As Date
        sOrderDetailList = ""
        For i = 0 To orderDetailID.Length - 1
            sOrderDetailList = sOrderDetailList & orderDetailID(i) & ", "
        Next
        ' The list is empty only when orderDetailID has no elements, and then nothing is written.
        ' The Mid below drops the trailing ", ", so "2, 3, 8, " becomes "2, 3, 8".
        If Trim(sOrderDetailList) = "" Then Exit Function
        'group(2, 3, 8) =>
        sOrderDetailList = Mid(sOrderDetailList, 1, Len(sOrderDetailList) - 2) '2, 3, 8

        'dt contain row have subID != OrderDetailID and productSetType != 3/all.toppingsAndMany
        'dt contain orderDetailID what in 2, 3, 8 but no in 1, 2, 3

        'with dt, list out ProductID, ProductName (check productName=null), ProductSetType, Price, Amount

        'For search comment
        'while delete MasterOrder
        'we only can add comment to one MasterOrder
        'now is cutomerRequest

        sSQL = "Select OrderDetailID From OrderCommentLinkFront " & _
                " Where CommentForOrderID IN (" & sOrderDetailList & ")" & _
                " AND ProductSetType = " & CStr(ProductSetType.CommentForReturnProduct) & _
                " AND TransactionID = " & transID & _
                " AND  ComputerID = " & comID
        dtComment = dbUtil.List(sSQL, objCnn, objTrans)
        If dtComment.Rows.Count <> 0 Then
            For i = 0 To dtComment.Rows.Count - 1
                sOrderDetailList = sOrderDetailList & ", " & dtComment.Rows(i).Item("OrderDetailID")
            Next
        End If
        ' The first half takes catalog items with their name from Products, and the second takes
        ' items with ProductID 0 named by OtherFoodName. Summing Amount per product, set type,
        ' price and submit time turns several order lines of the same item into one history row.
        sSQL = "Select od.ProductID, p.ProductName, od.ProductSetType, od.Price, Sum(od.Amount) as Amount, od.SubmitOrderDateTime" & _
                " From OrderDetailFront od, Products p" & _
                " Where od.TransactionID = " & transID & _
                " AND od.ComputerID = " & comID & _
                " AND  od.OrderDetailID IN (" & sOrderDetailList & ")" & _
                " AND od.ProductID = p.ProductID" & _
                " Group By od.ProductID, p.ProductName, od.ProductSetType, od.Price, od.SubmitOrderDateTime " & _
                " UNION " & _
                "Select od.ProductID, od.OtherFoodName as ProductName, od.ProductSetType, od.Price, sum(od.Amount) as Amount, od.SubmitOrderDateTime" & _
                " From OrderDetailFront od" & _
                " Where od.TransactionID = " & transID & _
                " AND od.ComputerID = " & comID & _
                " AND  od.OrderDetailID IN (" & sOrderDetailList & ")" & _
                " AND od.ProductID = 0" & _
                " Group By od.ProductID, od.OtherFoodName, od.ProductSetType, od.Price, od.SubmitOrderDateTime "
        dt = dbUtil.List(sSQL, objCnn, objTrans)

        'with OrderDetailGarbage
        ' if  ProductID > 0 then
        ' list out order< Query sum order  > .. if orderAmount > amount in Garbage then that's orderAmount else Amount in Garbage
        If dtChangeDetailField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtChangeDetailField, "OrderDateTime") = True Then
            'get order time, some time, Changing table, will be lost
            sOrderDetailList = "" : sOtherProductNameList = ""
            For i = 0 To dt.Rows.Count - 1
                If dt.Rows(i).Item("ProductID") = 0 Then
                    ' Names of items with ProductID 0 go into a quoted IN list matched against
                    ' OtherFoodName.
                    sOtherProductNameList = sOtherProductNameList & "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dt.Rows(i).Item("ProductName")) & "', "
                Else
                    sOrderDetailList = sOrderDetailList & dt.Rows(i).Item("ProductID") & ", "
                End If
            Next
            ' Both lists end in ", " and are trimmed as above. An empty list stays empty, so its
            ' half of the query is skipped.
            If sOrderDetailList <> "" Then sOrderDetailList = Mid(sOrderDetailList, 1, Len(sOrderDetailList) - 2)
            If sOtherProductNameList <> "" Then sOtherProductNameList = Mid(sOtherProductNameList, 1, Len(sOtherProductNameList) - 2)
            'list sorted order
            sSQL = ""
            If sOrderDetailList <> "" Then
                ' This sums, per ProductID and ProductSetType, every line of the whole transaction
                ' in OrderStatusID 2, 1 or 5, not only the deleted lines. It groups by the same
                ' keys the Select filter below uses, so at most one row matches each filter.
                sSQL = "Select od.ProductID, '' as ProductName, od.ProductSetType, Sum(od.Amount) as Amount" & _
                    " From OrderDetailFront od" & _
                    " Where od.TransactionID = " & transID & _
                    " AND od.ComputerID = " & comID & _
                    " AND  od.ProductID IN (" & sOrderDetailList & ")" & _
                    " AND od.OrderStatusID IN (2, 1, 5)" & _
                    " Group By od.ProductID, od.ProductSetType "
            End If
            ' UNION is added only when both halves exist, so either half can stand alone.
            If sOrderDetailList <> "" And sOtherProductNameList <> "" Then sSQL = sSQL & " UNION "
            If sOtherProductNameList <> "" Then
                sSQL = sSQL & "Select 0 as ProductID, od.OtherFoodName as ProductName, od.ProductSetType, sum(od.Amount) as Amount" & _
                " From OrderDetailFront od" & _
                " Where od.TransactionID = " & transID & _
                " AND od.ComputerID = " & comID & _
                " AND  od.OtherFoodName IN (" & sOtherProductNameList & ")" & _
                 " AND od.ProductID = 0" & _
                " AND od.OrderStatusID IN (2, 1, 5)" & _
                " Group By od.OtherFoodName, od.ProductSetType "
            End If
            dtComment = dbUtil.List(sSQL, objCnn, objTrans)
        Else
            ' With no lookup, the deleted amount is also used as OrderAmount.
            dtComment = New DataTable
        End If
        For i = 0 To dt.Rows.Count - 1
            ' A null name is recorded as an empty string.
            If Not IsDBNull(dt.Rows(i).Item("ProductName")) Then
                sProductName = dt.Rows(i).Item("ProductName")
            Else
                sProductName = ""
            End If
            ' A null submit time becomes Nothing, which InsertChangeOrderHistory stores as NULL
            ' when it writes the OrderDateTime column.
            If Not IsDBNull(dt.Rows(i).Item("SubmitOrderDateTime")) Then
                orderDateTime = dt.Rows(i).Item("SubmitOrderDateTime")
            Else
                orderDateTime = Nothing
            End If

            'orderAmount = Query OrderDetailFront < include MasterOrder, commentOrder> 
            ' if orderAmount > dt.price then dt.price else orderAmount
            orderAmount = dt.Rows(i).Item("Amount")
            If dtComment.Rows.Count <> 0 Then
                'filter row if productID=0 then search by productName
                ' but may has two or more productName Like "Cà Phê " and "Cà Phê"
                'finally, have row but not get
                Dim dr() As DataRow
                If dt.Rows(i).Item("ProductID") = 0 Then
                    dr = dtComment.Select("ProductName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dt.Rows(i).Item("ProductName")) & "' AND " & _
                        "ProductSetType = " & dt.Rows(i).Item("ProductSetType"))
                Else
                    dr = dtComment.Select("ProductID = " & dt.Rows(i).Item("ProductID") & " AND ProductSetType = " & dt.Rows(i).Item("ProductSetType"))
                End If
                If dr.Length > 0 Then
                    orderAmount = dr(0).Item("Amount")
                End If
            End If
            ' Each grouped row of dt becomes one history row, stamped with delDateTime, delStaffID
            ' and deleteFunction. The caller's objTrans is passed through and never committed
            ' here.
            InsertChangeOrderHistory(dbUtil, objCnn, objTrans, dtChangeDetailField, transID, comID, _
                        dt.Rows(i).Item("ProductID"), sProductName, dt.Rows(i).Item("Price"), orderAmount, dt.Rows(i).Item("Amount"), delStaffID, delComID, delTableID, orderDateTime, delDateTime, _
                        deleteFunction, delNote)
        Next
    End Function

    ''' <summary>
    ''' Get Last ID of Re Print Bill
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNumberOfRePrintBill(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer) As Integer
        Dim dt As DataTable
        Dim sSQL As String
        sSQL = "Select Count(*) as NoPrintBill From HistoryOfPrintBillDetail Where TransactionID = " & transID & _
                " AND ComputerID = " & comID & _
                " AND  FrontFunctionID = 5"
        ' FrontFunctionID 5 rows are the ones this class reads as reprints, here and in
        ' GetLastRePrintBill. Count(*) always returns exactly one row, with 0 when nothing
        ' matches.
        dt = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count = 0 Then
            Return 0
        Else
            If IsDBNull(dt.Rows(0).Item("NoPrintBill")) Then
                Return 0
            Else
                Return dt.Rows(0).Item("NoPrintBill")
            End If
        End If
    End Function

    ''' <summary>
    ''' Get Last Re Print Bill of transaction
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetLastRePrintBill(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer) As DataTable
        Dim dt As DataTable
        Dim sSQL As String
        sSQL = "Select Max(HistoryID) as MaxHistoryID From HistoryOfPrintBillDetail Where TransactionID = " & transID & _
                " AND ComputerID = " & comID & _
                " AND  FrontFunctionID = 5"
        dt = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count = 0 Then
            Return New DataTable
        Else
            ' Max over no rows gives one row holding NULL, so "no reprint" returns an empty
            ' DataTable with no columns. Callers should test Rows.Count rather than read columns.
            If IsDBNull(dt.Rows(0).Item("MaxHistoryID")) Then
                Return New DataTable
            Else
                sSQL = "Select * From HistoryOfPrintBillDetail Where TransactionID = " & transID & _
                " AND ComputerID = " & comID & _
                " AND HistoryID = " & dt.Rows(0).Item("MaxHistoryID")
                ' Returns the full row with the largest HistoryID among this transaction's
                ' FrontFunctionID 5 rows.
                Return dbUtil.List(sSQL, objCnn)
            End If
        End If
    End Function

    ''' <summary>
    ''' Get Detail Of Print History
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDetailOfPrintBillDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select Count(hp.HistoryID) as NoPrintBill, s.StaffCode, s.StaffFirstName" & _
                " From HistoryOfPrintBillDetail hp, Staffs s" & _
                " Where hp.TransactionID = " & transID & _
                " AND hp.ComputerID = " & comID & _
                " AND  hp.FrontFunctionID = 3" & _
                " AND hp.PrintStaffID = s.StaffID" & _
                " Group by s.StaffID, s.StaffCode, s.StaffFirstName "
        ' This query uses FrontFunctionID 3, unlike the 5 used by the reprint queries. It returns
        ' one row per staff with that staff's count. The inner join to Staffs drops prints whose
        ' PrintStaffID has no Staffs row.
        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' check transaction Print bill in form payment in history Table. It is used for view Transaction.
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsTransactionPrintReceiptInHistoryTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, _
                                                                    ByVal transID As Integer, ByVal transComID As Integer) As Boolean
        Dim dt As DataTable
        Dim sSQL As String
        sSQL = "Select * From HistoryOfPrintBillDetail Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID & _
                " AND FrontFunctionID = 4"
        ' Uses FrontFunctionID 4. Any matching row makes the result True, and no columns are read.
        dt = dbUtil.List(sSQL, objCnn)
        If dt.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderID"></param>
    ''' <param name="fromTableID"></param>
    ''' <param name="productID"></param>
    ''' <param name="otherProductName"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toOrderID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="moveAmount"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal orderID As Integer, ByVal fromTableID As Integer, _
                                                  ByVal productID As Integer, ByVal otherProductName As String, ByVal orderAmount As Decimal, ByVal productPrice As Decimal, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal toOrderID As Integer, ByVal toTableID As Integer, ByVal moveAmount As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, _
                                                  ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        ' The empty DataTable keeps ProductPrice, OrderDateTime and ToTransactionOriginalAmount
        ' out of both lists, so the zeros and Nothing passed for them are never written.
        Return InsertMoveOrderHistory(dbUtil, objCnn, objTrans, New DataTable, transID, comID, orderID, fromTableID, _
                                                  productID, otherProductName, orderAmount, 0, toTransID, _
                                                  toComID, toOrderID, toTableID, 0, moveAmount, moveStaffID, moveComID, Nothing, moveDateTime, frontFunctionID, moveNote)
    End Function
    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="dtMoveOrderField"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderID"></param>
    ''' <param name="fromTableID"></param>
    ''' <param name="productID"></param>
    ''' <param name="otherProductName"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toOrderID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="moveAmount"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtMoveOrderField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal orderID As Integer, ByVal fromTableID As Integer, _
                                                  ByVal productID As Integer, ByVal otherProductName As String, ByVal orderAmount As Decimal, ByVal productPrice As Decimal, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal toOrderID As Integer, ByVal toTableID As Integer, ByVal toOriginalAmount As Decimal, ByVal moveAmount As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal orderDateTime As DateTime, _
                                                  ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        Dim groupOfOrderHistory As String
        ' The tuple and the column list are both driven by the same dtMoveOrderField, which keeps
        ' their lengths equal.
        groupOfOrderHistory = StringForMoveOrderHistory(dtMoveOrderField, transID, comID, orderID, fromTableID, _
                                               productID, otherProductName, orderAmount, productPrice, toTransID, _
                                               toComID, toOrderID, toTableID, toOriginalAmount, moveAmount, moveStaffID, moveComID, orderDateTime, moveDateTime, frontFunctionID, moveNote)
        Return InsertGroupOfMoveOrderHistory(dbUtil, objCnn, objTrans, dtMoveOrderField, groupOfOrderHistory)
    End Function

    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderID"></param>
    ''' <param name="fromTableID"></param>
    ''' <param name="productID"></param>
    ''' <param name="otherProductName"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toOrderID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="moveAmount"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal orderID As Integer, ByVal fromTableID As Integer, _
                                                 ByVal productID As Integer, ByVal otherProductName As String, ByVal orderAmount As Decimal, ByVal productPrice As Decimal, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal toOrderID As Integer, ByVal toTableID As Integer, ByVal moveAmount As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, _
                                                 ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        ' As in the overload with objTrans, the empty DataTable limits the insert to the base
        ' columns.
        Return InsertMoveOrderHistory(dbUtil, objCnn, New DataTable, transID, comID, orderID, fromTableID, _
                                                  productID, otherProductName, orderAmount, 0, toTransID, _
                                                  toComID, toOrderID, toTableID, 0, moveAmount, moveStaffID, moveComID, Nothing, moveDateTime, frontFunctionID, moveNote)
    End Function

    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="dtMoveOrderField"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="orderID"></param>
    ''' <param name="fromTableID"></param>
    ''' <param name="productID"></param>
    ''' <param name="otherProductName"></param>
    ''' <param name="orderAmount"></param>
    ''' <param name="productPrice"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toOrderID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="moveAmount"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dtMoveOrderField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal orderID As Integer, ByVal fromTableID As Integer, _
                                                  ByVal productID As Integer, ByVal otherProductName As String, ByVal orderAmount As Decimal, ByVal productPrice As Decimal, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal toOrderID As Integer, ByVal toTableID As Integer, ByVal toOriginalAmount As Decimal, ByVal moveAmount As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal orderDateTime As DateTime, _
                                                  ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        Dim groupOfOrderHistory As String
        groupOfOrderHistory = StringForMoveOrderHistory(dtMoveOrderField, transID, comID, orderID, fromTableID, _
                                                  productID, otherProductName, orderAmount, productPrice, toTransID, _
                                                  toComID, toOrderID, toTableID, toOriginalAmount, moveAmount, moveStaffID, moveComID, orderDateTime, moveDateTime, frontFunctionID, moveNote)
        Return InsertGroupOfMoveOrderHistory(dbUtil, objCnn, dtMoveOrderField, groupOfOrderHistory)
    End Function

    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="dtMoveOrderField"></param>
    ''' <param name="groupOfOrderHistory"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertGroupOfMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtMoveOrderField As DataTable, ByVal groupOfOrderHistory As String) As Integer
        Dim sSQL, addedFieldNameString As String
        addedFieldNameString = ""
        ' This must mirror StringForMoveOrderHistory exactly. Column names here and values there
        ' are appended under the same tests, so both must get the same dtMoveOrderField or the
        ' value count will not match the column list. ProductPrice and OrderDateTime always go
        ' together, and ToTransactionOriginalAmount is added only along with them.
        If dtMoveOrderField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ProductPrice") = True Then
            'after modify code, ProductPrice is necessary, such as tranferProductPrice, but have many data dirty, so move out next field is necessary
            addedFieldNameString = addedFieldNameString & ", ProductPrice, OrderDateTime "
            If POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ToTransactionOriginalAmount") = True Then
                addedFieldNameString = addedFieldNameString & ", ToTransactionOriginalAmount "
            End If
        End If
        ' groupOfOrderHistory may hold one tuple or several comma-separated tuples from
        ' StringForMoveOrderHistory, which makes this a multi-row insert. Every tuple must have
        ' been built with the same dtMoveOrderField.
        sSQL = "Insert INTO HistoryOfMoveOrderDetail(TransactionID, ComputerID, OrderDetailID, TableID, ProductID, " & _
                " OtherProductName, OrderAmount, ToTransactionID, ToComputerID, ToOrderDetailID, ToTableID,  " & _
                 " MoveAmount, MoveStaffID, MoveComputerID, MoveDateTime, FrontFunctionID, HistoryNote" & addedFieldNameString & ") VALUES " & groupOfOrderHistory
        ' Uses the caller's objTrans. Unlike the overload without a transaction, it does not
        ' return the sqlExecute result.
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function
    
    ''' <summary>
    ''' Insert History Of Move Order
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="dtMoveOrderField"></param>
    ''' <param name="groupOfOrderHistory"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertGroupOfMoveOrderHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dtMoveOrderField As DataTable, ByVal groupOfOrderHistory As String) As Integer
        Dim sSQL, addedFieldNameString As String
        addedFieldNameString = ""
        ' These are the same column tests as in the transaction overload above. Keep both of them
        ' and StringForMoveOrderHistory in step.
        If dtMoveOrderField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ProductPrice") = True Then
            'after modify code, ProductPrice is necessary, such as tranferProductPrice, but have many data dirty, so move out next field is necessary
            addedFieldNameString = addedFieldNameString & ", ProductPrice, OrderDateTime "
            If POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ToTransactionOriginalAmount") = True Then
                addedFieldNameString = addedFieldNameString & ", ToTransactionOriginalAmount "
            End If
        End If
        sSQL = "Insert INTO HistoryOfMoveOrderDetail(TransactionID, ComputerID, OrderDetailID, TableID, ProductID, " & _
                " OtherProductName, OrderAmount, ToTransactionID, ToComputerID, ToOrderDetailID, ToTableID,  " & _
                 " MoveAmount, MoveStaffID, MoveComputerID, MoveDateTime, FrontFunctionID, HistoryNote" & addedFieldNameString & ") VALUES " & groupOfOrderHistory
        Return dbUtil.sqlExecute(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' Builds one parenthesised value tuple for InsertGroupOfMoveOrderHistory, with no leading or
    ''' trailing comma. Values follow its column list: the base columns first, then ProductPrice,
    ''' OrderDateTime and ToTransactionOriginalAmount when dtMoveOrderField calls for them. Callers
    ''' joining several tuples add the separating commas.
    ''' </summary>
    Public Shared Function StringForMoveOrderHistory(ByVal dtMoveOrderField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal orderID As Integer, ByVal fromTableID As Integer, _
                                                     ByVal productID As Integer, ByVal otherProductName As String, ByVal orderAmount As Decimal, ByVal productPrice As Decimal, ByVal toTransID As Integer, ByVal toComID As Integer, ByVal toOrderID As Integer, ByVal toTableID As Integer, ByVal toOriginalAmount As Decimal, ByVal moveAmount As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal orderDateTime As DateTime, _
                                                     ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As String
        Dim addedFieldValueString As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        addedFieldValueString = ""
        If dtMoveOrderField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ProductPrice") = True Then
            'after modify code, ProductPrice is necessary, such as tranferProductPrice, but have many data dirty, so move out next field is necessary
            addedFieldValueString = addedFieldValueString & ", " & productPrice.ToString(ci)
            ' Nothing for a DateTime is DateTime.MinValue, so an unset orderDateTime becomes NULL.
            If orderDateTime = Nothing Then
                addedFieldValueString = addedFieldValueString & ", NULL "
            Else
                addedFieldValueString = addedFieldValueString & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(orderDateTime) & " "
            End If
            If POSUtilSQL.IsFieldNameExist(dtMoveOrderField, "ToTransactionOriginalAmount") = True Then
                addedFieldValueString = addedFieldValueString & ", " & toOriginalAmount.ToString(ci)
            End If
        End If
        Return "(" & transID & ", " & comID & ", " & orderID & ", " & fromTableID & ", " & _
                 productID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(otherProductName) & "', " & orderAmount.ToString(ci) & _
                 ", " & toTransID & ", " & toComID & "," & toOrderID & ", " & toTableID & ", " & _
                 moveAmount.ToString(ci) & ", " & moveStaffID & ", " & moveComID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(moveDateTime) & _
                 ", " & frontFunctionID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(moveNote) & "'" & _
                 addedFieldValueString & ")"
    End Function

    ''' <summary>
    ''' Insert History Of Move Table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="totalPrice"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="openTime"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveTableHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal comID As Integer, ByVal tableID As Integer, ByVal toTransID As Integer, ByVal toComID As Integer, _
                                    ByVal toTableID As Integer, ByVal totalPrice As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal openTime As DateTime, ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer

        ' The empty DataTable keeps TotalPrice and OpenTime out of the insert, so only the base
        ' columns are written.
        Return InsertMoveTableHistory(dbUtil, objCnn, objTrans, New DataTable, transID, comID, tableID, toTransID, toComID, toTableID, _
                                       0, moveStaffID, moveComID, Nothing, moveDateTime, frontFunctionID, moveNote)
    End Function
    ''' <summary>
    ''' Insert History Of Move Table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="dtMoveTableField"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="totalPrice"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="openTime"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveTableHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal dtMoveTableField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal tableID As Integer, ByVal toTransID As Integer, ByVal toComID As Integer, _
                                   ByVal toTableID As Integer, ByVal totalPrice As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal openTime As DateTime, ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        Dim sSQL, addedFieldNameString, addedFieldValueString As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        addedFieldNameString = "" : addedFieldValueString = ""
        ' TotalPrice and OpenTime are written only together, and only when dtMoveTableField has
        ' rows and reports a TotalPrice field. Names and values are appended in the same order.
        If dtMoveTableField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtMoveTableField, "TotalPrice") = True Then
            addedFieldNameString = addedFieldNameString & ", TotalPrice, OpenTime "
            addedFieldValueString = addedFieldValueString & ", " & totalPrice.ToString(ci)
            ' Nothing for a DateTime is DateTime.MinValue, so an unset openTime is stored as NULL.
            If openTime = Nothing Then
                addedFieldValueString = addedFieldValueString & ", NULL "
            Else
                addedFieldValueString = addedFieldValueString & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(openTime)
            End If
        End If
        sSQL = "Insert INTO HistoryOfMoveTable(TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveComputerID, MoveDateTime, FrontFunctionID, HistoryNote" & _
                addedFieldNameString & ") VALUES(" & transID & ", " & comID & ", " & tableID & ", " & _
                toTransID & ", " & toComID & "," & toTableID & ", " & moveStaffID & ", " & moveComID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(moveDateTime) & _
                ", " & frontFunctionID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(moveNote) & "'" & addedFieldValueString & " ) "
        ' The move row is written before the re-key below, and both use the caller's objTrans.
        ' Commit or rollback is left to the caller.
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        'Update TransactionID, ComputerID For ChangeOrderHistory 
        ' especailly HistoryOfDeleteOrderDetailFront is not supported move Order, so only the history task of movetable still have it
        If transID <> toTransID Or comID <> toComID Then
            ' Change-order history of the source transaction is re-keyed to the destination so it
            ' follows the moved table. If the destination already has change rows, both sets end
            ' up under one TransactionID and ComputerID and can no longer be told apart by those
            ' keys.
            sSQL = "Update HistoryOfChangeDetailSubmitOrder Set TransactionID = " & toTransID & _
                    ", ComputerID = " & toComID & _
                    " Where TransactionID = " & transID & _
                    " And ComputerID = " & comID
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        End If
    End Function
    ''' <summary>
    ''' Insert History Of Move Table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="totalPrice"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveTableHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal comID As Integer, ByVal tableID As Integer, ByVal toTransID As Integer, ByVal toComID As Integer, _
                                ByVal toTableID As Integer, ByVal totalPrice As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        ' As above, the empty DataTable limits the insert to the base columns.
        Return InsertMoveTableHistory(dbUtil, objCnn, New DataTable, transID, comID, tableID, toTransID, toComID, toTableID, _
                                      0, moveStaffID, moveComID, Nothing, moveDateTime, frontFunctionID, moveNote)
    End Function
    ''' <summary>
    ''' Insert History Of Move Table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="dtMoveTableField"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="toTransID"></param>
    ''' <param name="toComID"></param>
    ''' <param name="toTableID"></param>
    ''' <param name="totalPrice"></param>
    ''' <param name="moveStaffID"></param>
    ''' <param name="moveComID"></param>
    ''' <param name="openTime"></param>
    ''' <param name="moveDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="moveNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertMoveTableHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal dtMoveTableField As DataTable, ByVal transID As Integer, ByVal comID As Integer, ByVal tableID As Integer, ByVal toTransID As Integer, ByVal toComID As Integer, _
                               ByVal toTableID As Integer, ByVal totalPrice As Decimal, ByVal moveStaffID As Integer, ByVal moveComID As Integer, ByVal openTime As DateTime, ByVal moveDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal moveNote As String) As Integer
        Dim sSQL, addedFieldNameString, addedFieldValueString As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        addedFieldNameString = "" : addedFieldValueString = ""
        If dtMoveTableField.Rows.Count > 0 AndAlso POSUtilSQL.IsFieldNameExist(dtMoveTableField, "TotalPrice") = True Then
            addedFieldNameString = addedFieldNameString & ", TotalPrice, OpenTime "
            addedFieldValueString = addedFieldValueString & ", " & totalPrice.ToString(ci)
            If openTime = Nothing Then
                addedFieldValueString = addedFieldValueString & ", NULL "
            Else
                addedFieldValueString = addedFieldValueString & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(openTime)
            End If
        End If
        sSQL = "Insert INTO HistoryOfMoveTable(TransactionID, ComputerID, TableID, ToTransactionID, ToComputerID, ToTableID, MoveStaffID, MoveComputerID, MoveDateTime, FrontFunctionID, HistoryNote" & _
                addedFieldNameString & ") VALUES(" & transID & ", " & comID & ", " & tableID & ", " & _
                toTransID & ", " & toComID & "," & toTableID & ", " & moveStaffID & ", " & moveComID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(moveDateTime) & _
                ", " & frontFunctionID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(moveNote) & "'" & addedFieldValueString & " ) "
        dbUtil.sqlExecute(sSQL, objCnn)
        'Update TransactionID, ComputerID For ChangeOrderHistory 
        ' especailly HistoryOfDeleteOrderDetailFront is not supported move Order, so only the history task of movetable still have it
        If transID <> toTransID Or comID <> toComID Then
            ' This is the same re-key as in the transaction overload, but the insert above and
            ' this update are sent without a transaction, so each one stands on its own.
            sSQL = "Update HistoryOfChangeDetailSubmitOrder Set TransactionID = " & toTransID & _
                    ", ComputerID = " & toComID & _
                    " Where TransactionID = " & transID & _
                    " And ComputerID = " & comID
            dbUtil.sqlExecute(sSQL, objCnn)
        End If
    End Function

    ''' <summary>
    ''' Insert History Of Feature On Computer
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="productLevelID"></param>
    ''' <param name="staffID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertFeatureOnComputerHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal productLevelID As Integer, _
                                                          ByVal staffID As Integer, ByVal computerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        ' tableID 0 is written when no table is given.
        Return InsertFeatureOnComputerHistory(dbUtil, objCnn, productLevelID, 0, staffID, computerID, historyDateTime, frontFunctionID, historyNote)
    End Function

    ''' <summary>
    ''' Insert History Of Feature On Computer
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="productLevelID"></param>
    ''' <param name="staffID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertFeatureOnComputerHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, _
                                                          ByVal staffID As Integer, ByVal computerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        ' Same as above, with the caller's objTrans.
        Return InsertFeatureOnComputerHistory(dbUtil, objCnn, objTrans, productLevelID, 0, staffID, computerID, historyDateTime, frontFunctionID, historyNote)
    End Function

    ''' <summary>
    ''' Insert History Of Feature On Computer
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="productLevelID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="staffID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertFeatureOnComputerHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal productLevelID As Integer, ByVal tableID As Integer, _
                                                         ByVal staffID As Integer, ByVal computerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        Dim sSQL As String
        sSQL = "Insert INTO HistoryOfFeatureOnComputer(ProductLevelID, TableID, StaffID, ComputerID, " & _
                " HistoryDateTime, FrontFunctionID, HistoryNote) VALUES(" & productLevelID & ", " & tableID & _
                ", " & staffID & ", " & computerID & ", " & _
                 pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ", " & frontFunctionID & _
                 ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & "' ) "
        dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Insert History Of Feature On Computer
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="productLevelID"></param>
    ''' <param name="tableID"></param>
    ''' <param name="staffID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertFeatureOnComputerHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, ByVal tableID As Integer, _
                                                         ByVal staffID As Integer, ByVal computerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        Dim sSQL As String
        sSQL = "Insert INTO HistoryOfFeatureOnComputer(ProductLevelID, TableID, StaffID, ComputerID, " & _
                " HistoryDateTime, FrontFunctionID, HistoryNote) VALUES(" & productLevelID & ", " & tableID & _
                ", " & staffID & ", " & computerID & ", " & _
                 pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ", " & frontFunctionID & _
                 ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & "' ) "
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Insert History Reason Of Order Detail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="staffID"></param>
    ''' <param name="reasonID"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertReasonOrderDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, _
                                                         ByVal computerID As Integer, ByVal staffID As Integer, ByVal reasonID() As Integer, ByVal frontFunctionID As Integer, ByVal historyDateTime As DateTime) As Integer
        Dim sSQL As String
        Dim i As Integer
        ' Writes one row per entry of reasonID, all with the same staff, function and time. An
        ' empty array writes nothing, and a repeated ID is written once per occurrence.
        For i = 0 To reasonID.Length - 1
            sSQL = "Insert INTO ReasonOrderDetail(TransactionID, ComputerID, " & _
                    " StaffID, ReasonID, FrontFunctionID, HistoryDateTime) VALUES(" & transID & _
                    ", " & computerID & ", " & staffID & ", " & reasonID(i) & ", " & frontFunctionID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ") "
            dbUtil.sqlExecute(sSQL, objCnn, objTrans)
        Next
    End Function


    ''' <summary>
    ''' Same as the overload above but without objTrans. Each insert stands alone, so a failure
    ''' partway keeps the rows already written.
    ''' </summary>
    Public Shared Function InsertReasonOrderDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, _
                                                      ByVal computerID As Integer, ByVal staffID As Integer, ByVal reasonID() As Integer, ByVal frontFunctionID As Integer, ByVal historyDateTime As DateTime) As Integer
        Dim sSQL As String
        Dim i As Integer
        For i = 0 To reasonID.Length - 1
            sSQL = "Insert INTO ReasonOrderDetail(TransactionID, ComputerID, " & _
                    " StaffID, ReasonID, FrontFunctionID, HistoryDateTime) VALUES(" & transID & _
                    ", " & computerID & ", " & staffID & ", " & reasonID(i) & ", " & frontFunctionID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ") "
            dbUtil.sqlExecute(sSQL, objCnn)
        Next
    End Function


    ''' <summary>
    ''' Insert History Of Create Transaction From Void
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="fromVoidTransID"></param>
    ''' <param name="fromVoidTransComID"></param>
    ''' <param name="createStaffID"></param>
    ''' <param name="createComputerID"></param>
    ''' <param name="createDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="transStatusID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCreateTransactionFromVoidHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, _
                                                                  ByVal transComID As Integer, ByVal fromVoidTransID As Integer, ByVal fromVoidTransComID As Integer, ByVal createStaffID As Integer, _
                                                                  ByVal createComputerID As Integer, ByVal createDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal transStatusID As Integer, _
                                                                  ByVal historyNote As String) As Integer
        Dim sSQL As String
        sSQL = "Insert INTO HistoryOfCreateTransactionFromVoidTransaction(TransactionID, ComputerID, FromVoidTransactionID, FromVoidComputerID, " & _
                "CreateFromStaffID, CreateFromComputerID, CreateDateTime, FrontFunctionID, TransactionStatusID, HistoryNote) VALUES(" & _
                transID & ", " & transComID & ", " & fromVoidTransID & ", " & fromVoidTransComID & ", " & createStaffID & ", " & createComputerID & ", " & _
                pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(createDateTime) & ", " & frontFunctionID & ", " & transStatusID & ", '" & _
                pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & "' ) "
        dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Update Transaction Status From Void History
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="transStatusID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTransactionStatusFromVoidHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, _
                                                                  ByVal transComID As Integer, ByVal transStatusID As Integer) As Integer
        Dim sSQL As String
        sSQL = "Update HistoryOfCreateTransactionFromVoidTransaction Set TransactionStatusID = " & transStatusID & _
                " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        ' Updates every row of the new transaction, whatever its FrontFunctionID.
        dbUtil.sqlExecute(sSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Get Create Transaction From Void Transaction
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="voidTransID"></param>
    ''' <param name="voidTransComID"></param>
    ''' <param name="transStatusID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCreateTransactionFromVoidTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal voidTransID As Integer, _
                                                                   ByVal voidTransComID As Integer, ByVal transStatusID As String) As DataTable
        Dim sSQL As String
        sSQL = "Select * From HistoryOfCreateTransactionFromVoidTransaction Where FromVoidTransactionID = " & voidTransID & _
                " AND FromVoidComputerID = " & voidTransComID
        ' transStatusID is a comma-separated list put straight into IN, for example "1, 2". An
        ' empty string drops the status filter.
        If transStatusID <> "" Then
            sSQL = sSQL & " AND TransactionStatusID IN (" & transStatusID & ") "
        End If
        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Get Create Transaction From Void Detail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCreateTransactionFromVoidDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, _
                                                              ByVal transComID As Integer, ByVal frontFunctionID As Integer) As DataTable
        Dim sSQL As String
        sSQL = "Select * From HistoryOfCreateTransactionFromVoidTransaction Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID & " AND FrontFunctionID = " & frontFunctionID
        Return dbUtil.List(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Insert Applied Promotion History WPOS
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="discountTypeID"></param>
    ''' <param name="linkID"></param>
    ''' <param name="voucherID"></param>
    ''' <param name="priceGroupID"></param>
    ''' <param name="otherpercentDiscount"></param>
    ''' <param name="otherAmountDiscount"></param>
    ''' <param name="changeStaffID"></param>
    ''' <param name="changeComputerID"></param>
    ''' <param name="changeDateTime"></param>
    ''' <param name="promoNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertAppliedPromotionHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, _
                                                           ByVal comID As Integer, ByVal frontFunctionID As Integer, _
                                                           ByVal discountTypeID As Integer, ByVal linkID As Integer, ByVal voucherID As Integer, ByVal priceGroupID As Integer, ByVal otherpercentDiscount As Decimal, ByVal otherAmountDiscount As Decimal, _
                                                           ByVal changeStaffID As Integer, ByVal changeComputerID As Integer, ByVal changeDateTime As DateTime, ByVal promoNote As String) As Integer
        Dim sSQL As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        ' Errors are logged and swallowed, so the caller never sees a failed promotion history
        ' insert. No transaction is used.
        Try
            sSQL = "Insert INTO HistoryOfChangePromotionDetail(TransactionID, ComputerID, FrontFunctionID, DiscountTypeID, " & _
                             " LinkID, VoucherID, PriceGroupID, OtherPercentDiscount, OtherAmountDiscount, ChangeStaffID, ChangeComputerID, " & _
                              " ChangeDateTime, HistoryNote) VALUES(" & transID & ", " & comID & ", " & frontFunctionID & ", " & _
                              discountTypeID & ", " & linkID & ", " & voucherID & ", " & priceGroupID & ", " & otherpercentDiscount.ToString(ci) & ", " & otherAmountDiscount.ToString(ci) & ", " & changeStaffID & ", " & changeComputerID & ", " & _
                              pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(changeDateTime) & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(promoNote) & "' ) "
            dbUtil.sqlExecute(sSQL, objCnn)
        Catch ex As Exception
            POSUtilSQL.InsertErrorDetail(dbUtil, objCnn, "Error At History Of Change Promotion :" & ControlChars.Lf & ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Insert History Of Manual Search Member (Manual Key In MemberCode)
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <param name="searchForMemberID"></param>
    ''' <param name="searchStaffID"></param>
    ''' <param name="searchComID"></param>
    ''' <param name="searchDateTime"></param>
    ''' <param name="shopID"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="searchNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertManualKeyInputMemberHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, _
                                                                 ByVal comID As Integer, ByVal searchForMemberID As Integer, ByVal searchStaffID As Integer, ByVal searchComID As Integer, ByVal searchDateTime As DateTime, ByVal shopID As Integer, ByVal frontFunctionID As Integer, ByVal searchNote As String) As Integer
        'Insert one history for key input member
        Dim sSQL As String
        ' shopID is stored in the ProductLevelID column.
        sSQL = "Insert INTO HistoryOfManualSearchMember(ProductLevelID, TransactionID, ComputerID, SearchForMemberID, SearchStaffID, SearchComputerID, SearchDateTime, FrontFunctionID, HistoryNote) VALUES(" & shopID & ", " & transID & ", " & _
                       comID & ", " & searchForMemberID & ", " & searchStaffID & ", " & searchComID & ", " & _
                       pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(searchDateTime) & ", " & frontFunctionID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(searchNote) & "' )"
        Return dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Insert History Of Skip Calculate Service Charge
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="salePriceBeforeSkip"></param>
    ''' <param name="salePriceAfterSkip"></param>
    ''' <param name="isSkipCalculate"></param>
    ''' <param name="staffID"></param>
    ''' <param name="computerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSkipCalculateSCHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal salePriceBeforeSkip As Decimal, ByVal salePriceAfterSkip As Decimal, ByVal isSkipCalculate As Integer, ByVal staffID As Integer, ByVal computerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        Dim sSQL As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        sSQL = "Insert INTO HistoryOfSkipCalculateSCDetail(TransactionID, ComputerID, SalePriceBeforeSkip, SalePriceAfterSkip, IsSkipCalculate, " & _
                 " ChangeStaffID, ChangeComputerID, ChangeDateTime, FrontFunctionID, HistoryNote) VALUES(" & transID & ", " & transComID & ", " & salePriceBeforeSkip.ToString(ci) & _
                  ", " & salePriceAfterSkip.ToString(ci) & ", " & isSkipCalculate & ", " & _
                  staffID & ", " & computerID & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ", " & frontFunctionID & _
                  ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & "' ) "
        dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' Insert History Of Change Member Code
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="shopID"></param>
    ''' <param name="shopCode"></param>
    ''' <param name="shopName"></param>
    ''' <param name="memberID"></param>
    ''' <param name="fromMemberCode"></param>
    ''' <param name="toMemberCode"></param>
    ''' <param name="memberExpireDate"></param>
    ''' <param name="changePrice"></param>
    ''' <param name="changeStaffID"></param>
    ''' <param name="changeComputerID"></param>
    ''' <param name="historyDateTime"></param>
    ''' <param name="frontFunctionID"></param>
    ''' <param name="historyNote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertChangeMemberCodeHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal shopCode As String, ByVal shopName As String, ByVal memberID As Integer, _
                                                         ByVal fromMemberCode As String, ByVal toMemberCode As String, ByVal memberExpireDate As String, ByVal changePrice As Decimal, _
                                                         ByVal changeStaffID As Integer, ByVal changeComputerID As Integer, ByVal historyDateTime As DateTime, ByVal frontFunctionID As Integer, ByVal historyNote As String) As Integer
        Dim sSQL As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' memberExpireDate goes in without quotes, so the caller must pass a complete SQL value,
        ' such as a quoted date or NULL. shopID, shopCode and shopName go to ProductLevelID,
        ' ChangeProductLevelCode and ChangeProductLevelName.
        sSQL = "Insert INTO HistoryOfChangeMemberCode(ProductLevelID, MemberID, ChangeFromMemberCode, ChangeToMemberCode, ChangePrice, MemberExpireDate, HistoryDateTime, " & _
                "ChangeStaffID, ChangeFromComputerID, FrontFunctionID, ChangeNote, ChangeProductLevelCode, ChangeProductLevelName) VALUES(" & shopID & ", " & memberID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(fromMemberCode) & _
                  "', '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(toMemberCode) & "', " & changePrice.ToString(ci) & ", " & memberExpireDate & ", " & _
                   pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(historyDateTime) & ", " & changeStaffID & ", " & _
                   changeComputerID & ", " & frontFunctionID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(historyNote) & _
                   "', '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(shopCode) & "', '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(shopName) & "' ) "
        dbUtil.sqlExecute(sSQL, objCnn)
    End Function

    ''' <summary>
    ''' groupOfMemberID is a comma-separated ID list put straight into IN, for example "3, 7, 12",
    ''' so it must hold at least one ID. Only FrontFunctionID 49 and 50 rows are returned. They are
    ''' ordered by MemberID and then by ascending HistoryDateTime, the order
    ''' GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory relies on.
    ''' </summary>
    Public Shared Function ListChangeMemberCodeHistoryForMember(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal groupOfMemberID As String) As DataTable
        Dim sSQL As String
        Dim strChangeMemberFuncList As String
        strChangeMemberFuncList = "49, 50"
        sSQL = "Select * From HistoryOfChangeMemberCode Where MemberID IN (" & groupOfMemberID & _
            ") AND FrontFunctionID IN (" & strChangeMemberFuncList & ") Order By MemberID, HistoryDateTime "
        Return dbUtil.List(sSQL, objCnn)
    End Function
    ''' <summary>
    ''' GetMemberCodeUseAtPaidTime
    ''' </summary>
    ''' <param name="memberID"></param>
    ''' <param name="defaultMemberCode"></param>
    ''' <param name="dtMemberChangeCode"></param>
    ''' <param name="dPaidTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory(ByVal memberID As Integer, ByVal defaultMemberCode As String, ByVal dtMemberChangeCode As DataTable, ByVal dPaidTime As DateTime) As String
        'minimal Change Member Code HistoryDateTime > PaidTime
        If dtMemberChangeCode.Rows.Count = 0 Then Return defaultMemberCode
        Dim i As Integer
        Dim drMemberChangeCode() As DataRow
        Dim strMemberCode As String
        Dim dtMinimal, dtTime As DateTime
        'Filter Member
        strMemberCode = ""
        ' Only this member's rows count, and a member with no rows gets defaultMemberCode. Rows
        ' with a null HistoryDateTime are skipped below.
        drMemberChangeCode = dtMemberChangeCode.Select("MemberID = " & memberID)
        dtMinimal = DateTime.MaxValue
        For i = 0 To drMemberChangeCode.Length - 1
            If Not IsDBNull(drMemberChangeCode(i).Item("HistoryDateTime")) Then
                dtTime = drMemberChangeCode(i).Item("HistoryDateTime")
                ' dtMinimal is set to dPaidTime on the first match, and that makes the second test
                ' false from then on. So only the first row in the given order whose
                ' HistoryDateTime is after dPaidTime is used. That row is the earliest later
                ' change only if the rows come in ascending HistoryDateTime order, which is how
                ' ListChangeMemberCodeHistoryForMember returns them. A change stamped exactly at
                ' dPaidTime counts as made before payment.
                If dtTime > dPaidTime AndAlso dtMinimal > dPaidTime Then
                    dtMinimal = dPaidTime
                    If IsDBNull(drMemberChangeCode(i).Item("ChangeFromMemberCode")) Then
                        ' This writes into the caller's DataTable row, so a null
                        ' ChangeFromMemberCode stays "" in dtMemberChangeCode after the call. The
                        ' empty code then falls back to defaultMemberCode, and later rows cannot
                        ' replace it.
                        drMemberChangeCode(i).Item("ChangeFromMemberCode") = ""
                    End If
                    ' The code a member had before the first change after payment is the code in
                    ' use at payment. Example: A to B at 10:00 and B to C at 14:00. Paid at 12:00
                    ' gives B, and paid at 9:00 gives A. Paid at 15:00, no row qualifies and
                    ' defaultMemberCode is returned.
                    strMemberCode = drMemberChangeCode(i).Item("ChangeFromMemberCode")
                End If
            End If
        Next
        ' An empty from-code, whether from a null or a blank column, counts as no match.
        If strMemberCode = "" Then strMemberCode = defaultMemberCode
        Return strMemberCode
    End Function

End Class
