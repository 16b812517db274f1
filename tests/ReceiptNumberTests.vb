''' <summary>
''' Checks how POSManageTransaction issues, rebuilds and withdraws document numbers for bills,
''' redemptions, prepaid refunds, full tax invoices and pick transactions. The constructor empties
''' the counter and document tables and seeds doc type 1 (header INV, shop 3) and doc type 8 (header
''' C5-, computer 5). Bill stores an open bill in OrderTransactionFront. Issue numbers a bill inside
''' its own committed transaction. As the expectations show, a number is the header, then two-digit
''' year and month, then a six-digit ReceiptID. Daily reset puts the day in that id, so 15 March,
''' first receipt gives 150001 and "INV2403150001".
''' </summary>
<Collection("db")>
Public Class ReceiptNumberTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
        F.Clear("OrderTransactionFront", "OrderTransaction", "MaxTransactionReceiptID", "DocumentType", "PickTransactionDetail", "PickTransactionMaxReceiptID",
                "OrderTransactionFullTaxInvoice", "RedeemPointOrderTransaction", "PrepaidCardRefundDetail")
        F.Insert("DocumentType", "DocumentTypeID", 1, "ShopID", 3, "ComputerID", 0, "LangID", 1, "DocumentTypeHeader", "INV")
        F.Insert("DocumentType", "DocumentTypeID", 8, "ShopID", 0, "ComputerID", 5, "LangID", 1, "DocumentTypeHeader", "C5-")
    End Sub

    ''' <summary>
    ''' Bills default to CloseComputerID 5, which the per-computer doc type 8 case uses for its
    ''' counter and header.
    ''' </summary>
    Private Sub Bill(ByVal id As Integer, ByVal saleDate As Date, Optional ByVal closeComID As Integer = 5)
        F.Insert("OrderTransactionFront", "TransactionID", id, "ComputerID", 1, "ShopID", 3, "SaleDate", saleDate, "CloseComputerID", closeComID)
    End Sub

    Private Function Issue(ByVal id As Integer, ByVal resetType As Integer, Optional ByVal docType As Integer = 1, Optional ByVal yearType As Integer = 0, Optional ByVal fSystemType As Integer = 0) As String
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' Shop 3 and the doc type are passed on every call. Issue varies only the reset, year
            ' and per-computer flags, so each test isolates one numbering rule.
            Dim receiptNo As String = POSManageTransaction.InsertReceiptHeader(F.Db, F.Cnn, trans, id, 1, yearType, fSystemType, 0, 3, docType, resetType, True)
            trans.Commit()
            Return receiptNo
        End Using
    End Function

    <Fact>
    Public Sub IssuedNumberIsTheOneRebuiltForTheBill()
        Bill(10, #3/15/2024#)
        Bill(11, #3/15/2024#)
        Bill(12, #3/16/2024#)
        Assert.Equal("INV2403150001", Issue(10, 1))
        Assert.Equal("INV2403150001", POSManageTransaction.GetTransactionReceiptNo(F.Db, F.Cnn, 10, 1, True))
        Assert.Equal("INV2403150001", Issue(10, 1))
        Assert.Equal("INV2403150002", Issue(11, 1))
        ' A new day restarts the sequence at 0001 under that day's id range.
        Assert.Equal("INV2403160001", Issue(12, 1))
        Assert.Equal("INV2403160001", POSManageTransaction.GetTransactionReceiptNo(F.Db, F.Cnn, 12, 1, True))
        ' With the last flag False the lookup is empty for this bill, which exists only in
        ' OrderTransactionFront.
        Assert.Equal("", POSManageTransaction.GetTransactionReceiptNo(F.Db, F.Cnn, 12, 1, False))
        ' Withdrawing a number clears the counters, so the next number is seeded from the bills.
        POSManageTransaction.ResetReceiptNoInOrderTransaction(F.Db, F.Cnn, 11, 1)
        Assert.Equal(0L, F.Scalar("SELECT COUNT(*) FROM MaxTransactionReceiptID"))
        Assert.Equal("0|0|0", CStr(F.Scalar("SELECT CONCAT(ReceiptYear, '|', ReceiptMonth, '|', ReceiptID) FROM OrderTransactionFront WHERE TransactionID = 11")))
        ' Bill 10 still holds 150001, so the reseeded counter gives bill 11 0002 again.
        Assert.Equal("INV2403150002", Issue(11, 1))
    End Sub

    <Fact>
    Public Sub ResetTypesKeysAndSeeds()
        For i As Integer = 20 To 25
            Bill(i, #3/15/2024#)
        Next
        ' A stored receipt with ReceiptID 41 for March 2024 seeds monthly numbering, so the first
        ' monthly number is 42.
        F.Insert("OrderTransaction", "TransactionID", 1, "ComputerID", 1, "ShopID", 3, "DocType", 1, "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptID", 41)
        Assert.Equal("INV2403000042", Issue(20, 0))
        Assert.Equal("INV2403000043", Issue(21, 0))
        ' Reset types 2 and 9 open new counters, yet the series carries on at 44 and 45 from the
        ' numbers already issued.
        Assert.Equal("INV2403000044", Issue(22, 2))
        Assert.Equal("INV2403000045", Issue(23, 9))
        ' yearType 1 counts under year 2567, printed as 67, and starts its own counter at 1.
        Assert.Equal("INV6703000001", Issue(24, 0, yearType:=1))
        ' The key columns show the reset rules: type 0 keys on year and month, 2 on year only
        ' (month 0), and 9 on neither. ComputerID holds 3, the shop passed to InsertReceiptHeader.
        Assert.Equal({"3|1|0|0|45", "3|1|2024|0|44", "3|1|2024|3|43", "3|1|2567|3|1"},
                     F.Rows("SELECT ComputerID, DocType, ReceiptYear, ReceiptMonth, MaxReceiptID FROM MaxTransactionReceiptID ORDER BY ReceiptYear, ReceiptMonth").OrderBy(Function(s) s))
        ' Type 8 counts per closing computer when fSystemType is 1, with that computer's header.
        Assert.Equal("C5-2403000001", Issue(25, 0, 8, 0, 1))
        ' Per-computer numbering stores the closing computer 5 in ComputerID instead of the shop.
        Assert.Equal(5, CInt(F.Scalar("SELECT ComputerID FROM MaxTransactionReceiptID WHERE DocType = 8")))
        Assert.Equal("C5-2403000001", POSManageTransaction.GetTransactionReceiptNo(F.Db, F.Cnn, 25, 1, True))
        ' With fSystemType 0 it takes the shared header and counter, and the rebuilt number keeps the header.
        F.Insert("DocumentType", "DocumentTypeID", 8, "ShopID", 0, "ComputerID", 0, "LangID", 1, "DocumentTypeHeader", "SH-")
        ' Bill 26 closes on computer 6, which has no header of its own, so the shared header
        ' applies.
        Bill(26, #3/15/2024#, 6)
        Assert.Equal("SH-2403000002", Issue(26, 0, 8, 0, 0))
        Assert.Equal("SH-2403000002", POSManageTransaction.GetTransactionReceiptNo(F.Db, F.Cnn, 26, 1, True))
    End Sub

    <Fact>
    Public Sub RedemptionAndRefundNumbersPerShop()
        F.Insert("DocumentType", "DocumentTypeID", 20, "ShopID", 3, "ComputerID", 0, "DocumentTypeHeader", "RD")
        ' A stored redemption with ReceiptID 7 in March 2024 seeds the redemption counter for shop
        ' 3 and doc type 20.
        F.Insert("RedeemPointOrderTransaction", "ShopID", 3, "DocType", 20, "ReceiptYear", 2024, "ReceiptMonth", 3, "ReceiptID", 7)
        Dim header As String = "", year, month, id As Integer
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' Besides returning the number, the call hands back header, year, month and id through
            ' its by-reference arguments.
            Assert.Equal("RD2403000008", POSManageTransaction.GetReceiptHeaderDetailForRedeemTransaction(F.Db, F.Cnn, trans, #3/15/2024#, 3, 0, 20, header, year, month, id))
            Assert.Equal("RD|2024|3|8", header & "|" & year & "|" & month & "|" & id)
            ' 20 March is in the same month, so monthly numbering continues to 9.
            Assert.Equal("RD2403000009", POSManageTransaction.GetReceiptHeaderDetailForRedeemTransaction(F.Db, F.Cnn, trans, #3/20/2024#, 3, 0, 20, header, year, month, id))
            POSManageTransaction.DeleteMaxReceiptIDForRedeemTransaction(F.Db, F.Cnn, trans, #3/1/2024#, 3, 0, 20)
            ' Deleting March's counter makes the next call reseed from the stored redemption,
            ' giving 8 again.
            Assert.Equal("RD2403000008", POSManageTransaction.GetReceiptHeaderDetailForRedeemTransaction(F.Db, F.Cnn, trans, #3/15/2024#, 3, 0, 20, header, year, month, id))
            POSManageTransaction.GetReceiptHeaderDetailForReFundPrepaidTransaction(F.Db, F.Cnn, trans, #3/15/2024#, 3, 1, 21, header, year, month, id)
            ' There is no doc type 21 row, so the header is empty. The 1 in the place where the
            ' redemption calls pass 0 gives year 2567, and the counter starts at 1.
            Assert.Equal("|2567|1", header & "|" & year & "|" & id)
            trans.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub FullTaxInvoiceNumbersStartEachDayAtItsOwnRange()
        F.Insert("DocumentType", "DocumentTypeID", 9, "ShopID", 0, "ComputerID", 0, "DocumentTypeHeader", "FT")
        Dim header As String = "", year, month, id As Integer
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' Doc type 9 is shared (shop 0, computer 0) and numbers daily here: 15 March gives
            ' 150001, then 150002.
            Assert.Equal("FT2403150001", POSManageTransaction.GetReceiptHeaderDetailForFullTaxInvoiceTransaction(F.Db, F.Cnn, trans, 1, #3/15/2024#, 5, 0, 0, 9, True, header, year, month, id))
            Assert.Equal("FT2403150002", POSManageTransaction.GetReceiptHeaderDetailForFullTaxInvoiceTransaction(F.Db, F.Cnn, trans, 1, #3/15/2024#, 5, 0, 0, 9, True, header, year, month, id))
            Assert.Equal("FT2403160001", POSManageTransaction.GetReceiptHeaderDetailForFullTaxInvoiceTransaction(F.Db, F.Cnn, trans, 1, #3/16/2024#, 5, 0, 0, 9, False, header, year, month, id))
            Assert.Equal("FT2403160001", POSManageTransaction.GetReceiptHeaderDetailForFullTaxInvoiceTransaction(F.Db, F.Cnn, trans, 1, #3/16/2024#, 5, 0, 0, 9, True, header, year, month, id))
            Assert.Equal("2024|3|160001", year & "|" & month & "|" & id)
            ' Monthly numbering seeds from the stored invoices of that month.
            F.Insert("OrderTransactionFullTaxInvoice", "DocType", 9, "ReceiptYear", 2024, "ReceiptMonth", 4, "ReceiptID", 12)
            ' This overload lacks the leading argument and numbers monthly. It seeds from the
            ' April invoice with ReceiptID 12 and returns 13.
            Assert.Equal("FT2404000013", POSManageTransaction.GetReceiptHeaderDetailForFullTaxInvoiceTransaction(F.Db, F.Cnn, trans, #4/2/2024#, 5, 0, 0, 9, True, header, year, month, id))
            trans.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub PickReceiptNumbersAndPickedSales()
        Dim header As String = "", year, month, id As Integer
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' Picked sales are written per shop in ProductLevelID; a doc type 6 counter seeds from them.
            POSManageTransaction.TransactionToReportedDB_InsertNewPickTransactionDetail(F.Db, F.Cnn, trans, 10, 1, 1, 3, "'2024-03-15'", 6, 2024, 3, 7, "P7", 5)
            POSManageTransaction.TransactionToReportedDB_InsertNewPickTransactionDetail(F.Db, F.Cnn, trans, 10, 1, 1, 3, "'2024-03-15'", 6, 2024, 3, 9, "P9", 5)
            Assert.Equal(1L, F.Scalar("SELECT COUNT(*) FROM PickTransactionDetail"))
            POSManageTransaction.GetNewPickTransactionReceiptHeaderID(F.Db, F.Cnn, trans, 0, 0, #3/20/2024#, 5, 3, 6, 0, header, year, month, id)
            Assert.Equal("2024|3|10", year & "|" & month & "|" & id)
            ' The trailing 1 gives daily numbering. For 20 March the stored month is 320 and the
            ' id 200001, with the next call giving 200002.
            POSManageTransaction.GetNewPickTransactionReceiptHeaderID(F.Db, F.Cnn, trans, 0, 0, #3/20/2024#, 5, 3, 5, 1, header, year, month, id)
            Assert.Equal(200001, id)
            POSManageTransaction.GetNewPickTransactionReceiptHeaderID(F.Db, F.Cnn, trans, 0, 0, #3/20/2024#, 5, 3, 5, 1, header, year, month, id)
            Assert.Equal(200002, id)
            ' With the two leading flags set, doc type 8 takes computer 5's header and counter,
            ' under year 2567.
            POSManageTransaction.GetNewPickTransactionReceiptHeaderID(F.Db, F.Cnn, trans, 1, 1, #3/20/2024#, 5, 3, 8, 0, header, year, month, id)
            Assert.Equal("C5-|2567|1", header & "|" & year & "|" & id)
            Assert.Equal({"3|5|2024|320|200002", "3|6|2024|3|10", "5|8|2567|3|1"},
                         F.Db.List("SELECT ComputerID, DocType, ReceiptYear, ReceiptMonth, MaxReceiptID FROM PickTransactionMaxReceiptID ORDER BY 1, 2", F.Cnn, trans).AsEnumerable().Select(Function(r) String.Join("|", r.ItemArray)))
            POSManageTransaction.TransactionToReportedDB_ClearAllPickTransactionMaxReceipt(F.Db, F.Cnn, trans)
            Assert.Equal(0L, F.Db.List("SELECT COUNT(*) c FROM PickTransactionMaxReceiptID", F.Cnn, trans).Rows(0)(0))
            POSManageTransaction.TransactionToReportedDB_DeletePickTransactionDetail(F.Db, F.Cnn, trans, 4, "'2024-03-01'", "'2024-03-31'")
            Assert.Equal(1L, F.Db.List("SELECT COUNT(*) FROM PickTransactionDetail", F.Cnn, trans).Rows(0)(0))
            POSManageTransaction.TransactionToReportedDB_DeletePickTransactionDetail(F.Db, F.Cnn, trans, 3, "'2024-03-15'", "'2024-03-15'")
            Assert.Equal(0L, F.Db.List("SELECT COUNT(*) FROM PickTransactionDetail", F.Cnn, trans).Rows(0)(0))
            trans.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub PaymentsQualifyForPicking()
        ' Each setting gives, per pay type, a PickAmount and a PickAmountType. From the cases
        ' below, type 0 needs at least the amount and type 1 allows at most it.
        Dim settings As New DataTable
        settings.Columns.Add("PayTypeID", GetType(Integer))
        settings.Columns.Add("PickAmount", GetType(Decimal))
        settings.Columns.Add("PickAmountType", GetType(Integer))
        settings.Rows.Add(1, 100D, 0)
        settings.Rows.Add(2, 50D, 1)
        Dim check = Function(types As Integer(), originals As Integer(), prices As Decimal()) POSManageTransaction.TransactionToReportedDB_CheckTransactionToReportedDB(types, originals, prices, settings)
        ' Pay type 1 (type 0, amount 100): 100 qualifies and 99 does not.
        Assert.True(check({1}, {0}, {100D}))
        Assert.False(check({1}, {0}, {99D}))
        ' Pay type 2 (type 1, amount 50): 0 qualifies and 51 does not.
        Assert.True(check({2}, {0}, {0D}))
        Assert.False(check({2}, {0}, {51D}))
        ' Pay type 3 has no setting, so its original type 2 applies, and 40 is within 50.
        Assert.True(check({3}, {2}, {40D}))
        Assert.False(check({1, 3}, {0, 0}, {150D, 10D}))
        Assert.True(check(New Integer() {}, New Integer() {}, New Decimal() {}))
    End Sub
End Class
