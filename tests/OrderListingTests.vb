''' <summary>
''' Tests how POSManageTransaction lists bill lines for open, closed and deposit bills, for returns
''' and for buffets. The constructor clears the order, deposit, link, product and sale-mode tables
''' and seeds three sale modes and five products. Because xUnit builds a new instance for every
''' test, that reset runs before each one. Each test inserts order lines and turns the returned rows
''' into strings with Lines, which makes order and parent/child nesting easy to compare. Several
''' tests also check that no temporary table named with the passed number 9 is left after the call.
''' </summary>
<Collection("db")>
Public Class OrderListingTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
        F.Clear("OrderDetailFront", "OrderDetail", "DepositOrderDetail", "OrderProductSetLinkDetailFront", "OrderSpaProductSetLinkDetail", "DepositOrderProductSetLinkDetail",
                "OrderCommentLinkFront", "DepositOrderCommentDetailLink", "Products", "SaleMode", "PromotionPriceGroup", "OrderReturnProductLinkTemp", "ProductBuffetSetting")
        F.Insert("SaleMode", "SaleModeID", 1, "SaleModeName", "Eat in")
        ' Sale mode 2 has a prefix, so its lines are named "(T)Tea"; modes 1 and 4 have none.
        F.Insert("SaleMode", "SaleModeID", 2, "SaleModeName", "Take away", "PositionPrefix", 1, "PrefixText", "(T)")
        F.Insert("SaleMode", "SaleModeID", 4, "SaleModeName", "Deposit")
        For Each p In {New With {.ID = 1, .N = "Tea", .N1 = "ชา"}, New With {.ID = 2, .N = "Set A", .N1 = ""}, New With {.ID = 3, .N = "Size L", .N1 = ""},
                       New With {.ID = 4, .N = "Less sugar", .N1 = ""}, New With {.ID = 5, .N = "Coffee", .N1 = ""}}
            ' Only Tea has a ProductName1, and every product can be returned.
            F.Insert("Products", "ProductID", p.ID, "ProductCode", "P" & p.ID, "ProductName", p.N, "ProductName1", p.N1, "CanReturnProduct", 1)
        Next
    End Sub

    ''' <summary>Bill 10 on computer 1: tea, a set with one child, a comment on the tea, open food and a take-away tea.</summary>
    Private Sub FillBill(ByVal table As String, ByVal setLinks As String)
        For Each od In {New With {.ID = 1, .P = 1, .T = 0, .M = 1}, New With {.ID = 2, .P = 2, .T = 1, .M = 1}, New With {.ID = 3, .P = 3, .T = 14, .M = 1},
                        New With {.ID = 4, .P = 4, .T = 14, .M = 1}, New With {.ID = 5, .P = 0, .T = 0, .M = 2}, New With {.ID = 6, .P = 1, .T = 0, .M = 2}}
            F.Insert(table, "TransactionID", 10, "ComputerID", 1, "OrderDetailID", od.ID, "ProductID", od.P, "ProductSetType", od.T, "SaleMode", od.M,
                     "Amount", 1, "Price", 20, "OrderStatusID", 1, "OtherFoodName", If(od.P = 0, "Fried rice", ""))
        Next
        ' The set-link table is a parameter because open bills and closed bills keep their set
        ' links in different tables; the comment link always goes to OrderCommentLinkFront.
        F.Insert(setLinks, "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 3, "OrderLinkID", 2, "ProductID", 3)
        F.Insert("OrderCommentLinkFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 4, "CommentForOrderID", 1)
    End Sub

    Private Shared Function Lines(ByVal dt As DataTable) As String()
        ' The two flag digits are IsParent and IsComment, so "10:4 Less sugar 01 1" is a comment
        ' line linked to order 1.
        Return dt.AsEnumerable().Select(Function(r) CStr(r("TransactionID") & ":" & r("OrderID") & " " & r("ProductName") & " " & r("IsParent") & r("IsComment") & " " & r("OrderLinkID"))).ToArray()
    End Function

    <Fact>
    Public Sub OneBillsLinesInDisplayOrder()
        FillBill("OrderDetailFront", "OrderProductSetLinkDetailFront")
        ' Deleted lines, product and open food, are not listed.
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 7, "ProductID", 5, "SaleMode", 1, "Amount", 1, "OrderStatusID", 1, "Deleted", 1)
        F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 8, "ProductID", 0, "SaleMode", 1, "Amount", 1, "OrderStatusID", 1, "OtherFoodName", "Soup", "Deleted", 1)
        ' Deleted lines are dropped. Parents come newest first, 6, 5, 2, 1, and each child or
        ' comment sits right after the line it links to.
        Dim normal As String() = {"10:6 (T)Tea 00 0", "10:5 Fried rice 00 0", "10:2 Set A 10 0", "10:3 Size L 00 2", "10:1 Tea 00 0", "10:4 Less sugar 01 1"}
        Assert.Equal(normal, Lines(POSManageTransaction.GetCurrentOrderDetail(F.Db, F.Cnn, 10, 1, 9)))
        ' With True the parents run oldest first, still followed by their children and comments.
        Assert.Equal({"10:1 Tea 00 0", "10:4 Less sugar 01 1", "10:2 Set A 10 0", "10:3 Size L 00 2", "10:5 Fried rice 00 0", "10:6 (T)Tea 00 0"},
                     Lines(POSManageTransaction.GetCurrentOrderDetail(F.Db, F.Cnn, 10, 1, "", 9, True, 0)))
        ' Language "1" uses ProductName1 for Tea, while Less sugar, which has no ProductName1,
        ' keeps ProductName. The last argument 1 narrows the list to order 1 and its comment.
        Assert.Equal({"10:1 ชา 00 0", "10:4 Less sugar 01 1"}, Lines(POSManageTransaction.GetCurrentOrderDetail(F.Db, F.Cnn, 10, 1, "1", 9, False, 1)))
        ' The LIKE pattern confirms that no CurrentOrder9 temporary table is left behind.
        Assert.False(POSUtilSQL.IsTableExist(F.Db, F.Cnn, "CurrentOrder9%"))
        ' A closed bill reads OrderDetail and its set links.
        F.Clear("OrderDetailFront", "OrderCommentLinkFront")
        FillBill("OrderDetail", "OrderSpaProductSetLinkDetail")
        F.Clear("OrderCommentLinkFront")
        Assert.Equal({"10:6 (T)Tea 00 0", "10:5 Fried rice 00 0", "10:2 Set A 10 0", "10:3 Size L 00 2", "10:1 Tea 00 0"},
                     Lines(POSManageTransaction.GetCurrentOrderDetailFromCompleteTransaction(F.Db, F.Cnn, 10, 1, "", 9, False)))
    End Sub

    <Fact>
    Public Sub EverySetParentTypeNestsItsChildren()
        ' Parent types 6 and 7 and the open-food own set (type -3) each get one type 14 child,
        ' linked to the line just before it.
        For Each od In {New With {.ID = 1, .P = 2, .T = 6}, New With {.ID = 2, .P = 3, .T = 14}, New With {.ID = 3, .P = 2, .T = 7}, New With {.ID = 4, .P = 3, .T = 14},
                        New With {.ID = 5, .P = 0, .T = -3}, New With {.ID = 6, .P = 3, .T = 14}}
            F.Insert("OrderDetailFront", "TransactionID", 12, "ComputerID", 1, "OrderDetailID", od.ID, "ProductID", od.P, "ProductSetType", od.T, "SaleMode", 1,
                     "Amount", 1, "OrderStatusID", 1, "OtherFoodName", If(od.P = 0, "Own set", ""))
            If od.T = 14 Then F.Insert("OrderProductSetLinkDetailFront", "TransactionID", 12, "ComputerID", 1, "OrderDetailID", od.ID, "OrderLinkID", od.ID - 1, "ProductID", 3)
        Next
        ' Each child follows its own parent, and the newest parent comes first, as in the normal
        ' bill.
        Assert.Equal({"12:5 Own set 10 0", "12:6 Size L 00 5", "12:3 Set A 10 0", "12:4 Size L 00 3", "12:1 Set A 10 0", "12:2 Size L 00 1"},
                     Lines(POSManageTransaction.GetCurrentOrderDetail(F.Db, F.Cnn, 12, 1, 9)))
    End Sub

    <Fact>
    Public Sub DepositBillLines()
        For Each od In {New With {.ID = 1, .P = 1, .T = 0}, New With {.ID = 2, .P = 2, .T = 1}, New With {.ID = 3, .P = 3, .T = 14}}
            F.Insert("DepositOrderDetail", "TransactionID", 10, "ComputerID", 1, "DepositOrderID", od.ID, "ProductID", od.P, "ProductSetType", od.T, "Amount", 2, "Price", 5, "TotalRetailPrice", 10)
            F.Insert("DepositOrderDetail", "TransactionID", 11, "ComputerID", 1, "DepositOrderID", od.ID, "ProductID", od.P, "ProductSetType", od.T, "Amount", 1, "Price", 5, "TotalRetailPrice", 5)
        Next
        F.Insert("DepositOrderProductSetLinkDetail", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 3, "OrderLinkID", 2, "ProductID", 3)
        Dim deposit As DataTable = POSManageTransaction.GetDepositOrderDetail(F.Db, F.Cnn, 10, 1, 9)
        ' Child 3 nests under its parent as in open bills.
        Assert.Equal({"10:2 Set A 10 0", "10:3 Size L 00 2", "10:1 Tea 00 0"}, Lines(deposit))
        ' A RetailPrice of 5 matches Price 5 and also TotalRetailPrice 10 divided by Amount 2.
        Assert.Equal(5D, CDec(deposit.Rows(0)("RetailPrice")))
        ' Bill 11's child has no set link and is not listed. Both sides are sorted because the
        ' order across bills is not asserted.
        Assert.Equal({"11:2 Set A 10 0", "11:1 Tea 00 0", "10:2 Set A 10 0", "10:3 Size L 00 2", "10:1 Tea 00 0"}.OrderBy(Function(s) s),
                     Lines(POSManageTransaction.GetGroupOfDepositTransactionOrderDetail(F.Db, F.Cnn, {10, 11}, {1, 1}, 9)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub SeveralBillsKeepTheirOwnCommentsAndSetChildren()
        FillBill("OrderDetailFront", "OrderProductSetLinkDetailFront")
        ' Bill 11 has Coffee and a set parent with no children, so the set and comment links of
        ' bill 10 must not leak into it.
        F.Insert("OrderDetailFront", "TransactionID", 11, "ComputerID", 1, "OrderDetailID", 1, "ProductID", 5, "SaleMode", 1, "Amount", 1, "OrderStatusID", 1)
        F.Insert("OrderDetailFront", "TransactionID", 11, "ComputerID", 1, "OrderDetailID", 2, "ProductID", 2, "ProductSetType", 1, "SaleMode", 1, "Amount", 1, "OrderStatusID", 1)
        ' The transaction and computer arrays are matched by position, so {10, 11} with {1, 1}
        ' means bills 10 and 11 on computer 1.
        Dim group As String() = Lines(POSManageTransaction.GetGroupOfTransactionOrderDetail(F.Db, F.Cnn, {10, 11}, {1, 1}, 0, 9))
        ' Each bill's lines stay together and in the single-bill order, with bill 10 keeping its
        ' own comment and set child.
        Assert.Equal({"10:6 (T)Tea 00 0", "10:5 Fried rice 00 0", "10:2 Set A 10 0", "10:3 Size L 00 2", "10:1 Tea 00 0", "10:4 Less sugar 01 1",
                      "11:2 Set A 10 0", "11:1 Coffee 00 0"}, group)
        Assert.False(POSUtilSQL.IsTableExist(F.Db, F.Cnn, "SelectTransactionForOrder9"))
    End Sub

    <Fact>
    Public Sub WhatCanStillBeReturned()
        F.Clear("OrderCommentLinkFront")
        For Each od In {New With {.ID = 1, .P = 1, .A = 3D, .S = 1}, New With {.ID = 2, .P = 1, .A = -1D, .S = 1}, New With {.ID = 3, .P = 0, .A = 2D, .S = 1},
                        New With {.ID = 4, .P = 5, .A = 2.5D, .S = 1}, New With {.ID = 5, .P = 5, .A = -2.5D, .S = 3}}
            F.Insert("OrderDetail", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", od.ID, "ProductID", od.P, "Amount", od.A, "SaleMode", 1,
                     "OrderStatusID", od.S, "OtherFoodName", If(od.P = 0, "Fried rice", ""))
        Next
        ' Line 4 carries a return comment, so it is offered on its own; line 5 (status 3) returned it.
        F.Insert("OrderCommentLinkFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 9, "CommentForOrderID", 4, "ProductSetType", 15)
        F.Insert("OrderReturnProductLinkTemp", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", 5, "ReturnFromOrderDetailID", 4)
        Dim returns As DataTable = Nothing
        Dim offered As DataTable = Nothing
        ' The returns table is passed ByRef and filled alongside the offered lines.
        F.WithCommaDecimals(Sub() offered = POSManageTransaction.GetOrderForReturn(F.Db, F.Cnn, 10, 1, 9, False, returns))
        Assert.Equal({"Coffee|0.0000|4", "Fried rice|2.0000|0", "Tea|2.0000|0"},
                     offered.AsEnumerable().Select(Function(r) CStr(r("ProductName") & "|" & r("TotalAmount") & "|" & r("OrderIDHasComment"))))
        Assert.Equal({"5|-2.5000|4", "2|-1.0000|0"}, returns.AsEnumerable().Select(Function(r) CStr(r("OrderDetailID") & "|" & r("ReturnAmount") & "|" & r("ReturnFromOrderDetailID"))))
        Assert.False(POSUtilSQL.IsTableExist(F.Db, F.Cnn, "ReturnOrderDetailTemp9"))
    End Sub

    <Fact>
    Public Sub BuffetFiguresAndCopyOrderLines()
        For Each od In {New With {.ID = 1, .P = 1, .A = 2, .S = 1}, New With {.ID = 2, .P = 1, .A = 1, .S = 2}, New With {.ID = 3, .P = 5, .A = 3, .S = 1}, New With {.ID = 4, .P = 2, .A = 1, .S = 3}}
            F.Insert("OrderDetailFront", "TransactionID", 10, "ComputerID", 1, "OrderDetailID", od.ID, "ProductID", od.P, "Amount", od.A, "OrderStatusID", od.S, "SaleMode", 2, "Price", 10 * od.ID)
        Next
        ' Without any ProductBuffetSetting rows the call returns the fallback of 120.
        Assert.Equal(120, POSManageTransaction.GetMinBuffetTimeInEachBuffetProduct(F.Db, F.Cnn, 10, 1, "1, 2", 120, True))
        F.Insert("ProductBuffetSetting", "ProductBuffetID", 1, "ProductBuffetTime", 90, "ExtentProductID", 2)
        F.Insert("ProductBuffetSetting", "ProductBuffetID", 5, "ProductBuffetTime", 60, "ExtentProductID", 5)
        ' With both settings, "1, 2" gives 60, "2" gives 90, and "1" with False gives the fallback
        ' of 120.
        Assert.Equal(60, POSManageTransaction.GetMinBuffetTimeInEachBuffetProduct(F.Db, F.Cnn, 10, 1, "1, 2", 120, True))
        Assert.Equal(90, POSManageTransaction.GetMinBuffetTimeInEachBuffetProduct(F.Db, F.Cnn, 10, 1, "2", 120, True))
        Assert.Equal(120, POSManageTransaction.GetMinBuffetTimeInEachBuffetProduct(F.Db, F.Cnn, 10, 1, "1", 120, False))
        Assert.Equal(6, POSManageTransaction.GetAllBuffetProductAmountInOrder(F.Db, F.Cnn, 10, 1, "1, 2"))
        Assert.Equal({"1|3.0000"}, POSManageTransaction.GetBuffetProductInOrder(F.Db, F.Cnn, 10, 1, "1, 2").AsEnumerable().Select(Function(r) CStr(r("ProductBuffetID") & "|" & r("TotalAmount"))))
        ' Names carry the take-away prefix "(T)", and Tea sums to 3 across its two lines.
        Assert.Equal({"(T)Coffee|3.0000", "(T)Tea|3.0000"}, POSManageTransaction.ListBuffetProductNameInOrderDetail(F.Db, F.Cnn, 10, 1, True, 0).AsEnumerable().Select(Function(r) CStr(r("ProductName") & "|" & r("Amount"))))
        Assert.Equal({"1|3.0000|1|20.0000", "5|3.0000|3|30.0000"}, POSManageTransaction.GetOrderProductForCopyOrderTo(F.Db, F.Cnn, 10, 1).AsEnumerable().
                     Select(Function(r) CStr(r("ProductID") & "|" & r("TotalAmount") & "|" & r("MinOrderDetailID") & "|" & r("Price"))).OrderBy(Function(s) s))
    End Sub
End Class
