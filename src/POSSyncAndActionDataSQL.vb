'*********************************************************************************************************************
'SyncDataLogFront & ActionDataLog SQL function in Front Server, as like sub-level and outlet server
'Pos Sync And Action Data SQL class
'Version: 1.0
'Create Date: 29/4/2013
'**********************************************************************************************************************
Public Class POSSyncAndActionDataSQL

    'Insert SyncDataLogFront
    Public Shared Function InsertSyncDataLogFront(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, ByVal syncType As Integer, ByVal syncTime As String, ByVal keyID1 As Integer, ByVal keyID2 As Integer, ByVal keyID3 As Integer, ByVal keyID4 As Integer, ByVal keyText As String, ByVal syncNote As String, ByVal insertDate As String) As Integer
        ' SyncSuccess always starts at 0, and InsertDate and UpdateDate both get the same
        ' insertDate value. syncTime and insertDate are spliced in without quotes, so the caller
        ' must pass text that is already a valid SQL value or expression. keyText and syncNote go
        ' through ReplaceSuitableStringForSQL and are quoted.
        Dim sqlString As String = "Insert INTO SyncDataLogFront(ProductLevelID, SyncType, SyncTime, SyncSuccess, KeyID1, KeyID2, KeyID3, KeyID4, KeyText,  SyncNote, InsertDate, UpdateDate) VALUES(" & productLevelID & ", " & syncType & ", " & syncTime & ", 0, " & keyID1 & ", " & keyID2 & ", " & keyID3 & ", " & keyID4 & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(keyText) & "', '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(syncNote) & "', " & insertDate & ", " & insertDate & ")  "
        ' The result of dbUtil.sqlExecute is handed straight back to the caller.
        InsertSyncDataLogFront = dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function

    Public Shared Function SynctData_InsertActivateOrUpdateMember(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, ByVal syncTime As String, ByVal memberID As Integer, ByVal syncType As Integer, ByVal syncNote As String, ByVal insertDate As String) As Integer
        ' The member ID goes into KeyID1 and the other three keys are 0. KeyText is empty, and the
        ' caller chooses the sync type, so insert, activate and update share this one path.
        Return InsertSyncDataLogFront(dbUtil, objCnn, objTrans, productLevelID, syncType, syncTime, memberID, 0, 0, 0, "", syncNote, insertDate)
    End Function

	Public Shared Function SynctData_InsertRewardPointHistory(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, ByVal syncTime As String, ByVal historyID As String, ByVal historyComputerID As Integer, ByVal syncNote As String, ByVal insertDate As String) As Integer
		' The sync type is fixed at 3. The history ID is a string, so it travels in KeyText rather
		' than an integer key column, and the computer ID goes into KeyID1.
		Return InsertSyncDataLogFront(dbUtil, objCnn, objTrans, productLevelID, 3, syncTime, historyComputerID, 0, 0, 0, historyID, syncNote, insertDate)
    End Function

    Public Shared Function SynctData_InsertCouponVoucherStatus(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal productLevelID As Integer, ByVal syncTime As String, ByVal voucherTypeID As Integer, ByVal couponVoucherNo As String, ByVal syncNote As String, ByVal insertDate As String) As Integer
        ' The sync type is fixed at 4. The voucher type ID goes into KeyID1 and the coupon or
        ' voucher number into KeyText.
        Return InsertSyncDataLogFront(dbUtil, objCnn, objTrans, productLevelID, 4, syncTime, voucherTypeID, 0, 0, 0, couponVoucherNo, syncNote, insertDate)
    End Function

    Public Shared Function DeleteSyncDataLogFront(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal syncID As Integer, ByVal productLevelID As Integer) As Integer
        ' A row is removed only when both SyncID and ProductLevelID match, so a sync ID under a
        ' different product level is left alone.
        Dim sqlString As String = "Delete From SyncDataLogFront Where SyncID = " & syncID & " AND ProductLevelID = " & productLevelID
        DeleteSyncDataLogFront = dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function

    'Action Data SQL
    Public Shared Function InsertActionDataLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal actionType As Integer, ByVal keyID1 As Integer, ByVal keyID2 As Integer, ByVal keyID3 As Integer, ByVal keyID4 As Integer, ByVal keyText As String, ByVal actionNote As String, ByVal actionTime As String, ByVal shopID As Integer, ByVal staffID As Integer) As Integer
        ' A fresh GUID is made on each call and becomes the row's ActionUDID, which is the key
        ' that DeleteActionDataLog matches on.
        Dim actionUDID As String = POSUtilSQL.CreateNewGUID
        ' The GUID is escaped the same way as other text before being quoted, so
        ' DeleteActionDataLog can match it by escaping its argument identically.
        actionUDID = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(actionUDID)
        ' As with syncTime, actionTime is not quoted and must already be SQL-ready. The shop ID
        ' goes into ActionAtShopID; there is no ProductLevelID column in this table.
        Dim sqlString As String = "Insert INTO ActionDataLog(ActionUDID, ActionType, KeyID1, KeyID2, KeyID3, KeyID4, KeyText, ActionNote, ActionTime, ActionAtShopID, ActionStaffID) VALUES('" & actionUDID & "', " & actionType & ", " & keyID1 & ", " & keyID2 & ", " & keyID3 & ", " & keyID4 & ", '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(keyText) & "', '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(actionNote) & "', " & actionTime & ", " & shopID & ", " & staffID & ")  "
        InsertActionDataLog = dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Both statements run on the same connection and objTrans, so the Members update and the log
    ''' row stand or fall with the caller's transaction. The returned value is only the
    ''' ActionDataLog insert result.
    ''' </summary>
    Public Shared Function ActionData_InsertMemberAction(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal actionType As Integer, ByVal memberID As Integer, ByVal actionNote As String, ByVal actionTime As String, ByVal actionAtShopID As Integer, ByVal actionStaffID As Integer) As Integer
        'Update data in members first
        UpdateMemberChangeDataAtShop(dbUtil, objCnn, objTrans, actionAtShopID, memberID, actionType)
        'Insert Data to ActionDataLog after
        ActionData_InsertMemberAction = InsertActionDataLog(dbUtil, objCnn, objTrans, actionType, memberID, 0, 0, 0, "", actionNote, actionTime, actionAtShopID, actionStaffID)
    End Function

    ''' <summary>
    ''' Stamps the shop where a member was inserted, updated or activated onto the matching Members
    ''' columns. The function's own value stays at the Integer default 0 on every path, and
    ''' ActionData_InsertMemberAction does not read it.
    ''' </summary>
    Private Shared Function UpdateMemberChangeDataAtShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal shopID As Integer, ByVal memberID As Integer, ByVal actionType As Integer) As Integer
        ' Any action type other than 1, 2 or 3 returns before the ProductLevel lookup, so no query
        ' runs.
        If actionType <> 1 AndAlso actionType <> 2 AndAlso actionType <> 3 Then Return 0
        ' The shop ID is looked up as a ProductLevelID to copy its ID, code and name onto the
        ' member.
        Dim sqlString As String = "Select ProductLevelID, ProductLevelCode, ProductLevelName From ProductLevel Where ProductLevelID = " & shopID
        Dim tbl As DataTable = dbUtil.List(sqlString, objCnn, objTrans)
        ' For an unknown shop the member is left unchanged, but the caller still writes the
        ' ActionDataLog row.
        If tbl.Rows.Count = 0 Then Return 0
        ' Nulls are replaced with empty text in the in-memory row only, so the string building
        ' below gets text instead of DBNull.
        If IsDBNull(tbl.Rows(0)("ProductLevelCode")) Then tbl.Rows(0)("ProductLevelCode") = ""
        If IsDBNull(tbl.Rows(0)("ProductLevelName")) Then tbl.Rows(0)("ProductLevelName") = ""
        Dim columnCodeWithValue As String = ""
        ' For example, actionType 1, shop 12 with code "A1" and name "Main" builds
        ' "InsertAtProductLevelID = 12, InsertAtProductLevelCode = 'A1', InsertAtProductLevelName
        ' = 'Main' ".
        Select Case actionType
            Case 1 'Insert
                columnCodeWithValue = "InsertAtProductLevelID = " & tbl.Rows(0)("ProductLevelID") & ", InsertAtProductLevelCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelCode")) & "', InsertAtProductLevelName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelName")) & "' "
            Case 3 'Activate
                columnCodeWithValue = "ActivateAtProductLevelID = " & tbl.Rows(0)("ProductLevelID") & ", ActivateAtProductLevelCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelCode")) & "', ActivateAtProductLevelName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelName")) & "' "
            Case 2 'Update
                columnCodeWithValue = "UpdateAtProductLevelID = " & tbl.Rows(0)("ProductLevelID") & ", UpdateAtProductLevelCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelCode")) & "', UpdateAtProductLevelName = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tbl.Rows(0)("ProductLevelName")) & "' "
            Case Else
                Return 0
        End Select
        ' memberID is an Integer and is placed unquoted in the WHERE clause.
        sqlString = "Update Members Set " & columnCodeWithValue & " Where MemberID = " & memberID
        dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function

    Public Shared Function DeleteActionDataLog(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection, ByVal objTrans As MySql.Data.MySqlClient.MySqlTransaction, ByVal actionUDID As String) As Integer
        ' The UDID is escaped just as InsertActionDataLog escaped it when storing, so the same
        ' GUID string finds its row.
        Dim sqlString As String = "Delete From ActionDataLog Where ActionUDID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(actionUDID) & "' "
        Return dbUtil.sqlExecute(sqlString, objCnn, objTrans)
    End Function


End Class
