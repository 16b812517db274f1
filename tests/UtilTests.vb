''' <summary>
''' Runs the POSUtilSQL helper functions against a live database shared through the "db" xUnit
''' collection fixture. Each test clears the tables it touches with F.Clear, seeds rows with
''' F.Insert, then checks the helper's result against the seeded data or against a direct query made
''' with F.Scalar. Every call passes the fixture's Db and Cnn, so all tests share one connection,
''' and tests in one collection run one at a time. The Ids helper turns a returned DataTable column
''' into an integer array, so the assertions check row order as well as content.
''' </summary>
<Collection("db")>
Public Class UtilTests
    ''' <summary>
    ''' Injected by xUnit for the "db" collection and shared by every test class in it. Rows left by
    ''' one test can still be present in another, which is why each test clears its tables first.
    ''' </summary>
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub ServerClockAndErrorLog()
        Dim serverNow As DateTime = POSUtilSQL.GetServerCurrentDateTime(F.Db, F.Cnn)
        ' Only the date parts are compared because the helper's call and the direct NOW() query
        ' run at slightly different moments.
        Assert.Equal(CDate(F.Scalar("SELECT NOW()")).Date, serverNow.Date)
        ' Clearing ErrorLog first leaves a single row, so the unfiltered scalar read below returns
        ' the message just inserted.
        F.Clear("ErrorLog")
        POSUtilSQL.InsertErrorDetail(F.Db, F.Cnn, "Can't pay")
        ' The stored text has lost its apostrophe, so the helper strips single quotes before
        ' writing instead of storing the message verbatim.
        Assert.Equal("Cant pay", CStr(F.Scalar("SELECT ErrorMessage FROM ErrorLog")))
    End Sub

    <Fact>
    Public Sub StaffIdentityAndPermissions()
        F.Clear("Staffs", "StaffRole", "StaffPermission", "PermissionItem")
        ' Staff 2 is active, staff 3 is not activated and staff 4 is active but deleted. All three
        ' are in role 5, which grants permission 9, named "VoidBill".
        F.Insert("Staffs", "StaffID", 2, "StaffRoleID", 5, "StaffCode", "S2", "StaffFirstName", "Ann", "Activated", 1)
        F.Insert("Staffs", "StaffID", 3, "StaffRoleID", 5, "StaffCode", "S3", "Activated", 0)
        F.Insert("Staffs", "StaffID", 4, "StaffRoleID", 5, "StaffCode", "S4", "Activated", 1, "Deleted", 1)
        F.Insert("StaffRole", "StaffRoleID", 5, "StaffRoleName", "Cashier")
        F.Insert("StaffPermission", "StaffRoleID", 5, "PermissionItemID", 9)
        F.Insert("PermissionItem", "PermissionItemID", 9, "PermissionItemParam", "VoidBill")
        Dim staff = POSUtilSQL.GetStaffDetailInfo(F.Db, F.Cnn, 2)
        Assert.Equal(5, staff.iStaffRoleID)
        ' Only the first name is seeded, yet the expected value keeps two trailing spaces, so the
        ' full name is joined from its parts without trimming.
        Assert.Equal("Ann  ", staff.szStaffFullName)
        ' An unknown staff ID yields an object whose iStaffID is 0, not Nothing or an exception,
        ' so callers detect a miss by checking the ID.
        Assert.Equal(0, POSUtilSQL.GetStaffDetailInfo(F.Db, F.Cnn, 99).iStaffID)
        Assert.True(POSUtilSQL.IsStaffHasThisPermission(F.Db, F.Cnn, 2, "VoidBill"))
        Assert.False(POSUtilSQL.IsStaffHasThisPermission(F.Db, F.Cnn, 2, "Refund"))
        ' Both the unactivated staff and the deleted staff are refused, even though their role
        ' holds the permission.
        Assert.False(POSUtilSQL.IsStaffHasThisPermission(F.Db, F.Cnn, 3, "VoidBill"))
        Assert.False(POSUtilSQL.IsStaffHasThisPermission(F.Db, F.Cnn, 4, "VoidBill"))
        ' Staff ID 1 has no seeded row, yet it is granted an arbitrary permission name, so the
        ' helper treats that ID as holding every permission.
        Assert.True(POSUtilSQL.IsStaffHasThisPermission(F.Db, F.Cnn, 1, "Anything"))
        Assert.True(POSUtilSQL.IsPermissionExist(F.Db, F.Cnn, 9))
        Assert.False(POSUtilSQL.IsPermissionExist(F.Db, F.Cnn, 10))
    End Sub

    <Fact>
    Public Sub ProvincesShopsAndReceiptLines()
        F.Clear("Provinces", "ProductLevel", "CompanyProfile", "ReceiptHeaderFooter")
        ' Province 1 is stored twice, once for each LangID, so lookups must filter by language.
        F.Insert("Provinces", "ProvinceID", 1, "ProvinceName", "Phuket", "LangID", 1)
        F.Insert("Provinces", "ProvinceID", 2, "ProvinceName", "Krabi", "LangID", 1)
        F.Insert("Provinces", "ProvinceID", 1, "ProvinceName", "ภูเก็ต", "LangID", 2)
        ' Krabi comes before Phuket although Phuket has the lower ID, so the list is sorted by
        ' name, and the LangID 2 row is excluded.
        Assert.Equal({"Krabi", "Phuket"}, POSUtilSQL.GetAllProvinces(F.Db, F.Cnn, 1).AsEnumerable().Select(Function(r) r("ProvinceName")))
        Assert.Equal("ภูเก็ต", POSUtilSQL.GetProvince(F.Db, F.Cnn, 1, 2))
        ' Shop 3 is plain, 4 is a master shop, 5 is deleted and 6 is linked to master shop 4.
        F.Insert("ProductLevel", "ProductLevelID", 3, "ProductLevelCode", "B", "ProductLevelName", "Beach", "IsShop", 1)
        F.Insert("ProductLevel", "ProductLevelID", 4, "ProductLevelCode", "A", "ProductLevelName", "Airport", "IsShop", 1, "MasterShop", 1)
        F.Insert("ProductLevel", "ProductLevelID", 5, "ProductLevelCode", "C", "ProductLevelName", "Closed", "IsShop", 1, "Deleted", 1)
        F.Insert("ProductLevel", "ProductLevelID", 6, "ProductLevelCode", "D", "ProductLevelName", "Linked", "IsShop", 1, "MasterShopLink", 4)
        F.Insert("CompanyProfile", "CompanyID", 3, "AccountingCode", "BR-01")
        Assert.Equal("B", POSUtilSQL.GetShopCode(F.Db, F.Cnn, 3))
        Assert.Equal("Beach", POSUtilSQL.GetShopName(F.Db, F.Cnn, 3))
        ' The branch name is CompanyProfile.AccountingCode matched on CompanyID equal to the shop
        ' ID. Shop 4 has no profile row and gets an empty string rather than Nothing.
        Assert.Equal("BR-01", POSUtilSQL.GetShopBranchName(F.Db, F.Cnn, 3))
        Assert.Equal("", POSUtilSQL.GetShopBranchName(F.Db, F.Cnn, 4))
        ' With True, master shop 4 is listed first, followed by 3 and 6. Deleted shop 5 is missing
        ' from both lists. With False, the master shop is dropped.
        Assert.Equal({4, 3, 6}, Ids(POSUtilSQL.ListAllShop(F.Db, F.Cnn, True), "ProductLevelID"))
        Assert.Equal({3, 6}, Ids(POSUtilSQL.ListAllShop(F.Db, F.Cnn, False), "ProductLevelID"))
        ' Linked shop 6 never appears here. True yields only the master shop, and False adds
        ' stand-alone shop 3 after it.
        Assert.Equal({4}, Ids(POSUtilSQL.ListAllMasterShopAndStandAloneShop(F.Db, F.Cnn, True), "ProductLevelID"))
        Assert.Equal({4, 3}, Ids(POSUtilSQL.ListAllMasterShopAndStandAloneShop(F.Db, F.Cnn, False), "ProductLevelID"))
        ' Header lines are inserted with LineOrder 2 before 1, so the expected order shows that
        ' GetBillHeader sorts by LineOrder. LineType 0 rows are headers and LineType 1 rows are
        ' footers.
        F.Insert("ReceiptHeaderFooter", "ProductLevelID", 3, "LineType", 0, "LineOrder", 2, "TextInLine", "Welcome")
        F.Insert("ReceiptHeaderFooter", "ProductLevelID", 3, "LineType", 0, "LineOrder", 1, "TextInLine", "Beach Bar")
        F.Insert("ReceiptHeaderFooter", "ProductLevelID", 3, "LineType", 1, "LineOrder", 1, "TextInLine", "Thanks")
        Assert.Equal({"Beach Bar", "Welcome"}, POSUtilSQL.GetBillHeader(F.Db, F.Cnn, 3).AsEnumerable().Select(Function(r) r("TextInLine")))
        Assert.Equal("Thanks", CStr(POSUtilSQL.GetBillFooter(F.Db, F.Cnn, 3).Rows(0)("TextInLine")))
        ' Asking for line type 1 returns the same footer row as GetBillFooter.
        Assert.Equal("Thanks", CStr(POSUtilSQL.GetReceiptHeaderOrFooter(F.Db, F.Cnn, 3, 1).Rows(0)("TextInLine")))
    End Sub

    <Fact>
    Public Sub UnlockReleasesTableLocks()
        ' While a session holds LOCK TABLES, MySQL rejects that session's queries on any table it
        ' did not lock. The COUNT on Staffs below can only succeed if UnLockAllTable released the
        ' ErrorLog lock.
        F.Db.sqlExecute("LOCK TABLES ErrorLog READ", F.Cnn)
        POSUtilSQL.UnLockAllTable(F.Db, F.Cnn)
        Assert.Equal(0, CInt(F.Scalar("SELECT COUNT(*) FROM Staffs WHERE StaffID = -1")))
    End Sub

    <Fact>
    Public Sub SaleDayState()
        F.Clear("SessionEndDayDetail")
        ' With no session rows for the shop, the current sale date falls back to today.
        Assert.Equal(Date.Today, POSUtilSQL.GetCurrentSaleDate(F.Db, F.Cnn, 3))
        ' Shop 3 gets an ended day, a later open day and an earlier open day. Shop 4 gets an even
        ' later day, which the next assertion shows is ignored.
        F.Insert("SessionEndDayDetail", "ProductLevelID", 3, "SessionDate", #3/14/2024#, "IsEndDay", 1)
        F.Insert("SessionEndDayDetail", "ProductLevelID", 3, "SessionDate", #3/15/2024#, "IsEndDay", 0)
        F.Insert("SessionEndDayDetail", "ProductLevelID", 3, "SessionDate", #3/13/2024#, "IsEndDay", 0)
        F.Insert("SessionEndDayDetail", "ProductLevelID", 4, "SessionDate", #3/20/2024#, "IsEndDay", 0)
        ' The result is the latest of shop 3's days, not its earliest open day and not shop 4's
        ' date.
        Assert.Equal(#3/15/2024#, POSUtilSQL.GetCurrentSaleDate(F.Db, F.Cnn, 3))
        ' IsEndDaySession reports the IsEndDay flag of the row for that shop and date.
        Assert.True(POSUtilSQL.IsEndDaySession(F.Db, F.Cnn, 3, #3/14/2024#))
        Assert.False(POSUtilSQL.IsEndDaySession(F.Db, F.Cnn, 3, #3/15/2024#))
    End Sub

    <Fact>
    Public Sub ComputerRecordPrinterAndSettings()
        F.Clear("ComputerName", "Printers", "Property", "ProductLevel", "CompanyProfile", "SaleMode", "SaleModeProductLevelProperty",
                "KDS_SaleModePropertySetting", "WebOrderingAPI_SaleType", "WebOrderingAPI_SaleTypeProductLevelProperty",
                "ProgramPropertyValue", "MemberFrontFeature")
        F.Insert("ComputerName", "ComputerID", 7, "RegistrationNumber", "REG-7")
        F.Insert("ComputerName", "ComputerID", 8)
        Assert.Equal("REG-7", POSUtilSQL.GetComputerRegisterNumber(F.Db, F.Cnn, 7))
        ' Computer 8 has no registration number, and the helper returns an empty string rather
        ' than Nothing.
        Assert.Equal("", POSUtilSQL.GetComputerRegisterNumber(F.Db, F.Cnn, 8))
        Assert.Equal("REG-7", CStr(POSUtilSQL.GetComputerProperty(F.Db, F.Cnn, 7).Rows(0)("RegistrationNumber")))
        F.Insert("Printers", "PrinterID", 2, "PrinterName", "Kitchen")
        Assert.Equal("Kitchen", CStr(POSUtilSQL.GetPrinter(F.Db, F.Cnn, 2).Rows(0)("PrinterName")))
        F.Insert("Property", "PropertyID", 1, "PropertyValue", "x")
        Assert.Equal(1, POSUtilSQL.GetMainProperty(F.Db, F.Cnn).Rows.Count)
        F.Insert("ProductLevel", "ProductLevelID", 3, "ProductLevelName", "Beach")
        F.Insert("CompanyProfile", "CompanyID", 3, "CompanyVAT", 7, "AccountingCode", "BR")
        ' GetShopProperty joins ProductLevel and CompanyProfile on the shared ID 3. It exposes
        ' ProductLevelID as ShopID and CompanyVAT as POSVAT.
        Dim shop As DataRow = POSUtilSQL.GetShopProperty(F.Db, F.Cnn, 3).Rows(0)
        Assert.Equal(3, CInt(shop("ShopID")))
        Assert.Equal(7D, CDec(shop("POSVAT")))
        F.Insert("SaleMode", "SaleModeID", 1, "SaleModeName", "Eat in")
        ' Sale mode 2 is linked to the shop but is deleted, so only mode 1 comes back.
        F.Insert("SaleMode", "SaleModeID", 2, "SaleModeName", "Gone", "Deleted", 1)
        F.Insert("SaleModeProductLevelProperty", "ProductLevelID", 3, "SaleMode", 1)
        F.Insert("SaleModeProductLevelProperty", "ProductLevelID", 3, "SaleMode", 2)
        Assert.Equal({1}, Ids(POSUtilSQL.GetSaleModeProperty(F.Db, F.Cnn, 3), "SaleModeID"))
        F.Insert("KDS_SaleModePropertySetting", "ProductLevelID", 3, "SaleModeID", 1)
        Assert.Equal(1, POSUtilSQL.GetKDSSaleModeProperty(F.Db, F.Cnn, 3).Rows.Count)
        ' Two API sale types both map to sale mode 1. Without a sale-type argument both shop rows
        ' are returned, and passing sale type 2 narrows the result to one row that carries the
        ' mapped mode's name.
        F.Insert("WebOrderingAPI_SaleType", "APISaleType", 1, "ToSaleMode", 1)
        F.Insert("WebOrderingAPI_SaleType", "APISaleType", 2, "ToSaleMode", 1)
        F.Insert("WebOrderingAPI_SaleTypeProductLevelProperty", "APISaleType", 1, "ProductLevelID", 3)
        F.Insert("WebOrderingAPI_SaleTypeProductLevelProperty", "APISaleType", 2, "ProductLevelID", 3)
        Assert.Equal(2, POSUtilSQL.GetOrderingWebAPISaleTypeShopSetting(F.Db, F.Cnn, 3).Rows.Count)
        Assert.Equal("Eat in", CStr(POSUtilSQL.GetOrderingWebAPISaleTypeShopSetting(F.Db, F.Cnn, 3, 2).Rows(0)("SaleModeName")))
        ' With no ProgramPropertyValue row, the result defaults to 0. Once a row keyed by the shop
        ' ID (KeyID 3) holds the text "2", the integer 2 is returned.
        Assert.Equal(0, POSUtilSQL.GetPickTransactionAccountType(F.Db, F.Cnn, 3))
        F.Insert("ProgramPropertyValue", "ProgramTypeID", 1, "PropertyID", 30, "KeyID", 3, "PropertyValue", "2")
        Assert.Equal(2, POSUtilSQL.GetPickTransactionAccountType(F.Db, F.Cnn, 3))
        F.Insert("MemberFrontFeature", "FeatureID", 4)
        Assert.Equal(1, POSUtilSQL.GetMemberFrontFeature(F.Db, F.Cnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub PaymentListsKeepEachGroupOnceAndFollowTheView()
        F.Clear("PayType", "PayTypeGroup", "PaymentTypeMaterialDocument")
        ' Cash and gift are ungrouped (group 0), while Visa and Master belong to card group 7.
        ' Gift is flagged IsOtherReceipt and is linked to document type 12.
        F.Insert("PayType", "TypeID", 1, "PayTypeCode", "CASH", "DisplayName", "Cash", "PayTypeGroupID", 0)
        F.Insert("PayType", "TypeID", 2, "PayTypeCode", "VISA", "DisplayName", "Visa", "PayTypeGroupID", 7, "MinimumCanPayPrice", 0)
        F.Insert("PayType", "TypeID", 3, "PayTypeCode", "MC", "DisplayName", "Master", "PayTypeGroupID", 7, "MinimumCanPayPrice", 50)
        F.Insert("PayType", "TypeID", 4, "PayTypeCode", "GIFT", "DisplayName", "Gift", "PayTypeGroupID", 0, "IsOtherReceipt", 1)
        F.Insert("PayTypeGroup", "PayTypeGroupID", 7, "LangID", 1, "PayTypeGroupName", "Cards")
        F.Insert("PaymentTypeMaterialDocument", "PayTypeID", 4, "SaleDocumentTypeID", 12)
        Dim both As DataTable = POSUtilSQL.ListAvailablePayment(F.Db, F.Cnn, "1,2,3,4", 0, 1)
        ' The expected order is 1, 4, -1, 2, 3: the ungrouped types come first, then a single row
        ' with PayTypeID -1 placed before group 7's two members.
        Assert.Equal({1, 4, -1, 2, 3}, Ids(both, "PayTypeID"))
        ' With arguments 1, 2 the other-receipt type 4 drops out. The test ignores row order by
        ' sorting, and it maps negative IDs to 9 so that -1 sorts last.
        Assert.Equal({1, 2, 3, -1}, Ids(POSUtilSQL.ListAvailablePayment(F.Db, F.Cnn, "1,2,3,4", 1, 2), "PayTypeID").OrderBy(Function(i) If(i < 0, 9, i)))
        ' Arguments 1, 3 return only the other-receipt type, and its row carries the
        ' SaleDocumentTypeID from PaymentTypeMaterialDocument.
        Dim other As DataTable = POSUtilSQL.ListAvailablePayment(F.Db, F.Cnn, "1,2,3,4", 1, 3)
        Assert.Equal({4}, Ids(other, "PayTypeID"))
        Assert.Equal(12, CInt(other.Rows(0)("SaleDocumentTypeID")))
        ' Only the IDs named in the comma-separated list are returned.
        Assert.Equal({1, 4}, Ids(POSUtilSQL.ListPaymentDetail(F.Db, F.Cnn, "1,4", 1), "PayTypeID"))
        Assert.Equal(50D, CDec(POSUtilSQL.GetPaymentDetailByPayTypeCode(F.Db, F.Cnn, "MC", 1).Rows(0)("MinimumCanPayPrice")))
    End Sub

    <Fact>
    Public Sub PayTypesCarryingAProperty()
        F.Clear("PayType")
        ' PayTypeProperty holds comma-separated IDs, sometimes with a space after the comma.
        F.Insert("PayType", "TypeID", 1, "PayTypeProperty", "2,13")
        F.Insert("PayType", "TypeID", 2, "PayTypeProperty", "3")
        F.Insert("PayType", "TypeID", 3, "PayTypeProperty", "")
        F.Insert("PayType", "TypeID", 4, "PayTypeProperty", "1, 3")
        ' Property 3 matches "3" and "1, 3" but not "2,13", so matching is by whole list element
        ' rather than substring, and a space is tolerated. The empty string matches nothing.
        Assert.Equal({2, 4}, Ids(POSUtilSQL.ListPaymentThatSetThisPropertyID(F.Db, F.Cnn, 3), "TypeID"))
    End Sub

    <Fact>
    Public Sub CurrenciesValidOnTheSaleDate()
        F.Clear("ExchangeRate_Currency", "ExchangeRate_ShopLink", "ExchangeRate_ExchangeGroup", "ExchangeRate_ExchangeTable")
        F.Insert("ExchangeRate_Currency", "CurrencyID", 1, "CurrencyName", "Baht", "CurrencyShortName", "THB", "Ordering", 1)
        F.Insert("ExchangeRate_Currency", "CurrencyID", 2, "CurrencyName", "Dollar", "CurrencyShortName", "USD", "Ordering", 2)
        F.Insert("ExchangeRate_Currency", "CurrencyID", 3, "CurrencyName", "Euro", "CurrencyShortName", "EUR", "Ordering", 3)
        ' Shop 3 links to two exchange groups with non-overlapping date ranges. Group 10, with
        ' main currency 1, covers the first half of the year, and group 11, with main currency 2,
        ' covers the second half.
        F.Insert("ExchangeRate_ShopLink", "ProductLevelID", 3, "ExchangeGroupID", 10)
        F.Insert("ExchangeRate_ShopLink", "ProductLevelID", 3, "ExchangeGroupID", 11)
        F.Insert("ExchangeRate_ExchangeGroup", "ExchangeGroupID", 10, "MainCurrencyID", 1, "StartDate", #1/1/2024#, "EndDate", #6/30/2024#)
        F.Insert("ExchangeRate_ExchangeGroup", "ExchangeGroupID", 11, "MainCurrencyID", 2, "StartDate", #7/1/2024#, "EndDate", #12/31/2024#)
        F.Insert("ExchangeRate_ExchangeTable", "ExchangeGroupID", 10, "CurrencyID", 2, "ExchangeRate", 35)
        F.Insert("ExchangeRate_ExchangeTable", "ExchangeGroupID", 10, "CurrencyID", 3, "ExchangeRate", 38)
        F.Insert("ExchangeRate_ExchangeTable", "ExchangeGroupID", 11, "CurrencyID", 3, "ExchangeRate", 40)
        ' The date is passed already quoted as an SQL literal, so callers must supply the quotes
        ' themselves.
        Dim saleDate As String = "'2024-03-15'"
        ' Only group 10 is valid on this date, so its exchange table gives currencies 2 and 3, and
        ' main currency 1 is not listed.
        Assert.Equal({2, 3}, Ids(POSUtilSQL.GetExchangeCurrencyDetail(F.Db, F.Cnn, 3, saleDate), "CurrencyID"))
        ' The optional last argument narrows the result to the listed currency IDs.
        Assert.Equal({3}, Ids(POSUtilSQL.GetExchangeCurrencyDetail(F.Db, F.Cnn, 3, saleDate, "3"), "CurrencyID"))
        Assert.Equal({1}, Ids(POSUtilSQL.GetMainCurrencyDetail(F.Db, F.Cnn, 3, saleDate), "CurrencyID"))
        ' The main currency follows the date: currency 2 for a date inside group 11's range.
        Assert.Equal({2}, Ids(POSUtilSQL.GetMainCurrencyDetail(F.Db, F.Cnn, 3, "'2024-08-01'"), "CurrencyID"))
        ' True returns the short name and False the full name.
        Assert.Equal("USD", POSUtilSQL.GetCurrencyName(F.Db, F.Cnn, 2, True))
        Assert.Equal("Dollar", POSUtilSQL.GetCurrencyName(F.Db, F.Cnn, 2, False))
        Assert.Equal("Euro", CStr(POSUtilSQL.GetCurrencyDetail(F.Db, F.Cnn, 3).Rows(0)("CurrencyName")))
        ' No shop or date is given, and all three currencies come back in Ordering sequence.
        Assert.Equal({1, 2, 3}, Ids(POSUtilSQL.ListAllExchangeCurrency(F.Db, F.Cnn), "CurrencyID"))
    End Sub

    <Fact>
    Public Sub CultureGuidAndTableChecks()
        F.Clear("Language")
        F.Insert("Language", "LangID", 2, "LangCultureString", "th-TH")
        Assert.Equal("th-TH", POSUtilSQL.GetCultureStringFromLanguage(F.Db, F.Cnn, 2))
        ' An unknown LangID falls back to "en-US".
        Assert.Equal("en-US", POSUtilSQL.GetCultureStringFromLanguage(F.Db, F.Cnn, 5))
        Dim guid1 As String = POSUtilSQL.CreateNewGUID()
        Assert.True(Guid.TryParse(guid1, Nothing))
        ' Two calls return different values, so each call makes a fresh GUID.
        Assert.NotEqual(guid1, POSUtilSQL.CreateNewGUID())
        Assert.True(POSUtilSQL.IsTableExist(F.Db, F.Cnn, "ErrorLog"))
        ' This overload takes an extra argument before the table name, and the test passes Nothing
        ' for it.
        Assert.False(POSUtilSQL.IsTableExist(F.Db, F.Cnn, Nothing, "NoSuchTable"))
        Assert.True(POSUtilSQL.IsFieldNameExist(F.Db, F.Cnn, "ErrorLog", "ErrorTime"))
        Assert.False(POSUtilSQL.IsFieldNameExist(F.Db, F.Cnn, Nothing, "ErrorLog", "NoSuchColumn"))
        ' Fetching the column list once lets the DataTable overload of IsFieldNameExist check
        ' several names without another query.
        Dim fields As DataTable = POSUtilSQL.GetTableInfo(F.Db, F.Cnn, "ErrorLog")
        Assert.True(POSUtilSQL.IsFieldNameExist(fields, "ErrorMessage"))
        Assert.False(POSUtilSQL.IsFieldNameExist(fields, "NoSuchColumn"))
    End Sub

    ''' <summary>
    ''' Projects one column into an Integer array that keeps the DataTable's row order, so array
    ''' equality also checks order. CInt throws if a value is DBNull.
    ''' </summary>
    Friend Shared Function Ids(ByVal dt As DataTable, ByVal column As String) As Integer()
        Return dt.AsEnumerable().Select(Function(r) CInt(r(column))).ToArray()
    End Function
End Class
