Imports System
Imports System.Data
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL.POSControl.CDBUtil
Imports POSTypeClass
Imports POSMySQL.POSControl

''' <summary>
''' Static helpers that read point-of-sale settings, reference data and schema details from a MySQL
''' database, using a CDBUtil instance and a connection that the caller opens and owns. Most methods
''' build a SQL string by concatenation and run it through dbUtil.List for reads or sqlExecute for
''' writes. They turn empty results into defaults such as "", 0, False, "en-US" or the local clock,
''' and some turn query exceptions into an empty DataTable. Overloads that take a MySqlTransaction
''' run the same statement inside the caller's transaction. The payment listings first call
''' StringForGetPayTypeNewField, which reads the PayType schema so that columns an older schema
''' lacks are replaced by constant placeholders. No state is kept between calls, so methods can be
''' called in any order.
''' </summary>
Public Class POSUtilSQL

    ''' <summary>
    ''' Reads the clock of the MySQL server with NOW(), not the local machine, so stamps written by
    ''' different terminals use one time source. If the query returns no rows, the local Now is used
    ''' instead.
    ''' </summary>
    Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DateTime
        Dim szQuery As String
        Dim dtTemp As DataTable

        szQuery = "Select Now() as CurDateTime "
        dtTemp = dbUtil.List(szQuery, objCnn)

        If dtTemp.Rows.Count = 0 Then
            Return Now
        Else
            ' MySqlClient hands NOW() back as a DateTime boxed in Object, and CType unboxes it.
            Return CType(dtTemp.Rows(0)("CurDateTime"), Date)
        End If
    End Function

    ''' <summary>
    ''' Same as the overload above, but the query goes through the List overload that takes
    ''' objTrans, for callers that already hold a transaction on objCnn.
    ''' </summary>
    Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction) As DateTime
        Dim szQuery As String
        Dim dtTemp As DataTable

        szQuery = "Select Now() as CurDateTime "
        dtTemp = dbUtil.List(szQuery, objCnn, objTrans)

        If dtTemp.Rows.Count = 0 Then
            Return Now
        Else
            Return CType(dtTemp.Rows(0)("CurDateTime"), Date)
        End If
    End Function

    ''' <summary>
    ''' Writes eMessage to ErrorLog, stamped with the server time. That stamp comes from a separate
    ''' GetServerCurrentDateTime round trip on the same connection, made before the insert runs.
    ''' </summary>
    Public Shared Function InsertErrorDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal eMessage As String) As Integer
        Dim szQuery, strError As String
        Dim intPos As Integer
        ' Removes every apostrophe before any escaping. InStr is 1-based and returns 0 when no
        ' apostrophe is left, which ends the loop. Example: "can't open 'db'" has its first quote
        ' at 4, so Mid(s,1,3) & Mid(s,5) gives "cant open 'db'". The next passes remove the other
        ' two quotes, giving "cant open db".
        intPos = InStr(eMessage, "'")
        strError = eMessage
        Do While intPos > 0
            strError = (Mid(strError, 1, intPos - 1) & Mid(strError, intPos + 1))
            intPos = InStr(strError, "'")
        Loop
        ' The stripped text still goes through ReplaceSuitableStringForSQL inside the quotes. The
        ' date from FormatDateTimeForMySQL is placed with no quotes around it, so that helper's
        ' output has to be a complete SQL literal.
        szQuery = "Insert INTO ErrorLog(ErrorMessage, ErrorTime) " & _
            "Values ('" & ReplaceSuitableStringForSQL(strError) & "', " & _
            FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, objCnn)) & ") "
        dbUtil.sqlExecute(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Loads one staff record into a Data_StaffDetail. Callers detect a missing staff by iStaffID =
    ''' 0, because that is the only field set when no row matches. The other fields keep whatever
    ''' defaults Data_StaffDetail gives them.
    ''' </summary>
    Public Shared Function GetStaffDetailInfo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal staffID As Integer) As Data_StaffDetail
        Dim szQuery As String
        Dim dtResult As DataTable

        Dim clsResult As New Data_StaffDetail

        szQuery = "Select StaffID, StaffRoleID, StaffCode, StaffFirstName, StaffLastName " & _
            "From Staffs Where StaffID = " & staffID
        dtResult = dbUtil.List(szQuery, objCnn)

        If dtResult.Rows.Count = 0 Then
            clsResult.iStaffID = 0
        Else
            ' StaffID, StaffRoleID and StaffCode are converted without a DBNull check, unlike the
            ' two name columns. A NULL in any of these three makes CType throw, so they must be
            ' filled in the Staffs table.
            clsResult.iStaffID = CType(dtResult.Rows(0)("StaffID"), Integer)
            clsResult.iStaffRoleID = CType(dtResult.Rows(0)("StaffRoleID"), Integer)
            clsResult.szStaffCode = CType(dtResult.Rows(0)("StaffCode"), String)
            If Not IsDBNull(dtResult.Rows(0)("StaffFirstName")) Then
                clsResult.szStaffFirstName = CType(dtResult.Rows(0)("StaffFirstName"), String)
            Else
                clsResult.szStaffFirstName = ""
            End If
            If Not IsDBNull(dtResult.Rows(0)("StaffLastName")) Then
                clsResult.szStaffLastName = CType(dtResult.Rows(0)("StaffLastName"), String)
            Else
                clsResult.szStaffLastName = ""
            End If
            ' The full name joins the parts with two spaces. "Ann" and "Lee" give "Ann  Lee", and
            ' two NULL names give a string of just the two spaces.
            clsResult.szStaffFullName = clsResult.szStaffFirstName & "  " & clsResult.szStaffLastName
        End If

        Return clsResult
    End Function

    ''' <summary>
    ''' Returns the provinces for one language sorted by name. The table is empty, not Nothing, when
    ''' the language has no provinces.
    ''' </summary>
    Public Shared Function GetAllProvinces(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal langID As Integer) As DataTable
        Dim szQuery As String

        szQuery = " Select ProvinceID, ProvinceName  From Provinces  Where LangID = " & langID & " " & _
            "Order by ProvinceName "

        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Shops are ProductLevel rows keyed by ProductLevelID. A missing shop and a NULL code both
    ''' come back as "", so callers cannot tell the two cases apart.
    ''' </summary>
    Public Shared Function GetShopCode(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal shopID As Integer) As String
        Dim szQuery As String
        Dim dtTemp As DataTable

        szQuery = " Select ProductLevelCode  From ProductLevel  Where ProductLevelID = " & shopID
        dtTemp = dbUtil.List(szQuery, objCnn)

        If dtTemp.Rows.Count = 0 Then
            Return ""
        Else
            If IsDBNull(dtTemp.Rows(0)("ProductLevelCode")) Then
                Return ""
            Else
                Return CType(dtTemp.Rows(0)("ProductLevelCode"), String)
            End If
        End If
    End Function

    ''' <summary>
    ''' Unlike GetShopCode there is no DBNull check here, so a NULL ProductLevelName makes CType
    ''' throw instead of returning "".
    ''' </summary>
    Public Shared Function GetShopName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal shopID As Integer) As String
        Dim szQuery As String
        Dim dtTemp As DataTable

        szQuery = " Select ProductLevelName  From ProductLevel  Where ProductLevelID = " & shopID
        dtTemp = dbUtil.List(szQuery, objCnn)

        If dtTemp.Rows.Count = 0 Then
            Return ""
        Else
            Return CType(dtTemp.Rows(0)("ProductLevelName"), String)
        End If
    End Function

    ''' <summary>
    ''' The row must match both langID and ProvinceID. A province that exists only in another
    ''' language returns "".
    ''' </summary>
    Public Shared Function GetProvince(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal ProvinceID As Integer, ByVal langID As Integer) As String
        Dim szQuery As String
        Dim dtTemp As DataTable

        szQuery = " Select ProvinceID, ProvinceName  From Provinces  Where LangID = " & langID & _
            " AND ProvinceID = " & ProvinceID
        dtTemp = dbUtil.List(szQuery, objCnn)

        If dtTemp.Rows.Count = 0 Then
            Return ""
        Else
            Return CType(dtTemp.Rows(0)("ProvinceName"), String)
        End If
    End Function

    ''' <summary>
    ''' A staff member holds a permission when the join Staffs, StaffRole, StaffPermission and
    ''' PermissionItem yields a row where the staff is not deleted and is activated, and the item's
    ''' PermissionItemParam equals permission. The check goes through the staff's role, not through
    ''' the individual staff.
    ''' </summary>
    Public Shared Function IsStaffHasThisPermission(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal staffID As Integer, ByVal permission As String) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable
        ' Staff ID 1 is granted every permission at once, with no query, whatever its role,
        ' Deleted or Activated values are.
        If staffID = 1 Then Return True

        szQuery = "Select pItem.PermissionItemParam as PermissionName, sf.StaffID as StaffID " & _
            "FROM Staffs sf, StaffRole sr, StaffPermission sp, PermissionItem pItem " & _
            "Where sf.StaffID = " & staffID & " AND " & _
            "sf.StaffRoleID = sr.StaffRoleID AND   " & _
            "sr.StaffRoleID = sp.StaffRoleID AND " & _
            "sp.PermissionItemID = pItem.PermissionItemID AND   " & _
            "sf.Deleted = 0 AND " & _
            "sf.Activated = 1 AND " & _
            "pItem.PermissionItemParam = '" & ReplaceSuitableStringForSQL(permission) & "' "

        dtResult = dbUtil.List(szQuery, objCnn)

        ' Any number of matching rows counts as granted, so a permission listed twice for a role
        ' changes nothing.
        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' True only when the item exists and Deleted = 0. The PermissionName alias is selected but
    ''' only the row count is used.
    ''' </summary>
    Public Shared Function IsPermissionExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal permissionItemID As Integer) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select PermissionItemParam as PermissionName " & _
            "FROM PermissionItem Where PermissionItemID = " & permissionItemID & " AND Deleted = 0 "

        dtResult = dbUtil.List(szQuery, objCnn)

        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Returns the ReceiptHeaderFooter rows with LineType 0 for one shop, in LineOrder.
    ''' GetBillFooter below is the same query with LineType 1.
    ''' </summary>
    Public Shared Function GetBillHeader(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal productLevelID As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select TextInLine, LineOrder " & _
            "From ReceiptHeaderFooter " & _
            "Where LineType = 0 AND ProductLevelID = " & productLevelID & " " & _
            "Order by LineOrder "

        dtResult = dbUtil.List(szQuery, objCnn)

        Return dtResult
    End Function

    Public Shared Function GetBillFooter(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal productLevelID As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select TextInLine, LineOrder " & _
            "From ReceiptHeaderFooter " & _
            "Where LineType = 1 AND ProductLevelID = " & productLevelID & " " & _
            "Order by LineOrder "

        dtResult = dbUtil.List(szQuery, objCnn)

        Return dtResult
    End Function

    ''' <summary>
    ''' General form of GetBillHeader and GetBillFooter: the caller picks lineType and gets every
    ''' column, not just TextInLine and LineOrder.
    ''' </summary>
    Public Shared Function GetReceiptHeaderOrFooter(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal productLevelID As Integer, ByVal lineType As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select * " & _
            "From ReceiptHeaderFooter " & _
            "Where LineType = " & lineType & " AND ProductLevelID = " & productLevelID & " " & _
            "Order by LineOrder "

        dtResult = dbUtil.List(szQuery, objCnn)

        Return dtResult
    End Function

    ''' <summary>
    ''' MySQL UNLOCK TABLES releases only the table locks held by the session behind objCnn. Locks
    ''' taken on other connections stay in place.
    ''' </summary>
    Public Shared Function UnLockAllTable(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As Integer
        Dim szQuery As String
        szQuery = "UnLock Tables;"
        dbUtil.sqlExecute(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' True when SessionEndDayDetail has a row for this shop and date with IsEndDay = 1, meaning
    ''' the day is already closed. The FormatDateForMySQL output is embedded without quotes, like
    ''' the datetime in InsertErrorDetail.
    ''' </summary>
    Public Shared Function IsEndDaySession(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal shopID As Integer, ByVal currentSaleDate As DateTime) As Boolean
        Dim strSql As String
        Dim dtResult As DataTable
        strSql = "Select * From SessionEndDayDetail " & _
                       "Where SessionDate = " & FormatDateForMySQL(currentSaleDate) & " AND " & _
                       "ProductLevelID = " & shopID & " AND " & _
                       "IsEndDay = 1 "
        dtResult = dbUtil.List(strSql, objCnn)
        If dtResult.Rows.Count > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Among the shop's rows still marked IsEndDay = 0, the DESC order puts the latest SessionDate
    ''' at row 0. With no open session the local date is returned (Now.Date, time part zero), not
    ''' the server date from GetServerCurrentDateTime.
    ''' </summary>
    Public Shared Function GetCurrentSaleDate(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal shopID As Integer) As DateTime
        Dim strSql As String
        Dim dtResult As DataTable
        strSql = "Select * From SessionEndDayDetail " & _
                       "Where ProductLevelID = " & shopID & " AND " & _
                       "IsEndDay = 0 Order By SessionDate DESC "
        dtResult = dbUtil.List(strSql, objCnn)
        If dtResult.Rows.Count > 0 Then
            Return CType(dtResult.Rows(0)("SessionDate"), Date)
        Else
            Return Now.Date
        End If
    End Function

    ''' <summary>
    ''' CompanyProfile is looked up with the shop ID as CompanyID, the same pairing GetShopProperty
    ''' uses in its join. A missing row and a NULL AccountingCode both return "". The Object value
    ''' reaches the String return by implicit late-bound conversion.
    ''' </summary>
    Public Shared Function GetShopBranchName(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal shopID As Integer) As String
        Dim strSql As String
        Dim dtResult As DataTable
        strSql = "Select * From CompanyProfile " & _
                       "Where CompanyID = " & shopID
        dtResult = dbUtil.List(strSql, objCnn)
        If dtResult.Rows.Count = 0 Then Return ""
        If Not IsDBNull(dtResult.Rows(0)("AccountingCode")) Then
            Return dtResult.Rows(0)("AccountingCode")
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns RegistrationNumber for one computer, or "" when the computer row is missing or the
    ''' column is NULL.
    ''' </summary>
    Public Shared Function GetComputerRegisterNumber(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objcnn As MySqlConnection, ByVal comID As Integer) As String
        Dim strSQL As String
        Dim dtTemp As DataTable
        strSQL = "Select * From ComputerName Where ComputerID = " & comID
        dtTemp = dbUtil.List(strSQL, objcnn)
        If dtTemp.Rows.Count = 0 Then Return ""
        If IsDBNull(dtTemp.Rows(0)("RegistrationNumber")) Then
            Return ""
        Else
            Return dtTemp.Rows(0)("RegistrationNumber")
        End If
    End Function

    ''' <summary>
    ''' Reads the PropertyValue stored for the fixed ProgramTypeID/PropertyID pair, keyed by shop
    ''' ID. It returns 0 when the shop has no row, and a NULL PropertyValue would make CType throw.
    ''' </summary>
    Public Shared Function GetPickTransactionAccountType(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Integer
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select * From ProgramPropertyValue " & _
            "Where ProgramTypeID = 1 AND PropertyID = 30 AND KeyID = " & shopID

        dtResult = dbUtil.List(szQuery, objCnn)

        If dtResult.Rows.Count = 0 Then Return 0
        Return CType(dtResult.Rows(0)("PropertyValue"), Integer)
    End Function

    ''' <summary>
    ''' SHOW FIELDS ... WHERE Field = name returns one row when the column exists. tableName is
    ''' inserted verbatim, so it must be a valid table identifier. For a missing table the statement
    ''' itself errors, so call IsTableExist first when the table may be absent. This overload runs
    ''' inside objTrans.
    ''' </summary>
    Public Shared Function IsFieldNameExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
        ByVal tableName As String, ByVal fieldName As String) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Show FIELDS From " & tableName & " Where Field = '" & ReplaceSuitableStringForSQL(fieldName) & "'"

        dtResult = dbUtil.List(szQuery, objCnn, objTrans)

        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Same check as the overload above, run without a transaction.
    ''' </summary>
    Public Shared Function IsFieldNameExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, _
        ByVal tableName As String, ByVal fieldName As String) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Show FIELDS From " & tableName & " Where Field = '" & ReplaceSuitableStringForSQL(fieldName) & "'"

        dtResult = dbUtil.List(szQuery, objCnn)

        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Checks against a SHOW FIELDS result already loaded by GetTableInfo, which saves a round trip
    ''' for each column when several are checked. DataTable.Select compares strings by
    ''' dtField.CaseSensitive, False by default, so "itemid" matches "ItemID".
    ''' </summary>
    Public Shared Function IsFieldNameExist(ByVal dtField As DataTable, _
        ByVal fieldName As String) As Boolean
        Dim drResult() As DataRow
        drResult = dtField.Select("Field = '" & ReplaceSuitableStringForSQL(fieldName) & "'")
        If drResult.Length = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' SHOW TABLES LIKE looks only in the connection's current database and treats the name as a
    ''' LIKE pattern. % and _ in tableName act as wildcards, so "Pay_Type" would also match a table
    ''' named "PayXType".
    ''' </summary>
    Public Shared Function IsTableExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal tableName As String) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Show TABLES Like '" & ReplaceSuitableStringForSQL(tableName) & "'"

        dtResult = dbUtil.List(szQuery, objCnn)

        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Same check as the overload above, run inside objTrans.
    ''' </summary>
    Public Shared Function IsTableExist(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal tableName As String) As Boolean
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Show TABLES Like '" & ReplaceSuitableStringForSQL(tableName) & "'"

        dtResult = dbUtil.List(szQuery, objCnn, objTrans)

        If dtResult.Rows.Count = 0 Then Return False Else Return True
    End Function

    ''' <summary>
    ''' Returns the SHOW FIELDS result for tableName, with one row per column and the name in
    ''' "Field". This is the input the DataTable overload of IsFieldNameExist expects. tableName is
    ''' inserted verbatim.
    ''' </summary>
    Public Shared Function GetTableInfo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
         ByVal objCnn As MySqlConnection, ByVal tableName As String) As DataTable
        Dim szQuery As String

        szQuery = "Show FIELDS From " & tableName

        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Same as the overload above, run inside objTrans.
    ''' </summary>
    Public Shared Function GetTableInfo(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal tableName As String) As DataTable
        Dim szQuery As String

        szQuery = "Show FIELDS From " & tableName

        Return dbUtil.List(szQuery, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Keeps only the PayType rows whose PayTypeProperty contains paymentPropertyID, as decided by
    ''' PayTypeFormat_Data.IsSetThisPropertyInPaymentProperty. Any exception from the query gives an
    ''' empty table instead of propagating.
    ''' </summary>
    Public Shared Function ListPaymentThatSetThisPropertyID(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
     ByVal objCnn As MySqlConnection, ByVal paymentPropertyID As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable
        Dim isNeedDelete As Boolean
        szQuery = "Select * From PayType Where PayTypeProperty <> ''"
        Try
            dtResult = dbUtil.List(szQuery, objCnn)
        Catch ex As Exception
            dtResult = New DataTable
        End Try

        ' A VB For loop fixes its upper bound once at the start, so after removals the bound is
        ' too high. The Exit For stops the loop once i reaches the shrunken count. Example: rows
        ' A, B, C with B dropped. At i=1, B is removed and i goes back to 0, so Next moves to 1,
        ' where C now sits. At i=2 the count is 2, so the loop exits.
        For i As Integer = 0 To dtResult.Rows.Count - 1
            If i = dtResult.Rows.Count Then Exit For
            isNeedDelete = False
            ' In MySQL, NULL <> '' is not true, so the query already leaves out NULL values. This
            ' branch drops any that still appear.
            If IsDBNull(dtResult.Rows(i)("PayTypeProperty")) Then
                isNeedDelete = True
            Else
                If PayTypeFormat_Data.IsSetThisPropertyInPaymentProperty(dtResult.Rows(i)("PayTypeProperty"), paymentPropertyID) Then
                    isNeedDelete = False
                Else
                    isNeedDelete = True
                End If
            End If
            If isNeedDelete Then
                dtResult.Rows.RemoveAt(i)
                ' Stepping back one keeps the next row, which has just moved into index i, from
                ' being skipped.
                i = i - 1
            End If
        Next
        Return dtResult
    End Function

    ''' <summary>
    ''' All columns of one printer. An unknown printerID gives an empty table.
    ''' </summary>
    Public Shared Function GetPrinter(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection, _
        ByVal printerID As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable
        szQuery = "Select * From Printers Where PrinterID = " & printerID
        dtResult = dbUtil.List(szQuery, objCnn)
        Return dtResult
    End Function

    ''' <summary>
    ''' The full ComputerName row, where GetComputerRegisterNumber picks out just one column of the
    ''' same row.
    ''' </summary>
    Public Shared Function GetComputerProperty(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objcnn As MySqlConnection, ByVal comID As Integer) As DataTable
        Dim szQuery As String
        szQuery = "Select * From ComputerName Where ComputerID = " & comID
        Return DBUtil.List(szQuery, objcnn)
    End Function

    ''' <summary>
    ''' Returns every row and column of the Property table, unfiltered.
    ''' </summary>
    Public Shared Function GetMainProperty(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
                    ByVal objCnn As MySqlConnection) As DataTable
        Dim szQuery As String
        szQuery = "Select * From Property "
        Return DBUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' An inner join of ProductLevel and CompanyProfile on the shared ID. It aliases ProductLevelID
    ''' as ShopID and CompanyVAT as POSVAT. A shop without a CompanyProfile row gives an empty
    ''' result even though the shop exists.
    ''' </summary>
    Public Shared Function GetShopProperty(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim szQuery As String
        szQuery = "Select pl.*, pl.ProductLevelID as ShopID, cp.CompanyVAT as POSVAT, cp.AccountingCode " & _
            "FROM ProductLevel pl, CompanyProfile cp " & _
            "Where  pl.ProductLevelID = " & shopID & " AND " & _
                "cp.CompanyID = pl.ProductLevelID "
        Return DBUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Joins the shop's sale-mode settings to SaleMode and keeps only modes with Deleted = 0.
    ''' Select * returns the columns of both tables.
    ''' </summary>
    Public Shared Function GetSaleModeProperty(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim szQuery As String
        szQuery = "Select * " & _
            "FROM SaleModeProductLevelProperty sp, SaleMode s " & _
            "Where sp.ProductLevelID = " & shopID & " AND " & _
                "sp.SaleMode = s.SaleModeID AND " & _
                "s.Deleted = 0 "
        Return DBUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Passing -1 means no APISaleType filter, so every sale type set up for the shop is returned.
    ''' </summary>
    Public Shared Function GetOrderingWebAPISaleTypeShopSetting(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objcnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Return GetOrderingWebAPISaleTypeShopSetting(DBUtil, objcnn, shopID, -1)
    End Function

    Public Shared Function GetOrderingWebAPISaleTypeShopSetting(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objcnn As MySqlConnection, ByVal shopID As Integer, ByVal APISaleType As Integer) As DataTable
        Dim dtResult As DataTable
        Dim szAPISaleType As String
        ' Only a positive APISaleType filters. For example, 3 adds " AND w.APISaleType = 3 ",
        ' while 0 or any negative value leaves the list unfiltered.
        If APISaleType > 0 Then
            szAPISaleType = " AND w.APISaleType = " & APISaleType & " "
        Else
            szAPISaleType = ""
        End If
        Dim szQuery As String
        szQuery = "Select w.*, ws.*, s.SaleModeName " & _
            "From WebOrderingAPI_SaleType w, WebOrderingAPI_SaleTypeProductLevelProperty ws, SaleMode s " & _
            "Where s.SaleModeID = w.ToSaleMode AND s.Deleted = 0 AND w.Deleted = 0 AND w.APISaleType = ws.APISaleType AND  ws.ProductLevelID = " & shopID & " " & szAPISaleType & _
                    "Order By w.APISaleType "
        ' Any exception from the query, for example on a database without these tables, gives an
        ' empty DataTable instead of an error.
        Try
            dtResult = DBUtil.List(szQuery, objcnn)
        Catch ex As Exception
            dtResult = New DataTable
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Per-shop KDS sale-mode settings. Like the Web API lookup, any exception gives an empty
    ''' table.
    ''' </summary>
    Public Shared Function GetKDSSaleModeProperty(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable
        szQuery = "Select * " & _
            "FROM KDS_SaleModePropertySetting " & _
            "Where ProductLevelID = " & shopID & " "
        Try
            dtResult = DBUtil.List(szQuery, objCnn)
        Catch ex As Exception
            dtResult = New DataTable
        End Try
        Return dtResult
    End Function

    ''' <summary>
    ''' Guid.ToString() uses the "D" format: 36 characters of lowercase hex digits in five
    ''' hyphen-separated groups.
    ''' </summary>
    Public Shared Function CreateNewGUID() As String
        Return Guid.NewGuid().ToString()
    End Function

    ''' <summary>
    ''' The NULL replacements change only the in-memory row, not the database, so the Return always
    ''' yields a String. isGetShortName chooses CurrencyShortName over CurrencyName, and an unknown
    ''' currency returns "".
    ''' </summary>
    Public Shared Function GetCurrencyName(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal currencyID As Integer, ByVal isGetShortName As Boolean) As String
        Dim szQuery As String
        Dim dtTemp As DataTable
        szQuery = "Select * FROM ExchangeRate_Currency Where CurrencyID = " & currencyID & " "
        dtTemp = DBUtil.List(szQuery, objCnn)
        If dtTemp.Rows.Count = 0 Then Return ""
        If IsDBNull(dtTemp.Rows(0)("CurrencyShortName")) Then dtTemp.Rows(0)("CurrencyShortName") = ""
        If IsDBNull(dtTemp.Rows(0)("CurrencyName")) Then dtTemp.Rows(0)("CurrencyName") = ""
        If isGetShortName Then Return dtTemp.Rows(0)("CurrencyShortName") Else Return dtTemp.Rows(0)("CurrencyName")
    End Function

    ''' <summary>
    ''' The full ExchangeRate_Currency row for one currency, or an empty table.
    ''' </summary>
    Public Shared Function GetCurrencyDetail(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal currencyID As Integer) As DataTable
        Dim szQuery As String
        szQuery = "Select * FROM ExchangeRate_Currency Where CurrencyID = " & currencyID & " "
        Return DBUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Passing "" for the currency list means no currency filter.
    ''' </summary>
    Public Shared Function GetExchangeCurrencyDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal saleDate As String) As DataTable
        Return GetExchangeCurrencyDetail(dbUtil, objCnn, shopID, saleDate, "")
    End Function

    ''' <summary>
    ''' Lists the currencies and exchange-table rows of every exchange group linked to the shop
    ''' whose StartDate to EndDate range includes saleDate, with both ends inclusive. saleDate is
    ''' inserted verbatim, so it must already be a SQL date literal. The results are ordered by
    ''' group, then Ordering, then short name.
    ''' </summary>
    Public Shared Function GetExchangeCurrencyDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal saleDate As String, ByVal onlyGroupOfCurrentID As String) As DataTable
        Dim szQuery As String
        Dim szAdd As String
        ' onlyGroupOfCurrentID is a comma-separated ID list placed inside IN(...). For example,
        ' "1,4" adds " AND ec.CurrencyID IN (1,4) ".
        If onlyGroupOfCurrentID = "" Then
            szAdd = " "
        Else
            szAdd = " AND ec.CurrencyID IN (" & onlyGroupOfCurrentID & ") "
        End If
        szQuery = "Select ec.*, eg.ExchangeGroupName, eg.MainCurrencyID, eg.StartDate, eg.EndDate, et.* " & _
            "From ExchangeRate_Currency ec, ExchangeRate_ShopLink es, ExchangeRate_ExchangeGroup eg, ExchangeRate_ExchangeTable et " & _
            "Where es.ProductLevelID = " & shopID & " AND " & _
                "es.ExchangeGroupID = eg.ExchangeGroupID AND " & _
                "eg.ExchangeGroupID = et.ExchangeGroupID AND  " & _
                "et.CurrencyID = ec.CurrencyID AND " & _
                "eg.StartDate <= " & saleDate & " AND " & _
                "eg.EndDate >= " & saleDate & " AND " & _
                "ec.Deleted = 0 " & szAdd & _
                "Order By et.ExchangeGroupID, ec.Ordering, ec.CurrencyShortName "
        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Returns the main currency of each exchange group linked to the shop that is active on
    ''' saleDate. A shop linked to several active groups gets one row per group.
    ''' </summary>
    Public Shared Function GetMainCurrencyDetail(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal saleDate As String) As DataTable
        Dim szQuery As String
        szQuery = "Select ec.* From ExchangeRate_Currency ec, ExchangeRate_ShopLink es, ExchangeRate_ExchangeGroup eg " & _
            "Where es.ProductLevelID = " & shopID & " AND " & _
                    "es.ExchangeGroupID = eg.ExchangeGroupID AND " & _
                    "ec.CurrencyID = eg.MainCurrencyID AND  " & _
                    "eg.StartDate <= " & saleDate & " AND " & _
                    "eg.EndDate >= " & saleDate & " AND " & _
                    "ec.Deleted = 0 "
        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' All currencies with Deleted = 0, ordered by the Ordering column.
    ''' </summary>
    Public Shared Function ListAllExchangeCurrency(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection) As DataTable
        Dim szQuery As String
        szQuery = "Select * From ExchangeRate_Currency Where Deleted = 0 Order By Ordering "
        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Lists shop rows with Deleted = 0 and IsShop = 1. When includeMasterShop is False, rows with
    ''' a non-zero MasterShop are left out.
    ''' </summary>
    Public Shared Function ListAllShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal includeMasterShop As Boolean) As DataTable
        Dim szMasterShop As String
        szMasterShop = " "
        If includeMasterShop = False Then
            szMasterShop = " AND MasterShop = 0 "
        End If
        Dim szQuery As String
        szQuery = "Select ProductLevelID, ProductLevelCode, ProductLevelName " & _
            "From ProductLevel " & _
            "Where Deleted = 0 AND IsShop = 1 " & szMasterShop & _
            "Order By ProductLevelCode, ProductLevelName "


        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' When true, only rows with MasterShop &lt;&gt; 0 are listed. When false, only rows with
    ''' MasterShopLink = 0 are listed. The false fragment has no leading space, but the preceding
    ''' text ends in one, giving "IsShop = 1 AND MasterShopLink = 0 Order By".
    ''' </summary>
    Public Shared Function ListAllMasterShopAndStandAloneShop(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal listOnlyMasterShop As Boolean) As DataTable
        Dim szMasterShop As String
        szMasterShop = " "
        If listOnlyMasterShop Then
            szMasterShop = " AND MasterShop <> 0 "
        Else
            szMasterShop = "AND MasterShopLink = 0 "
        End If
        Dim szQuery As String
        szQuery = "Select ProductLevelID, ProductLevelCode, ProductLevelName " & _
            "From ProductLevel " & _
            "Where Deleted = 0 AND IsShop = 1 " & szMasterShop & _
            "Order By ProductLevelCode, ProductLevelName "
        Return dbUtil.List(szQuery, objCnn)
    End Function

    ''' <summary>
    ''' Returns the language's culture name, falling back to "en-US" when the language row is
    ''' missing or the column is NULL.
    ''' </summary>
    Public Shared Function GetCultureStringFromLanguage(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objCnn As MySqlConnection, ByVal langID As Integer) As String
        Dim szQuery As String
        Dim dtResult As DataTable
        szQuery = "Select LangCultureString From Language Where LangID = " & langID
        dtResult = dbUtil.List(szQuery, objCnn)
        If dtResult.Rows.Count = 0 Then
            Return "en-US"
        Else
            If IsDBNull(dtResult.Rows(0)("LangCultureString")) Then
                Return "en-US"
            Else
                Return dtResult.Rows(0)("LangCultureString")
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the live PayType schema and returns a column-list fragment for 16 optional columns:
    ''' the real column when it exists, or a constant under the same alias when it does not. Through
    ''' strForPayGroup it also builds a parallel fragment of 16 constants for the group-header
    ''' SELECT. UNION matches columns by position, so both fragments always hold 16 entries in the
    ''' same order. Each entry starts with ", " and ends with a space, so callers append "From"
    ''' straight after.
    ''' </summary>
    Private Shared Function StringForGetPayTypeNewField(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
        ByVal objcnn As MySqlConnection, ByRef strForPayGroup As String) As String
        Dim szQuery As String
        Dim dtPayType As DataTable
        Dim drTemp() As DataRow

        ' Assigning to the function name builds the return value step by step. Both fragments
        ' start empty, so an earlier ByRef value is discarded.
        StringForGetPayTypeNewField = ""
        strForPayGroup = ""

        szQuery = "Show Fields From PayType "
        dtPayType = DBUtil.List(szQuery, objcnn)

        ' Example: if MinimumCanPayPrice exists and MaximumCanPayPrice does not, the result begins
        ' ", MinimumCanPayPrice , 0 as MaximumCanPayPrice ".
        drTemp = dtPayType.Select("Field = 'MinimumCanPayPrice'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as MinimumCanPayPrice "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", MinimumCanPayPrice "
        End If
        strForPayGroup = strForPayGroup & ", 0 as MinimumCanPayPrice "

        drTemp = dtPayType.Select("Field = 'MaximumCanPayPrice'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as MaximumCanPayPrice "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", MaximumCanPayPrice "
        End If
        strForPayGroup = strForPayGroup & ", 0 as MaximumCanPayPrice "

        drTemp = dtPayType.Select("Field = 'NoPrintReceiptCopy'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as NoPrintReceiptCopy "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", NoPrintReceiptCopy "
        End If
        strForPayGroup = strForPayGroup & ", 0 as NoPrintReceiptCopy "

        drTemp = dtPayType.Select("Field = 'IsVoidFromEDC'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as IsVoidFromEDC "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", IsVoidFromEDC "
        End If
        strForPayGroup = strForPayGroup & ", 0 as IsVoidFromEDC "

        ' PayTypeProperty is text, so its placeholder is '' rather than 0, which keeps the UNION
        ' branches consistent with real string values.
        drTemp = dtPayType.Select("Field = 'PayTypeProperty'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", '' as PayTypeProperty "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", PayTypeProperty "
        End If
        strForPayGroup = strForPayGroup & ", '' as PayTypeProperty "

        drTemp = dtPayType.Select("Field = 'IsPrintOtherReceipt'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as IsPrintOtherReceipt "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", IsPrintOtherReceipt "
        End If
        strForPayGroup = strForPayGroup & ", 0 as IsPrintOtherReceipt "

        drTemp = dtPayType.Select("Field = 'DefaultCreditCardType'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as DefaultCreditCardType "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", DefaultCreditCardType "
        End If
        strForPayGroup = strForPayGroup & ", 0 as DefaultCreditCardType "

        drTemp = dtPayType.Select("Field = 'DefaultBankName'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as DefaultBankName "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", DefaultBankName "
        End If
        strForPayGroup = strForPayGroup & ", 0 as DefaultBankName "

        drTemp = dtPayType.Select("Field = 'UseNoRoundingPrice'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as UseNoRoundingPrice "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", UseNoRoundingPrice "
        End If
        strForPayGroup = strForPayGroup & ", 0 as UseNoRoundingPrice "

        drTemp = dtPayType.Select("Field = 'AdjustAmountToPayType'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as AdjustAmountToPayType "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", AdjustAmountToPayType "
        End If
        strForPayGroup = strForPayGroup & ", 0 as AdjustAmountToPayType "

        drTemp = dtPayType.Select("Field = 'OtherReceiptSkipExcludeVATAndServiceCharge'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as OtherReceiptSkipExcludeVATAndServiceCharge "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", OtherReceiptSkipExcludeVATAndServiceCharge "
        End If
        strForPayGroup = strForPayGroup & ", 0 as OtherReceiptSkipExcludeVATAndServiceCharge "

        drTemp = dtPayType.Select("Field = 'OtherReceiptHasCashInProductID'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as OtherReceiptHasCashInProductID "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", OtherReceiptHasCashInProductID "
        End If
        strForPayGroup = strForPayGroup & ", 0 as OtherReceiptHasCashInProductID "

        drTemp = dtPayType.Select("Field = 'OtherReceiptPrinterID'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as OtherReceiptPrinterID "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", OtherReceiptPrinterID "
        End If
        strForPayGroup = strForPayGroup & ", 0 as OtherReceiptPrinterID "

        drTemp = dtPayType.Select("Field = 'IsDisplayCashChange'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as IsDisplayCashChange "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", IsDisplayCashChange "
        End If
        strForPayGroup = strForPayGroup & ", 0 as IsDisplayCashChange "

        drTemp = dtPayType.Select("Field = 'IsManualEVoucher'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as IsManualEVoucher "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", IsManualEVoucher "
        End If
        strForPayGroup = strForPayGroup & ", 0 as IsManualEVoucher "

        drTemp = dtPayType.Select("Field = 'RequireAuthorize'")
        If drTemp.Length = 0 Then
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", 0 as RequireAuthorize "
        Else
            StringForGetPayTypeNewField = StringForGetPayTypeNewField & ", RequireAuthorize "
        End If
        strForPayGroup = strForPayGroup & ", 0 as RequireAuthorize "

    End Function

    ''' <summary>
    ''' Builds a UNION of up to three SELECTs. The first gives ordinary pay types (IsOtherReceipt =
    ''' 0) with 0 document types. The second gives other-receipt pay types joined to
    ''' PaymentTypeMaterialDocument. The third always runs and adds one header row per pay type
    ''' group. paymentType is a comma-separated ID list placed inside IN(...).
    ''' </summary>
    Public Shared Function ListAvailablePayment(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
            ByVal objcnn As MySqlConnection, ByVal paymentType As String, _
                ByVal langID As Integer, ByVal viewPayType As Integer) As DataTable
        Dim szQuery As String
        Dim isView1, isView2 As Boolean
        Dim szPayTypeGroup As String
        Dim szNewPayTypeField, strForPayGroup As String
        ' A langID of 0 is treated as 1. Only the PayTypeGroup name lookup uses langID.
        If langID = 0 Then langID = 1
        szNewPayTypeField = ""
        strForPayGroup = ""
        szNewPayTypeField = StringForGetPayTypeNewField(DBUtil, objcnn, strForPayGroup)

        ' viewPayType 2 gives only the first branch and 3 only the second. 1 and every other value
        ' give both, so at least one branch is always included.
        Select Case viewPayType
            Case 1
                isView1 = True
                isView2 = True
            Case 2
                isView1 = True
                isView2 = False
            Case 3
                isView1 = False
                isView2 = True
            Case Else
                isView1 = True
                isView2 = True
        End Select
        szPayTypeGroup = ""
        szQuery = ""
        If isView1 Then
            szQuery = "Select TypeID as PayTypeID, PayTypeCode, DisplayName, IsVAT, IsOtherReceipt, IsPrepaid, IsRequire, " & _
            " IsOpenDrawer, PrepaidDiscountPercent, 0 as SaleDocumentTypeID, 0 as VoidDocumentTypeID, PayTypeGroupID, " & _
            " DefaultPayPrice, IsFixPrice, MaxNoPayInTransaction, NotCheckSamePaymentDetail, IsDisplayNameByOriginalPayType, " & _
            " PayTypeFunction, 0 as IsReachMaxNoPayment, " & _
            " CanEditDeletePaymentInMultiple, PayTypeOrdering, ConvertPayTypeTo, EDCType " & szNewPayTypeField & "From PayType Where TypeID IN (" & paymentType & ") AND Deleted = 0 AND IsOtherReceipt = 0 "
            ' Each included branch ends with "UNION " so the group SELECT can always follow. Plain
            ' UNION also removes duplicate rows.
            szQuery = szQuery & "UNION "
        End If
        If isView2 Then
            szQuery = szQuery & "Select pt.TypeID as PayTypeID, pt.PayTypeCode, pt.DisplayName, pt.IsVAT, pt.IsOtherReceipt, " & _
            " pt.IsPrepaid, pt.IsRequire, pt.IsOpenDrawer, pt.PrepaidDiscountPercent, pmd.SaleDocumentTypeID, pmd.VoidDocumentTypeID, " & _
            " pt.PayTypeGroupID, pt.DefaultPayPrice, pt.IsFixPrice, pt.MaxNoPayInTransaction, pt.NotCheckSamePaymentDetail, " & _
            " pt.IsDisplayNameByOriginalPayType, pt.PayTypeFunction, " & _
            " 0 as IsReachMaxNoPayment, pt.CanEditDeletePaymentInMultiple, pt.PayTypeOrdering, pt.ConvertPayTypeTo, pt.EDCType " & szNewPayTypeField & "From PayType pt, " & _
            "PaymentTypeMaterialDocument pmd Where pt.TypeID IN (" & paymentType & ") AND pt.Deleted = 0 AND  IsOtherReceipt = 1 AND pt.TypeID = pmd.PayTypeID "
            szQuery = szQuery & "UNION "
        End If
        ' The header rows are filtered to match the chosen view, so a group gets a header only
        ' when it contains a listed pay type of the kind being shown. For example, view 2 adds "
        ' AND pt.IsOtherReceipt = 0 ".
        If isView1 And isView2 Then
            szPayTypeGroup = ""
        ElseIf isView1 And (Not isView2) Then
            szPayTypeGroup = " AND pt.IsOtherReceipt = 0 "
        ElseIf (Not isView1) And isView2 Then
            szPayTypeGroup = " AND pt.IsOtherReceipt = 1 "
        End If

        ' Header rows carry PayTypeID -1, with the group name in the third position. A UNION takes
        ' its column names from its first SELECT, so callers read the group name from DisplayName.
        ' Distinct collapses the join to one row per group. Pay types with PayTypeGroupID 0 get no
        ' header.
        szQuery = szQuery & "Select Distinct -1 as PayTypeID, '' as PayTypeCode, ptg.PayTypeGroupName, 0 as IsVAT, " & _
        " 0 as IsOtherReceipt, 0 as IsPrepaid, 0 as IsRequire, 0 as IsOpenDrawer, 0 as PrepaidDiscountPercent, " & _
        " 0 as SaleDocumentTypeID, 0 as VoidDocumentTypeID, ptg.PayTypeGroupID, " & _
        " 0 as DefaultPayPrice, 0 as IsFixPrice, 0 as MaxNoPayInTransaction, 0 as NotCheckSamePaymentDetail, " & _
        " 0 as IsDisplayNameByOriginalPayType, 0 as PayTypeFunction, " & _
        " 0 as IsReachMaxNoPayment, 0 as CanEditDeletePaymentInMultiple, 0 as PayTypeOrdering, 0 as ConvertPayTypeTo, 0 as EDCType " & strForPayGroup & "From PayType pt, PayTypeGroup ptg Where pt.TypeID IN (" & paymentType & ") AND pt.Deleted = 0 AND " & _
        "pt.PayTypeGroupID <> 0 AND  pt.PayTypeGroupID = ptg.PayTypeGroupID AND ptg.LangID = " & langID & szPayTypeGroup

        ' Sorting by group first, then PayTypeOrdering, puts each header (ordering 0, ID -1) ahead
        ' of its members. Example: group 2 with types ordered 1 and 2 yields header, type 1, type
        ' 2. When a member also has ordering 0, PayTypeID -1 still sorts the header first.
        szQuery = szQuery & " Order by PayTypeGroupID, PayTypeOrdering, PayTypeID, DisplayName "
        Return DBUtil.List(szQuery, objcnn)
    End Function

    ''' <summary>
    ''' The same two branches as ListAvailablePayment, but without a Deleted filter and without
    ''' header rows, so deleted pay types in payTypeID are still returned. The column order differs
    ''' from ListAvailablePayment, so read the columns by name.
    ''' </summary>
    Public Shared Function ListPaymentDetail(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
                ByVal objcnn As MySqlConnection, ByVal payTypeID As String, _
                ByVal langID As Integer) As DataTable
        Dim szQuery As String
        Dim szNewPayTypeField, strForPayGroup As String
        szNewPayTypeField = ""
        strForPayGroup = ""

        szNewPayTypeField = StringForGetPayTypeNewField(DBUtil, objcnn, strForPayGroup)
        szQuery = "Select TypeID as PayTypeID, PayTypeCode, DisplayName, IsVAT, IsOtherReceipt, IsPrepaid, IsRequire, " & _
                    " IsOpenDrawer, NotCheckSamePaymentDetail, IsDisplayNameByOriginalPayType, PrepaidDiscountPercent, 0 as SaleDocumentTypeID, " & _
                    " 0 as VoidDocumentTypeID, PayTypeGroupID, " & _
                    " DefaultPayPrice, IsFixPrice, MaxNoPayInTransaction, PayTypeFunction, 0 as IsReachMaxNoPayment, " & _
                    " CanEditDeletePaymentInMultiple, PayTypeOrdering, ConvertPayTypeTo, EDCType " & szNewPayTypeField & _
                    "From PayType Where TypeID IN (" & payTypeID & ") AND IsOtherReceipt = 0 " & _
                    " UNION " & _
                    "Select pt.TypeID as PayTypeID, pt.PayTypeCode, pt.DisplayName, pt.IsVAT, pt.IsOtherReceipt, " & _
                    " pt.IsPrepaid, pt.IsRequire, pt.IsOpenDrawer, pt.NotCheckSamePaymentDetail, " & _
                    " pt.IsDisplayNameByOriginalPayType, pt.PrepaidDiscountPercent, pmd.SaleDocumentTypeID, pmd.VoidDocumentTypeID, " & _
                    " pt.PayTypeGroupID, pt.DefaultPayPrice, pt.IsFixPrice, pt.MaxNoPayInTransaction, pt.PayTypeFunction, " & _
                    " 0 as IsReachMaxNoPayment, " & _
                    "pt.CanEditDeletePaymentInMultiple, pt.PayTypeOrdering, pt.ConvertPayTypeTo, pt.EDCType " & szNewPayTypeField & _
                    "From PayType pt, PaymentTypeMaterialDocument pmd Where pt.TypeID IN (" & payTypeID & ") AND IsOtherReceipt = 1 AND pt.TypeID = pmd.PayTypeID "
        Return DBUtil.List(szQuery, objcnn)
    End Function

    ''' <summary>
    ''' Looks up a non-deleted pay type by its code in PayType alone. SaleDocumentTypeID and
    ''' VoidDocumentTypeID are therefore 0 even for other-receipt types. The code is escaped with
    ''' ReplaceSuitableStringForSQL inside quotes.
    ''' </summary>
    Public Shared Function GetPaymentDetailByPayTypeCode(ByVal DBUtil As POSMySQL.POSControl.CDBUtil, _
                    ByVal objcnn As MySqlConnection, ByVal payTypeCode As String, _
                    ByVal langID As Integer) As DataTable
        Dim szQuery As String
        Dim szNewPayTypeField, strForPayGroup As String
        szNewPayTypeField = ""
        strForPayGroup = ""
        szNewPayTypeField = StringForGetPayTypeNewField(DBUtil, objcnn, strForPayGroup)
        szQuery = "Select TypeID as PayTypeID, PayTypeCode, DisplayName, IsVAT, IsOtherReceipt, IsPrepaid, IsRequire, " & _
                    " IsOpenDrawer, NotCheckSamePaymentDetail, IsDisplayNameByOriginalPayType, PrepaidDiscountPercent, 0 as SaleDocumentTypeID, " & _
                    " 0 as VoidDocumentTypeID, PayTypeGroupID, " & _
                    " DefaultPayPrice, IsFixPrice, MaxNoPayInTransaction, PayTypeFunction, 0 as IsReachMaxNoPayment, " & _
                    " CanEditDeletePaymentInMultiple, PayTypeOrdering, ConvertPayTypeTo, EDCType " & szNewPayTypeField & _
                    "From PayType Where PayTypeCode = '" & ReplaceSuitableStringForSQL(payTypeCode) & "' AND Deleted = 0 "
        Return DBUtil.List(szQuery, objcnn)
    End Function


    ''' <summary>
    ''' The whole MemberFrontFeature table. Any exception, for example on a database without this
    ''' table, gives an empty DataTable.
    ''' </summary>
    Public Shared Function GetMemberFrontFeature(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim szQuery As String
        Dim dtResult As DataTable

        szQuery = "Select * From MemberFrontFeature "
        Try
            dtResult = dbUtil.List(szQuery, objCnn)
        Catch ex As Exception
            dtResult = New DataTable
        End Try
        Return dtResult
    End Function

End Class
