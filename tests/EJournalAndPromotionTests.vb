''' <summary>
''' Checks the electronic journal writers and the promotion summary queries against the shared
''' database. EJournalTests saves receipt lines, fonts, print times, receipt headers and full-tax
''' copies, then deletes them by bill, print type and print number. In those deletes -1 matches any
''' value, and leaving the arguments out clears the whole bill. PromotionAndDiscountTests seeds one
''' split bill in either the Front or the final tables and reads the discount per promotion through
''' several query variants. It also checks clearing calculated prices and undoing voucher use.
''' </summary>
<Collection("db")>
Public Class EJournalTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub ReceiptLinesAreSavedAndDeletedByPrintTypeAndNumber()
        F.Clear("EPrintReceiptDetail")
        ' The short overload leaves StartPosition, EndPosition and NoNewLineAfterPrint at 0, and
        ' the apostrophe in "Tom's" must be escaped.
        POSEJournalSQL.SaveReceiptInEReceiptDetail(F.Db, F.Cnn, 10, 1, 0, 1, 1, "Tom's", "", "120.00", "", 0, 0, 1)
        ' The long overload sets StartPosition 3, EndPosition 40 and NoNewLineAfterPrint 1.
        POSEJournalSQL.SaveReceiptInEReceiptDetail(F.Db, F.Cnn, 10, 1, 0, 2, 1, "L", "C", "R", "N", 1, 1, 2, 3, 40, 1)
        ' StringForSaveReceiptInEReceiptDetail builds one value list per line. Joined with ", ",
        ' the lists go into a single insert of two rows under print type 1.
        POSEJournalSQL.SaveReceiptInEReceiptDetailInGroup(F.Db, F.Cnn,
            POSEJournalSQL.StringForSaveReceiptInEReceiptDetail(10, 1, 1, 1, 1, "a", "", "", "", 0, 0, 1) & ", " &
            POSEJournalSQL.StringForSaveReceiptInEReceiptDetail(10, 1, 1, 1, 2, "b", "", "", "", 0, 0, 1, 0, 0, 0))
        Dim sql As String = "SELECT PrintReceiptType, PrintNo, LineOrder, LeftText, RightText, StartPosition, EndPosition, NoNewLineAfterPrint " &
                            "FROM EPrintReceiptDetail ORDER BY PrintReceiptType, PrintNo, LineOrder"
        Assert.Equal({"0|1|1|Tom's|120.00|0|0|0", "0|2|1|L|R|3|40|1", "1|1|1|a||0|0|0", "1|1|2|b||0|0|0"}, F.Rows(sql))
        ' Type 0 with print 2 removes only that print's line, leaving three rows.
        POSEJournalSQL.DeleteReceiptInEReceiptDetail(F.Db, F.Cnn, 10, 1, 0, 2)
        Assert.Equal(3, F.Rows(sql).Length)
        ' A print number of -1 removes every print of type 1.
        POSEJournalSQL.DeleteReceiptInEReceiptDetail(F.Db, F.Cnn, 10, 1, 1, -1)
        Assert.Equal({"0|1|1|Tom's|120.00|0|0|0"}, F.Rows(sql))
        ' With no type or number given, every line of the bill is removed.
        POSEJournalSQL.DeleteReceiptInEReceiptDetail(F.Db, F.Cnn, 10, 1)
        Assert.Empty(F.Rows(sql))
    End Sub

    <Fact>
    Public Sub FontTableIsSavedAndDeletedByPrintTypeAndNumber()
        F.Clear("EPrintReceiptDetailFontType")
        POSEJournalSQL.SaveReceiptInEReceiptFontType(F.Db, F.Cnn, 10, 1, 0, 1, 1, "Tahoma")
        ' Fonts follow the same pattern as receipt lines: one row per call, or comma-joined value
        ' lists in a single insert.
        POSEJournalSQL.SaveReceiptInEReceiptFontTypeInGroup(F.Db, F.Cnn,
            POSEJournalSQL.StringForSaveReceiptInEReceiptFontType(10, 1, 0, 2, 1, "Arial") & ", " &
            POSEJournalSQL.StringForSaveReceiptInEReceiptFontType(10, 1, 1, 2, 2, "Courier"))
        Dim sql As String = "SELECT PrintReceiptType, PrintNo, FontType, FontName FROM EPrintReceiptDetailFontType ORDER BY 1, 2, 3"
        Assert.Equal({"0|1|1|Tahoma", "0|2|1|Arial", "1|2|2|Courier"}, F.Rows(sql))
        ' Here -1 is the print type, so print 2 goes for every type, taking both the Arial and
        ' Courier rows.
        POSEJournalSQL.DeleteReceiptInEReceiptFontType(F.Db, F.Cnn, 10, 1, -1, 2)
        Assert.Equal({"0|1|1|Tahoma"}, F.Rows(sql))
        POSEJournalSQL.DeleteReceiptInEReceiptFontType(F.Db, F.Cnn, 10, 1)
        Assert.Empty(F.Rows(sql))
    End Sub

    <Fact>
    Public Sub PrintTimeIsReplaced()
        F.Clear("EPrintReceiptDetailPrintTime")
        POSEJournalSQL.SaveReceiptInEReceiptPrintTime(F.Db, F.Cnn, 10, 1, 3, 0, 1, "'2024-03-15 10:00:00'")
        ' A second save with the same bill, shop, type and print number replaces the time instead
        ' of adding a row.
        POSEJournalSQL.SaveReceiptInEReceiptPrintTime(F.Db, F.Cnn, 10, 1, 3, 0, 1, "'2024-03-15 11:30:00'")
        Assert.Equal({"10|1|3|0|1|15/03/2024 11:30:00"}, F.Rows("SELECT TransactionID, ComputerID, ShopID, PrintReceiptType, PrintNo, " &
                                                             "DATE_FORMAT(PrintDateTime, '%d/%m/%Y %H:%i:%s') FROM EPrintReceiptDetailPrintTime"))
    End Sub

    <Fact>
    Public Sub ReceiptHeaderIsSavedMarkedAndDeleted()
        F.Clear("EPrintReceiptTransactionDetail")
        ' Under de-DE the amounts must still be written with a point, and the apostrophe in the
        ' receipt number must be escaped.
        F.WithCommaDecimals(Sub() POSEJournalSQL.SaveReceiptInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1, 3, "'2024-03-15 12:00:00'", "'2024-03-15'", "R'01", 2,
                                                              100.5D, 10D, 6.08D, 86.87D, 5D, 0.35D, 95.5D, 8, "NOW()"))
        Dim sql As String = "SELECT ReceiptNumber, TotalItem, TotalPrice, GrandTotalPrice, ReceiptDocType, DATE_FORMAT(SaleDate, '%Y-%m-%d'), " &
                            "NoOfReprintBill, IsVoidReceipt, HasFullTaxInvoice, HasRedeemReceipt FROM EPrintReceiptTransactionDetail"
        ' A new header starts with no reprints and with the void, full-tax and redeem flags all 0.
        Assert.Equal({"R'01|2.0000|100.5000|95.5000|8|2024-03-15|0|0|0|0"}, F.Rows(sql))
        POSEJournalSQL.UpdateNoOfReprintBillInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1, 2, "NOW()")
        POSEJournalSQL.UpdateVoidReceiptInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1, 1, "NOW()")
        POSEJournalSQL.UpdateHasFullTaxInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1, 1, "NOW()")
        POSEJournalSQL.UpdateHasPTTRedeemReceiptInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1, 1, "NOW()")
        ' Each update sets only its own column; the saved totals are unchanged.
        Assert.Equal({"R'01|2.0000|100.5000|95.5000|8|2024-03-15|2|1|1|1"}, F.Rows(sql))
        POSEJournalSQL.DeleteReceiptInEReceiptTransactionDetail(F.Db, F.Cnn, 10, 1)
        Assert.Empty(F.Rows(sql))
    End Sub

    <Fact>
    Public Sub FullTaxCopyIsSavedMarkedAndDeleted()
        F.Clear("EPrintFullTaxInvoiceDetail")
        F.WithCommaDecimals(Sub() POSEJournalSQL.SaveReceiptInEReceiptFullTaxDetail(F.Db, F.Cnn, 4, 1, 3, "'2024-03-15'", "FT01", 100D, 0D, 6.54D, 93.46D, 0D, 0D, 100D, 6.54D, 1, "NOW()"))
        Dim sql As String = "SELECT FullTaxInvoiceReceiptNumber, TotalSalePrice, PaymentVAT, NoOfReprintBill, FullTaxStatus FROM EPrintFullTaxInvoiceDetail"
        Assert.Equal({"FT01|100.0000|6.5400|0|1"}, F.Rows(sql))
        POSEJournalSQL.UpdateFullTaxStatusInEReceiptFullTaxDetail(F.Db, F.Cnn, 4, 1, 99, "NOW()")
        POSEJournalSQL.UpdateNoOfReprintBillInEReceiptFullTaxDetail(F.Db, F.Cnn, 4, 1, 3, "NOW()")
        ' The status and the reprint count take the values passed, 99 and 3.
        Assert.Equal({"FT01|100.0000|6.5400|3|99"}, F.Rows(sql))
        POSEJournalSQL.DeleteFullTaxInEReceiptFullTaxDetail(F.Db, F.Cnn, 4, 1)
        Assert.Empty(F.Rows(sql))
    End Sub
