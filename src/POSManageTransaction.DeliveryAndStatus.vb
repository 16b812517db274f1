Imports POSTypeClass.FTPType
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSFormat
Imports pRoMiSeUtil.pRoMiSeUtil

Partial Public Class POSManageTransaction

    ''' <summary>
    ''' Returns True when at least one front delivery-detail row matches the transaction and
    ''' computer pair. The rows are fetched only to be counted.
    ''' </summary>
    Public Shared Function IsDeliveryTransactionExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Boolean
        Dim sqlStr As String
        Dim dataTb As DataTable
        sqlStr = "Select * From OrderTransactionDeliveryDetailFront Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dataTb = dbUtil.List(sqlStr, objCnn)
        If dataTb.Rows.Count = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Writes the basic delivery fields into the existing front delivery row for one transaction
    ''' and computer pair. No row is created, so an update for a transaction without a delivery row
    ''' matches nothing; IsDeliveryTransactionExist can check for the row first.
    ''' </summary>
    Public Shared Function UpdateDeliveryTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                     ByVal deliveryName As String, ByVal memberID As Integer, ByVal address1 As String, ByVal address2 As String, _
                                                     ByVal city As String, ByVal proviceID As Integer, ByVal zipCode As String, ByVal telephone As String, _
                                                     ByVal mobile As String, ByVal deliveryNote As String, ByVal deliveryDateTime As String) As Integer
        Dim sqlStr As String
        ' Text values are passed through ReplaceSuitableStringForSQL and quoted, while integers go
        ' in bare. deliveryDateTime is appended without quotes, so the caller must pass a complete
        ' SQL value such as a quoted date literal or a function call.
        sqlStr = "Update OrderTransactionDeliveryDetailFront Set DeliveryName = '" & ReplaceSuitableStringForSQL(deliveryName) & "', MemberID = " & memberID & _
                 ", DeliveryAddress1 = '" & ReplaceSuitableStringForSQL(address1) & "', DeliveryAddress2 = '" & ReplaceSuitableStringForSQL(address2) & "', DeliveryCity = '" & _
                 ReplaceSuitableStringForSQL(city) & "', DeliveryProvince = " & proviceID & _
                 ", DeliveryZipCode = '" & ReplaceSuitableStringForSQL(zipCode) & "', DeliveryTelephone = '" & _
                 ReplaceSuitableStringForSQL(telephone) & "', DeliveryMobile = '" & ReplaceSuitableStringForSQL(mobile) & "', DeliveryNote = '" & ReplaceSuitableStringForSQL(deliveryNote) & _
                 "', DeliveryDate = " & deliveryDateTime & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        ' The Integer from sqlExecute is returned unchanged, so callers get whatever that method
        ' reports for the update.
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Fills the structured address fields of the same front delivery row: customer, building,
    ''' floor, room, soi, moo, district, country, the three area levels and QuoteTime. Unlike the
    ''' shorter overload it leaves DeliveryDate as it is and also writes DeliveryCustomerID.
    ''' </summary>
    Public Shared Function UpdateDeliveryTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                     ByVal deliveryName As String, ByVal memberID As Integer, ByVal customerID As Integer, ByVal addressName As String, _
                                                     ByVal buildingNo As String, _
                                                     ByVal floor As String, ByVal roomNumber As String, ByVal addressArea As String, ByVal addressNumber As String, _
                                                     ByVal soi As String, ByVal moo As String, _
                                                     ByVal address1 As String, ByVal address2 As String, _
                                                     ByVal city As String, ByVal district As String, ByVal proviceID As Integer, ByVal countryID As Integer, _
                                                     ByVal zipCode As String, ByVal generalDirection As String, _
                                                     ByVal areaLV1ID As Integer, ByVal areaLV2ID As Integer, ByVal areaLV3ID As Integer, _
                                                     ByVal telephone As String, _
                                                     ByVal mobile As String, ByVal deliveryNote As String, ByVal quoteTime As Integer) As Integer
        Dim sqlStr As String
        ' Each quoted text value must keep its opening and closing quote in the neighbouring
        ' literals. Moving one field means moving both quote characters along with it.
        sqlStr = "Update OrderTransactionDeliveryDetailFront Set DeliveryName = '" & ReplaceSuitableStringForSQL(deliveryName) & "', MemberID = " & memberID & _
                 ", DeliveryCustomerID = " & customerID & ", DeliveryAddressName = '" & ReplaceSuitableStringForSQL(addressName) & _
                 "', DeliveryBuildingNo = '" & ReplaceSuitableStringForSQL(buildingNo) & "', DeliveryFloor = '" & ReplaceSuitableStringForSQL(floor) & "', DeliveryRoomNumber = '" & ReplaceSuitableStringForSQL(roomNumber) & "', DeliveryAddressArea = '" & ReplaceSuitableStringForSQL(addressArea) & "', DeliveryAddressNumber = '" & ReplaceSuitableStringForSQL(addressNumber) & "', DeliverySoi = '" & _
                 ReplaceSuitableStringForSQL(soi) & "', DeliveryMoo = '" & ReplaceSuitableStringForSQL(moo) & "', DeliveryAddress1 = '" & ReplaceSuitableStringForSQL(address1) & "', DeliveryAddress2 = '" & ReplaceSuitableStringForSQL(address2) & "', DeliveryCity = '" & _
                 ReplaceSuitableStringForSQL(city) & "', DeliveryDistrict = '" & ReplaceSuitableStringForSQL(district) & "', DeliveryProvince = " & proviceID & _
                 ", DeliveryCountry = " & countryID & _
                 ", DeliveryZipCode = '" & ReplaceSuitableStringForSQL(zipCode) & "', DeliveryGeneralDirection = '" & ReplaceSuitableStringForSQL(generalDirection) & _
                 "', AreaLV1ID = " & areaLV1ID & ", AreaLV2ID = " & areaLV2ID & ", AreaLV3ID = " & areaLV3ID & ", DeliveryTelephone = '" & _
                 ReplaceSuitableStringForSQL(telephone) & "', DeliveryMobile = '" & ReplaceSuitableStringForSQL(mobile) & "', DeliveryNote = '" & ReplaceSuitableStringForSQL(deliveryNote) & _
                 "', QuoteTime = " & quoteTime & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Reads one saved customer address by its AddressID from Delivery_CustomerAddress.
    ''' </summary>
    Public Shared Function GetDeliveryCustomerAddress(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal customerAddressID As Integer) As DataTable
        Dim sqlStr As String
        Dim dataTb As DataTable
        sqlStr = "Select * From Delivery_CustomerAddress Where AddressID = " & customerAddressID
        ' Any exception from the query is caught, and a new DataTable with no columns is returned.
        ' Callers should check Rows.Count before reading a column by name, because the failure
        ' case has no columns.
        Try
            dataTb = dbUtil.List(sqlStr, objCnn)
            Return dataTb
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Reads the delivery detail of one transaction from the front table when isFrontTable is True
    ''' and from the non-front table otherwise.
    ''' </summary>
    Public Shared Function GetOrderTransactionDeliveryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal isFrontTable As Boolean) As DataTable
        Dim sqlStr As String
        Dim tableName As String
        Dim dataTb As DataTable

        If isFrontTable Then
            ' The table names are padded with spaces so they keep apart from the words they are
            ' joined to.
            tableName = " OrderTransactionDeliveryDetailFront "
        Else
            tableName = " OrderTransactionDeliveryDetail "
        End If
        sqlStr = "Select * From " & tableName & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dataTb = dbUtil.List(sqlStr, objCnn)
        Return dataTb
    End Function

    ''' <summary>
    ''' Changes only DeliveryName and MemberID on the front delivery row and leaves the address
    ''' fields untouched.
    ''' </summary>
    Public Shared Function UpdateTransactionDeliveryName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                         ByVal deliveryName As String, ByVal memberID As Integer) As Integer
        Dim sqlStr As String
        sqlStr = "Update OrderTransactionDeliveryDetailFront Set DeliveryName = '" & ReplaceSuitableStringForSQL(deliveryName) & "', MemberID = " & memberID & _
                 " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Sets only DeliveryStatus on the front delivery row. The status value is written exactly as
    ''' the caller passes it.
    ''' </summary>
    Public Shared Function UpdateDeliveryTransactionStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal deliveryStatus As Integer) As Integer
        Dim sqlStr As String

        sqlStr = "Update OrderTransactionDeliveryDetailFront Set DeliveryStatus = " & deliveryStatus & " Where TransactionID = " & transID & " AND ComputerID = " & transComID

        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Sets TransactionStatusID on the front or non-front transaction row, as chosen by
    ''' isFrontTable.
    ''' </summary>
    Public Shared Function UpdateTransactionStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, _
                                                   ByVal isFrontTable As Boolean, ByVal transStatus As Integer) As Integer
        Dim sqlStr As String
        Dim tableName As String
        If isFrontTable Then
            tableName = " OrderTransactionFront "
        Else
            tableName = " OrderTransaction "
        End If
        ' "Set" follows tableName with no space of its own and depends on the trailing space
        ' inside both table names. Removing that padding would run the two words together in the
        ' SQL.
        sqlStr = "Update " & tableName & "Set TransactionStatusID = " & transStatus & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' The split tables are keyed by SplitTransactionID and SplitComputerID, not by TransactionID
    ''' and ComputerID as the other updates are.
    ''' </summary>
    Public Shared Function UpdateSplitTransactionStatus(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal splitTransID As Integer, ByVal splitTransComID As Integer, _
                                                        ByVal isFrontTable As Boolean, ByVal transStatus As Integer) As Integer
        Dim sqlStr As String
        Dim tableName As String
        If isFrontTable Then
            tableName = " SplitOrderTransactionFront "
        Else
            tableName = " SplitOrderTransaction "
        End If
        ' As in UpdateTransactionStatus, the keyword "Set" relies on the trailing space stored in
        ' tableName.
        sqlStr = "Update " & tableName & "Set SplitTransactionStatusID = " & transStatus & " Where SplitTransactionID = " & splitTransID & " AND SplitComputerID = " & splitTransComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' MySQL LOCK TABLES requires every alias a locked session uses to be locked as well.
    ''' OrderDetailFront is therefore locked under its plain name for the MAX query and under od for
    ''' the INSERT ... SELECT. LOCK TABLES also commits any transaction that is open on the
    ''' connection.
    ''' </summary>
    Private Shared Function LockTableForCopyOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim sqlStr As String
        sqlStr = "Lock Table OrderDetailFront WRITE, OrderDetailFront od WRITE "
        ' The result of sqlExecute is not kept.
        dbUtil.sqlExecute(sqlStr, objCnn)
    End Function


    ''' <summary>
    ''' Turns a reserved front transaction into an open one. The status is forced to 1, the guest
    ''' count is written to both NoCustomer and NoCustomerWhenOpen, and memberID is stored in
    ''' MemberDiscountID.
    ''' </summary>
    Public Shared Function UpdateTransactionFromReserveDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, _
                                                              ByVal transComID As Integer, ByVal staffID As Integer, ByVal customerName As String, ByVal saleMode As Integer, _
                                                              ByVal noCustomer As Integer, ByVal saleDate As Date, ByVal openTime As String, _
                                                              ByVal tableID As Integer, ByVal shopID As Integer, ByVal memberID As Integer, _
                                                              ByVal memberPriceID As Integer) As Integer
        Dim sqlStr As String
        ' openTime is appended unquoted, so it must already be an SQL value. saleDate is converted
        ' by FormatDateForMySQL.
        sqlStr = "Update OrderTransactionFront Set OpenStaffID = " & staffID & ", OpenTime = " & openTime & ", TransactionStatusID = 1, SaleMode = " & saleMode & _
                 ", NoCustomer = " & noCustomer & ", NoCustomerWhenOpen = " & noCustomer & ", SaleDate = " & FormatDateForMySQL(saleDate) & ", TableID = " & tableID & ", ShopID = " & shopID & _
                 ", MemberDiscountID = " & memberID & ", MemberPriceGroupID = " & memberPriceID & " Where TransactionID = " & transID & " AND ComputerID = " & transComID
        Return dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

    ''' <summary>
    ''' Copies one order line of the source transaction into the destination transaction under a new
    ''' OrderDetailID. The caller supplies the amount, staff, computer and time. LastTransactionID
    ''' and LastComputerID record the source pair, and the new ID is returned.
    ''' </summary>
    Public Shared Function CopyOrderDetailToNewOrderDetailFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal fromTransID As Integer, ByVal fromComID As Integer, _
                                                                ByVal fromOrderID As Integer, ByVal toTransID As Integer, _
                                                                ByVal toComID As Integer, ByVal copyAmount As Decimal, ByVal copyStaffID As Integer, ByVal copyFromComID As Integer, _
                                                                ByVal copyDateTime As String) As Integer
        Dim dataTb As DataTable
        Dim sqlStr As String
        Dim newOrderID As Integer
        ' The write lock stops other sessions from inserting into OrderDetailFront between reading
        ' the maximum and inserting the row. Without it, two concurrent copies could compute the
        ' same new OrderDetailID.
        LockTableForCopyOrderDetail(dbUtil, objCnn)
        ' The lock is released even when a statement below fails, as in GetAndUpdateQueueNumberForFastFood.
        Try
            sqlStr = "Select Max(OrderDetailID) +1 as NewOrderID From OrderDetailFront Where TransactionID = " & toTransID & " AND ComputerID = " & toComID
            dataTb = dbUtil.List(sqlStr, objCnn)
            ' MAX over no rows is NULL, so the first line copied into an empty transaction gets ID
            ' 1.
            If Not IsDBNull(dataTb.Rows(0)("NewOrderID")) Then
                newOrderID = CInt(dataTb.Rows(0)("NewOrderID"))
            Else
                newOrderID = 1
            End If

            ' The column list and the SELECT list must line up position by position. The invariant
            ' culture always writes the amount with a period, e.g. 1.5, whatever the thread
            ' culture. If fromOrderID matches no row, nothing is inserted, yet the computed ID is
            ' still returned.
            sqlStr = "Insert INTO OrderDetailFront(OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType,  " & _
                     " OrderStatusID, SaleMode, Amount, Price, RetailPrice, MinimumPrice, Comment, OtherFoodName, OtherProductGroupID,  " & _
                     " DiscountAllow, LastTransactionID, LastComputerID, Deleted, PrinterID, PrintGroup,  " & _
                     " PromotionPriceID, PromotionNPriceID, OrderStaffID, OrderComputerID, OrderTableID,  " & _
                     " SubmitOrderDateTime, VoidStaffID, VATType,  NoPrintBill, StaffID,   " & _
                     " SubRoomID, StartTime, DurationTime, HasServiceCharge, PrintStatus) SELECT " & newOrderID & ", " & toTransID & ", " & toComID & ", ProductID, ProductSetType,  " & _
                     " OrderStatusID, SaleMode, " & copyAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", Price, RetailPrice, MinimumPrice, Comment, OtherFoodName,  " & _
                     " OtherProductGroupID, DiscountAllow, " & fromTransID & "," & fromComID & ", Deleted, PrinterID,  " & _
                     " PrintGroup, PromotionPriceID, PromotionNPriceID, " & copyStaffID & ", " & copyFromComID & ", OrderTableID, " & copyDateTime & ", VoidStaffID, VATType, NoPrintBill,  " & _
                     " StaffID, SubRoomID, StartTime, DurationTime, HasServiceCharge, PrintStatus " & _
                     "FROM OrderDetailFront od Where TransactionID = " & fromTransID & " AND ComputerID = " & fromComID & " AND OrderDetailID = " & fromOrderID
            dbUtil.sqlExecute(sqlStr, objCnn)
        Finally
            POSUtilSQL.UnLockAllTable(dbUtil, objCnn)
        End Try
        ' The ID is returned after the Finally block has released the lock.
        Return newOrderID
    End Function

    ''' <summary>
    ''' Performs the same copy as the overload above, but inside objTrans and without any table
    ''' lock. It differs in one way: LastTransactionID and LastComputerID are copied from the source
    ''' row instead of being set to the source pair.
    ''' </summary>
    Public Shared Function CopyOrderDetailToNewOrderDetailFront(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                                ByVal fromTransID As Integer, ByVal fromComID As Integer, _
                                                                   ByVal fromOrderID As Integer, ByVal toTransID As Integer, _
                                                                   ByVal toComID As Integer, ByVal copyAmount As Decimal, ByVal copyStaffID As Integer, ByVal copyFromComID As Integer, _
                                                                   ByVal copyDateTime As String) As Integer
        Dim dataTb As DataTable
        Dim sqlStr As String
        Dim newOrderID As Integer
        ' The MAX query runs in the same transaction as the insert, so it sees lines this
        ' transaction has already added.
        sqlStr = "Select Max(OrderDetailID) +1 as NewOrderID From OrderDetailFront Where TransactionID = " & toTransID & " AND ComputerID = " & toComID
        dataTb = dbUtil.List(sqlStr, objCnn, objTrans)
        ' An empty destination transaction again starts at 1.
        If Not IsDBNull(dataTb.Rows(0)("NewOrderID")) Then
            newOrderID = CInt(dataTb.Rows(0)("NewOrderID"))
        Else
            newOrderID = 1
        End If

        sqlStr = "Insert INTO OrderDetailFront(OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType,  " & _
                 " OrderStatusID, SaleMode, Amount, Price, RetailPrice, MinimumPrice, Comment, OtherFoodName, OtherProductGroupID,  " & _
                 " DiscountAllow, LastTransactionID, LastComputerID, Deleted, PrinterID, PrintGroup,  " & _
                 " PromotionPriceID, PromotionNPriceID, OrderStaffID, OrderComputerID, OrderTableID,  " & _
                 " SubmitOrderDateTime, VoidStaffID, VATType, NoPrintBill, StaffID,   " & _
                 " SubRoomID, StartTime, DurationTime, HasServiceCharge, PrintStatus) SELECT " & newOrderID & ", " & toTransID & ", " & toComID & ", ProductID, ProductSetType,  " & _
                 " OrderStatusID, SaleMode, " & copyAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", Price, RetailPrice, MinimumPrice, Comment, OtherFoodName,  " & _
                 " OtherProductGroupID, DiscountAllow, LastTransactionID, LastComputerID, Deleted,  " & _
                 " PrinterID, PrintGroup, PromotionPriceID, PromotionNPriceID, " & copyStaffID & ", " & copyFromComID & ", OrderTableId, " & copyDateTime & ", VoidStaffID, VATType, NoPrintBill,  " & _
                 " StaffID, SubRoomID, StartTime, DurationTime, HasServiceCharge, PrintStatus " & _
                 "FROM OrderDetailFront Where TransactionID = " & fromTransID & " AND ComputerID = " & fromComID & " AND OrderDetailID = " & fromOrderID

        ' The row is written within objTrans, so it takes effect only if the caller commits.
        dbUtil.sqlExecute(sqlStr, objCnn, objTrans)
        Return newOrderID
    End Function

    ''' <summary>
    ''' Passing 0 as closeComID makes the overload delete every row of MaxTransactionReceiptID.
    ''' </summary>
    Public Shared Function ResetReceiptNoInOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer) As Integer
        Return ResetReceiptNoInOrderTransaction(dbUtil, objCnn, transID, transComID, 0)
    End Function

    ''' <summary>
    ''' Clears the receipt year, month, number and CloseComputerID of one front transaction, then
    ''' deletes receipt counters. With no counter row, the receipt numbering methods recompute the
    ''' next number from the highest ReceiptID in the receipt table.
    ''' </summary>
    Public Shared Function ResetReceiptNoInOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal closeComID As Integer) As Integer
        Dim sqlStr As String
        sqlStr = "Update OrderTransactionFront Set ReceiptYear = 0, ReceiptMonth = 0, ReceiptID = 0, CloseComputerID = 0 Where TransactionID = " & transID & " AND ComputerID = " & transComID
        dbUtil.sqlExecute(sqlStr, objCnn)
        ' The trailing space lets the optional Where clause be appended directly.
        sqlStr = "Delete From MaxTransactionReceiptID "
        ' The filter is on the ComputerID column only. Per-shop counters store their shop ID in
        ' that same column, so a shop whose ID equals closeComID loses its counters as well.
        If closeComID <> 0 Then sqlStr = sqlStr & "Where ComputerID = " & closeComID
        dbUtil.sqlExecute(sqlStr, objCnn)
    End Function

End Class
