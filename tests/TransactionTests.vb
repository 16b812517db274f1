''' <summary>
''' Covers the POSManageTransaction calls that number, open, copy and query bills, their order
''' lines, dining tables, delivery details and void history. The constructor clears the tables these
''' tests write. The Staffs, Members and other extra tables are seeded inside each test. Row returns
''' the first row of F.FormattedRows, a pipe-joined string with dates as "yyyy-MM-dd HH:mm", so
''' whole records can be compared in one assertion.
''' </summary>
<Collection("db")>
Public Class TransactionTests
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' Passed as a quoted SQL literal, because the methods under test take the time as text.
    ''' </summary>
    Private Const OpenTime As String = "'2024-03-15 10:00:00'"

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
        F.Clear("OrderTransactionFront", "OrderTransaction", "DepositTransaction", "MaxTransactionNo", "OrderDetailFront", "KDS_OrderProcessDetailFront",
                "TableNo", "TableNoForOrder", "OrderTransactionDeliveryDetailFront", "Members", "Staffs")
    End Sub

    Private Function Row(ByVal sql As String) As String
        Return F.FormattedRows(sql)(0)
    End Function

    <Fact>
    Public Sub NextBillNumberPerComputer()
        F.Insert("OrderTransactionFront", "TransactionID", 12, "ComputerID", 1)
        F.Insert("OrderTransaction", "TransactionID", 40, "ComputerID", 1)
        F.Insert("DepositTransaction", "TransactionID", 15, "ComputerID", 1)
        F.Insert("OrderTransaction", "TransactionID", 90, "ComputerID", 2)
        ' Computer 1's highest id across OrderTransactionFront (12), OrderTransaction (40) and
        ' DepositTransaction (15) is 40, so the next is 41. Computer 2's 90 is ignored.
        Assert.Equal(41, POSManageTransaction.GetNewTransactionID(F.Db, F.Cnn, 1))
        ' The second call gives 42 even though no bill was stored, so the counter must be kept in
        ' MaxTransactionNo.
        Assert.Equal(42, POSManageTransaction.GetNewTransactionID(F.Db, F.Cnn, 1))
        ' A computer with no bills starts at 1.
        Assert.Equal(1, POSManageTransaction.GetNewTransactionID(F.Db, F.Cnn, 3))
        POSManageTransaction.UpdateTransactionIDInMaxTransactionNo(F.Db, F.Cnn, 1, 100)
        Assert.Equal(101, POSManageTransaction.GetNewTransactionID(F.Db, F.Cnn, 1))
    End Sub

    <Fact>
    Public Sub OpenReadAndChangeABill()
        Assert.Equal(1, POSManageTransaction.AddNewTransaction(F.Db, F.Cnn, 10, 1, 2, "Tom's table", 1, 4, #3/15/2024#, OpenTime, 3, 7, 5))
        Assert.Equal("10|1|2|2024-03-15 10:00|Tom's table|1|1|4|4|2024-03-15 00:00|3|7|5",
                     Row("SELECT TransactionID, ComputerID, OpenStaffID, OpenTime, TransactionName, TransactionStatusID, SaleMode, NoCustomer, NoCustomerWhenOpen, SaleDate, ShopID, MemberDiscountID, MemberPriceGroupID FROM OrderTransactionFront"))
        F.Insert("OrderTransactionFront", "TransactionID", 11, "ComputerID", 1, "TransactionStatusID", 9)
        ' Bill 11 starts with status 9. Filling it from the reservation sets status 1, sale mode
        ' 2, 3 customers, 16 March and table 6.
        POSManageTransaction.UpdateTransactionFromReserveDetail(F.Db, F.Cnn, 11, 1, 2, "", 2, 3, #3/16/2024#, OpenTime, 6, 3, 0, 0)
        Assert.Equal("1|2|3|2024-03-16 00:00|6", Row("SELECT TransactionStatusID, SaleMode, NoCustomer, SaleDate, TableID FROM OrderTransactionFront WHERE TransactionID = 11"))
        Assert.Equal(#3/16/2024#, POSManageTransaction.GetTransactionSaleDate(F.Db, F.Cnn, 11, 1))

        Assert.Equal("Tom's table", POSManageTransaction.GetTransactionName(F.Db, F.Cnn, 10, 1))
        Assert.Equal("", POSManageTransaction.GetTransactionName(F.Db, F.Cnn, 10, 1, False))
        Assert.Equal(4, CInt(POSManageTransaction.GetNameAndNumberOfCustomer(F.Db, F.Cnn, 10, 1).Rows(0)("NoCustomer")))
        Assert.Equal(1, POSManageTransaction.GetTransactionDetail(F.Db, F.Cnn, 10, 1, True).Rows.Count)
        Assert.Equal(0, POSManageTransaction.GetTransactionDetail(F.Db, F.Cnn, Nothing, 10, 1, False).Rows.Count)
        Assert.Equal(#3/15/2024 10:00:00 AM#, POSManageTransaction.GetOpenTableTime(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal(1, POSManageTransaction.GetTransactionSaleMode(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal(0, POSManageTransaction.GetBillDetailReferenceNo(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal(0, POSManageTransaction.GetTransactionWebOrderAPIDetail(F.Db, F.Cnn, 10, 1, True).Rows.Count)
        F.Insert("DepositTransaction", "TransactionID", 5, "ComputerID", 1, "TransactionName", "Deposit")
        Assert.Equal("Deposit", CStr(POSManageTransaction.GetDepositTransactionDetail(F.Db, F.Cnn, 5, 1).Rows(0)("TransactionName")))
        F.Insert("Staffs", "StaffID", 2, "StaffCode", "S2")
        F.Db.sqlExecute("UPDATE OrderTransactionFront SET PaidStaffID = 2", F.Cnn)
        Assert.Equal("S2", CStr(POSManageTransaction.GetPaidStaffName(F.Db, F.Cnn, 10, 1, True).Rows(0)("StaffCode")))
        Assert.Equal(0, POSManageTransaction.GetPaidStaffName(F.Db, F.Cnn, 10, 1, False).Rows.Count)

        ' Status and times.
        POSManageTransaction.UpdateTransactionStatus(F.Db, F.Cnn, 10, 1, True, 2)
        Assert.Equal(2, POSManageTransaction.GetTransactionStatus(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal(2, POSManageTransaction.GetCurrentTransactionStatus(F.Db, F.Cnn, 10, 1, True))
        ' For missing bill 99, GetTransactionStatus gives 0 while GetCurrentTransactionStatus
        ' gives -100, so only the latter tells a missing bill apart.
        Assert.Equal(0, POSManageTransaction.GetTransactionStatus(F.Db, F.Cnn, 99, 1, True))
        Assert.Equal(-100, POSManageTransaction.GetCurrentTransactionStatus(F.Db, F.Cnn, 99, 1, True))
        POSManageTransaction.SetBeginTimeInTransaction(F.Db, F.Cnn, 10, 1, "'2024-03-15 10:05:00'")
        POSManageTransaction.SetEndTimeInTransaction(F.Db, F.Cnn, 10, 1, "'2024-03-15 11:00:00'")
        Assert.Equal("2024-03-15 10:05|2024-03-15 11:00", Row("SELECT BeginTime, EndTime FROM OrderTransactionFront WHERE TransactionID = 10"))
        F.Clear("SplitOrderTransactionFront")
        F.Insert("SplitOrderTransactionFront", "SplitTransactionID", 20, "SplitComputerID", 1)
        ' One split row matches id 20 on computer 1, so one row is reported changed.
        Assert.Equal(1, POSManageTransaction.UpdateSplitTransactionStatus(F.Db, F.Cnn, 20, 1, True, 4))
    End Sub

    <Fact>
    Public Sub CopyABillKeepsItsDiscountsAndMember()
        F.Insert("OrderTransaction", "TransactionID", 10, "ComputerID", 1, "MemberDiscountID", 7, "OtherPercentDiscount", 10, "StaffPriceGroupID", 4,
                 "TransactionName", "Old", "NoCustomer", 3, "TransactionStatusID", 99)
        Assert.Equal(1, POSManageTransaction.CopyTransactionToNewTransaction(F.Db, F.Cnn, 10, 1, 20, 2, 5, 1, #3/16/2024#, OpenTime, 3, 6, "note", 2, 1, False))
        Assert.Equal("20|2|5|2024-03-15 10:00|1|note|6|7|10|4|Old|3|2024-03-16 00:00",
                     Row("SELECT TransactionID, ComputerID, OpenStaffID, OpenTime, TransactionStatusID, TransactionNote, TableID, MemberDiscountID, OtherPercentDiscount, StaffPriceGroupID, TransactionName, NoCustomer, SaleDate FROM OrderTransactionFront"))
        ' With these trailing flags the copy lands in OrderTransaction, takes the passed status 8
        ' and still keeps member discount 7.
        POSManageTransaction.CopyTransactionToNewTransaction(F.Db, F.Cnn, 20, 2, 21, 2, 5, 1, #3/16/2024#, OpenTime, 3, 6, "", 2, 8, True, False)
        Assert.Equal("8|7", Row("SELECT TransactionStatusID, MemberDiscountID FROM OrderTransaction WHERE TransactionID = 21"))
    End Sub

    <Fact>
    Public Sub DiningTablesOfABill()
        F.Insert("TableNo", "TableID", 1, "TableName", "A1", "TableNumber", 1)
        F.Insert("TableNo", "TableID", 2, "TableName", "A2", "TableNumber", 2)
        F.Insert("TableNo", "TableID", 3, "TableName", "B1", "TableNumber", 3)
        F.Insert("OrderTransactionFront", "TransactionID", 10, "ComputerID", 1, "TableID", 2, "TransactionStatusID", 1, "ShopID", 3)
        F.Insert("OrderTransactionFront", "TransactionID", 11, "ComputerID", 1, "TableID", 3, "TransactionStatusID", 2, "ShopID", 3)
        F.Insert("TableNoForOrder", "TransactionID", 10, "ComputerID", 1, "TableNo", 1, "HistoryTrack", 1)
        F.Insert("TableNoForOrder", "TransactionID", 10, "ComputerID", 1, "TableNo", 3, "HistoryTrack", 2)
        F.Insert("TableNoForOrder", "TransactionID", 10, "ComputerID", 1, "TableNo", 2, "HistoryTrack", 2)
        F.Insert("TableNoForOrder", "TransactionID", 11, "ComputerID", 1, "TableNo", 3, "HistoryTrack", 1)
        ' The name comes from the bill's own TableID 2.
        Assert.Equal("A2", POSManageTransaction.GetTtransactionTableName(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal("", POSManageTransaction.GetTtransactionTableName(F.Db, F.Cnn, 10, 1, False))
        Assert.Equal("B1", POSManageTransaction.GetTableName(F.Db, F.Cnn, 3))
        Assert.Equal({2, 3}, UtilTests.Ids(POSManageTransaction.GetTableNoForTransaction(F.Db, F.Cnn, 10, 1), "TableID"))
        Assert.Equal({2, 3}, UtilTests.Ids(POSManageTransaction.GetAllTableNameOfTransaction(F.Db, F.Cnn, 10, 1), "TableID"))
        ' Bill 10 also lists table 3 in TableNoForOrder, yet only bill 11, whose TableID is 3 and
        ' status 2, is returned for statuses "1, 2" in shop 3.
        Assert.Equal({"11|1"}, POSManageTransaction.GetCurrentTransactionIDComputerID(F.Db, F.Cnn, 3, "1, 2", 3).AsEnumerable().Select(Function(r) r(0) & "|" & r(1)))
        Assert.Empty(POSManageTransaction.GetCurrentTransactionIDComputerID(F.Db, F.Cnn, 3, "1, 2", 4).Rows)
    End Sub

    <Fact>
    Public Sub OrderLineNumbersCopiesAndAmounts()
        Assert.Equal(1, POSManageTransaction.GetNewOrderID(F.Db, F.Cnn, Nothing, 10, 1))
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 1, "ProductID", 7, "Amount", 3, "Price", 20, "OrderStaffID", 2)
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 2, "ProductID", 8, "Amount", 1, "Price", 50)
        Assert.Equal(3, POSManageTransaction.GetNewOrderID(F.Db, F.Cnn, Nothing, 10, 1))
        F.Insert("KDS_OrderProcessDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 5)
        ' The KDS row with OrderDetailID 5 is counted too, so the next id is 6.
        Assert.Equal(6, POSManageTransaction.GetNewOrderID(F.Db, F.Cnn, Nothing, 10, 1))
        ' Copies take the next line number of the target bill, with and without a transaction.
        F.Insert("OrderDetailFront", "TransactionID", 11, "ComputerID", 2, "OrderDetailID", 4, "ProductID", 9)
        F.WithCommaDecimals(Sub() Assert.Equal(5, POSManageTransaction.CopyOrderDetailToNewOrderDetailFront(F.Db, F.Cnn, 10, 1, 1, 11, 2, 2.5D, 6, 3, OpenTime)))
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            Assert.Equal(6, POSManageTransaction.CopyOrderDetailToNewOrderDetailFront(F.Db, F.Cnn, trans, 10, 1, 2, 11, 2, 1D, 6, 3, OpenTime))
            trans.Commit()
        End Using
        ' Bill 12 has no lines, so the copy there starts at 1.
        Assert.Equal(1, POSManageTransaction.CopyOrderDetailToNewOrderDetailFront(F.Db, F.Cnn, 10, 1, 2, 12, 2, 1D, 6, 3, OpenTime))
        ' The copy keeps product and price, takes the passed amount, staff 6 and computer 3, and
        ' points LastTransactionID and LastComputerID back at source bill 10 on computer 1.
        Assert.Equal("5|7|2.5|20|6|3|10|1", Row("SELECT OrderDetailID, ProductID, Amount, Price, OrderStaffID, OrderComputerID, LastTransactionID, LastComputerID FROM OrderDetailFront WHERE TransactionID = 11 AND OrderDetailID = 5"))
        Assert.Equal("6|8|1|50", Row("SELECT OrderDetailID, ProductID, Amount, Price FROM OrderDetailFront WHERE TransactionID = 11 AND OrderDetailID = 6"))
        F.WithCommaDecimals(Sub() POSManageTransaction.UpdateAmountInOrderDetail(F.Db, F.Cnn, 6, 11, 2, 4.5D))
        POSManageTransaction.UpdateAmountInOrderDetail(F.Db, F.Cnn, Nothing, 5, 11, 2, 0D)
        Assert.Equal("0.0000|4.5000", Row("SELECT GROUP_CONCAT(Amount + 0 ORDER BY OrderDetailID SEPARATOR '|') FROM OrderDetailFront WHERE TransactionID = 11 AND OrderDetailID IN (5, 6)"))
        ' A copy that fails under the table lock still releases it, so other tables can be read after.
        Assert.ThrowsAny(Of MySqlException)(Function() POSManageTransaction.CopyOrderDetailToNewOrderDetailFront(F.Db, F.Cnn, 10, 1, 1, 11, 2, 1D, 6, 3, "10:00"))
        ' Under MySQL table locks a session can only read the tables it locked, so this count
        ' would fail if the lock were still held.
        Assert.Equal(1L, F.Scalar("SELECT COUNT(*) FROM KDS_OrderProcessDetailFront"))
    End Sub

    <Fact>
    Public Sub DeliveryRecords()
        F.Insert("OrderTransactionFront", "TransactionID", 10, "ComputerID", 1, "TransactionName", "Ann", "SaleMode", 3, "TransactionStatusID", 1, "OpenTime", #3/15/2024 10:00:00 AM#)
        F.Insert("OrderTransactionFront", "TransactionID", 11, "ComputerID", 1, "TransactionName", "Bob", "SaleMode", 3)
        F.Insert("Members", "MemberID", 7, "MemberAddress1", "1 Beach Rd", "MemberCity", "Patong", "MemberProvince", 1, "MemberMobile", "081", "MemberAdditional", "ring twice")
        Assert.False(POSManageTransaction.IsDeliveryTransactionExist(F.Db, F.Cnn, 10, 1))
        POSManageTransaction.AddNewDeliveryTransactionIfNotExist(F.Db, F.Cnn, 10, 1)
        POSManageTransaction.AddNewDeliveryTransactionIfNotExist(F.Db, F.Cnn, 10, 1)
        Assert.True(POSManageTransaction.IsDeliveryTransactionExist(F.Db, F.Cnn, 10, 1))
        Assert.Equal("1|Ann|3|2024-03-15 10:00", Row("SELECT COUNT(*), MAX(DeliveryName), MAX(SaleMode), MAX(OrderDateTime) FROM OrderTransactionDeliveryDetailFront WHERE TransactionID = 10"))
        POSManageTransaction.AddNewDeliveryTransactionAddressBaseOnMemberID(F.Db, F.Cnn, 11, 1, 7)
        Dim delivery As DataTable = POSManageTransaction.GetOrderTransactionDeliveryDetail(F.Db, F.Cnn, 11, 1, True)
        Assert.Equal("7|1 Beach Rd|Patong|1|081|ring twice", String.Join("|", {"MemberID", "DeliveryAddress1", "DeliveryCity", "DeliveryProvince", "DeliveryMobile", "DeliveryNote"}.Select(Function(c) delivery.Rows(0)(c).ToString())))
        Assert.Equal(7, CInt(F.Scalar("SELECT MemberDiscountID FROM OrderTransactionFront WHERE TransactionID = 11")))
        POSManageTransaction.UpdateTransactionDeliveryName(F.Db, F.Cnn, 10, 1, "Ann B", 8)
        POSManageTransaction.UpdateDeliveryTransactionStatus(F.Db, F.Cnn, 10, 1, 4)
        POSManageTransaction.UpdateDeliveryTransaction(F.Db, F.Cnn, 11, 1, "Bob", 7, "2 Hill Rd", "", "Kata", 2, "83100", "076", "089", "gate", "'2024-03-15 12:00:00'")
        Assert.Equal("Ann B|8|4", Row("SELECT DeliveryName, MemberID, DeliveryStatus FROM OrderTransactionDeliveryDetailFront WHERE TransactionID = 10"))
        ' The long overload fills the extended address fields, customer, area, country and quote
        ' time of bill 10.
        POSManageTransaction.UpdateDeliveryTransaction(F.Db, F.Cnn, 10, 1, "Ann C", 8, 5, "Office", "B2", "3", "301", "Old Town", "12", "Soi 4", "Moo 1",
                                                       "3 Sea Rd", "", "Phuket", "Mueang", 1, 66, "83000", "north gate", 1, 2, 3, "076", "081", "call", 30)
        Assert.Equal("Ann C|5|301|66|3|30", Row("SELECT DeliveryName, DeliveryCustomerID, DeliveryRoomNumber, DeliveryCountry, AreaLV3ID, QuoteTime FROM OrderTransactionDeliveryDetailFront WHERE TransactionID = 10"))
        Assert.Equal("2 Hill Rd|Kata|2|gate|2024-03-15 12:00", Row("SELECT DeliveryAddress1, DeliveryCity, DeliveryProvince, DeliveryNote, DeliveryDate FROM OrderTransactionDeliveryDetailFront WHERE TransactionID = 11"))
        ' The False flag again finds nothing for a bill that is only in the front tables.
        Assert.Empty(POSManageTransaction.GetOrderTransactionDeliveryDetail(F.Db, F.Cnn, 11, 1, False).Rows)
        F.Clear("Delivery_CustomerAddress")
        F.Insert("Delivery_CustomerAddress", "AddressID", 4, "AddressName", "Home")
        Assert.Equal("Home", CStr(POSManageTransaction.GetDeliveryCustomerAddress(F.Db, F.Cnn, 4).Rows(0)("AddressName")))
    End Sub

    <Fact>
    Public Sub BillsRecreatedFromAVoidedBill()
        F.Clear("HistoryOfCreateTransactionFromVoidTransaction")
        F.Insert("OrderTransaction", "TransactionID", 10, "ComputerID", 1, "TransactionStatusID", 99)
        F.Insert("OrderTransaction", "TransactionID", 11, "ComputerID", 1, "TransactionStatusID", 99)
        ' Records that bill 20 on computer 1 was recreated from voided bill 10 on computer 1.
        POSManageTransactionHistory.InsertCreateTransactionFromVoidHistory(F.Db, F.Cnn, 20, 1, 10, 1, 2, 1, Now, 30, 1, "")
        Assert.Equal({10}, UtilTests.Ids(POSManageTransaction.GetCloneFromTransactionDetail(F.Db, F.Cnn, 20, 1), "TransactionID"))
        ' Bill 21 has no history row, so it has no source bill.
        Assert.Empty(POSManageTransaction.GetCloneFromTransactionDetail(F.Db, F.Cnn, 21, 1).Rows)
    End Sub
End Class
