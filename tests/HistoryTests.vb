''' <summary>
''' Checks the transaction history writers and readers against the shared database, using one fixed
''' time T so that expected times read as offsets from it. Several writers have an older overload
''' and a newer one that also takes the live table's column info. The tests expect only the newer
''' overload to fill the order time and, for moved lines, the price and original amount. Other tests
''' cover print counts, a failed insert that is logged instead of thrown, deleted and moved lines,
''' moved tables, and the member code in force when a bill was paid.
''' </summary>
<Collection("db")>
Public Class HistoryTests
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' 10:00, so T.AddHours(-1) reads as 09:00 in the formatted rows.
    ''' </summary>
    Private Shared ReadOnly T As New DateTime(2024, 3, 15, 10, 0, 0)

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    Private Function Fields(ByVal table As String) As DataTable
        Return POSUtilSQL.GetTableInfo(F.Db, F.Cnn, table)
    End Function

    <Fact>
    Public Sub BillPrintsAreRecordedAndRead()
        F.Clear("HistoryOfPrintBillDetail", "Staffs", "ErrorLog")
        F.Insert("Staffs", "StaffID", 2, "StaffCode", "S2", "StaffFirstName", "Ann")
        ' The second-to-last argument is the print type: 3 for the two first prints, 5 for the two
        ' reprints, and 4 for bill 11's receipt.
        POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 10, 1, 2, 1, T, 3, "first")
        POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 10, 1, 2, 1, T, 3, "again")
        POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 10, 1, 2, 1, T, 5, "reprint 1")
        POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 10, 1, 2, 1, T, 5, "reprint 2")
        POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 11, 1, 2, 1, T, 4, "receipt")
        ' Only bill 10's two type 5 rows count as reprints; bill 11 has none.
        Assert.Equal(2, POSManageTransactionHistory.GetNumberOfRePrintBill(F.Db, F.Cnn, 10, 1))
        Assert.Equal(0, POSManageTransactionHistory.GetNumberOfRePrintBill(F.Db, F.Cnn, 11, 1))
        Assert.Equal("reprint 2", CStr(POSManageTransactionHistory.GetLastRePrintBill(F.Db, F.Cnn, 10, 1).Rows(0)("HistoryNote")))
        Assert.Equal(0, POSManageTransactionHistory.GetLastRePrintBill(F.Db, F.Cnn, 11, 1).Rows.Count)
        Dim perStaff As DataRow = POSManageTransactionHistory.GetDetailOfPrintBillDetail(F.Db, F.Cnn, 10, 1).Rows(0)
        ' Staff 2 is joined to Staffs for its code, and the first row counts 2 prints.
        Assert.Equal("2|S2", CStr(perStaff("NoPrintBill") & "|" & perStaff("StaffCode")))
        ' Bill 11 has a type 4 row; bill 10 does not.
        Assert.True(POSManageTransactionHistory.IsTransactionPrintReceiptInHistoryTable(F.Db, F.Cnn, 11, 1))
        Assert.False(POSManageTransactionHistory.IsTransactionPrintReceiptInHistoryTable(F.Db, F.Cnn, 10, 1))
        ' A failed insert is rolled back and logged.
        F.Db.sqlExecute("RENAME TABLE HistoryOfPrintBillDetail TO HistoryOfPrintBillDetailAway", F.Cnn)
        Try
            ' No exception is expected to reach the test, so the failure must be handled inside
            ' the call.
            POSManageTransactionHistory.InsertPrintBillHistory(F.Db, F.Cnn, 12, 1, 2, 1, T, 3, "lost")
        Finally
            F.Db.sqlExecute("RENAME TABLE HistoryOfPrintBillDetailAway TO HistoryOfPrintBillDetail", F.Cnn)
        End Try
        Assert.StartsWith("Error At Print Bill History", CStr(F.Scalar("SELECT ErrorMessage FROM ErrorLog")))
        ' The five earlier rows are untouched.
        Assert.Equal(5L, F.Scalar("SELECT COUNT(*) FROM HistoryOfPrintBillDetail"))
    End Sub

    <Fact>
    Public Sub ChangedOrderLinesWriteOrderTimeOnlyWhereTheTableHasIt()
        F.Clear("HistoryOfChangeDetailSubmitOrder")
        ' The overload without column info leaves OrderDateTime NULL.
        POSManageTransactionHistory.InsertChangeOrderHistory(F.Db, F.Cnn, Nothing, 10, 1, 7, "Tea", 20D, 3D, 1D, 2, 1, 5, T, 8, "n")
        ' With column info the order time is written as 09:00, and 20.5 keeps its point under
        ' de-DE.
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertChangeOrderHistory(F.Db, F.Cnn, Nothing, Fields("HistoryOfChangeDetailSubmitOrder"), 10, 1, 7, "Tea", 20.5D, 3D, 1D, 2, 1, 5, T.AddHours(-1), T, 8, "n"))
        ' Passing Nothing as the order time also leaves it NULL.
        POSManageTransactionHistory.InsertChangeOrderHistory(F.Db, F.Cnn, Nothing, Fields("HistoryOfChangeDetailSubmitOrder"), 10, 1, 7, "Tea", 20D, 3D, 1D, 2, 1, 5, Nothing, T, 8, "n")
        ' Sorting on OrderDateTime IS NULL puts the dated row first, then the rest by change time.
        Assert.Equal({"Tea|20.5|3|1|09:00|", "Tea|20|3|1||", "Tea|20|3|1||"},
                     F.FormattedRows("SELECT ProductName, ProductPrice, OrderAmount, ChangeAmount, DATE_FORMAT(OrderDateTime, '%H:%i'), '' FROM HistoryOfChangeDetailSubmitOrder ORDER BY OrderDateTime IS NULL, ChangeDateTime"))
    End Sub

    Private Sub FillDeletedLines()
        F.Clear("HistoryOfChangeDetailSubmitOrder", "OrderDetailFront", "OrderCommentLinkFront", "Products")
        F.Insert("Products", "ProductID", 7, "ProductName", "Tea")
        F.Insert("Products", "ProductID", 9, "ProductName", "Less sugar")
        For Each od In {New With {.ID = 1, .P = 7, .A = 2, .S = 1, .N = ""}, New With {.ID = 2, .P = 7, .A = 1, .S = 1, .N = ""},
                        New With {.ID = 3, .P = 9, .A = 1, .S = 1, .N = ""}, New With {.ID = 4, .P = 0, .A = 1, .S = 1, .N = "Fried rice"},
                        New With {.ID = 5, .P = 7, .A = 4, .S = 2, .N = ""}}
            F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", od.ID, "ProductID", od.P, "Amount", od.A, "Price", 20,
                     "OrderStatusID", od.S, "OtherFoodName", od.N, "SubmitOrderDateTime", T.AddHours(-1))
        Next
        F.Insert("OrderCommentLinkFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 3, "CommentForOrderID", 1, "ProductSetType", 15)
    End Sub

    <Fact>
    Public Sub DeletedOrderLinesAreRecordedWithTheirComments()
        FillDeletedLines()
        POSManageTransactionHistory.InsertDeleteOrderHistory(F.Db, F.Cnn, Nothing, 10, 1, {1, 2, 4}, 2, 1, 5, T, 6, "del")
        Dim sql As String = "SELECT ProductID, ProductName, OrderAmount, ChangeAmount, DATE_FORMAT(OrderDateTime, '%H:%i') FROM HistoryOfChangeDetailSubmitOrder ORDER BY ProductID"
        ' Tea's two lines merge into one row with ChangeAmount 2 + 1 = 3, and this overload writes
        ' no order time.
        Assert.Equal({"0|Fried rice|1|1|", "7|Tea|3|3|", "9|Less sugar|1|1|"}, F.FormattedRows(sql))
        F.Clear("HistoryOfChangeDetailSubmitOrder")
        ' The overload with column info also writes the order time, taken from the lines'
        ' SubmitOrderDateTime of T minus one hour.
        POSManageTransactionHistory.InsertDeleteOrderHistory(F.Db, F.Cnn, Nothing, Fields("HistoryOfChangeDetailSubmitOrder"), 10, 1, {1, 2, 4}, 2, 1, 5, T, 6, "del")
        ' The amount ordered counts every submitted line of the product on the bill.
        Assert.Equal({"0|Fried rice|1|1|09:00", "7|Tea|7|3|09:00", "9|Less sugar|1|1|09:00"}, F.FormattedRows(sql))
    End Sub

    <Fact>
    Public Sub MovedOrderLinesAndTables()
        F.Clear("HistoryOfMoveOrderDetail", "HistoryOfMoveTable", "HistoryOfChangeDetailSubmitOrder")
        Dim moveFields As DataTable = Fields("HistoryOfMoveOrderDetail")
        ' Rows from the two overloads without column info read back with ProductPrice 0 and no
        ' order time or original amount.
        POSManageTransactionHistory.InsertMoveOrderHistory(F.Db, F.Cnn, Nothing, 10, 1, 1, 5, 7, "", 3D, 20D, 11, 1, 4, 6, 1D, 2, 1, T, 9, "a")
        POSManageTransactionHistory.InsertMoveOrderHistory(F.Db, F.Cnn, 10, 1, 2, 5, 7, "", 3D, 20D, 11, 1, 5, 6, 1D, 2, 1, T, 9, "b")
        ' With column info, price 20, the 09:00 order time and original amount 2 are stored.
        POSManageTransactionHistory.InsertMoveOrderHistory(F.Db, F.Cnn, Nothing, moveFields, 10, 1, 3, 5, 7, "", 3D, 20D, 11, 1, 6, 6, 2D, 1D, 2, 1, T.AddHours(-1), T, 9, "c")
        ' Two value lists are inserted together under de-DE. Nothing as the order time leaves it
        ' NULL, and 20.5 and 1.5 keep their points.
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertGroupOfMoveOrderHistory(F.Db, F.Cnn, moveFields,
            POSManageTransactionHistory.StringForMoveOrderHistory(moveFields, 10, 1, 4, 5, 0, "Rice", 1D, 50D, 11, 1, 7, 6, 0D, 1D, 2, 1, Nothing, T, 9, "d") & ", " &
            POSManageTransactionHistory.StringForMoveOrderHistory(moveFields, 10, 1, 5, 5, 7, "", 2.5D, 20.5D, 11, 1, 8, 6, 1.5D, 2.5D, 2, 1, T, T, 9, "e")))
        Assert.Equal({"1|4|0|||0", "2|5|0|||0", "3|6|20|09:00|2.0000|0", "4|7|50|||0", "5|8|20.5|10:00|1.5000|0"},
                     F.FormattedRows("SELECT OrderDetailID, ToOrderDetailID, ProductPrice, DATE_FORMAT(OrderDateTime, '%H:%i'), IF(ToTransactionOriginalAmount = 0, '', ToTransactionOriginalAmount), 0 FROM HistoryOfMoveOrderDetail ORDER BY 1"))
        ' Moving a table onto another bill re-keys the change history to that bill.
        F.Insert("HistoryOfChangeDetailSubmitOrder", "TransactionID", 10, "ComputerID", 1, "ProductName", "Tea")
        ' With column info, the open time of T minus two hours is written. Bill 10's change
        ' history on computer 1 is re-keyed to bill 11 on computer 2.
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertMoveTableHistory(F.Db, F.Cnn, Nothing, Fields("HistoryOfMoveTable"), 10, 1, 5, 11, 2, 6, 99.5D, 2, 1, T.AddHours(-2), T, 10, "m"))
        ' The older overload, moving within bill 12, stores no open time.
        POSManageTransactionHistory.InsertMoveTableHistory(F.Db, F.Cnn, 12, 1, 7, 12, 1, 8, 0D, 2, 1, T, 10, "same bill")
        Assert.Equal({"11|2|6|99.5|08:00", "12|1|8|0|"}, F.FormattedRows("SELECT ToTransactionID, ToComputerID, ToTableID, TotalPrice, DATE_FORMAT(OpenTime, '%H:%i') FROM HistoryOfMoveTable ORDER BY 1"))
        Assert.Equal({"11|2"}, F.FormattedRows("SELECT TransactionID, ComputerID FROM HistoryOfChangeDetailSubmitOrder"))
    End Sub

    <Fact>
    Public Sub FeatureUseReasonsPromotionsSearchesAndServiceCharge()
        F.Clear("HistoryOfFeatureOnComputer", "ReasonOrderDetail", "HistoryOfChangePromotionDetail", "HistoryOfManualSearchMember", "HistoryOfSkipCalculateSCDetail")
        ' The overload without a table argument writes TableID 0.
        POSManageTransactionHistory.InsertFeatureOnComputerHistory(F.Db, F.Cnn, 3, 2, 1, T, 20, "drawer")
        POSManageTransactionHistory.InsertFeatureOnComputerHistory(F.Db, F.Cnn, Nothing, 3, 6, 2, 1, T, 21, "table")
        Assert.Equal({"3|0|20|drawer", "3|6|21|table"}, F.FormattedRows("SELECT ProductLevelID, TableID, FrontFunctionID, HistoryNote FROM HistoryOfFeatureOnComputer ORDER BY 3"))
        ' One row is written per reason ID, each with function ID 6.
        POSManageTransactionHistory.InsertReasonOrderDetail(F.Db, F.Cnn, 10, 1, 2, {4, 5}, 6, T)
        Assert.Equal({"4|6", "5|6"}, F.FormattedRows("SELECT ReasonID, FrontFunctionID FROM ReasonOrderDetail ORDER BY 1"))
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertAppliedPromotionHistory(F.Db, F.Cnn, 10, 1, 7, 2, 3, 4, 5, 10.5D, 0D, 2, 1, T, "promo"))
        Assert.Equal({"2|5|10.5|promo"}, F.FormattedRows("SELECT DiscountTypeID, PriceGroupID, OtherPercentDiscount, HistoryNote FROM HistoryOfChangePromotionDetail"))
        Assert.Equal(1, POSManageTransactionHistory.InsertManualKeyInputMemberHistory(F.Db, F.Cnn, 10, 1, 77, 2, 1, T, 3, 8, "typed"))
        Assert.Equal({"3|77|typed"}, F.FormattedRows("SELECT ProductLevelID, SearchForMemberID, HistoryNote FROM HistoryOfManualSearchMember"))
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertSkipCalculateSCHistory(F.Db, F.Cnn, 10, 1, 110.5D, 100D, 1, 2, 1, T, 9, "skip"))
        Assert.Equal({"110.5|100|1"}, F.FormattedRows("SELECT SalePriceBeforeSkip, SalePriceAfterSkip, IsSkipCalculate FROM HistoryOfSkipCalculateSCDetail"))
    End Sub

    <Fact>
    Public Sub BillsCreatedFromAVoidedBill()
        F.Clear("HistoryOfCreateTransactionFromVoidTransaction")
        POSManageTransactionHistory.InsertCreateTransactionFromVoidHistory(F.Db, F.Cnn, 20, 1, 10, 1, 2, 1, T, 30, 1, "copy")
        POSManageTransactionHistory.InsertCreateTransactionFromVoidHistory(F.Db, F.Cnn, 21, 1, 10, 1, 2, 1, T, 31, 1, "copy")
        ' Bill 21's status becomes 2, which the filter below picks up.
        POSManageTransactionHistory.UpdateTransactionStatusFromVoidHistory(F.Db, F.Cnn, Nothing, 21, 1, 2)
        Assert.Equal({20, 21}, UtilTests.Ids(POSManageTransactionHistory.GetCreateTransactionFromVoidTransaction(F.Db, F.Cnn, 10, 1, ""), "TransactionID"))
        ' The filter "2, 3" leaves only bill 21, the one set to 2; an empty filter returns both
        ' bills.
        Assert.Equal({21}, UtilTests.Ids(POSManageTransactionHistory.GetCreateTransactionFromVoidTransaction(F.Db, F.Cnn, 10, 1, "2, 3"), "TransactionID"))
        ' The lookup also matches the 31 recorded with bill 21, so with 30 it finds nothing.
        Assert.Equal({10}, UtilTests.Ids(POSManageTransactionHistory.GetCreateTransactionFromVoidDetail(F.Db, F.Cnn, 21, 1, 31), "FromVoidTransactionID"))
        Assert.Empty(POSManageTransactionHistory.GetCreateTransactionFromVoidDetail(F.Db, F.Cnn, 21, 1, 30).Rows)
    End Sub

    <Fact>
    Public Sub MemberCodeInUseWhenABillWasPaid()
        F.Clear("HistoryOfChangeMemberCode")
        ' Member 7 changed from B1 to C1 four hours after T. The date argument is SQL text, here
        ' NULL.
        POSManageTransactionHistory.InsertChangeMemberCodeHistory(F.Db, F.Cnn, 3, "B", "Beach", 7, "B1", "C1", "NULL", 0D, 2, 1, T.AddHours(4), 50, "")
        F.WithCommaDecimals(Sub() POSManageTransactionHistory.InsertChangeMemberCodeHistory(F.Db, F.Cnn, 3, "B", "Beach", 7, "A1", "B1", "'2025-01-01'", 100.5D, 2, 1, T, 49, ""))
        ' This row, written with 51, is not listed below, so not every record counts as a code
        ' change.
        POSManageTransactionHistory.InsertChangeMemberCodeHistory(F.Db, F.Cnn, 3, "B", "Beach", 7, "X", "Y", "NULL", 0D, 2, 1, T, 51, "")
        Dim history As DataTable = POSManageTransactionHistory.ListChangeMemberCodeHistoryForMember(F.Db, F.Cnn, "7")
        ' The list runs in time order: the change at T comes before the one at T plus four hours.
        Assert.Equal({"A1", "B1"}, history.AsEnumerable().Select(Function(r) CStr(r("ChangeFromMemberCode"))))
        ' Paid before the first change, the member used that change's old code, A1.
        Assert.Equal("A1", POSManageTransactionHistory.GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory(7, "C1", history, T.AddHours(-1)))
        Assert.Equal("B1", POSManageTransactionHistory.GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory(7, "C1", history, T.AddHours(2)))
        ' Paid after the last change, the current code passed in is returned.
        Assert.Equal("C1", POSManageTransactionHistory.GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory(7, "C1", history, T.AddHours(5)))
        ' Member 8 has no history, so the code passed in comes back.
        Assert.Equal("Z", POSManageTransactionHistory.GetMemberCodeUseAtPaidTimeFromChangeMemberCodeHistory(8, "Z", history, T))
    End Sub
End Class
