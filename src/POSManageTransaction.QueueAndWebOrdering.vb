Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSTypeClass
Imports System.Math

Partial Public Class POSManageTransaction

    ''' <summary>
    ''' Get list of products with total amount for copy order to other table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="comID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrderProductForCopyOrderTo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal comID As Integer) As DataTable
        Dim sql As String

        sql = "Select ProductSetType, ProductID, OtherFoodName, Sum(Amount) as TotalAmount, Min(OrderDetailID) as MinOrderDetailID, " & _
         " Min(SubmitOrderDateTime) as SubmitOrderDateTime, Max(Price) as Price, 0 as AlreadyProcess From OrderDetailFront Where TransactionID = " & transID & _
         " AND ComputerID = " & comID & " AND  OrderStatusID IN (2, 1, 5)" & _
         " Group By ProductID, OtherFoodName, ProductSetType "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Check the Product is EVoucherProduct. If Yes, return true
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="productID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsEVoucherProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer) As Boolean
        Dim sql As String
        Dim productTable As DataTable

        sql = "Select * From ProductEVoucherSetting Where ProductID = " & productID

        Try
            productTable = dbUtil.List(sql, objCnn)
        Catch ex As Exception
            productTable = New DataTable
        End Try

        If productTable.Rows.Count = 0 Then
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Get payment in Production Program
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="shopID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ProductionProgram_GetPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sql As String

        Try
            sql = "Select pt.*  From FrontProductionSetting ps, PayType pt " & _
             " Where ps.StockPayTypeID = pt.TypeID AND ps.ProductLevelID = " & shopID

            Return dbUtil.List(sql, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    Public Shared Function ProductionProgram_GetDocumentTypeForPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim sql As String

        Try
            sql = "Select pt.*, pm.SaleDocumentTypeID, pm.VoidDocumentTypeID " & _
             " From FrontProductionSetting ps" & _
             " INNER JOIN PayType pt ON ps.StockPayTypeID = pt.TypeID" & _
             " LEFT OUTER JOIN PaymentTypeMaterialDocument pm ON pt.TypeID = pm.PayTypeID" & _
             " Where ps.ProductLevelID = " & shopID

            Return dbUtil.List(sql, objCnn)
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function
    ''' <summary>
    ''' If Shop can add order after Paid transaction, return true. Else return false
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="shopID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsShopCanAddOrderAfterPaidTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Boolean
        Dim sql As String
        Dim propertyTable As DataTable

        sql = "Select PropertyValue  From ProgramPropertyValue Where ProgramTypeID = 1 AND PropertyID = 128" & _
         " AND KeyID = " & shopID

        propertyTable = dbUtil.List(sql, objCnn)

        If propertyTable.Rows.Count = 0 Then
            Return False
        Else
            If propertyTable.Rows(0).Item("PropertyValue") = 1 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    Public Shared Function UpdateNoPrintBillDetailInOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, _
                                            ByVal transComID As Integer, ByVal noPrintBillDetail As Integer, ByVal callForCheckBillStatus As Integer, _
                                            ByVal printTime As String, ByVal isFrontTable As Boolean) As Integer

        Dim result As Integer
        Dim tableNameSql As String
        Dim anotherSql As String
        Dim sql As String

        If isFrontTable = False Then
            tableNameSql = "Update OrderTransaction "
            anotherSql = " "
        Else
            tableNameSql = "Update OrderTransactionFront "
            anotherSql = ", VoidTime = " & printTime & " "
        End If

        sql = tableNameSql & " Set NoPrintBillDetail = " & noPrintBillDetail & ", CallForCheckBill = " & callForCheckBillStatus & anotherSql & _
         " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        result = dbUtil.sqlExecute(sql, objCnn)

        Return result

    End Function

    ''' <summary>
    ''' Get list of the table name of transaction ( not include history table). OrderBy TableNumber and TableName ascending
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAllTableNameOfTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, _
                                                        ByVal transComID As Integer) As DataTable
        Dim sql As String
        Dim maxHist As Integer
        Dim maxHistTable As DataTable

        sql = "Select Max(HistoryTrack) as MaxHist From TableNoForOrder Where TransactionID = " & transID & " AND ComputerID = " & transComID

        maxHistTable = dbUtil.List(sql, objCnn)

        If maxHistTable.Rows.Count = 0 Then
            maxHist = 0
        Else
            If IsDBNull(maxHistTable.Rows(0).Item("MaxHist")) Then
                maxHist = 0
            Else
                maxHist = maxHistTable.Rows(0).Item("MaxHist")
            End If
        End If

        sql = "Select TableName, tfo.TableNo as TableID From TableNo t, TableNoForOrder tfo Where t.TableID = tfo.TableNo And " & _
         " tfo.TransactionID =" & transID & " AND tfo.ComputerID = " & transComID & " AND  tfo.HistoryTrack = " & _
         maxHist & " Order by TableNumber, TableName "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Assign (Create at the first time) and update BillDetailReferenceNo for Bill in table. This number will be show bill detail. 
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="shopID"></param>
    ''' <returns>Return BillDetailReferenceNo</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateAndUpdateBillDetailReferenceNo(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, _
                                                                  ByVal transComID As Integer, ByVal shopID As Integer, ByVal saleDate As String) As Integer
        Dim billDetailReferenceNo As Integer
        Dim sql As String

        billDetailReferenceNo = GetAndUpdateQueueNumberForFastFood(dbUtil, objCnn, shopID, saleDate, 90, 1, 0, False)

        sql = "Update OrderTransactionFront Set BillDetailReferenceNo = " & billDetailReferenceNo & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sql, objCnn)

        Return billDetailReferenceNo
    End Function
    ''' <summary>
    ''' Get and Update QueueNumber for FastFood (Take Away and Take out)
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="shopID"></param>
    ''' <param name="saleMode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetAndUpdateQueueNumberForFastFood(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                              ByVal shopID As Integer, ByVal saleDate As String, _
                                                              ByVal saleMode As Integer, ByVal defaultStartQueueNo As Integer, _
                                                              ByVal queueConfigID As Integer, ByVal hasUpdateQueueConfigID As Boolean) As Integer
        Dim sql As String
        Dim queueTable As DataTable
        Dim queueNo As Integer
        Dim anotherFieldNameSql, anotherValueSql, anotherConditionSql As String


        If POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "QueueItemPPC", "QueueConfigID") = True Then
            anotherConditionSql = " AND QueueConfigID = " & queueConfigID
        Else
            anotherConditionSql = " "
        End If

        sql = "Lock Table QueueItemPPC WRITE "
        dbUtil.sqlExecute(sql, objCnn)
        ' The lock is released even when a statement below fails, so other terminals are not blocked.
        Try
            sql = "Select QueueIndex From QueueItemPPC Where ShopID = " & shopID & " AND QueueDate = " & saleDate & " AND SaleMode = " & saleMode & _
                anotherConditionSql

            queueTable = dbUtil.List(sql, objCnn)

            If queueTable.Rows.Count = 0 Then
                queueNo = defaultStartQueueNo

                ' We set QueueNo for the first day
                If hasUpdateQueueConfigID = True Then
                    anotherFieldNameSql = ", QueueConfigID"
                    anotherValueSql = ", " & queueConfigID & " "
                Else
                    anotherFieldNameSql = " "
                    anotherValueSql = " "
                End If

                sql = "Insert INTO QueueItemPPC(ShopID, QueueIndex, QueueDate, SaleMode" & anotherFieldNameSql & ") VALUES(" & shopID & ", " & queueNo & ", " & _
                 saleDate & ", " & saleMode & anotherValueSql & ") "
                dbUtil.sqlExecute(sql, objCnn)
            Else
                queueNo = queueTable.Rows(0).Item("QueueIndex") + 1

                UpdateQueueNumberForFastFood(dbUtil, objCnn, shopID, saleDate, _
                                                                   saleMode, queueNo, queueConfigID, hasUpdateQueueConfigID)
            End If

        Finally
            POSUtilSQL.UnLockAllTable(dbUtil, objCnn)
        End Try

        Return queueNo
    End Function
    ''' <summary>
    ''' Update QueueNumber for FastFood (Take Away and Take out)
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="shopID"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="saleMode"></param>
    ''' <param name="queueNo"></param>
    ''' <param name="queueConfigID"></param>
    ''' <param name="hasUpdateQueueConfigID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateQueueNumberForFastFood(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                          ByVal shopID As Integer, ByVal saleDate As String, _
                                          ByVal saleMode As Integer, ByVal queueNo As Integer, _
                                          ByVal queueConfigID As Integer, ByVal hasUpdateQueueConfigID As Boolean) As Integer
        Dim result As Integer
        Dim anotherConditionSql As String
        Dim sql As String

        If hasUpdateQueueConfigID = True Then
            anotherConditionSql = " AND QueueConfigID = " & queueConfigID
        Else
            anotherConditionSql = " "
        End If

        sql = "Update QueueItemPPC Set QueueIndex = " & queueNo & " Where ShopID = " & shopID & " AND QueueDate = " & saleDate & " AND SaleMode = " & saleMode & _
        anotherConditionSql

        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function
    ''' <summary>
    ''' When user do transaction of topup Prepaid Product, program will call this procedure for insert data into  OrderPrepaidTopupInfoFront table
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="objTrans"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="orderID"></param>
    ''' <param name="cardID"></param>
    ''' <param name="cardProductLevelID"></param>
    ''' <param name="cardNo"></param>
    ''' <param name="topupAmount"></param>
    ''' <param name="salePrice"></param>
    ''' <param name="memberID"></param>
    ''' <param name="expireDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertDataIntoOrderPrepaidTopupInfoFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                    ByVal objTrans As MySqlTransaction, _
                                                                    ByVal transID As Integer, ByVal transComID As Integer, _
                                                                    ByVal orderID As Integer, ByVal cardID As Integer, _
                                                                    ByVal cardProductLevelID As Integer, ByVal cardNo As String, _
                                                                    ByVal topupAmount As Decimal, ByVal salePrice As Decimal, _
                                                                    ByVal memberID As Integer, ByVal expireDate As String, _
                                                                    ByVal prepaidSystemType As Integer) As Integer
        Dim sql As String
        Dim result As Integer
        Dim anotherFieldNameSql As String
        Dim anotherValueSql As String
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        sql = "Delete From OrderPrepaidTopupInfoFront Where TransactionID = " & transID & " AND ComputerID = " & transComID & " AND OrderDetailID = " & orderID

        dbUtil.sqlExecute(sql, objCnn, objTrans)


        anotherFieldNameSql = ""
        anotherValueSql = ""

        If POSUtilSQL.IsFieldNameExist(dbUtil, objCnn, "OrderPrepaidTopupInfoFront", "ForSystemType") = True Then
            anotherFieldNameSql = anotherFieldNameSql & ", ForSystemType "
            anotherValueSql = anotherValueSql & ", " & prepaidSystemType & " "
        End If

        sql = "Insert INTO OrderPrepaidTopupInfoFront(TransactionID, ComputerID, OrderDetailID, CardID, CardProductLevelID, CardNo, TopupAmount, SalePrice," & _
         " MemberID, ExpireDate" & anotherFieldNameSql & ")" & _
         " VALUES(" & transID & ", " & transComID & ", " & orderID & ", " & cardID & ", " & cardProductLevelID & ", '" & _
       pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(cardNo) & "', " & topupAmount.ToString(ci) & ", " & salePrice.ToString(ci) & ", " & _
       memberID & ", " & expireDate & anotherValueSql & ")"

        result = dbUtil.sqlExecute(sql, objCnn, objTrans)

        Return result
    End Function
    ''' <summary>
    ''' Return list of the Prepaid Product from OrderDetail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTopupPrepaidProductInOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal transComID As Integer) As DataTable
        Dim sql As String

        sql = "Select * From OrderDetailFront od, ProductPrepaidSetting pp " & _
         "Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND od.ProductID = pp.ProductPrepaidID "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' List product in OrderDetail, that already order and have some product that can't order with this product
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="groupOfProductID">Group of productID ( productID AND buffetProductID)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NotOrderTogether_ListProductCanNotOrderTogetherWithThisProductFromOrderDetailFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal transComID As Integer, ByVal groupOfProductID As String) As DataTable
        Dim sql As String
        Dim orderStatusList As String

        ' WE NOT INCLUDE STATUS = Bill is kOrderStatusPrintBill because's the product that has bill already can re-order again.

        orderStatusList = "2, 1, 5"

        sql = "Select od.OrderDetailID, od.Amount, od.OrderStatusID, p.ProductID, p.ProductCode, p.ProductName, " & _
        " p2.ProductCode as NotOrderProductCode, p2.ProductName as NotOrderProductName From OrderDetailFront od, ProductNotOrderTogether pd, Products p, Products p2 " & _
        "Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND pd.ProductID IN (" & groupOfProductID & ") AND  od.ProductID = pd.NotTogetherProductID AND od.ProductID = p.ProductID" & _
        " AND pd.ProductID = p2.ProductID AND " & _
        " od.OrderStatusID IN (" & orderStatusList & ") AND od.ProductID <> 0 " & _
        "Order By OrderDetailID "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Return list of products that can't order together with groupOfProduct
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="groupOfProductID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal groupOfProductID As String, ByVal checkCanNotWithProductID As String) As DataTable
        Dim sql As String

        sql = "Select pd.ProductID as ForOrderProductID, p2.ProductCode as ForOrderProductCode, p2.ProductName as ForOrderProductName, " & _
        " p.ProductID, p.ProductCode, p.ProductName From ProductNotOrderTogether pd, Products p, Products p2 " & _
       "Where pd.ProductID IN (" & groupOfProductID & ") AND pd.ProductID = p2.ProductID" & _
       " AND p.ProductID = pd.NotTogetherProductID AND  p.Deleted = 0 AND pd.ProductID <> pd.NotTogetherProductID "

        If checkCanNotWithProductID <> "" Then
            sql = sql & " AND pd.NotTogetherProductID IN (" & checkCanNotWithProductID & ") "
        End If

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Return list of buffet product and sum of amount for each buffet in OrderDetailFront and OrderDetail
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="transID"></param>
    ''' <param name="transComID"></param>
    ''' <param name="isFrontTable">Used OrderDetailFront table</param>
    ''' <param name="langIDForProductName">0 = Thai, 1 = English, 2 = Other</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ListBuffetProductNameInOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                           ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean, ByVal langIDForProductName As Integer) As DataTable

        Dim sql, orderStatusList, productNameField As String
        Dim tableName As String
        Dim buffetProductTable As DataTable

        If isFrontTable = True Then
            tableName = "OrderDetailFront"
        Else
            tableName = "OrderDetail"
        End If


        Select Case langIDForProductName
            Case 0, 2
                productNameField = "p.ProductName"
            Case 1
                productNameField = "p.ProductName1"
            Case Else
                productNameField = "p.ProductName" & langIDForProductName
        End Select

        ' WE NOT INCLUDE STATUS = Bill is kOrderStatusPrintBill because's the product that has bill already can re-order again.

        orderStatusList = "2, 1, 5"


        sql = "Select od.ProductID, " & productNameField & " as ProductName, Sum(od.Amount) as Amount, s.PositionPrefix, s.PrefixText From " & tableName & " od, ProductBuffetSetting pb, Products p, SaleMode s Where od.TransactionID = " & transID & " AND od.ComputerID = " & transComID & " AND od.ProductID = p.ProductID AND " & _
      " pb.ProductBuffetID = od.ProductID AND s.SaleModeID = od.SaleMode AND od.OrderStatusID IN (" & _
      orderStatusList & ") Group By od.ProductID, " & productNameField & ", s.PositionPrefix, s.PrefixText Order By ProductName "

        buffetProductTable = dbUtil.List(sql, objCnn)

        pRoMiSeUtil.pRoMiSeUtil.SetProductNameBySaleMode(buffetProductTable, "ProductName", "PrefixText")

        Return buffetProductTable
    End Function

    Public Shared Function OrderFromWebAPI_InsertOrderingCodeForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                           ByVal tableID As Integer, ByVal saleDate As String, _
                                                                           ByVal shopID As Integer, ByVal orderingCode As String, ByVal insertDate As String) As Integer
        Dim sql As String
        Dim result As Integer

        ' First we will delete all code that table already have because we will use only newest.
        OrderFromWebAPI_DeleteOrderingCodeForQROrdering(dbUtil, objCnn, tableID)

        sql = "INSERT INTO WebOrderingAPI_OrderingCodeForQROrdering(TableID, SaleDate, ShopID, OrderingCode, UpdateDate) " & _
            "VALUES(" & tableID & ", " & saleDate & ", " & shopID & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(orderingCode) & "', " & insertDate & ") "

        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function

    Public Shared Function OrderFromWebAPI_DeleteOrderingCodeForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableID As Integer) As Integer
        Dim sql As String
        Dim result As Integer

        sql = "Delete From WebOrderingAPI_OrderingCodeForQROrdering Where TableID = " & tableID
        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function

    Public Shared Function OrderFromWebAPI_ClearOrderingCodeAndRequestForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                           ByVal shopID As Integer, ByVal saleDate As String) As Integer
        Dim sql As String
        Dim result As Integer

        ' First we will clear the code.
        sql = "Delete From WebOrderingAPI_OrderingCodeForQROrdering Where ShopID = " & shopID & " AND SaleDate = " & saleDate
        dbUtil.sqlExecute(sql, objCnn)

        ' Second we will clear request.
        sql = "Delete From WebOrderingAPI_RequestForQROrdering Where ShopID = " & shopID & " AND SaleDate = " & saleDate
        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function

    Public Shared Function OrderFromWebAPI_GetOrderingCodeForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableID As Integer, _
                                                                        ByVal saleDate As String, ByVal shopID As Integer) As DataTable
        Dim sql As String

        sql = "Select * From WebOrderingAPI_OrderingCodeForQROrdering Where TableID = " & tableID & " AND SaleDate = " & saleDate & " AND ShopID = " & _
         shopID

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Get number of table that request reference from WebOrderingAPI_RequestForQROrdering
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="shopID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OrderFromWebAPI_GetNumberOfRequestReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                     ByVal saleDate As String, ByVal shopID As Integer) As Integer

        Dim sql As String
        Dim requestTable As DataTable

        sql = "Select * From WebOrderingAPI_RequestForQROrdering Where SaleDate = " & saleDate & " AND ShopID = " & shopID

        requestTable = dbUtil.List(sql, objCnn)

        Return requestTable.Rows.Count
    End Function
    ''' <summary>
    ''' Return information of Table that have request reference for order by using QR
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="shopID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OrderFromWebAPI_GetRequestOrderingCodeForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                     ByVal saleDate As String, ByVal shopID As Integer) As DataTable
        Dim sql As String

        sql = "Select r.*, t.TableNumber, t.TableName, t.ZoneID, tz.ZoneName From WebOrderingAPI_RequestForQROrdering r, TableNo t, TableZone tz " & _
            "Where t.TableID = r.TableID AND t.ZoneID = tz.ZoneID AND r.SaleDate = " & saleDate & " AND r.ShopID = " & shopID & " AND " & _
            " t.Deleted = 0 ANd tz.Deleted = 0 Order By r.RequestTime, t.TableName "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Get information of table order by using QR Ordering
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="shopID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OrderFromWebAPI_ListCurrentOrderingCodeForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                     ByVal saleDate As String, ByVal shopID As Integer) As DataTable
        Dim sql As String

        sql = "Select r.*, t.TableNumber, t.TableName, t.ZoneID, tz.ZoneName From WebOrderingAPI_OrderingCodeForQROrdering r, TableNo t, TableZone tz " & _
           "Where t.TableID = r.TableID AND t.ZoneID = tz.ZoneID AND r.SaleDate = " & saleDate & " AND r.ShopID = " & shopID & " AND " & _
           " t.Deleted = 0 ANd tz.Deleted = 0 Order By tz.ZoneName, t.TableNumber, t.TableName "

        Return dbUtil.List(sql, objCnn)
    End Function
    ''' <summary>
    ''' Delete information in WebOrderingAPI_RequestForQROrdering by TableID
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="tableID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OrderFromWebAPI_DeleteRequestReference(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal tableID As Integer) As Integer
        Dim sql As String
        Dim result As Integer

        sql = "Delete From WebOrderingAPI_RequestForQROrdering Where TableID = " & tableID
        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function
    ''' <summary>
    ''' Insert new request reference into WebOrderingAPI_RequestForQROrdering
    ''' </summary>
    ''' <param name="dbUtil"></param>
    ''' <param name="objCnn"></param>
    ''' <param name="tableID"></param>
    ''' <param name="saleDate"></param>
    ''' <param name="shopID"></param>
    ''' <param name="requestTime"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function OrderFromWebAPI_InsertRequestForQROrdering(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                                                     ByVal tableID As Integer, ByVal saleDate As String, _
                                                                                     ByVal shopID As Integer, ByVal requestTime As String) As Integer
        Dim sql As String
        Dim result As Integer

        ' First we will delete all request for this table by using QR Ordering
        OrderFromWebAPI_DeleteRequestReference(dbUtil, objCnn, tableID)

        ' Then INSERT new request.
        sql = "INSERT INTO WebOrderingAPI_RequestForQROrdering(TableID, SaleDate, ShopID, RequestTime)" & _
            "VALUES(" & tableID & ", " & saleDate & ", " & shopID & ", " & requestTime & " ) "

        result = dbUtil.sqlExecute(sql, objCnn)

        Return result
    End Function

End Class
