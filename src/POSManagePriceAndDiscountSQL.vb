' Builds MySQL query text for listing the promotions, price groups and voucher discounts on a
' transaction, and for removing price calculation rows and voucher uses, then runs it through
' dbUtil.List or dbUtil.sqlExecute on the caller's connection. Most order queries pick live tables
' or their Front/temp counterparts from isTempTable and join PromotionPriceGroup to get promotion
' names. In the summary queries each UNION branch carries an OrderingNo, so rows sort as voucher
' and gift card (1), N-price (2), member (3), staff (4) and coupon (5), then by TypeID. Optional
' order filters are comma-separated ID lists placed in an IN clause, and an empty string means no
' filter. Option Strict Off permits the implicit conversions and late-bound comparisons used
' below.
Option Strict Off

Public Class POSManagePriceAndDiscountSQL
    ''' <summary>
    ''' Same UNION as ListPromotionNameInOrderTransaction, but each branch is added only when its
    ''' flag is set. N-price rows come from the original transaction, and the other rows come from
    ''' the split transaction.
    ''' </summary>
    Public Shared Function GetPromotionNameInOrderTransactionForDisplaySummary(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal originalTransID As Integer, ByVal originalTransComID As Integer, ByVal splitTransID As Integer, ByVal splitTransComID As Integer, ByVal groupOfOriginalOrderID As String, ByVal isTempTable As Boolean, ByVal hasNPriceDiscount As Boolean, ByVal hasMemberDiscount As Boolean, ByVal hasStaffDiscount As Boolean, ByVal hasCouponDiscount As Boolean, ByVal hasVoucherDiscount As Boolean) As System.Data.DataTable
        ' With every flag false there is no branch, and the SQL would be only the ORDER BY clause.
        ' An empty DataTable with no columns is returned and no query runs.
        If hasMemberDiscount = False And hasStaffDiscount = False And hasCouponDiscount = False And hasVoucherDiscount = False And hasNPriceDiscount = False Then Return New DataTable
        Dim orderDetailTableName As String
        Dim transTableName As String
        Dim discountDetailTableName As String
        Dim voucherTableName As String
        Dim orderDetailForeignKeyName As String
        ' Temp mode reads the Front tables and OrderDetailPriceCalculateTemp, which links to order
        ' lines through OrderID. Live mode reads OrderDiscountDetail, which links through
        ' OrderDetailID.
        If isTempTable = True Then
            transTableName = "OrderTransactionFront"
            orderDetailTableName = "OrderDetailFront"
            discountDetailTableName = "OrderDetailPriceCalculateTemp"
            voucherTableName = "PayByVoucherFront"
            orderDetailForeignKeyName = "OrderID"
        Else
            transTableName = "OrderTransaction"
            orderDetailTableName = "OrderDetail"
            discountDetailTableName = "OrderDiscountDetail"
            voucherTableName = "PayByVoucher"
            orderDetailForeignKeyName = "OrderDetailID"
        End If
        Dim orderIDCondition As String
        ' A value such as "12,15" becomes " AND od.OrderDetailID IN (12,15) ". It narrows only the
        ' N-price branch, because only that branch uses the od alias.
        If groupOfOriginalOrderID = "" Then
            orderIDCondition = " "
        Else
            orderIDCondition = " AND od.OrderDetailID IN (" & groupOfOriginalOrderID & ") "
        End If
        Dim sql As String = ""
        ' Member and staff rows name the price group stored on the transaction header. The header
        ' holds no amount, so DiscountPrice is a literal 0.0, and a zero group ID yields no row.
        If hasMemberDiscount = True Then
            sql = "Select 3 as OrderingNo, pp.PromotionPriceName, pp.TypeID, 0.0 as DiscountPrice From " & transTableName & " ot, PromotionPriceGroup pp Where ot.MemberPriceGroupID = pp.PriceGroupID AND ot.MemberPriceGroupID <> 0 AND  ot.TransactionID = " & splitTransID & " AND ot.ComputerID = " & splitTransComID
        End If

        If hasStaffDiscount = True Then
            ' UNION goes only between branches, so the first branch added needs no prefix. UNION
            ' also removes duplicate result rows.
            If sql <> "" Then
                sql = sql & " UNION "
            End If
            sql = sql & "Select 4 as OrderingNo, pp.PromotionPriceName, pp.TypeID, 0.0 as DiscountPrice From " & transTableName & " ot, PromotionPriceGroup pp Where ot.StaffPriceGroupID = pp.PriceGroupID AND ot.StaffPriceGroupID <> 0 AND  ot.TransactionID = " & splitTransID & " AND ot.ComputerID = " & splitTransComID
        End If
        'Discount by Voucher ---> 3 cases (Coupon, Gift Card, and Voucher)
        'Coupon
        If hasCouponDiscount = True Then
            If sql <> "" Then
                sql = sql & " UNION "
            End If
            ' Coupons are voucher types whose VoucherDetail.TypeID is 4. UsedAmount is summed per
            ' promotion name and type.
            sql = sql & "Select 5 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(UsedAmount) as DiscountPrice From VoucherDetail vd, " & voucherTableName & " pv, PromotionPriceGroup pp Where pv.PriceGroupID = pp.PriceGroupID AND pv.VoucherTypeID = vd.VoucherTypeID AND vd.TypeID = 4 AND  pv.TransactionID = " & splitTransID & " AND pv.ComputerID = " & splitTransComID & " Group by pp.PromotionPriceName, pp.TypeID "
        End If
        'Gift Card And Voucher
        If hasVoucherDiscount = True Then
            If sql <> "" Then
                sql = sql & " UNION "
            End If
            ' Gift card and voucher payments (VoucherDetail.TypeID 5) get OrderingNo 1, so they
            ' sort to the top.
            sql = sql & "Select 1 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(UsedAmount) as DiscountPrice From VoucherDetail vd, " & voucherTableName & " pv, PromotionPriceGroup pp Where pv.PriceGroupID = pp.PriceGroupID AND pv.VoucherTypeID = vd.VoucherTypeID AND vd.TypeID = 5 AND  pv.TransactionID = " & splitTransID & " AND pv.ComputerID = " & splitTransComID & " Group by pp.PromotionPriceName, pp.TypeID "
        End If
        If hasNPriceDiscount = True Then
            If sql <> "" Then
                sql = sql & " UNION "
            End If
            ' Sums PricePromotionDiscount over the original transaction's lines with OrderStatusID
            ' 1 or 5 that carry a nonzero PromotionNPriceID, grouped per promotion.
            sql = sql & "Select 2 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(PricePromotionDiscount) as DiscountPrice From " & orderDetailTableName & " od, " & discountDetailTableName & " odd, PromotionPriceGroup pp Where od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND  od.OrderDetailID = odd." & orderDetailForeignKeyName & " AND od.TransactionID = " & originalTransID & " AND  od.ComputerID = " & originalTransComID & orderIDCondition & " AND  od.OrderStatusID IN (1,5)" & _
                        " AND od.PromotionNPriceID = pp.PriceGroupID AND od.PromotionNPriceID <> 0 Group by pp.PromotionPriceName, pp.TypeID "
        End If

        ' This ORDER BY applies to the combined UNION result, not to the last branch.
        sql = sql & " Order by OrderingNo, TypeID "
        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Deposit orders have no temp-table choice. With the LEFT OUTER JOIN, a detail row with no
    ''' matching price group is still listed, but PromotionPriceName, AmountType and PromoTypeID
    ''' come back NULL. Rows are summed per calculation order and percent, then ordered by
    ''' CalculateOrder and OtherPercentDiscount.
    ''' </summary>
    Public Shared Function GetPromotionNameInDepositOrderPromotionDetailForDisplaySummary(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal groupOfOrderID As String) As System.Data.DataTable
        Dim orderIDCondition As String
        If groupOfOrderID = "" Then
            orderIDCondition = " "
        Else
            orderIDCondition = " AND opd.OrderDetailID IN (" & groupOfOrderID & ") "
        End If
        Dim sql As String = ""

        sql = "Select pp.PromotionPriceName, opd.PriceGroupID, opd.TypeID, opd.OtherPercentDiscount, opd.CalculateOrder, pp.AmountType, Sum(DiscountPrice) as DiscountPrice, pp.TypeID as PromoTypeID From DepositOrderPromotionDiscountDetail opd LEFT OUTER JOIN PromotionPriceGroup pp ON  opd.PriceGroupID = pp.PriceGroupID " & _
        "Where opd.TransactionID = " & transID & " AND opd.ComputerID = " & transComID & orderIDCondition & " Group By pp.PromotionPriceName, opd.TypeID, opd.OtherPercentDiscount, opd.CalculateOrder, pp.PriceGroupID, pp.AmountType, pp.TypeID Order by opd.CalculateOrder, opd.OtherPercentDiscount "
        Return dbUtil.List(sql, objCnn)
    End Function

    ''' <summary>
    ''' Same grouping and ordering as the deposit query, read from the live or Front promotion
    ''' detail table chosen by isTempTable.
    ''' </summary>
    Public Shared Function GetPromotionNameInOrderPromotionDetailForDisplaySummary(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal groupOfOrderID As String, ByVal isTempTable As Boolean) As System.Data.DataTable
        Dim promotionDetailTableName As String
        If isTempTable = True Then
            promotionDetailTableName = "OrderPromotionDiscountDetailFront"
        Else
            promotionDetailTableName = "OrderPromotionDiscountDetail"
        End If
        Dim orderIDCondition As String
        If groupOfOrderID = "" Then
            orderIDCondition = " "
        Else
            orderIDCondition = " AND opd.OrderDetailID IN (" & groupOfOrderID & ") "
        End If
        Dim sql As String = ""

        ' PromoTypeID is the promotion group's own TypeID. It is kept apart from opd.TypeID
        ' because both are selected.
        sql = "Select pp.PromotionPriceName, opd.PriceGroupID, opd.TypeID, opd.OtherPercentDiscount, opd.CalculateOrder, pp.AmountType, Sum(DiscountPrice) as DiscountPrice, pp.TypeID as PromoTypeID From " & promotionDetailTableName & " opd LEFT OUTER JOIN PromotionPriceGroup pp ON  opd.PriceGroupID = pp.PriceGroupID " & _
        " LEFT OUTER JOIN PromotionLevels pl ON pl.SubPriceGroupID = pp.PriceGroupID " & _
        "Where opd.TransactionID = " & transID & " AND opd.ComputerID = " & transComID & orderIDCondition & " Group By pp.PromotionPriceName, opd.TypeID, opd.OtherPercentDiscount, opd.CalculateOrder, pp.PriceGroupID, pp.AmountType, pp.TypeID Order by opd.CalculateOrder, opd.OtherPercentDiscount "
        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Passes one transaction as both the original and the split and applies no order filter, so
    ''' all five branches read the same transaction.
    ''' </summary>
    Public Shared Function GetPromotionNameInOrderTransactionForNormalTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isTempTable As Boolean) As System.Data.DataTable
        Return ListPromotionNameInOrderTransaction(dbUtil, objCnn, transID, transComID, transID, transComID, "", isTempTable)
    End Function

    ''' <summary>
    ''' N-price rows come from the original transaction limited to groupOfOriginalOrderID. Member,
    ''' staff, coupon and voucher rows come from the split transaction. splitTransComID is declared
    ''' as String here and is implicitly converted to the Integer parameter.
    ''' </summary>
    Public Shared Function GetPromotionNameInOrderTransactionForSplitTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal originalTransID As Integer, ByVal originalTransComID As Integer, ByVal splitTransID As Integer, ByVal splitTransComID As String, ByVal groupOfOriginalOrderID As String, ByVal isTempTable As Boolean) As System.Data.DataTable
        Return ListPromotionNameInOrderTransaction(dbUtil, objCnn, originalTransID, originalTransComID, splitTransID, splitTransComID, groupOfOriginalOrderID, isTempTable)
    End Function

    ''' <summary>
    ''' Always unions all five branches. Branches with no data add no rows, so the result may be
    ''' empty but still has columns.
    ''' </summary>
    Private Shared Function ListPromotionNameInOrderTransaction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal originalTransID As Integer, ByVal originalTransComID As Integer, ByVal splitTransID As Integer, ByVal splitTransComID As Integer, ByVal groupOfOriginalOrderID As String, ByVal isTempTable As Boolean) As System.Data.DataTable
        Dim orderDetailTableName As String
        Dim transTableName As String
        Dim discountDetailTableName As String
        Dim voucherTableName As String
        Dim orderDetailForeignKeyName As String
        If isTempTable = True Then
            transTableName = "OrderTransactionFront"
            orderDetailTableName = "OrderDetailFront"
            discountDetailTableName = "OrderDetailPriceCalculateTemp"
            voucherTableName = "PayByVoucherFront"
            orderDetailForeignKeyName = "OrderID"
        Else
            transTableName = "OrderTransaction"
            orderDetailTableName = "OrderDetail"
            discountDetailTableName = "OrderDiscountDetail"
            voucherTableName = "PayByVoucher"
            orderDetailForeignKeyName = "OrderDetailID"
        End If

		' Filters only the N-price branch on od.OrderDetailID. An empty string leaves the branch
		' unfiltered.
		Dim orderIDCondition As String
		If groupOfOriginalOrderID = "" Then
			orderIDCondition = " "
		Else
			orderIDCondition = " AND od.OrderDetailID IN (" & groupOfOriginalOrderID & ") "
		End If

		Dim sql As String
		' The member and staff branches key on splitTransID and splitTransComID and return a zero
		' DiscountPrice, because only the group name is shown.
		sql = "Select 3 as OrderingNo, pp.PromotionPriceName, pp.TypeID, 0.0000 as DiscountPrice From " & transTableName & " ot, PromotionPriceGroup pp Where ot.MemberPriceGroupID = pp.PriceGroupID AND ot.MemberPriceGroupID <> 0 AND  ot.TransactionID = " & splitTransID & " AND ot.ComputerID = " & splitTransComID
		sql = sql & " UNION Select 4 as OrderingNo, pp.PromotionPriceName, pp.TypeID, 0.0000 as DiscountPrice From " & transTableName & " ot, PromotionPriceGroup pp Where ot.StaffPriceGroupID = pp.PriceGroupID AND ot.StaffPriceGroupID <> 0 AND  ot.TransactionID = " & splitTransID & " AND ot.ComputerID = " & splitTransComID
        'Discount by Voucher ---> 3 cases (Coupon, Gift Card, and Voucher)
        'Coupon
		sql = sql & " UNION Select 5 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(UsedAmount) as DiscountPrice From VoucherDetail vd, " & voucherTableName & " pv, PromotionPriceGroup pp Where pv.PriceGroupID = pp.PriceGroupID AND pv.VoucherTypeID = vd.VoucherTypeID AND vd.TypeID = 4 AND  pv.TransactionID = " & splitTransID & " AND pv.ComputerID = " & splitTransComID & " Group by pp.PromotionPriceName, pp.TypeID "
        'Gift Card And Voucher
		sql = sql & " UNION Select 1 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(UsedAmount) as DiscountPrice From VoucherDetail vd, " & voucherTableName & " pv, PromotionPriceGroup pp Where pv.PriceGroupID = pp.PriceGroupID AND pv.VoucherTypeID = vd.VoucherTypeID AND vd.TypeID = 5 AND  pv.TransactionID = " & splitTransID & " AND pv.ComputerID = " & splitTransComID & " Group by pp.PromotionPriceName, pp.TypeID "
		' Only this branch uses originalTransID and originalTransComID, joining order lines to
		' their discount rows by the table-specific foreign key chosen above.
		sql = sql & " UNION Select 2 as OrderingNo, pp.PromotionPriceName, pp.TypeID, Sum(PricePromotionDiscount) as DiscountPrice From " & orderDetailTableName & " od, " & discountDetailTableName & " odd, PromotionPriceGroup pp Where od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND  od.OrderDetailID = odd." & orderDetailForeignKeyName & " AND od.TransactionID = " & originalTransID & " AND  od.ComputerID = " & originalTransComID & orderIDCondition & " AND  od.OrderStatusID IN (1,5)" & _
					" AND od.PromotionNPriceID = pp.PriceGroupID AND od.PromotionNPriceID <> 0 Group by pp.PromotionPriceName, pp.TypeID "
		sql = sql & " Order by OrderingNo, TypeID "
        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Removes every OrderDetailPriceCalculateTemp row of the transaction by passing an empty order
    ''' filter.
    ''' </summary>
    Public Shared Function DeleteCalculatePrice(ByVal dbutil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Integer
        Return DeleteCalculatePrice(dbutil, objCnn, transID, transComID, "")
    End Function
    Public Shared Function DeleteCalculatePrice(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal strOrderID As String) As Integer
        Dim sql As String = "Delete From OrderDetailPriceCalculateTemp Where TransactionID = " & transID & " AND ComputerID = " & transComID
        ' strOrderID is a comma-separated list matched against the OrderID column, for example
        ' "7,9" deletes only those two lines' rows.
        If (strOrderID <> "") Then
            sql = sql & " AND OrderID IN (" & strOrderID & ") "
        End If
        ' Returns dbUtil.sqlExecute's result unchanged.
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function
    ''' <summary>
    ''' Runs on objTrans, so the delete commits or rolls back with the caller's other statements. No
    ''' order filter is offered.
    ''' </summary>
    Public Shared Function DeleteCalculatePrice(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal transID As Integer, ByVal transComID As Integer) As Integer
        Dim sql As String = "Delete From OrderDetailPriceCalculateTemp Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function
    ''' <summary>
    ''' Undoes one use of a voucher or coupon, matched by voucher ID, type and computer ID. The row
    ''' is deleted when it was used at most once; otherwise its Used count is decremented.
    ''' </summary>
    Public Shared Function DeleteUseVoucherCoupon(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal voucherTypeID As Integer, ByVal voucherID As Integer, ByVal comID As Integer) As Integer
        Dim sql As String
        sql = "Select Used From Vouchers Where VoucherID = " & voucherID & " AND VoucherTypeID = " & voucherTypeID & " AND  ComputerID = " & comID
        Dim row As DataTable = dbUtil.List(sql, objCnn)
        ' No matching voucher means nothing is executed and 0 is returned.
        If row.Rows.Count = 0 Then
            Return 0
        End If
        ' For example, Used = 1 deletes the row, while Used = 3 becomes 2 and UpdateDate is set to
        ' the current time formatted for MySQL. Under Option Strict Off the column value is
        ' compared late-bound.
        If row.Rows(0)("Used") <= 1 Then
            sql = "Delete From Vouchers Where  VoucherID = " & voucherID & " AND VoucherTypeID = " & voucherTypeID & " AND  ComputerID = " & comID
        ElseIf row.Rows(0)("Used") > 1 Then
            sql = "Update Vouchers Set Used = Used - 1 , UpdateDate = " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(Now) _
            & " Where VoucherID = " & voucherID & " AND VoucherTypeID = " & voucherTypeID & " AND  ComputerID = " & comID
        End If
        ' Runs whichever DELETE or UPDATE was chosen and returns sqlExecute's result.
        Return dbUtil.sqlExecute(sql, objCnn)
    End Function
End Class
