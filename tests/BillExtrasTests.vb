''' <summary>
''' Integration tests that run `POSManageTransaction` calls against a real MySQL database through
''' the shared `DbFixture` and its `CDBUtil` (`F.Db`) and open connection (`F.Cnn`). Each test first
''' empties the tables it touches with `F.Clear`, seeds rows with `F.Insert`, calls the method under
''' test, then checks either the returned `DataTable` or rows read back by `F.Rows`, which joins
''' each row's fields with pipes. The tests share one database, and xUnit does not run tests of one
''' collection in parallel, so each test's own clearing is what isolates it. Two tests drop a column
''' and restore it in `Finally`, so later tests see the full schema again.
''' </summary>
<Collection("db")>
Public Class BillExtrasTests
    Private ReadOnly F As DbFixture

    ''' <summary>
    ''' xUnit passes in the single `DbFixture` of the "db" collection, so every test here works on
    ''' the same connection and database.
    ''' </summary>
    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub ChangeAndReturnBillLinks()
        F.Clear("ChangeReturnTransactionLink", "ChangeReturnOrderDetailLink")
        ' Both links carry change transaction 20 on computer 1; the assertion below expects only
        ' one row, the one from the second call.
        POSManageTransaction.InsertChangeTransactionLink(F.Db, F.Cnn, 20, 1, 10, 1, "first", 3, "'2024-03-15'", #3/15/2024 10:00:00 AM#)
        POSManageTransaction.InsertChangeTransactionLink(F.Db, F.Cnn, 20, 1, 11, 1, "Tom's", 3, "'2024-03-16'", #3/16/2024 10:00:00 AM#)
        ' The apostrophe in "Tom's" must arrive intact, so the note has to be escaped into the SQL
        ' text rather than breaking the statement.
        Assert.Equal({"11|Tom's|3"}, F.Rows("SELECT FromTransactionID, ChangeNote, ShopID FROM ChangeReturnTransactionLink"))
        ' Run inside `F.WithCommaDecimals`, yet the stored values are expected as 2.5000 and
        ' 40.5000, so the decimal amounts must reach the SQL with a point whatever the current
        ' number format.
        F.WithCommaDecimals(Sub() POSManageTransaction.InsertChangeTransactionOrderLink(F.Db, F.Cnn, 20, 1, 1, 11, 1, "4", 7, "", 2.5D, 40.5D))
        POSManageTransaction.InsertChangeTransactionOrderLink(F.Db, F.Cnn, 20, 1, 2, 11, 1, "5", 0, "Rice", 1D, 50D)
        ' A line for change transaction 21 is added so that the filter by transaction in the next
        ' assertion and the delete below can be told apart from a full wipe.
        POSManageTransaction.InsertChangeTransactionOrderLink(F.Db, F.Cnn, 21, 1, 1, 11, 1, "6", 7, "", 1D, 20D)
        ' Amount and SalePrice come back with four decimals (1 becomes 1.0000); ProductID 0 with
        ' an OtherProductName is stored like any other line.
        Assert.Equal({"1|4|7||2.5000|40.5000", "2|5|0|Rice|1.0000|50.0000"}, F.Rows("SELECT ChangeOrderDetailID, FromOrderDetailID, ProductID, OtherProductName, Amount, SalePrice FROM ChangeReturnOrderDetailLink WHERE ChangeTransactionID = 20 ORDER BY 1"))
        POSManageTransaction.DeleteChangeTransactionOrderLink(F.Db, F.Cnn, 20, 1)
        ' Only the line of transaction 21 is left, so the delete is limited to one transaction and
        ' computer.
        Assert.Equal({"21"}, F.Rows("SELECT ChangeTransactionID FROM ChangeReturnOrderDetailLink"))
    End Sub

    <Fact>
    Public Sub OtherIncomeSeatsAndOrderGroups()
        F.Clear("OrderTransactionOtherIncomeDetailFront", "DepositOtherIncomeDetail", "OtherIncomeType", "SeatNoMapping", "OrderGroupNoMapping")
        F.Insert("OtherIncomeType", "IncomeTypeID", 1, "IncomeCode", "TIP", "IncomeName", "Tip")
        F.Insert("OrderTransactionOtherIncomeDetailFront", "TransactionID", 10, "ComputerID", 1, "IncomeDetailID", 2, "IncomeTypeID", 1, "IncomePrice", 20)
        ' Detail 1 is inserted after detail 2 so that the expected 1, 2 order below shows the
        ' result is sorted, not returned in insert order.
        F.Insert("OrderTransactionOtherIncomeDetailFront", "TransactionID", 10, "ComputerID", 1, "IncomeDetailID", 1, "IncomeTypeID", 1, "IncomePrice", 10)
        F.Insert("DepositOtherIncomeDetail", "TransactionID", 10, "ComputerID", 1, "IncomeDetailID", 1, "IncomeTypeID", 1)
        Assert.Equal({"1|TIP", "2|TIP"}, POSManageTransaction.ListOtherIncomeDetail(F.Db, F.Cnn, 10, 1, True).AsEnumerable().Select(Function(r) CStr(r("IncomeDetailID") & "|" & r("IncomeCode"))))
        ' The same transaction with the flag False is expected to give no rows; only the front
        ' table was seeded.
        Assert.Empty(POSManageTransaction.ListOtherIncomeDetail(F.Db, F.Cnn, 10, 1, False).Rows)
        Assert.Equal("Tip", CStr(POSManageTransaction.ListDepositOtherIncomeDetail(F.Db, F.Cnn, 10, 1).Rows(0)("IncomeName")))
        F.Insert("SeatNoMapping", "SeatID", 1, "SeatName", "A")
        F.Insert("SeatNoMapping", "SeatID", 2, "SeatName", "B")
        F.Insert("OrderGroupNoMapping", "GroupNo", 3, "GroupName", "Starter")
        ' Seat id 0 is expected to return both seats, while a real id such as 2 returns just that
        ' seat.
        Assert.Equal(2, POSManageTransaction.GetSeatName(F.Db, F.Cnn, 0).Rows.Count)
        Assert.Equal("B", CStr(POSManageTransaction.GetSeatName(F.Db, F.Cnn, 2).Rows(0)("SeatName")))
        Assert.Equal("Starter", CStr(POSManageTransaction.GetOrderGroupNoMapping(F.Db, F.Cnn, 3).Rows(0)("GroupName")))
    End Sub

    <Fact>
    Public Sub LoyaltyCardChecks()
        F.Clear("OrderLoyaltyCardFront", "VSmart_OrderMasterFront", "VSmart_RedeemInfo", "PayByVoucherFront")
        F.Insert("OrderLoyaltyCardFront", "TransactionID", 10, "ComputerID", 1, "CardNo", "C1")
        F.Insert("VSmart_OrderMasterFront", "POS_TransactionID", 10, "POS_ComputerID", 1, "CardNo", "C1")
        Assert.Equal("C1", CStr(POSManageTransaction.TELROMEX_GetOrderLoyaltyCard(F.Db, F.Cnn, 10, 1, True).Rows(0)("CardNo")))
        Assert.Equal(1, POSManageTransaction.TELROMEX_GetVSmartLoyaltyCardDetail(F.Db, F.Cnn, 10, 1, True).Rows.Count)
        Assert.True(POSManageTransaction.TELROMEX_TransactionHasLoyaltyCard(F.Db, F.Cnn, 10, 1, True))
        ' With the flag False the card is not found, though it exists in the front tables.
        Assert.False(POSManageTransaction.TELROMEX_TransactionHasLoyaltyCard(F.Db, F.Cnn, 10, 1, False))
        Assert.False(POSManageTransaction.TELROMEX_TransactionHasRedeemLoyalty(F.Db, F.Cnn, 10, 1))
        F.Insert("VSmart_RedeemInfo", "TransactionID", 10, "ComputerID", 1, "RedeemStatus", 1)
        ' A redeem row with RedeemStatus 1 does not count; the check becomes True only once a row
        ' with status 2 exists.
        Assert.False(POSManageTransaction.TELROMEX_TransactionHasRedeemLoyalty(F.Db, F.Cnn, 10, 1))
        F.Insert("VSmart_RedeemInfo", "TransactionID", 10, "ComputerID", 1, "RedeemStatus", 2)
        Assert.True(POSManageTransaction.TELROMEX_TransactionHasRedeemLoyalty(F.Db, F.Cnn, 10, 1))
        F.Insert("PayByVoucherFront", "TransactionID", 10, "ComputerID", 1, "ReferenceFromTELROMEXCard", 0)
        ' A voucher payment with ReferenceFromTELROMEXCard 0 does not count; the one with 1 below
        ' does.
        Assert.False(POSManageTransaction.TELROMEX_TransactionHasReferenceFromTELROMEXCard(F.Db, F.Cnn, 10, 1))
        F.Insert("PayByVoucherFront", "TransactionID", 10, "ComputerID", 1, "ReferenceFromTELROMEXCard", 1)
        Assert.True(POSManageTransaction.TELROMEX_TransactionHasReferenceFromTELROMEXCard(F.Db, F.Cnn, 10, 1))
    End Sub

    <Fact>
    Public Sub ShopSettingsForVouchersProductionAndPaidBills()
        F.Clear("ProductEVoucherSetting", "FrontProductionSetting", "PayType", "PaymentTypeMaterialDocument", "ProgramPropertyValue", "OrderTransactionFront", "OrderTransaction")
        F.Insert("ProductEVoucherSetting", "ProductID", 7)
        Assert.True(POSManageTransaction.IsEVoucherProduct(F.Db, F.Cnn, 7))
        Assert.False(POSManageTransaction.IsEVoucherProduct(F.Db, F.Cnn, 8))
        F.Insert("PayType", "TypeID", 4, "PayTypeCode", "STOCK")
        F.Insert("FrontProductionSetting", "ProductLevelID", 3, "StockPayTypeID", 4)
        F.Insert("PaymentTypeMaterialDocument", "PayTypeID", 4, "SaleDocumentTypeID", 30, "VoidDocumentTypeID", 31)
        ' Product level 3 maps through `FrontProductionSetting.StockPayTypeID` 4 to the pay type
        ' "STOCK" and to its sale and void document types 30 and 31.
        Assert.Equal("STOCK", CStr(POSManageTransaction.ProductionProgram_GetPayment(F.Db, F.Cnn, 3).Rows(0)("PayTypeCode")))
        Assert.Equal(31, CInt(POSManageTransaction.ProductionProgram_GetDocumentTypeForPayment(F.Db, F.Cnn, 3).Rows(0)("VoidDocumentTypeID")))
        ' Level 4 has no production setting, so both the pay type and its documents come back
        ' empty.
        Assert.Empty(POSManageTransaction.ProductionProgram_GetPayment(F.Db, F.Cnn, 4).Rows)
        ' With no property row the answer is False. Property 128, keyed by shop id, then gives
        ' True for the value "1" (shop 3) and False for "0" (shop 4).
        Assert.False(POSManageTransaction.IsShopCanAddOrderAfterPaidTransaction(F.Db, F.Cnn, 3))
        F.Insert("ProgramPropertyValue", "ProgramTypeID", 1, "PropertyID", 128, "KeyID", 3, "PropertyValue", "1")
        F.Insert("ProgramPropertyValue", "ProgramTypeID", 1, "PropertyID", 128, "KeyID", 4, "PropertyValue", "0")
        Assert.True(POSManageTransaction.IsShopCanAddOrderAfterPaidTransaction(F.Db, F.Cnn, 3))
        Assert.False(POSManageTransaction.IsShopCanAddOrderAfterPaidTransaction(F.Db, F.Cnn, 4))
        F.Insert("OrderTransactionFront", "TransactionID", 10, "ComputerID", 1)
        F.Insert("OrderTransaction", "TransactionID", 10, "ComputerID", 1)
        ' The same transaction is written twice: the True call goes to `OrderTransactionFront`
        ' with the void time, and the False call to `OrderTransaction`.
        POSManageTransaction.UpdateNoPrintBillDetailInOrderTransaction(F.Db, F.Cnn, 10, 1, 1, 2, "'2024-03-15 10:00:00'", True)
        POSManageTransaction.UpdateNoPrintBillDetailInOrderTransaction(F.Db, F.Cnn, 10, 1, 1, 3, "'2024-03-15 10:00:00'", False)
        Assert.Equal({"1|2|15"}, F.Rows("SELECT NoPrintBillDetail, CallForCheckBill, DAY(VoidTime) FROM OrderTransactionFront"))
        ' The `OrderTransaction` row is expected with CallForCheckBill 3 and an empty VoidTime
        ' field.
        Assert.Equal({"1|3|"}, F.Rows("SELECT NoPrintBillDetail, CallForCheckBill, VoidTime FROM OrderTransaction"))
    End Sub

    <Fact>
    Public Sub DailyQueueNumbersAndBillReference()
        F.Clear("QueueItemPPC", "OrderTransactionFront")
        Dim day As String = "'2024-03-15'"
        ' The first number of a new shop, day and sale mode is the start value passed in (100),
        ' and the next call gives 101.
        Assert.Equal(100, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 100, 0, False))
        Assert.Equal(101, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 100, 0, False))
        ' Sale mode 2, shop 4 and the next day each count on their own and start from their own
        ' start value.
        Assert.Equal(1, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 2, 1, 0, False))
        Assert.Equal(100, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 4, day, 1, 100, 0, False))
        Assert.Equal(100, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, "'2024-03-16'", 1, 100, 0, False))
        ' Queues with their own configuration count apart.
        Assert.Equal(5, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 5, 7, True))
        ' Queue config 7 continues from 5 to 6 while the default queue goes on from 101 to 102, so
        ' neither counter moves the other.
        Assert.Equal(6, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 5, 7, True))
        Assert.Equal(102, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 100, 0, False))
        ' Setting shop 3, the 15th, sale mode 1 to 200 is expected below to change both its config
        ' 0 and config 7 rows. The other rows keep the last number they issued, for example 1 for
        ' sale mode 2.
        POSManageTransaction.UpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 200, 0, False)
        Assert.Equal({"3|15|1|0|200", "3|15|1|7|200", "3|15|2|0|1", "3|16|1|0|100", "4|15|1|0|100"},
                     F.Rows("SELECT ShopID, DAY(QueueDate), SaleMode, QueueConfigID, QueueIndex FROM QueueItemPPC ORDER BY 1, 2, 3, 4"))
        ' The bill-detail reference number is queue 90 of the day, written to the bill; the table lock is released.
        F.Insert("OrderTransactionFront", "TransactionID", 10, "ComputerID", 1)
        ' Each call issues the next reference number for the shop and day, 1 and then 2, and the
        ' bill keeps the latest.
        Assert.Equal(1, POSManageTransaction.CreateAndUpdateBillDetailReferenceNo(F.Db, F.Cnn, 10, 1, 3, day))
        Assert.Equal(2, POSManageTransaction.CreateAndUpdateBillDetailReferenceNo(F.Db, F.Cnn, 10, 1, 3, day))
        Assert.Equal(2, POSManageTransaction.GetBillDetailReferenceNo(F.Db, F.Cnn, 10, 1, True))
        ' A statement that fails under the lock still releases it, so the bill can be read after.
        Assert.ThrowsAny(Of MySqlException)(Function() POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, "2024-03-15 00:00", 1, 100, 0, False))
        ' The read of `OrderTransactionFront` is expected to succeed after the unquoted date made
        ' the queue statement fail.
        Assert.Equal(2, POSManageTransaction.GetBillDetailReferenceNo(F.Db, F.Cnn, 10, 1, True))
        ' Without the QueueConfigID column every queue of a shop, day and sale mode is one.
        F.Db.sqlExecute("ALTER TABLE QueueItemPPC DROP COLUMN QueueConfigID", F.Cnn)
        ' The column is dropped outside the `Try`, and the `Finally` puts it back, so a failed
        ' assertion cannot leave the schema changed for later tests.
        Try
            F.Clear("QueueItemPPC")
            Assert.Equal(10, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 10, 7, False))
            ' Config 8 continues config 7's count (10 then 11), because without the column the two
            ' queues cannot be told apart.
            Assert.Equal(11, POSManageTransaction.GetAndUpdateQueueNumberForFastFood(F.Db, F.Cnn, 3, day, 1, 10, 8, False))
        Finally
            ' The column comes back `NOT NULL DEFAULT 0`, and 0 is the config id the default queue
            ' uses in the earlier assertions.
            F.Db.sqlExecute("ALTER TABLE QueueItemPPC ADD COLUMN QueueConfigID INT NOT NULL DEFAULT 0", F.Cnn)
        End Try
    End Sub

    <Fact>
    Public Sub PrepaidTopUpLines()
        F.Clear("OrderPrepaidTopupInfoFront", "OrderDetailFront", "ProductPrepaidSetting")
        ' Both inserts share one transaction. Disposing it without the `Commit` below would roll
        ' them back, and nothing would be left to assert.
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            POSManageTransaction.InsertDataIntoOrderPrepaidTopupInfoFront(F.Db, F.Cnn, trans, 10, 1, 2, 5, 3, "CARD-1", 500D, 480D, 7, "'2025-03-15'", 2)
            ' Same transaction, computer and order detail 2 as the line above, but with a comma
            ' decimal format and the literal NULL for the expire date. Only this second row is
            ' expected to remain.
            F.WithCommaDecimals(Sub() POSManageTransaction.InsertDataIntoOrderPrepaidTopupInfoFront(F.Db, F.Cnn, trans, 10, 1, 2, 5, 3, "CARD-1", 300.5D, 290D, 7, "NULL", 2))
            trans.Commit()
        End Using
        ' ForSystemType holds the last argument (2), and the "NULL" text gives an empty
        ' ExpireDate.
        Assert.Equal({"300.5000|2|"}, F.Rows("SELECT TopupAmount, ForSystemType, ExpireDate FROM OrderPrepaidTopupInfoFront"))
        F.Db.sqlExecute("ALTER TABLE OrderPrepaidTopupInfoFront DROP COLUMN ForSystemType", F.Cnn)
        Try
            ' With ForSystemType dropped and no transaction passed, the insert of detail 3 is
            ' still expected to succeed, giving two rows.
            POSManageTransaction.InsertDataIntoOrderPrepaidTopupInfoFront(F.Db, F.Cnn, Nothing, 10, 1, 3, 5, 3, "CARD-2", 100D, 100D, 7, "NULL", 2)
            Assert.Equal(2L, F.Scalar("SELECT COUNT(*) FROM OrderPrepaidTopupInfoFront"))
        Finally
            F.Db.sqlExecute("ALTER TABLE OrderPrepaidTopupInfoFront ADD COLUMN ForSystemType INT NOT NULL DEFAULT 0", F.Cnn)
        End Try
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 2, "ProductID", 9)
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 3, "ProductID", 8)
        F.Insert("ProductPrepaidSetting", "ProductPrepaidID", 9)
        ' Only detail 2 is returned, because its product 9 is in `ProductPrepaidSetting` and
        ' product 8 is not.
        Assert.Equal({2}, UtilTests.Ids(POSManageTransaction.GetTopupPrepaidProductInOrderDetail(F.Db, F.Cnn, 10, 1), "OrderDetailID"))
    End Sub

    <Fact>
    Public Sub ProductsThatMustNotBeOrderedTogether()
        F.Clear("ProductNotOrderTogether", "Products", "OrderDetailFront")
        ' Product 1003 is marked Deleted = 1, so rules that point at it are expected to be left
        ' out.
        For Each p In {New With {.ID = 1001, .D = 0}, New With {.ID = 1007, .D = 0}, New With {.ID = 1003, .D = 1}, New With {.ID = 1004, .D = 0}}
            F.Insert("Products", "ProductID", p.ID, "ProductCode", "P" & p.ID, "ProductName", "Product " & p.ID, "Deleted", p.D)
        Next
        F.Insert("ProductNotOrderTogether", "ProductID", 1001, "NotTogetherProductID", 1007)
        F.Insert("ProductNotOrderTogether", "ProductID", 1001, "NotTogetherProductID", 1003)
        ' A rule that pairs 1001 with itself is seeded to check that an ordered product is not
        ' reported against itself.
        F.Insert("ProductNotOrderTogether", "ProductID", 1001, "NotTogetherProductID", 1001)
        F.Insert("ProductNotOrderTogether", "ProductID", 1004, "NotTogetherProductID", 1007)
        ' For group "1001" only 1007 is expected: 1003 is deleted and 1001 is the product itself.
        Assert.Equal({1007}, UtilTests.Ids(POSManageTransaction.NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(F.Db, F.Cnn, "1001", ""), "ProductID"))
        ' 1007 appears twice, once for each rule (from 1001 and from 1004), so matches are not
        ' merged. The second argument "1007" narrows the result to that product.
        Assert.Equal({1007, 1007}, UtilTests.Ids(POSManageTransaction.NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(F.Db, F.Cnn, "1001, 1004", "1007"), "ProductID"))
        ' No rule pairs 1001 with 1004, so narrowing to "1004" yields nothing.
        Assert.Empty(POSManageTransaction.NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(F.Db, F.Cnn, "1001", "1004").Rows)
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 1, "ProductID", 1007, "OrderStatusID", 1, "Amount", 1)
        ' Detail 2 has OrderStatusID 3 (return), and only the normal-status detail 1 is expected
        ' below.
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 2, "ProductID", 1007, "OrderStatusID", 3, "Amount", 1)
        Dim onBill As DataTable = POSManageTransaction.NotOrderTogether_ListProductCanNotOrderTogetherWithThisProductFromOrderDetailFront(F.Db, F.Cnn, 10, 1, "1001")
        ' Each bill line found is paired with the code of the product being ordered (P1001) in
        ' NotOrderProductCode.
        Assert.Equal({"1|P1007|P1001"}, onBill.AsEnumerable().Select(Function(r) CStr(r("OrderDetailID") & "|" & r("ProductCode") & "|" & r("NotOrderProductCode"))))
    End Sub

    <Fact>
    Public Sub QROrderingCodesAndRequestsOfATable()
        F.Clear("WebOrderingAPI_OrderingCodeForQROrdering", "WebOrderingAPI_RequestForQROrdering", "TableNo", "TableZone")
        F.Insert("TableZone", "ZoneID", 1, "ZoneName", "Garden")
        F.Insert("TableNo", "TableID", 5, "TableName", "G5", "TableNumber", 5, "ZoneID", 1)
        F.Insert("TableNo", "TableID", 6, "TableName", "G6", "TableNumber", 6, "ZoneID", 1)
        Dim day As String = "'2024-03-15'"
        POSManageTransaction.OrderFromWebAPI_InsertOrderingCodeForQROrdering(F.Db, F.Cnn, 5, day, 3, "OLD", "NOW()")
        ' Table 5 gets a second code for the same day and shop; "AB12" is the one expected back,
        ' and "OLD" is not listed.
        POSManageTransaction.OrderFromWebAPI_InsertOrderingCodeForQROrdering(F.Db, F.Cnn, 5, day, 3, "AB12", "NOW()")
        POSManageTransaction.OrderFromWebAPI_InsertOrderingCodeForQROrdering(F.Db, F.Cnn, 6, day, 3, "CD34", "NOW()")
        Assert.Equal("AB12", CStr(POSManageTransaction.OrderFromWebAPI_GetOrderingCodeForQROrdering(F.Db, F.Cnn, 5, day, 3).Rows(0)("OrderingCode")))
        ' The list joins each current code to its table and zone names, one row per table.
        Assert.Equal({"AB12|G5|Garden", "CD34|G6|Garden"}, POSManageTransaction.OrderFromWebAPI_ListCurrentOrderingCodeForQROrdering(F.Db, F.Cnn, day, 3).AsEnumerable().
                     Select(Function(r) CStr(r("OrderingCode") & "|" & r("TableName") & "|" & r("ZoneName"))))
        POSManageTransaction.OrderFromWebAPI_DeleteOrderingCodeForQROrdering(F.Db, F.Cnn, 6)
        ' Deleting by table id removes that table's code.
        Assert.Empty(POSManageTransaction.OrderFromWebAPI_GetOrderingCodeForQROrdering(F.Db, F.Cnn, 6, day, 3).Rows)
        POSManageTransaction.OrderFromWebAPI_InsertRequestForQROrdering(F.Db, F.Cnn, 6, day, 3, "'2024-03-15 10:00:00'")
        POSManageTransaction.OrderFromWebAPI_InsertRequestForQROrdering(F.Db, F.Cnn, 5, day, 3, "'2024-03-15 10:05:00'")
        ' Table 6 asks twice, but the count below is 2, so requests are counted once per table.
        POSManageTransaction.OrderFromWebAPI_InsertRequestForQROrdering(F.Db, F.Cnn, 6, day, 3, "'2024-03-15 10:09:00'")
        Assert.Equal(2, POSManageTransaction.OrderFromWebAPI_GetNumberOfRequestReference(F.Db, F.Cnn, day, 3))
        ' Tables are expected as G5 then G6, though G6's request came first.
        Assert.Equal({"G5", "G6"}, POSManageTransaction.OrderFromWebAPI_GetRequestOrderingCodeForQROrdering(F.Db, F.Cnn, day, 3).AsEnumerable().Select(Function(r) CStr(r("TableName"))))
        ' Deleting table 5's requests lowers the day's count from 2 to 1.
        POSManageTransaction.OrderFromWebAPI_DeleteRequestReference(F.Db, F.Cnn, 5)
        Assert.Equal(1, POSManageTransaction.OrderFromWebAPI_GetNumberOfRequestReference(F.Db, F.Cnn, day, 3))
        POSManageTransaction.OrderFromWebAPI_InsertOrderingCodeForQROrdering(F.Db, F.Cnn, 5, "'2024-03-16'", 3, "NEXT", "NOW()")
        ' Clearing shop 3 for the 15th removes that day's codes and requests but keeps the code
        ' inserted for the 16th.
        POSManageTransaction.OrderFromWebAPI_ClearOrderingCodeAndRequestForQROrdering(F.Db, F.Cnn, 3, day)
        Assert.Equal(0, POSManageTransaction.OrderFromWebAPI_GetNumberOfRequestReference(F.Db, F.Cnn, day, 3))
        Assert.Equal({"NEXT"}, F.Rows("SELECT OrderingCode FROM WebOrderingAPI_OrderingCodeForQROrdering"))
    End Sub
End Class
