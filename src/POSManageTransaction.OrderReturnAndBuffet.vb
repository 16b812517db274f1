' Builds and runs MySQL statements for a point-of-sale order: listing order lines, working out
' what can still be returned, buffet amounts and times, finding the open transaction on a table,
' and recording change/return transaction links. The GetCurrentOrderDetail families only fill in
' defaults and pick a status before handing off to ListCurrentOrderDetail. GetOrderForReturn fills
' a per-computer scratch table, adjusts it with earlier returns, reads it back and drops it, so
' its steps must run in that order on one connection. Every statement is built by concatenating
' arguments into SQL text, and decimals are formatted with the invariant culture so the SQL always
' uses '.' as the decimal point. Option Strict Off lets DataRow values be compared and converted
' late-bound, as in GetMinBuffetTimeInEachBuffetProduct.
Option Strict Off
Option Explicit On

Imports pRoMiSeUtil
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Partial Public Class POSManageTransaction


    ''' <summary>
    ''' Shortest overload: no group filter, normal ordering and language 0, which GetOrderForReturn
    ''' treats as the base ProductName column.
    ''' </summary>
    Public Shared Function GetCurrentOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                 ByVal posComID As Integer) As DataTable
        Return GetCurrentOrderDetail(dbUtil, objCnn, transID, transComID, "", posComID, False, 0)
    End Function
    ''' <summary>
    ''' Same defaults as above, except that the caller picks the language used for product names.
    ''' </summary>
    Public Shared Function GetCurrentOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                 ByVal langIDForProductName As Integer, ByVal posComID As Integer) As DataTable
        Return GetCurrentOrderDetail(dbUtil, objCnn, transID, transComID, "", posComID, False, langIDForProductName)
    End Function
    Public Shared Function GetCurrentOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                ByVal groupOfOrderID As String, ByVal posComID As Integer, ByVal isReverseOrdering As Boolean, _
                                                ByVal langIDForProductName As Integer) As DataTable
        ' Reads the Products table info once here and passes it down, so the full overload can be
        ' called repeatedly with a cached table; the one language id serves for both product name
        ' and screen name.
        Dim dtProductNameField As DataTable = POSUtilSQL.GetTableInfo(dbUtil, objCnn, "Products")
        Return GetCurrentOrderDetail(dbUtil, objCnn, transID, transComID, groupOfOrderID, posComID, isReverseOrdering, langIDForProductName, langIDForProductName, dtProductNameField)
    End Function
    Public Shared Function GetCurrentOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                 ByVal groupOfOrderID As String, ByVal posComID As Integer, ByVal isReverseOrdering As Boolean, _
                                                 ByVal langIDForProductName As Integer, ByVal langIDForProductScreenName As Integer, _
                                                 ByVal dtProductNameField As DataTable) As DataTable
        ' Only the status argument and the eighth flag to ListCurrentOrderDetail vary between this
        ' overload and GetCurrentOrderDetailFromCompleteTransaction's full overload; this one
        ' passes True.
        Dim orderStatusID As Integer
        ' Reverse ordering passes ReturnStatus, which ListCurrentOrderDetail takes as its sort
        ' order: the same lines come back with OrderingNo descending.
        If isReverseOrdering Then
            orderStatusID = ProductOrderStatus.ReturnStatus
        Else
            orderStatusID = ProductOrderStatus.NormalStatus
        End If
        Return ListCurrentOrderDetail(dbUtil, objCnn, transID, transComID, groupOfOrderID, False, _
                                        orderStatusID, True, False, langIDForProductName, langIDForProductScreenName, dtProductNameField, posComID)
    End Function

    Public Shared Function GetCurrentOrderDetailFromCompleteTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                          ByVal groupOfOrderID As String, ByVal posComID As Integer, _
                                                          ByVal isReverseOrdering As Boolean) As DataTable
        ' Language 0 is passed for the product name, matching the short GetCurrentOrderDetail
        ' overload.
        Return GetCurrentOrderDetailFromCompleteTransaction(dbUtil, objCnn, transID, transComID, _
                  groupOfOrderID, posComID, isReverseOrdering, 0)
    End Function

    Public Shared Function GetCurrentOrderDetailFromCompleteTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                          ByVal groupOfOrderID As String, ByVal posComID As Integer, _
                                                          ByVal isReverseOrdering As Boolean, _
                                                          ByVal langIDForProductName As Integer) As DataTable
        ' As in GetCurrentOrderDetail, the Products table info is loaded once and the same
        ' language id is used for both name arguments.
        Dim dtProductNameField As DataTable = POSUtilSQL.GetTableInfo(dbUtil, objCnn, "Products")
        Return GetCurrentOrderDetailFromCompleteTransaction(dbUtil, objCnn, transID, transComID, _
                  groupOfOrderID, posComID, isReverseOrdering, langIDForProductName, langIDForProductName, dtProductNameField)
    End Function
    Public Shared Function GetCurrentOrderDetailFromCompleteTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                          ByVal groupOfOrderID As String, ByVal posComID As Integer, _
                                                          ByVal isReverseOrdering As Boolean, _
                                                          ByVal langIDForProductName As Integer, _
                                                          ByVal langIDForProductScreenName As Integer, ByVal dtProductNameField As DataTable) As DataTable
        ' Picks the status exactly as GetCurrentOrderDetail does.
        Dim orderStatusID As Integer
        If isReverseOrdering Then
            orderStatusID = ProductOrderStatus.ReturnStatus
        Else
            orderStatusID = ProductOrderStatus.NormalStatus
        End If
        ' The eighth argument is False here, where GetCurrentOrderDetail passes True; every other
        ' argument is forwarded the same way.
        Return ListCurrentOrderDetail(dbUtil, objCnn, transID, transComID, groupOfOrderID, False, _
                                        orderStatusID, False, False, langIDForProductName, langIDForProductScreenName, dtProductNameField, posComID)
    End Function

    Public Shared Function GetOrderForReturn(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal transID As Integer, ByVal transComID As Integer, ByVal posComID As Integer, _
                                            ByVal isTempTable As Boolean, _
                                            ByRef dtCurrentReturnProduct As DataTable) As DataTable
        ' Delegates with language 0, so product names come from p.ProductName with no per-language
        ' fallback.
        Return GetOrderForReturn(dbUtil, objCnn, transID, transComID, posComID, isTempTable, 0, dtCurrentReturnProduct)
    End Function

    Public Shared Function GetOrderForReturn(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal transID As Integer, ByVal transComID As Integer, ByVal posComID As Integer, _
                                            ByVal isTempTable As Boolean, _
                                            ByVal langIDForProductName As Integer, _
                                            ByRef dtCurrentReturnProduct As DataTable) As DataTable
        ' Returns one row per returnable product, holding its remaining amount, and fills
        ' dtCurrentReturnProduct with the negative-amount lines already entered against those
        ' products.
        Dim sqlStr, productNameSQL As String
        Dim productSetTypeInString, orderIDCommentInString As String
        Dim subRoomIDForSale As String
        Dim i As Integer
        Dim dtOrderCommentID, dtReturnOrderDetail As DataTable
        ' Languages 0 and 2 read p.ProductName directly; any other id N reads p.ProductNameN and
        ' falls back to p.ProductName when it is empty or NULL. For id 3 this gives If
        ' ((p.ProductName3 = '' OR p.ProductName3 IS NULL), p.ProductName, p.ProductName3).
        Select Case langIDForProductName
            Case 0, 2
                productNameSQL = "p.ProductName"
            Case Else
                Dim fieldName As String = "p.ProductName" & langIDForProductName
                productNameSQL = "If ((" & fieldName & " = '' OR " & fieldName & " IS NULL), p.ProductName, " & fieldName & ") "
        End Select
        ' Order lines listed in OrderCommentLinkFront under CommentForReturnProduct are handled
        ' one by one later instead of being summed with the rest; in temp-table mode no such lines
        ' are looked up.
        If isTempTable = False Then
            sqlStr = "Select * From OrderCommentLinkFront Where TransactionID = " & _
                     transID & " AND ComputerID = " & transComID & " AND  ProductSetType = " & _
                     CStr(ProductSetType.CommentForReturnProduct)
            dtOrderCommentID = dbUtil.List(sqlStr, objCnn)

            orderIDCommentInString = ""
            For i = 0 To dtOrderCommentID.Rows.Count - 1
                ' Builds a comma list of the commented order ids, for example rows 5 and 7 give
                ' "5, 7, " before the trailing separator is cut.
                orderIDCommentInString = orderIDCommentInString & dtOrderCommentID.Rows(i)("CommentForOrderID") & ", "
            Next i
        Else
            dtOrderCommentID = New DataTable
            orderIDCommentInString = ""
        End If

        ' Mid keeps all but the last two characters, so "5, 7, " becomes "5, 7"; an empty list
        ' becomes "-1" so the IN and NOT IN clauses below stay valid SQL, because MySQL rejects an
        ' empty IN ().
        If orderIDCommentInString <> "" Then
            orderIDCommentInString = Mid(orderIDCommentInString, 1, Len(orderIDCommentInString) - 2)
        Else
            orderIDCommentInString = "-1"
        End If

        ' Only lines in these two sub rooms and these two product set types are ever counted as
        ' returnable.
        subRoomIDForSale = CStr(SubRoomConstants.DefaultSubRoomForSale) & ", " & CStr(SubRoomConstants.SaleInRoomBufet)
        productSetTypeInString = CStr(ProductSetType.DefaultType) & ", " & CStr(ProductSetType.ExtentOrderOfBuffet)

        ' The scratch table name carries the POS computer id (id 4 gives ReturnOrderDetailTemp4),
        ' so separate terminals do not share rows; dropping first also clears anything left by an
        ' earlier call that failed before its final drop.
        sqlStr = "Drop Table If Exists ReturnOrderDetailTemp" & posComID & "; "
        dbUtil.sqlExecute(sqlStr, objCnn)

        sqlStr = "Create Table If Not Exists ReturnOrderDetailTemp" & posComID & " (" & _
            "ProductID int NOT NULL, " & _
            "ProductName varchar(100), " & _
            "TotalAmount decimal(18, 4), " & _
            "ProductSetType int NOT NULL,  " & _
            "OrderIDHasComment int NOT NULL, " & _
            "SaleMode tinyint); "
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' isTempTable True reads OrderDetailFront and False reads OrderDetail; every later query
        ' in this method uses the same choice.
        Dim orderDetailTableName As String
        If isTempTable = True Then
            orderDetailTableName = " OrderDetailFront "
        Else
            orderDetailTableName = " OrderDetail "
        End If
        ' Adds one summed row per product and set type for the uncommented lines
        ' (OrderIDHasComment 0), plus one row per open-food name for ProductID 0 lines. Sum adds
        ' negative lines too, so lines of 3 and -1 leave 2. Open food skips the CanReturnProduct
        ' and set-type checks. UNION also merges identical result rows.
        sqlStr = "Insert INTO ReturnOrderDetailTemp" & posComID & "(ProductID, ProductName, TotalAmount, " & _
                    " ProductSetType, OrderIDHasComment, SaleMode) " & _
                "Select od.ProductID, " & productNameSQL & ", Sum(od.Amount) as Amount, " & _
                        "od.ProductSetType, 0 as OrderIDHasComment, od.SaleMode From " & _
                        orderDetailTableName & " od, Products p " & _
                    "Where p.ProductID = od.ProductID AND od.TransactionID = " & transID & _
                        " AND   od.ComputerID = " & transComID & " AND od.OrderStatusID IN (1) AND od.ProductID <> 0 AND   od.ProductSetType IN (" & productSetTypeInString & ") " & _
                            "AND p.CanReturnProduct = 1 AND  od.OrderDetailID NOT IN (" & _
                        orderIDCommentInString & ") AND od.SubRoomID IN (" & subRoomIDForSale & ") " & _
                " Group by od.ProductID, p.ProductName, od.ProductSetType  " & _
                "UNION " & _
                "Select od.ProductID, od.OtherFoodName as ProductName, Sum(od.Amount) as Amount,  " & _
                        "od.ProductSetType, 0 as OrderIDHasComment, od.SaleMode From " & _
                    orderDetailTableName & " od " & _
                    "Where od.ProductID = 0 AND od.TransactionID = " & transID & _
                    " AND   od.ComputerID = " & transComID & " AND od.OrderStatusID IN (1) AND  od.OrderDetailID NOT IN (" & orderIDCommentInString & ") AND od.SubRoomID IN (" & subRoomIDForSale & ") " & _
                " Group by od.OtherFoodName, od.ProductSetType "
        dbUtil.sqlExecute(sqlStr, objCnn)

        'Neu dtOrderCommentID <> rong thi them order vao, nguoc lai thi ko them vao
        If dtOrderCommentID.Rows.Count > 0 Then
            ' Each commented line gets its own row, holding its OrderDetailID in OrderIDHasComment
            ' and its own amount; only lines with Amount > 0 are added.
            sqlStr = "Insert INTO ReturnOrderDetailTemp" & posComID & "(ProductID, ProductName, TotalAmount, " & _
                        " ProductSetType, OrderIDHasComment, SaleMode) " & _
                    "Select od.ProductID, " & productNameSQL & ", " & _
                           "od.Amount, " & _
                            "od.ProductSetType, od.OrderDetailID, od.SaleMode From " & _
                            orderDetailTableName & " od, Products p " & _
                        "Where p.ProductID = od.ProductID AND od.TransactionID = " & transID & _
                            " AND   od.ComputerID = " & transComID & " AND od.OrderStatusID IN (1) AND od.ProductID <> 0 AND   od.ProductSetType IN (" & productSetTypeInString & ") " & _
                                "AND p.CanReturnProduct = 1 AND  od.OrderDetailID IN (" & _
                            orderIDCommentInString & ") AND od.Amount > 0 AND od.SubRoomID IN (" & subRoomIDForSale & ") " & _
                    " UNION " & _
                            "Select od.ProductID, od.OtherFoodName as ProductName, od.Amount, od.ProductSetType, " & _
                                " od.OrderDetailID, od.SaleMode From " & _
                        orderDetailTableName & " od " & _
                        "Where od.ProductID = 0 AND od.TransactionID = " & transID & _
                        " AND   od.ComputerID = " & transComID & " AND od.OrderStatusID IN (1) AND  od.OrderDetailID IN (" & orderIDCommentInString & ") AND od.Amount > 0 AND od.SubRoomID IN (" & subRoomIDForSale & ") "
            dbUtil.sqlExecute(sqlStr, objCnn)

            'Update phan tra lai truoc
            sqlStr = "Select ort.ReturnFromOrderDetailID, Sum(od.Amount) as ReturnAmount From " & _
                orderDetailTableName & " od, OrderReturnProductLinkTemp ort " & _
                "Where od.TransactionID = " & transID & _
                " AND od.ComputerID = " & transComID & _
                " AND  od.TransactionID = ort.TransactionID And od.ComputerID = ort.ComputerID AND " & _
                " od.OrderDetailID = ort.OrderDetailID Group by ort.ReturnFromOrderDetailID "
            ' Totals the amounts of the lines linked through OrderReturnProductLinkTemp, grouped
            ' by the commented line they were returned from.
            dtReturnOrderDetail = dbUtil.List(sqlStr, objCnn)
            For i = 0 To dtReturnOrderDetail.Rows.Count - 1
                ' Adds each total to the row of its source line, so a commented line of 2 with
                ' linked lines summing to -1 ends at 1; the invariant format keeps the decimal
                ' point a '.' in the SQL.
                sqlStr = "Update ReturnOrderDetailTemp" & posComID & " Set TotalAmount = TotalAmount + " & CDec(dtReturnOrderDetail.Rows(i)("ReturnAmount")).ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                    " Where OrderIDHasComment = " & dtReturnOrderDetail.Rows(i)("ReturnFromOrderDetailID")
                dbUtil.sqlExecute(sqlStr, objCnn)
            Next i
        End If

        '*****************Them order ko co comment****************
        If dtOrderCommentID.Rows.Count <> 0 Then
            'Tao chuoi So luong order ko co comment da tra lai
            sqlStr = "Select OrderDetailID From OrderReturnProductLinkTemp Where TransactionID = " & transID & _
                " AND ComputerID = " & transComID
            ' Lists every line recorded in OrderReturnProductLinkTemp for this transaction, so the
            ' plain listing below leaves out lines that the linked listing will report against a
            ' specific commented line.
            dtReturnOrderDetail = dbUtil.List(sqlStr, objCnn)

            ' The same trimming as above applies: "12, 15, " becomes "12, 15", and no rows gives
            ' "-1".
            orderIDCommentInString = ""
            For i = 0 To dtReturnOrderDetail.Rows.Count - 1
                orderIDCommentInString = orderIDCommentInString & dtReturnOrderDetail.Rows(i)("OrderDetailID") & ", "
            Next i

            If orderIDCommentInString <> "" Then
                orderIDCommentInString = Mid(orderIDCommentInString, 1, Len(orderIDCommentInString) - 2)
            Else
                orderIDCommentInString = "-1"
            End If
        Else
            ' With no commented lines there is no linked listing, so no ids need excluding and
            ' "-1" keeps NOT IN valid.
            orderIDCommentInString = "-1"
        End If

        ' Lists lines with a negative amount and matches them to the summed scratch rows by
        ' ProductID, or by open-food name when ProductID is 0. CurrentAmount is that row's
        ' remaining total and ReturnFromOrderDetailID is 0. SaleMode supplies the prefix columns,
        ' so a line whose sale mode has no SaleMode row is dropped.
        sqlStr = "Select od.OrderDetailID, od.ProductID, ro.ProductName, od.Amount as ReturnAmount, " & _
                " ro.TotalAmount as CurrentAmount, od.ProductSetType, od.OrderStatusID, od.SaleMode, " & _
                " 0 as ReturnFromOrderDetailID, s.PositionPrefix, s.PrefixTextPrinting From " & _
                orderDetailTableName & " od, ReturnOrderDetailTemp" & posComID & " ro, SaleMode s " & _
            "Where od.ProductID <> 0 AND ro.ProductID = od.ProductID AND od.TransactionID = " & _
                transID & " AND   od.ComputerID = " & transComID & " AND od.Amount < 0" & _
                    " AND ro.OrderIDHasComment = 0 AND   od.OrderDetailID NOT IN (" & orderIDCommentInString & ") AND " & _
                    "od.SaleMode = s.SaleModeID AND   od.SubRoomID IN (" & subRoomIDForSale & ") " & _
                " UNION " & _
                    "Select od.OrderDetailID, od.ProductID, od.OtherFoodName as ProductName, " & _
                        "od.Amount as ReturnAmount, " & _
                        " ro.TotalAmount as CurrentAmount, od.ProductSetType, od.OrderStatusID, od.SaleMode, " & _
                            " 0 as ReturnFromOrderDetailID, s.PositionPrefix, s.PrefixTextPrinting From " & _
                        orderDetailTableName & " od, ReturnOrderDetailTemp" & posComID & " ro, SaleMode s " & _
                        "Where od.ProductID = 0 AND od.TransactionID = " & transID & _
                            " AND  od.ComputerID = " & transComID & " AND od.Amount < 0 AND " & _
                            "ro.ProductName = od.OtherFoodName AND  ro.OrderIDHasComment = 0 AND od.OrderDetailID NOT IN (" & _
                        orderIDCommentInString & ") AND od.SaleMode = s.SaleModeID AND " & _
                        " od.SubRoomID IN (" & subRoomIDForSale & ") "
        ' When commented lines exist, adds the negative lines linked to them, each joined to the
        ' scratch row of its source line so that CurrentAmount and ReturnFromOrderDetailID refer
        ' to that line.
        If dtOrderCommentID.Rows.Count <> 0 Then
            sqlStr &= " UNION " & _
                "Select od.OrderDetailID, od.ProductID, ro.ProductName, od.Amount as ReturnAmount, " & _
                " ro.TotalAmount as CurrentAmount, od.ProductSetType, od.OrderStatusID, od.SaleMode, " & _
                " ort.ReturnFromOrderDetailID, s.PositionPrefix, s.PrefixTextPrinting From " & _
                orderDetailTableName & " od, ReturnOrderDetailTemp" & posComID & " ro, SaleMode s, " & _
                " OrderReturnProductLinkTemp ort " & _
            "Where od.ProductID <> 0 AND ro.ProductID = od.ProductID AND od.TransactionID = " & _
                transID & " AND  od.ComputerID = " & transComID & " AND od.Amount < 0 AND " & _
                    "od.TransactionID = ort.TransactionID And " & _
                    " od.ComputerID = ort.ComputerID AND od.OrderDetailID = ort.OrderDetailID AND " & _
                    " ro.OrderIDHasComment = ort.ReturnFromOrderDetailID AND od.SaleMode = s.SaleModeID AND " & _
                    " od.SubRoomID IN (" & subRoomIDForSale & ") " & _
                " UNION " & _
                    "Select od.OrderDetailID, od.ProductID, od.OtherFoodName as ProductName, " & _
                        "od.Amount as ReturnAmount, " & _
                        " ro.TotalAmount as CurrentAmount, od.ProductSetType, od.OrderStatusID, od.SaleMode, " & _
                            " ort.ReturnFromOrderDetailID, s.PositionPrefix, s.PrefixTextPrinting From " & _
                        orderDetailTableName & " od, ReturnOrderDetailTemp" & posComID & " ro, SaleMode s, " & _
                         " OrderReturnProductLinkTemp ort " & _
                        "Where od.ProductID = 0 AND od.TransactionID = " & transID & _
                            " AND   od.ComputerID = " & transComID & " AND od.Amount < 0 AND " & _
                            "ro.ProductName = od.OtherFoodName AND  od.TransactionID = ort.TransactionID AND " & _
                            " od.ComputerID = ort.ComputerID AND od.OrderDetailID = ort.OrderDetailID AND " & _
                            " ro.OrderIDHasComment = ort.ReturnFromOrderDetailID AND od.SaleMode = s.SaleModeID AND " & _
                            " od.SubRoomID IN (" & subRoomIDForSale & ") "
        End If

        ' Newest lines come first, since OrderDetailID is sorted descending across every UNION
        ' part.
        sqlStr &= " Order by OrderDetailID DESC "

        dtCurrentReturnProduct = dbUtil.List(sqlStr, objCnn)
        For i = 0 To dtCurrentReturnProduct.Rows.Count - 1
            ' Any DBNull in ReturnFromOrderDetailID is replaced with 0, so callers can treat 0 as
            ' meaning the line is not tied to a commented line.
            If IsDBNull(dtCurrentReturnProduct.Rows(i)("ReturnFromOrderDetailID")) Then
                dtCurrentReturnProduct.Rows(i)("ReturnFromOrderDetailID") = 0
            End If
        Next i

        'Tao ket qua tra ve gom nhung product con co the tra lai
        sqlStr = "Select r.*, s.PositionPrefix, s.PrefixTextPrinting From ReturnOrderDetailTemp" & posComID & " r, SaleMode s Where r.SaleMode = s.SaleModeID Order by ProductName, ProductID "

        ' The returnable list is the scratch table itself with the sale-mode prefix columns,
        ' sorted by name and then ProductID; rows whose SaleMode has no match are left out.
        dtReturnOrderDetail = dbUtil.List(sqlStr, objCnn)

        ' Dropped only on this path; if an earlier statement throws, the table stays until the
        ' next call for this computer drops it at the start.
        sqlStr = "Drop Table If Exists ReturnOrderDetailTemp" & posComID & "; "
        dbUtil.sqlExecute(sqlStr, objCnn)
        Return dtReturnOrderDetail
    End Function

    ''' <summary>
    ''' Overwrites the amount of one OrderDetailFront line, picked by order, transaction and
    ''' computer id, inside the caller's transaction, and returns what sqlExecute returns.
    ''' </summary>
    Public Shared Function UpdateAmountInOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal orderID As Integer, _
                                              ByVal transID As Integer, ByVal transComID As Integer, _
                                              ByVal newOrderAmount As Decimal) As Integer
        Dim sqlStr As String
        ' The invariant culture writes 1.5 as "1.5"; a culture using a comma would write "1,5",
        ' which would break the UPDATE.
        sqlStr = "Update OrderDetailFront Set Amount = " & newOrderAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                " Where OrderDetailID = " & orderID & _
                " AND TransactionID = " & transID & _
                " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Same update as the overload above, but run on the connection without a transaction.
    ''' </summary>
    Public Shared Function UpdateAmountInOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal orderID As Integer, _
                                          ByVal transID As Integer, ByVal transComID As Integer, _
                                          ByVal newOrderAmount As Decimal) As Integer
        Dim sqlStr As String
        sqlStr = "Update OrderDetailFront Set Amount = " & newOrderAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                " Where OrderDetailID = " & orderID & _
                " AND TransactionID = " & transID & _
                " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Adds up the amounts of lines whose product has a ProductBuffetSetting row, for the given
    ''' statuses.
    ''' </summary>
    Public Shared Function GetAllBuffetProductAmountInOrder(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                            ByVal transID As Integer, ByVal transComID As Integer, _
                                                            ByVal orderStatusID As String) As Integer
        Dim dtOrderInfo As DataTable
        Dim sqlStr As String
        ' orderStatusID is placed inside IN (...) unchanged, so it must be one number or a
        ' comma-separated list such as "1, 2".
        sqlStr = "Select Sum(od.Amount) as TotalAmount From OrderDetailFront od, ProductBuffetSetting pb Where od.TransactionID = " & _
                    transID & " AND od.ComputerID = " & transComID & " AND  od.OrderStatusID IN (" & _
                    orderStatusID & ") " & _
                    "AND pb.ProductBuffetID = od.ProductID "
        dtOrderInfo = dbUtil.List(sqlStr, objCnn)
        ' An aggregate with no matching lines returns one row with NULL, which is handled as 0
        ' below.
        If dtOrderInfo.Rows.Count = 0 Then
            Return 0
        Else
            If IsDBNull(dtOrderInfo.Rows(0)("TotalAmount")) = False Then
                ' CInt rounds half to even, so a total of 2.5 returns 2 and 3.5 returns 4.
                Return CInt(dtOrderInfo.Rows(0)("TotalAmount"))
            Else
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns one row per buffet product with its extension settings and the summed amount of its
    ''' lines, for the given statuses.
    ''' </summary>
    Public Shared Function GetBuffetProductInOrder(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                               ByVal transID As Integer, ByVal transComID As Integer, _
                                                               ByVal orderStatusID As String) As DataTable
        Dim dtOrderInfo As DataTable
        Dim sqlStr As String
        ' Lines whose product equals the setting's own ExtentProductID are left out of the sum.
        sqlStr = "Select pb.ProductBuffetID, pb.ExtentTimeEvery, pb.ExtentTimeRoundUp, pb.ExtentProductID, Sum(od.Amount) as TotalAmount " & _
                 "From OrderDetailFront od, ProductBuffetSetting pb " & _
                 "Where od.TransactionID = " & _
                transID & " AND od.ComputerID = " & transComID & " AND  od.OrderStatusID IN (" & _
                orderStatusID & ") " & _
                "AND pb.ProductBuffetID = od.ProductID AND od.ProductID <> pb.ExtentProductID " & _
                "Group by pb.ProductBuffetID, pb.ExtentTimeEvery, pb.ExtentTimeRoundUp, pb.ExtentProductID "

        dtOrderInfo = dbUtil.List(sqlStr, objCnn)
        Return dtOrderInfo
    End Function

    ''' <summary>
    ''' Returns the smallest non-zero ProductBuffetTime among the buffet products on the order, or
    ''' defaultBuffetTime when there is none; for times 90 and 120 it returns 90.
    ''' </summary>
    Public Shared Function GetMinBuffetTimeInEachBuffetProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal transComID As Integer, _
                                                           ByVal orderStatusID As String, _
                                                           ByVal defaultBuffetTime As Integer, _
                                                           ByVal isFrontTable As Boolean) As Integer
        Dim dtOrderInfo As DataTable
        Dim sqlStr, orderDetailTableName As String
        ' isFrontTable picks OrderDetailFront over OrderDetail for the lines to scan.
        If isFrontTable Then
            orderDetailTableName = "OrderDetailFront"
        Else
            orderDetailTableName = "OrderDetail"
        End If

        sqlStr = "Select Min(pb.ProductBuffetTime) as BuffetTime From " & orderDetailTableName & " od, ProductBuffetSetting pb Where od.TransactionID = " & _
                    transID & " AND od.ComputerID = " & transComID & " AND  od.OrderStatusID IN (" & _
                    orderStatusID & ") " & _
                    "AND pb.ProductBuffetID = od.ProductID AND pb.ProductBuffetTime <> 0 "

        'Bo sung xu ly truong hop PC cu chay phan mem moi, update check box cho phep tinh gio buffet chi mot loai gio moi.
        Try
            ' A failing query is replaced by an empty table, so the method falls back to
            ' defaultBuffetTime instead of throwing.
            dtOrderInfo = dbUtil.List(sqlStr, objCnn)
        Catch ex As Exception
            dtOrderInfo = New DataTable
        End Try

        If dtOrderInfo.Rows.Count = 0 Then
            Return defaultBuffetTime
        Else
            ' Min over no rows is NULL, which also falls back to the default.
            If IsDBNull(dtOrderInfo.Rows(0)("BuffetTime")) Then
                Return defaultBuffetTime
            Else
                ' This comparison is late-bound, which Option Strict Off allows; a zero minimum is
                ' already filtered out by the SQL, so this is a second guard.
                If dtOrderInfo.Rows(0)("BuffetTime") = 0 Then
                    Return defaultBuffetTime
                Else
                    Return CInt(dtOrderInfo.Rows(0)("BuffetTime"))
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Finds the newest TableNoForOrder entry for the table whose front transaction has one of the
    ''' given statuses, is not deleted and belongs to the shop, then returns that entry's
    ''' TransactionID and ComputerID.
    ''' </summary>
    Public Shared Function GetCurrentTransactionIDComputerID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                             ByVal tableID As Integer, ByVal transStatus As String, _
                                                             ByVal shopID As Integer) As DataTable
        Dim dtOrderInfo As DataTable
        Dim sqlStr As String
        Dim inputID As Integer
        ' transStatus is inserted into IN (...) unchanged, so it must be one number or a
        ' comma-separated list.
        sqlStr = " Select Max(InputID) as MaxInput From TableNoForOrder tfo, OrderTransactionFront trans Where trans.TransactionID = tfo.TransactionID And trans.TransactionStatusID IN (" & _
            transStatus & ") AND " & _
            " trans.ComputerID = tfo.ComputerID AND trans.Deleted = 0 AND trans.ShopID = " & shopID & _
            " AND tfo.TableNo = " & tableID
        dtOrderInfo = dbUtil.List(sqlStr, objCnn)
        ' With no match, inputID stays 0, and the second query returns rows only if some entry has
        ' InputID 0.
        If dtOrderInfo.Rows.Count = 0 Then
            inputID = 0
        Else
            If IsDBNull(dtOrderInfo.Rows(0)("MaxInput")) = False Then
                inputID = CInt(dtOrderInfo.Rows(0)("MaxInput"))
            Else
                inputID = 0
            End If
        End If
        sqlStr = "Select TransactionID, ComputerID From TableNoForOrder Where InputID = " & inputID
        dtOrderInfo = dbUtil.List(sqlStr, objCnn)
        Return dtOrderInfo
    End Function

    ''' <summary>
    ''' Replaces the link that records which transaction a change transaction came from, deleting
    ''' the old row for that change transaction and computer before inserting the new one; it always
    ''' returns 0.
    ''' </summary>
    Public Shared Function InsertChangeTransactionLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
          ByVal transID As Integer, ByVal transComID As Integer, _
          ByVal fromTransID As Integer, ByVal fromTransComID As Integer, _
          ByVal changeNote As String, ByVal shopID As Integer, _
          ByVal changeDate As String, ByVal updateDate As Date) As Integer
        Dim sqlStr As String

        ' Deleting first means repeated calls for the same change transaction leave only the
        ' latest link from this method.
        sqlStr = "Delete From ChangeReturnTransactionLink Where ChangeTransactionID = " & transID & _
                " AND ChangeComputerID = " & transComID
        dbUtil.sqlExecute(sqlStr, objCnn)

        ' The note passes through ReplaceSuitableStringForSQL and is quoted, and updateDate is
        ' formatted by FormatDateTimeForMySQL. changeDate is inserted with no quotes or
        ' formatting, so the caller must pass a string that is already a valid SQL date
        ' expression.
        sqlStr = "Insert INTO ChangeReturnTransactionLink(ChangeTransactionID, ChangeComputerID, " & _
                "FromTransactionID, FromComputerID, ChangeNote, ShopID, ChangeDate, UpdateDate) " & _
                "VALUES(" & transID & ", " & transComID & ", " & fromTransID & _
                ", " & fromTransComID & _
                ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(changeNote) & "', " & shopID & _
                ", " & changeDate & ", " & pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(updateDate) & ")"
        ' The delete and the insert run as separate statements with no transaction, so a failed
        ' insert leaves the old link deleted.
        dbUtil.sqlExecute(sqlStr, objCnn)

        Return 0
    End Function
    ''' <summary>
    ''' Removes every ChangeReturnOrderDetailLink row for the change transaction and computer; it
    ''' returns 0 whether or not any rows were deleted.
    ''' </summary>
    Public Shared Function DeleteChangeTransactionOrderLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
          ByVal transID As Integer, ByVal transComID As Integer) As Integer
        Dim sqlStr As String

        sqlStr = "Delete From ChangeReturnOrderDetailLink Where ChangeTransactionID = " & transID & _
                " AND ChangeComputerID = " & transComID
        dbUtil.sqlExecute(sqlStr, objCnn)

        Return 0
    End Function
End Class
