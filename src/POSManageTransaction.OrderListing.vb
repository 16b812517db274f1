' Builds the display list of one transaction's order lines, or of several transactions at once,
' from the front, final or deposit order tables. ListCurrentOrderDetail first reads the top-level
' lines, then, for each one in turn, the comments attached to it and, for set parents, their child
' items and the comments on those children. Each row passes through StringForCurrentOrderDetail,
' which fills the StringBuilders in sbSQL, and those are inserted into a scratch table named
' CurrentOrder plus a per-call suffix. A final query joins that scratch table back to the order
' table for amounts, prices and promotion data, sorts by the requested order, and drops the table
' before returning. ToOrderIDListForInClause normalizes the caller's comma-separated order ids
' before they are placed into an IN clause.
Imports POSMySQL
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil
Imports POSDBSQLFront.POSUtilSQL

Partial Public Class POSManageTransaction

    'Begin Retrieval of information of Transaction
    Private Shared Function ListCurrentOrderDetail(ByVal dbUtil As POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal groupOfOrderID As String, ByVal isFromGroupTransaction As Boolean, ByVal orderByType As Integer, ByVal fromTempTable As Boolean, ByVal fromDepositOrderTable As Boolean, ByVal langIDForProductName As Integer, ByVal langIDForProductScreenName As Integer, ByVal dtProductNameField As DataTable, ByVal posComID As Integer) As DataTable
        ' Holds the top-level lines during the build loop, then is reused for the final joined
        ' result that the function returns.
        Dim dtSelect As DataTable
        Dim dtSelectComment As DataTable
        ' Reused three times: for the OrderGroupID column probe, and for each set parent's child
        ' rows inside the loop.
        Dim dtProductTemp As DataTable
        ' i walks the top-level rows, l walks the comments or children of the current row, and k
        ' counts sub-ordering numbers from 1 within one top-level row.
        Dim i, k, l As Integer
        ' Set to 0 before the loop and handed, together with sbSQL, to every
        ' StringForCurrentOrderDetail call.
        Dim j As Integer
        Dim drSelectedCommentOrderDetail() As DataRow

        ' Starts as a single empty builder; the insert loop below walks whatever builders the
        ' array holds once the build loop ends.
        Dim sbSQL(0) As System.Text.StringBuilder
        sbSQL(0) = New System.Text.StringBuilder
        Dim productsSetType As Object
        ' One ordering number per top-level row, shared by that row's comments and set children,
        ' because it only advances after the row's whole block is written.
        Dim serialNo As Integer = 0

        ' Reused for every statement this function sends to the database.
        Dim strSQL As String
        Dim orderGroupIDField As String

        Dim orderIDCondition As String
        Dim orderTable As String
        Dim comboOrderTable As String
        Dim commentTable As String
        Dim productNameField As String
        Dim productScreenNameField As String
        Dim topLevelSetTypes As String

        ' 1 when the current top-level row's set type marks it as a set whose children must be
        ' read, else 0.
        Dim isParent As Integer
        ' The suffix is the POS computer id plus the time to the millisecond. For example,
        ' computer 3 at 14:05:09.123 gives "3_140509123" and the table CurrentOrder3_140509123.
        ' Group queries join SelectTransactionForOrder<posComID>, the table the group callers
        ' create, which lists the TransactionID and ComputerID pairs to read.
        Dim tableNameSuffix As String = posComID & "_" & Format(Now, "HHmmssfff")

        ' The final SELECT asks for an OrderGroupID column only when OrderDetailFront has one; the
        ' probe always inspects OrderDetailFront, even when the lines come from OrderDetail.
        ' Deposit lines always get the constant 0.
        If fromDepositOrderTable = False Then
            strSQL = "Show Fields From OrderDetailFront Where Field = 'OrderGroupID' "
            dtProductTemp = dbUtil.List(strSQL, objCnn)
            If dtProductTemp.Rows.Count = 0 Then
                orderGroupIDField = ", 0 as OrderGroupID "
            Else
                orderGroupIDField = ", od.OrderGroupID "
            End If
        Else
            orderGroupIDField = ", 0 as OrderGroupID "
        End If

        ' Language 0 and 2 use the base ProductName. Any other id n picks ProductName<n>, and If()
        ' falls back to ProductName when it is empty or NULL. For example, 3 yields
        ' If((p.ProductName3 = '' OR p.ProductName3 IS NULL), p.ProductName, p.ProductName3).
        Select Case langIDForProductName
            Case 0, 2
                productNameField = "p.ProductName"
            Case 1
                productNameField = "If ((p.ProductName1 = '' OR p.ProductName1 IS NULL), p.ProductName, p.ProductName1) "
            Case Else
                productNameField = "If ((p.ProductName" & langIDForProductName & " = '' OR p.ProductName" & langIDForProductName & " IS NULL), p.ProductName, p.ProductName" & langIDForProductName & ") "
        End Select

        ' Builds a fragment ending in ", " so it fits between "ProductName," and s.PositionPrefix
        ' in every SELECT below. It always supplies the four columns ProductScreenName and
        ' ProductName1 to 3, which the scratch table expects.
        productScreenNameField = ""
        Select Case langIDForProductScreenName
            Case 0, 2
                productScreenNameField &= "p.ProductName as ProductScreenName, "
            Case 1
                productScreenNameField &= "If ((p.ProductName1 = '' OR p.ProductName1 IS NULL), p.ProductName, p.ProductName1) as ProductScreenName, "
            Case Else
                productScreenNameField &= "If ((p.ProductName" & langIDForProductScreenName & " = '' OR p.ProductName" & langIDForProductScreenName & " IS NULL), p.ProductName, p.ProductName" & langIDForProductScreenName & ") as ProductScreenName, "
        End Select
        ' A ProductNameN column missing from dtProductNameField is filled from p.ProductName under
        ' the same alias, so the Products query never names a column that does not exist.
        If IsFieldNameExist(dtProductNameField, "ProductName1") = True Then
            productScreenNameField &= "p.ProductName1, "
        Else
            productScreenNameField &= "p.ProductName as ProductName1, "
        End If

        If IsFieldNameExist(dtProductNameField, "ProductName2") = True Then
            productScreenNameField &= "p.ProductName2, "
        Else
            productScreenNameField &= "p.ProductName as ProductName2, "
        End If

        If IsFieldNameExist(dtProductNameField, "ProductName3") = True Then
            productScreenNameField &= "p.ProductName3, "
        Else
            productScreenNameField &= "p.ProductName as ProductName3, "
        End If

        ' Only the Products half of each union is filtered by these set types. The ProductID = 0
        ' half takes every set type.
        topLevelSetTypes = "-4,-2, 0, 1, 3, 4, 6, 7, 16"
        ' A leftover table with the same suffix is dropped first, so the insert below starts from
        ' an empty table.
        strSQL = "Drop Table If Exists CurrentOrder" & tableNameSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn)

        ' SplitNo defaults to -1. The insert list names every column, so the default only matters
        ' if a value string leaves it out.
        strSQL = "Create Table If Not Exists CurrentOrder" & tableNameSuffix & " (" &
                                          "TransactionID int NOT NULL, " &
                                          " ComputerID int NOT NULL, " &
                                          "OrderDetailID int NOT NULL, " &
                                          "ProductSetType int NOT NULL, " &
                                          " OrderingNo int NOT NULL, " &
                                          "SubOrderingNo int NOT NULL, " &
                                          "SplitNo int NOT NULL DEFAULT '-1', " &
                                          "ProductCode varchar(50) NULL, " &
                                          " ProductName varchar(100) NULL, " &
                                          "ProductScreenName varchar(100) NULL, " &
                                          "ProductName1 varchar(100) NULL, " &
                                          "ProductName2 varchar(100) NULL, " &
                                          " ProductName3 varchar(100) NULL, " &
                                          " IsParent tinyint NOT NULL, " &
                                          "IsComment tinyint NOT NULL, " &
                                          "OrderLinkID int NOT NULL, " &
                                          "IsCommentRequireAmount tinyint NOT NULL" &
                                        "); "
        dbUtil.sqlExecute(strSQL, objCnn)

        ' An empty id list adds no filter. Otherwise the normalized list restricts either
        ' OrderDetailID or DepositOrderID, depending on which table is read. Only the
        ' single-transaction queries use this condition; the group queries do not add it.
        If groupOfOrderID = "" Then
            orderIDCondition = " "
        Else
            If fromDepositOrderTable = False Then
                orderIDCondition = " AND od.OrderDetailID IN (" + ToOrderIDListForInClause(groupOfOrderID) + ") "
            Else
                orderIDCondition = " AND od.DepositOrderID IN (" + ToOrderIDListForInClause(groupOfOrderID) + ") "
            End If
        End If

        ' Chooses the line table and the set-link table. Front tables are used when fromTempTable
        ' is set, final tables otherwise, and deposit tables override both.
        If fromDepositOrderTable = False Then
            If fromTempTable = True Then
                orderTable = "OrderDetailFront"
                comboOrderTable = "OrderProductSetLinkDetailFront"
                commentTable = "OrderCommentLinkFront"
            Else
                orderTable = "OrderDetail"
                comboOrderTable = "OrderSpaProductSetLinkDetail"
                commentTable = "DepositOrderCommentDetailLink"
            End If
        Else
            orderTable = "DepositOrderDetail"
            comboOrderTable = "DepositOrderProductSetLinkDetail"
            commentTable = "DepositOrderCommentDetailLink"
        End If

        If isFromGroupTransaction = False Then
            If fromDepositOrderTable = False Then
                strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, p.ProductCode, " &
                          productNameField & " as ProductName, " &
                          productScreenNameField &
                          " s.PositionPrefix, s.PrefixText " &
                          "From " & orderTable & " od, Products p, SaleMode s " &
                          "Where od.ProductSetType IN (" & topLevelSetTypes & ") AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & orderIDCondition &
                          " AND " &
                          " od.ProductID = p.ProductID AND od.ProductID <> 0 AND od.Deleted = 0 AND s.SaleModeID = od.SaleMode " &
                          " UNION " &
                          "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, '' as ProductCode, od.OtherFoodName as ProductName, " &
                          " od.OtherFoodName as ProductScreenName, od.OtherFoodName as ProductName1, od.OtherFoodName as ProductName2, od.OtherFoodName as ProductName3, " &
                          " 0 as PositionPrefix, '' as PrefixText " &
                          "From " & orderTable & " od " &
                          "Where od.Deleted = 0 AND od.ProductID = 0 AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & orderIDCondition &
                          " Order by TransactionID, ComputerID, OrderDetailID DESC "
            Else
                ' Deposit lines expose DepositOrderID as OrderDetailID, so the rest of the
                ' function can treat them like ordinary lines. They have no Deleted filter and
                ' always use sale mode 4, and free-text lines take ProductName from
                ' OtherProductName but the other names from OtherFoodName.
                strSQL = "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, p.ProductCode, " &
                          productNameField & " as ProductName, " &
                          productScreenNameField &
                          " s.PositionPrefix, s.PrefixText " &
                          "From " & orderTable & " od, Products p, SaleMode s " &
                          "Where od.ProductSetType IN (" & topLevelSetTypes & ") AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & orderIDCondition &
                          " AND " &
                          " od.ProductID = p.ProductID AND od.ProductID <> 0 AND s.SaleModeID = 4 " &
                          " UNION " &
                          "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, '' as ProductCode, od.OtherProductName as ProductName, " &
                          " od.OtherFoodName as ProductScreenName, od.OtherFoodName as ProductName1, od.OtherFoodName as ProductName2, od.OtherFoodName as ProductName3, " &
                          " 0 as PositionPrefix, '' as PrefixText " &
                          "From " & orderTable & " od " &
                          "Where od.ProductID = 0 AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & orderIDCondition &
                          " Order by TransactionID, ComputerID, OrderDetailID DESC "
            End If
            dtSelect = dbUtil.List(strSQL, objCnn)

            If fromDepositOrderTable = False Then
                ' Reads every non-zero comment link of the transaction at once, from
                ' OrderDetailFront and OrderCommentLinkFront by name. The loop later picks each
                ' line's comments out in memory by CommentForOrderID.
                strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, p.ProductCode, " &
                          productNameField & " as ProductName, " &
                          productScreenNameField &
                          " oc.CommentForOrderID, s.PositionPrefix, s.PrefixText, p.RequireAddAmountForProduct " &
                          "From OrderDetailFront od, Products p, OrderCommentLinkFront oc, SaleMode s " &
                          "Where " &
                          "od.OrderDetailID = oc.OrderDetailID AND " &
                          " od.TransactionID = oc.TransactionID AND od.ComputerID = oc.ComputerID AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID &
                          " AND " &
                          " od.ProductID = p.ProductID AND od.Deleted = 0 AND oc.CommentForOrderID <> 0 AND " &
                          " s.SaleModeID = od.SaleMode" &
                          " Order by od.TransactionID, od.ComputerID, oc.CommentForOrderID DESC "
            Else
                ' Deposit comments join DepositOrderCommentDetailLink on DepositOrderID and also
                ' use sale mode 4.
                strSQL = "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, p.ProductCode, " &
                          productNameField & " as ProductName, " &
                          productScreenNameField &
                          " oc.CommentForOrderID, s.PositionPrefix, s.PrefixText, p.RequireAddAmountForProduct " &
                          "From DepositOrderDetail od, Products p, DepositOrderCommentDetailLink oc, SaleMode s " &
                          "Where " &
                          "od.DepositOrderID = oc.OrderDetailID AND " &
                          " od.TransactionID = oc.TransactionID AND od.ComputerID = oc.ComputerID AND " &
                          " od.TransactionID = " & transID & " AND od.ComputerID = " & transComID &
                          " AND " &
                          " od.ProductID = p.ProductID AND oc.CommentForOrderID <> 0 AND " &
                          " s.SaleModeID = 4" &
                          " Order by od.TransactionID, od.ComputerID, oc.CommentForOrderID DESC "
            End If
            ' Can hold zero rows, in which case the loop skips every comment lookup.
            dtSelectComment = dbUtil.List(strSQL, objCnn)
        Else
            If fromDepositOrderTable = False Then
                ' Group form: instead of one transaction id, it joins
                ' SelectTransactionForOrder<posComID> and returns lines of every listed
                ' TransactionID and ComputerID pair, sorted so that each transaction's lines stay
                ' together.
                strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, p.ProductCode, " &
                        productNameField & " as ProductName, " &
                        productScreenNameField &
                        " s.PositionPrefix, s.PrefixText " &
                        "From SelectTransactionForOrder" & posComID & " ot, " & orderTable & " od, Products p, SaleMode s " &
                        "Where od.ProductSetType IN (" & topLevelSetTypes & ") AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " &
                        " od.ProductID = p.ProductID AND od.ProductID <> 0 AND od.Deleted = 0 AND s.SaleModeID = od.SaleMode " &
                        " UNION " &
                        "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, '' as ProductCode, od.OtherFoodName as ProductName, " &
                        " od.OtherFoodName as ProductScreenName, od.OtherFoodName as ProductName1, od.OtherFoodName as ProductName2, od.OtherFoodName as ProductName3, " &
                        " 0 as PositionPrefix, '' as PrefixText " &
                        "From SelectTransactionForOrder" & posComID & " ot, " & orderTable & " od " &
                        "Where od.Deleted = 0 AND" &
                        " od.ProductID = 0 AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID" &
                        " Order by TransactionID, ComputerID, OrderDetailID DESC "
            Else
                ' Deposit group form, with the same aliasing and fixed sale mode 4 as the
                ' single-transaction deposit query.
                strSQL = "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, p.ProductCode, " &
                        productNameField & " as ProductName, " &
                        productScreenNameField &
                        " s.PositionPrefix, s.PrefixText " &
                        "From SelectTransactionForOrder" & posComID & " ot, " & orderTable & " od, Products p, SaleMode s " &
                        "Where od.ProductSetType IN (" & topLevelSetTypes & ") AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " &
                        " od.ProductID = p.ProductID AND od.ProductID <> 0 AND s.SaleModeID = 4 " &
                        " UNION " &
                        "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, '' as ProductCode, od.OtherProductName as ProductName, " &
                        " od.OtherFoodName as ProductScreenName, od.OtherFoodName as ProductName1, od.OtherFoodName as ProductName2, od.OtherFoodName as ProductName3, " &
                        " 0 as PositionPrefix, '' as PrefixText " &
                        "From SelectTransactionForOrder" & posComID & " ot, " & orderTable & " od " &
                        "Where od.ProductID = 0 AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID" &
                        " Order by TransactionID, ComputerID, OrderDetailID DESC "
            End If
            ' Lines from several transactions arrive sorted by TransactionID and ComputerID first,
            ' so serialNo numbers them transaction by transaction.
            dtSelect = dbUtil.List(strSQL, objCnn)

            If fromDepositOrderTable = False Then
                ' Group comment query: like the single-transaction version, it reads the Front
                ' tables by name, restricted to the pairs in SelectTransactionForOrder<posComID>.
                strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID, od.ProductSetType, p.ProductCode, " &
                        productNameField & " as ProductName, " &
                        productScreenNameField &
                        " oc.CommentForOrderID, s.PositionPrefix, s.PrefixText, p.RequireAddAmountForProduct " &
                        "From SelectTransactionForOrder" & posComID & " ot, OrderDetailFront od, Products p, OrderCommentLinkFront oc, SaleMode s " &
                        "Where " &
                        "od.OrderDetailID = oc.OrderDetailID AND " &
                        " od.TransactionID = oc.TransactionID AND od.ComputerID = oc.ComputerID AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " &
                        " od.ProductID = p.ProductID AND od.Deleted = 0 AND oc.CommentForOrderID <> 0 AND " &
                        " s.SaleModeID = od.SaleMode Order by od.TransactionID, od.ComputerID, oc.CommentForOrderID DESC "
            Else
                ' Deposit group comments, joined on DepositOrderID with sale mode 4.
                strSQL = "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderDetailID, od.ProductSetType, p.ProductCode, " &
                        productNameField & " as ProductName, " &
                        productScreenNameField &
                        " oc.CommentForOrderID, s.PositionPrefix, s.PrefixText, p.RequireAddAmountForProduct " &
                        "From SelectTransactionForOrder" & posComID & " ot, DepositOrderDetail od, Products p, DepositOrderCommentDetailLink oc, SaleMode s " &
                        "Where " &
                        "od.DepositOrderID = oc.OrderDetailID AND " &
                        " od.TransactionID = oc.TransactionID AND od.ComputerID = oc.ComputerID AND " &
                        " od.TransactionID = ot.TransactionID AND od.ComputerID = ot.ComputerID AND " &
                        " od.ProductID = p.ProductID AND oc.CommentForOrderID <> 0 AND " &
                        " s.SaleModeID = 4 Order by od.TransactionID, od.ComputerID, oc.CommentForOrderID DESC "
            End If
            ' As in the single-transaction case, this can be empty, which skips all comment
            ' matching in the loop.
            dtSelectComment = dbUtil.List(strSQL, objCnn)
        End If

        ' Each of the five name columns of both lists goes through SetProductNameBySaleMode with
        ' the PrefixText column, before any value reaches the scratch table.
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelect, "ProductName", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelectComment, "ProductName", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelect, "ProductScreenName", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelectComment, "ProductScreenName", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelect, "ProductName1", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelectComment, "ProductName1", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelect, "ProductName2", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelectComment, "ProductName2", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelect, "ProductName3", "PrefixText")
        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtSelectComment, "ProductName3", "PrefixText")

        j = 0

        ' dtSelect is already in the order from the query, so the value of i decides each row's
        ' serialNo.
        For i = 0 To dtSelect.Rows.Count - 1
            productsSetType = dtSelect.Rows(i).Item("ProductSetType")
            ' Types -3, 1, 7 and 6 are treated as set parents whose children are read from
            ' comboOrderTable by OrderLinkID. -3 is not in topLevelSetTypes, so such a row arrives only
            ' through the ProductID = 0 half of the union, which has no set-type filter.
            If productsSetType = -3 OrElse productsSetType = 1 OrElse productsSetType = 7 OrElse productsSetType = 6 Then
                isParent = 1
            Else
                isParent = 0
            End If
            ' A top-level line passes sub-order 0 and link 0. Comments pass 1 after
            ' isParent, together with their RequireAddAmountForProduct and their
            ' CommentForOrderID as the link. Set children pass the parent's OrderDetailID as the
            ' link.
            Call StringForCurrentOrderDetail(dtSelect.Rows(i), serialNo, 0, -1, isParent, 0, 0, 0, j, sbSQL)

            ' Comments match on the line's OrderDetailID and on its TransactionID and ComputerID,
            ' so in a group listing equal detail ids from different transactions do not pick up
            ' each other's comments.
            If dtSelectComment.Rows.Count > 0 Then
                ' The filter is built from values read from the database, so it compares numbers
                ' directly without quoting.
                drSelectedCommentOrderDetail = dtSelectComment.Select("CommentForOrderID = " & dtSelect.Rows(i).Item("OrderDetailID") & " AND TransactionID = " & dtSelect.Rows(i).Item("TransactionID") & " AND ComputerID = " & dtSelect.Rows(i).Item("ComputerID"))
                ' The top-level line itself used sub-order 0, so its comments are numbered 1, 2, 3
                ' in the order dtSelectComment returned them.
                k = 1
                For l = 0 To drSelectedCommentOrderDetail.Length - 1
                    Call StringForCurrentOrderDetail(drSelectedCommentOrderDetail(l), serialNo, k, -1, 0, 1, drSelectedCommentOrderDetail(l).Item("RequireAddAmountForProduct"), drSelectedCommentOrderDetail(l).Item("CommentForOrderID"), j, sbSQL)
                    k += 1
                Next
            End If
            ' Set children are read per parent with their own query, through the link table's
            ' OrderLinkID, which equals the parent's OrderDetailID.
            If isParent = 1 Then
                If isFromGroupTransaction = False Then
                    If fromDepositOrderTable = False Then
                        ' Children are joined back to the order table for their own ProductSetType
                        ' and SaleMode, and sorted by ascending OrderDetailID, the reverse of the
                        ' top-level order.
                        strSQL = "Select osp.TransactionID, osp.ComputerID, osp.OrderDetailID, od.ProductSetType, p.ProductID, p.ProductCode, " &
                                      productNameField & " as ProductName, " &
                                      productScreenNameField &
                                      " s.PositionPrefix, s.PrefixText " &
                                      "From " & comboOrderTable & " osp, " & orderTable & " od, Products p, SaleMode s " &
                                      "Where osp.TransactionID = " & transID & " AND osp.ComputerID = " & transComID & " AND " &
                                      " osp.OrderLinkID = " & dtSelect.Rows(i).Item("OrderDetailID") &
                                      " AND osp.ProductID = p.ProductID AND " &
                                      " osp.TransactionID = od.TransactionID AND osp.ComputerID = od.ComputerID AND osp.OrderDetailID = od.OrderDetailID AND " &
                                      " od.SaleMode = s.SaleModeID " &
                                      "Order by osp.TransactionID, osp.ComputerID, osp.OrderDetailID ASC "
                    Else
                        ' Deposit children match od.DepositOrderID and use sale mode 4.
                        strSQL = "Select osp.TransactionID, osp.ComputerID, osp.OrderDetailID, od.ProductSetType, p.ProductID, p.ProductCode, " &
                                      productNameField & " as ProductName, " &
                                      productScreenNameField &
                                      " s.PositionPrefix, s.PrefixText " &
                                      "From " & comboOrderTable & " osp, " & orderTable & " od, Products p, SaleMode s " &
                                      "Where osp.TransactionID = " & transID & " AND osp.ComputerID = " & transComID & " AND " &
                                      " osp.OrderLinkID = " & dtSelect.Rows(i).Item("OrderDetailID") &
                                      " AND osp.ProductID = p.ProductID AND " &
                                      " osp.TransactionID = od.TransactionID AND osp.ComputerID = od.ComputerID AND osp.OrderDetailID = od.DepositOrderID AND " &
                                      " s.SaleModeID = 4 " &
                                      "Order by osp.TransactionID, osp.ComputerID, osp.OrderDetailID ASC "
                    End If
                Else
                    If fromDepositOrderTable = False Then
                        ' In group mode transID is not used; the parent row's own TransactionID
                        ' and ComputerID pin the children to the correct transaction.
                        strSQL = "Select osp.TransactionID, osp.ComputerID, osp.OrderDetailID, od.ProductSetType, p.ProductID, p.ProductCode, " &
                                  productNameField & " as ProductName, " &
                                  productScreenNameField &
                                  " s.PositionPrefix, s.PrefixText " &
                                  "From SelectTransactionForOrder" & posComID & " ot, " &
                                  comboOrderTable & " osp, " & orderTable & " od, Products p, SaleMode s " &
                                  "Where osp.TransactionID = ot.TransactionID AND osp.ComputerID = ot.ComputerID AND " &
                                  " osp.OrderLinkID = " & dtSelect.Rows(i).Item("OrderDetailID") &
                                  " AND osp.TransactionID = " & dtSelect.Rows(i).Item("TransactionID") & " AND osp.ComputerID = " & dtSelect.Rows(i).Item("ComputerID") &
                                  " AND osp.ProductID = p.ProductID AND " &
                                  " osp.TransactionID = od.TransactionID AND osp.ComputerID = od.ComputerID AND osp.OrderDetailID = od.OrderDetailID AND " &
                                  " od.SaleMode = s.SaleModeID " &
                                  "Order by osp.TransactionID, osp.ComputerID, osp.OrderDetailID ASC "
                    Else
                        strSQL = "Select osp.TransactionID, osp.ComputerID, osp.OrderDetailID, od.ProductSetType, p.ProductID, p.ProductCode, " &
                                  productNameField & " as ProductName, " &
                                  productScreenNameField &
                                  " s.PositionPrefix, s.PrefixText " &
                                  "From SelectTransactionForOrder" & posComID & " ot, " &
                                  comboOrderTable & " osp, " & orderTable & " od, Products p, SaleMode s " &
                                  "Where osp.TransactionID = ot.TransactionID AND osp.ComputerID = ot.ComputerID AND " &
                                  " osp.OrderLinkID = " & dtSelect.Rows(i).Item("OrderDetailID") &
                                  " AND osp.TransactionID = " & dtSelect.Rows(i).Item("TransactionID") & " AND osp.ComputerID = " & dtSelect.Rows(i).Item("ComputerID") &
                                  " AND osp.ProductID = p.ProductID AND " &
                                  " osp.TransactionID = od.TransactionID AND osp.ComputerID = od.ComputerID AND osp.OrderDetailID = od.DepositOrderID AND " &
                                  " s.SaleModeID = 4 " &
                                  "Order by osp.TransactionID, osp.ComputerID, osp.OrderDetailID ASC "
                    End If
                End If

                ' Child names receive the same five SetProductNameBySaleMode passes as the
                ' top-level lists.
                dtProductTemp = dbUtil.List(strSQL, objCnn)
                pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtProductTemp, "ProductName", "PrefixText")
                pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtProductTemp, "ProductScreenName", "PrefixText")
                pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtProductTemp, "ProductName1", "PrefixText")
                pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtProductTemp, "ProductName2", "PrefixText")
                pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(dtProductTemp, "ProductName3", "PrefixText")
                ' k starts again at 1 for children. For a parent with child A, one comment on A,
                ' and child B, they get 1, 2 and 3, after the parent's own comments have already
                ' used 1 onward.
                k = 1

                For l = 0 To dtProductTemp.Rows.Count - 1
                    ' Children carry the parent's OrderDetailID as OrderLinkID and isParent 0,
                    ' even when a child's own set type is in the parent list.
                    Call StringForCurrentOrderDetail(dtProductTemp.Rows(l), serialNo, k, -1, 0, 0, 0, dtSelect.Rows(i).Item("OrderDetailID"), j, sbSQL)
                    k = k + 1
                    ' Comments on a child are written directly after that child and continue the
                    ' same k sequence.
                    If dtSelectComment.Rows.Count > 0 Then
                        drSelectedCommentOrderDetail = dtSelectComment.Select("CommentForOrderID = " & dtProductTemp.Rows(l).Item("OrderDetailID") & " AND TransactionID = " & dtProductTemp.Rows(l).Item("TransactionID") & " AND ComputerID = " & dtProductTemp.Rows(l).Item("ComputerID"))
                        For m As Integer = 0 To drSelectedCommentOrderDetail.Length - 1
                            Call StringForCurrentOrderDetail(drSelectedCommentOrderDetail(m), serialNo, k, -1, 0, 1, drSelectedCommentOrderDetail(m).Item("RequireAddAmountForProduct"), drSelectedCommentOrderDetail(m).Item("CommentForOrderID"), j, sbSQL)

                            k += 1
                        Next
                    End If
                Next
            End If
            ' Advances only after the row's comments and children are written, so they all share
            ' the row's ordering number.
            serialNo += 1
        Next
        ' Builders left empty are skipped, so a transaction with no lines inserts nothing.
        For i = 0 To sbSQL.Length - 1
            strSQL = sbSQL(i).ToString
            If strSQL <> "" Then
                ' Mid keeps all but the last two characters of the accumulated values before they
                ' are appended after VALUES; the column list must match the order
                ' StringForCurrentOrderDetail writes.
                strSQL = "Insert INTO CurrentOrder" + tableNameSuffix + "(TransactionID, ComputerID, OrderDetailID, ProductSetType, OrderingNo, " &
                " SubOrderingNo, SplitNo, ProductCode, ProductName, ProductScreenName, ProductName1, ProductName2, ProductName3, " &
                " IsParent, IsComment, IsCommentRequireAmount, OrderLinkID) VALUES" +
                Mid(strSQL, 1, Len(strSQL) - 2)
                dbUtil.sqlExecute(strSQL, objCnn)
            End If
        Next
        ' Rejoins the scratch rows with the live line table for quantities, prices, status and
        ' flags. TotalPrice is Amount times Price, so 3 at 45 gives 135. The first half needs a
        ' matching PromotionPriceGroup row. The second half takes lines with PromotionNPriceID = 0
        ' and fills zeros, so a line with a non-zero id and no matching group is in neither half.
        If fromDepositOrderTable = False Then
            strSQL = "Select od.TransactionID, od.ComputerID, od.OrderDetailID as OrderID, od.ProductID, co.ProductCode, co.ProductName, " &
              " co.ProductScreenName, co.ProductName1, co.ProductName2, co.ProductName3, " &
              " od.Amount as Amount, od.Price as Price, (od.Amount * od.Price) as TotalPrice, " &
              " od.RetailPrice as RetailPrice, od.OrderStatusID, od.SaleMode, od.HasServiceCharge, " &
              " od.Comment as Comment, od.DiscountAllow as DiscountAllow, od.VATType, od.SubmitOrderDateTime, " &
              " ppg.PriceGroupID as PromotionNPriceID, ppg.AmountType, od.PromotionPriceID, co.ProductSetType, " &
              " co.OrderingNo, co.SubOrderingNo, od.NoPrintBill, od.ProductTotalPriceRoundingType, co.SplitNo, " &
              " co.IsParent, co.IsComment, co.IsCommentRequireAmount, co.OrderLinkID, od.SubRoomID, od.StaffID " & orderGroupIDField &
              "From " & orderTable & " od, PromotionPriceGroup ppg, CurrentOrder" + tableNameSuffix + " co " &
              "Where ppg.PriceGroupID = od.PromotionNPriceID AND od.OrderDetailID = co.OrderDetailID AND " &
              " od.TransactionID = co.TransactionID AND od.ComputerID = co.ComputerID " &
              " UNION " &
              "Select od.TransactionID, od.ComputerID, od.OrderDetailID as OrderID, od.ProductID, co.ProductCode, co.ProductName, " &
              " co.ProductScreenName, co.ProductName1, co.ProductName2, co.ProductName3, " &
              " od.Amount as Amount, od.Price as Price, (od.Amount * od.Price) as TotalPrice, " &
              " od.RetailPrice as RetailPrice, od.OrderStatusID, od.SaleMode, od.HasServiceCharge, " &
              " od.Comment as Comment, od.DiscountAllow as DiscountAllow, od.VATType, od.SubmitOrderDateTime, " &
              " 0 As PromotionNPriceID, 0 As AmountType, od.PromotionPriceID, co.ProductSetType, " &
              " co.OrderingNo, co.SubOrderingNo, od.NoPrintBill, od.ProductTotalPriceRoundingType, co.SplitNo, " &
              " co.IsParent, co.IsComment, co.IsCommentRequireAmount, co.OrderLinkID, od.SubRoomID, od.StaffID " & orderGroupIDField &
              "From " & orderTable & " od, CurrentOrder" + tableNameSuffix + " co " &
              "Where od.OrderDetailID = co.OrderDetailID AND od.PromotionNPriceID = 0 AND " &
              " od.TransactionID = co.TransactionID AND od.ComputerID = co.ComputerID "
        Else
            ' Deposit lines have no unit retail price column, so it is derived as TotalRetailPrice
            ' divided by Amount, for example 150 / 3 = 50. Sale mode, comment, NoPrintBill,
            ' rounding type, sub-room and staff are constants.
            strSQL = "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderID, od.ProductID, co.ProductCode, co.ProductName, " &
            " co.ProductScreenName, co.ProductName1, co.ProductName2, co.ProductName3, " &
            " od.Amount as Amount, od.Price as Price, (od.Amount * od.Price) as TotalPrice, " &
            " od.TotalRetailPrice/ od.Amount as RetailPrice, od.OrderStatusID, 4 as SaleMode, od.HasServiceCharge, " &
            " '' as Comment, od.DiscountAllow as DiscountAllow, od.VATType, od.SubmitOrderDateTime, " &
            " ppg.PriceGroupID as PromotionNPriceID, ppg.AmountType, od.PromotionPriceID, co.ProductSetType, " &
            " co.OrderingNo, co.SubOrderingNo, 0 as NoPrintBill, 0 as ProductTotalPriceRoundingType, co.SplitNo, " &
            " co.IsParent, co.IsComment, co.IsCommentRequireAmount, co.OrderLinkID, 0 as SubRoomID, 0 as StaffID " & orderGroupIDField &
            "From " & orderTable & " od, PromotionPriceGroup ppg, CurrentOrder" + tableNameSuffix + " co " &
            "Where ppg.PriceGroupID = od.PromotionNPriceID AND od.DepositOrderID = co.OrderDetailID AND " &
            " od.TransactionID = co.TransactionID AND od.ComputerID = co.ComputerID " &
            " UNION " &
            "Select od.TransactionID, od.ComputerID, od.DepositOrderID as OrderID, od.ProductID, co.ProductCode, co.ProductName, " &
            " co.ProductScreenName, co.ProductName1, co.ProductName2, co.ProductName3, " &
            " od.Amount as Amount, od.Price as Price, (od.Amount * od.Price) as TotalPrice, " &
            " od.TotalRetailPrice/ od.Amount as RetailPrice, od.OrderStatusID, 4 as SaleMode, od.HasServiceCharge, " &
            " '' as Comment, od.DiscountAllow as DiscountAllow, od.VATType, od.SubmitOrderDateTime, " &
            " 0 As PromotionNPriceID, 0 As AmountType, od.PromotionPriceID, co.ProductSetType, " &
            " co.OrderingNo, co.SubOrderingNo, 0 NoPrintBill, 0 ProductTotalPriceRoundingType, co.SplitNo, " &
            " co.IsParent, co.IsComment, co.IsCommentRequireAmount, co.OrderLinkID, 0 as SubRoomID, 0 as StaffID " & orderGroupIDField &
            "From " & orderTable & " od, CurrentOrder" + tableNameSuffix + " co " &
            "Where od.DepositOrderID = co.OrderDetailID AND od.PromotionNPriceID = 0 AND " &
            " od.TransactionID = co.TransactionID AND od.ComputerID = co.ComputerID "
        End If

        ' The ORDER BY is appended after the union, so it sorts the combined result. Type 2 groups
        ' by split and sub-room first, type 3 shows the newest ordering first, and 1 or any other
        ' value sorts by ascending ordering number. Sub-order is always ascending, so a line's
        ' comments and children stay right under it.
        Select Case orderByType
            Case 1
                strSQL += " Order by OrderingNo ASC, SubOrderingNo "
            Case 2
                strSQL += " Order by SplitNo, SubRoomID, OrderingNo ASC, SubOrderingNo "
            Case 3
                strSQL += " Order By OrderingNo DESC, SubOrderingNo "
            Case Else
                strSQL += " Order by OrderingNo ASC, SubOrderingNo "
        End Select

        dtSelect = dbUtil.List(strSQL, objCnn)

        ' Runs only after the result is in dtSelect, so the returned DataTable does not depend on
        ' the scratch table.
        strSQL = "Drop Table If Exists CurrentOrder" & tableNameSuffix & ";"
        dbUtil.sqlExecute(strSQL, objCnn)
        Return dtSelect
    End Function
    'End Retrieval of information of Transaction

    Private Shared Function ToOrderIDListForInClause(ByVal idList As String) As String
        Dim ids() As String = idList.Split(","c)
        For n As Integer = 0 To ids.Length - 1
            ' AllowLeadingSign alone rejects spaces, so Trim runs first. Invariant culture keeps
            ' the parsed and printed forms the same whatever the machine's regional settings are.
            ids(n) = Integer.Parse(ids(n).Trim(), Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture)
        Next
        ' Every element has been replaced by its parsed form, so the joined string holds nothing
        ' but signed decimal integers and commas.
        Return String.Join(",", ids)
    End Function

End Class