End Class

<Collection("db")>
Public Class PromotionAndDiscountTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    Private Shared Function Names(ByVal dt As DataTable) As String()
        ' Each row is shown as ordering number, name and discount with at most two decimals, so
        ' 20.00 reads as 20.
        Return dt.AsEnumerable().Select(Function(r) CStr(r("OrderingNo") & " " & r("PromotionPriceName") & " " & CDec(r("DiscountPrice")).ToString("0.##"))).ToArray()
    End Function

    ''' <summary>Bill 10 (split from bill 9) with all five kinds, in the Front or the final tables.</summary>
    Private Sub FillBill(ByVal front As Boolean)
        ' The suffix switches between the Front and final tables. Per-line discounts go to
        ' OrderDetailPriceCalculateTemp for Front and to OrderDiscountDetail otherwise.
        Dim sfx As String = If(front, "Front", "")
        F.Clear("OrderTransaction" & sfx, "OrderDetail" & sfx, "PromotionPriceGroup", "VoucherDetail", "PayByVoucher" & sfx,
                If(front, "OrderDetailPriceCalculateTemp", "OrderDiscountDetail"))
        For Each g In {New With {.ID = 1, .N = "Member", .T = 3}, New With {.ID = 2, .N = "Staff", .T = 4}, New With {.ID = 3, .N = "Coupon", .T = 7},
                       New With {.ID = 4, .N = "Gift", .T = 6}, New With {.ID = 5, .N = "Buy2", .T = 2}, New With {.ID = 6, .N = "Buy3", .T = 1}}
            F.Insert("PromotionPriceGroup", "PriceGroupID", g.ID, "PromotionPriceName", g.N, "TypeID", g.T)
        Next
        ' Bill 10's header names group 1 as its member price and group 2 as its staff price.
        F.Insert("OrderTransaction" & sfx, "TransactionID", 10, "ComputerID", 1, "MemberPriceGroupID", 1, "StaffPriceGroupID", 2)
        F.Insert("VoucherDetail", "VoucherTypeID", 20, "TypeID", 4)
        F.Insert("VoucherDetail", "VoucherTypeID", 21, "TypeID", 5)
        ' The two uses of group 3 add up to 15 + 5 = 20, shown as Coupon 20. Group 4's single 50
        ' becomes Gift 50.
        F.Insert("PayByVoucher" & sfx, "TransactionID", 10, "ComputerID", 1, "PriceGroupID", 3, "VoucherTypeID", 20, "UsedAmount", 15)
        F.Insert("PayByVoucher" & sfx, "TransactionID", 10, "ComputerID", 1, "PriceGroupID", 3, "VoucherTypeID", 20, "UsedAmount", 5)
        F.Insert("PayByVoucher" & sfx, "TransactionID", 10, "ComputerID", 1, "PriceGroupID", 4, "VoucherTypeID", 21, "UsedAmount", 50)
        For Each od In {New With {.ID = 1, .P = 5, .S = 1, .D = 12}, New With {.ID = 2, .P = 5, .S = 5, .D = 8}, New With {.ID = 3, .P = 6, .S = 1, .D = 4},
                        New With {.ID = 4, .P = 6, .S = 3, .D = 100}}
            ' The lines sit on bill 9, the bill that was split. Buy2 lines carry discounts of 12
            ' and 8, and Buy3 lines carry 4 and 100.
            F.Insert("OrderDetail" & sfx, "TransactionID", 9, "ComputerID", 1, "OrderDetailID", od.ID, "PromotionNPriceID", od.P, "OrderStatusID", od.S)
            F.Insert(If(front, "OrderDetailPriceCalculateTemp", "OrderDiscountDetail"), "TransactionID", 9, "ComputerID", 1,
                     If(front, "OrderID", "OrderDetailID"), od.ID, "PricePromotionDiscount", od.D)
        Next
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub PromotionNamesOfABillInDisplayOrder(ByVal front As Boolean)
        FillBill(front)
        ' Buy2 is 12 + 8 = 20, which includes the status 5 line. Buy3 is only 4, because the
        ' status 3 line with 100 is left out. Member and staff show 0.
        Dim all As String() = {"1 Gift 50", "2 Buy3 4", "2 Buy2 20", "3 Member 0", "4 Staff 0", "5 Coupon 20"}
        Assert.Equal(all, Names(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForSplitTransaction(F.Db, F.Cnn, 9, 1, 10, "1", "", front)))
        Assert.Equal(all, Names(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForDisplaySummary(F.Db, F.Cnn, 9, 1, 10, 1, "", front, True, True, True, True, True)))
        Assert.Equal({"2 Buy2 12", "3 Member 0"}, Names(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForDisplaySummary(F.Db, F.Cnn, 9, 1, 10, 1, "1", front, True, True, False, False, False)))
        ' The fourth flag alone gives only the coupon row.
        Assert.Equal({"5 Coupon 20"}, Names(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForDisplaySummary(F.Db, F.Cnn, 9, 1, 10, 1, "", front, False, False, False, True, False)))
        Assert.Equal(0, POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForDisplaySummary(F.Db, F.Cnn, 9, 1, 10, 1, "", front, False, False, False, False, False).Rows.Count)
        ' A normal bill reads its own lines: bill 10 has no N-price lines.
        Assert.Equal({"1 Gift 50", "3 Member 0", "4 Staff 0", "5 Coupon 20"}, Names(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderTransactionForNormalTransaction(F.Db, F.Cnn, 10, 1, front)))
    End Sub

    <Fact>
    Public Sub PerPromotionDiscountLines()
        F.Clear("OrderPromotionDiscountDetailFront", "DepositOrderPromotionDiscountDetail", "PromotionPriceGroup")
        F.Insert("PromotionPriceGroup", "PriceGroupID", 5, "PromotionPriceName", "Buy2", "TypeID", 2)
        For Each t As String In {"OrderPromotionDiscountDetailFront", "DepositOrderPromotionDiscountDetail"}
            F.Insert(t, "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 1, "PriceGroupID", 5, "CalculateOrder", 2, "DiscountPrice", 3)
            F.Insert(t, "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 2, "PriceGroupID", 5, "CalculateOrder", 2, "DiscountPrice", 4)
            F.Insert(t, "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 2, "PriceGroupID", 0, "CalculateOrder", 1, "OtherPercentDiscount", 10, "DiscountPrice", 9)
        Next
        Dim lines As Func(Of DataTable, String()) = Function(dt) dt.AsEnumerable().Select(Function(r) r("PromotionPriceName").ToString() & " " & CDec(r("DiscountPrice")).ToString("0")).ToArray()
        ' The line without a price group shows an empty name with its 9. The two Buy2 lines sum to
        ' 3 + 4 = 7.
        Assert.Equal({" 9", "Buy2 7"}, lines(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderPromotionDetailForDisplaySummary(F.Db, F.Cnn, 10, 1, "", True)))
        Assert.Equal({"Buy2 3"}, lines(POSManagePriceAndDiscountSQL.GetPromotionNameInOrderPromotionDetailForDisplaySummary(F.Db, F.Cnn, 10, 1, "1", True)))
        Assert.Equal({" 9", "Buy2 7"}, lines(POSManagePriceAndDiscountSQL.GetPromotionNameInDepositOrderPromotionDetailForDisplaySummary(F.Db, F.Cnn, 10, 1, "")))
    End Sub

    <Fact>
    Public Sub CalculatedPricesAreCleared()
        F.Clear("OrderDetailPriceCalculateTemp")
        For i As Integer = 1 To 3
            F.Insert("OrderDetailPriceCalculateTemp", "TransactionID", 10, "ComputerID", 1, "OrderID", i)
        Next
        F.Insert("OrderDetailPriceCalculateTemp", "TransactionID", 11, "ComputerID", 1, "OrderID", 1)
        ' The "2" filter removes only order 2 of bill 10 and returns the count.
        Assert.Equal(1, POSManagePriceAndDiscountSQL.DeleteCalculatePrice(F.Db, F.Cnn, 10, 1, "2"))
        ' Without a filter, bill 10's other two rows are removed and bill 11's row stays.
        Assert.Equal(2, POSManagePriceAndDiscountSQL.DeleteCalculatePrice(F.Db, F.Cnn, 10, 1))
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' The transaction overload deletes bill 11's row, and the rollback restores it, so one
            ' row remains.
            Assert.Equal(1, POSManagePriceAndDiscountSQL.DeleteCalculatePrice(F.Db, F.Cnn, trans, 11, 1))
            trans.Rollback()
        End Using
        Assert.Equal(1L, F.Scalar("SELECT COUNT(*) FROM OrderDetailPriceCalculateTemp"))
    End Sub

    <Fact>
    Public Sub UndoingAVoucherUseCountsDownThenDeletes()
        F.Clear("Vouchers")
        F.Insert("Vouchers", "VoucherID", 1, "VoucherTypeID", 2, "ComputerID", 3, "Used", 2)
        ' The 4 does not match the voucher's ComputerID 3, so nothing changes.
        Assert.Equal(0, POSManagePriceAndDiscountSQL.DeleteUseVoucherCoupon(F.Db, F.Cnn, 2, 1, 4))
        ' A matching call lowers Used from 2 to 1.
        Assert.Equal(1, POSManagePriceAndDiscountSQL.DeleteUseVoucherCoupon(F.Db, F.Cnn, 2, 1, 3))
        Assert.Equal(1, CInt(F.Scalar("SELECT Used FROM Vouchers")))
        ' At Used 1 the row is deleted instead of dropping to 0.
        Assert.Equal(1, POSManagePriceAndDiscountSQL.DeleteUseVoucherCoupon(F.Db, F.Cnn, 2, 1, 3))
        Assert.Equal(0L, F.Scalar("SELECT COUNT(*) FROM Vouchers"))
    End Sub
End Class
