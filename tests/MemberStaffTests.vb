''' <summary>
''' Tests the member, member-group, staff, custom-field and birthday lookups in POSMemberStaff
''' against a real database shared through DbFixture. Each test first clears the tables it uses,
''' then inserts rows through the fixture, so it depends only on its own setup and not on what an
''' earlier test left behind. It then calls the shared methods with F.Db and F.Cnn and checks either
''' the returned DataTables or the tables read back afterwards. The "db" collection makes xUnit run
''' these tests one after another, which matters because they share a single database.
''' </summary>
<Collection("db")>
Public Class MemberStaffTests
    ''' <summary>
    ''' One fixture instance is injected into every test of the collection, so the database
    ''' connection and its data outlive a single test.
    ''' </summary>
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    ''' <summary>
    ''' Builds gold group 2, province 1 with two names, member 1 with that province, member 2
    ''' without a province, and member 3, a deleted copy of member 1's code, name and mobile.
    ''' </summary>
    Private Sub FillMembers()
        F.Clear("Members", "MemberGroup", "Provinces")
        F.Insert("MemberGroup", "MemberGroupID", 2, "MemberGroupCode", "G", "MemberGroupName", "Gold")
        F.Insert("Provinces", "ProvinceID", 1, "ProvinceName", "Phuket", "LangID", 1)
        ' The same ProvinceID is inserted once per LangID, so the full-detail lookup must pick a
        ' name by its language argument rather than return both rows.
        F.Insert("Provinces", "ProvinceID", 1, "ProvinceName", "ภูเก็ต", "LangID", 2)
        F.Insert("Members", "MemberID", 1, "MemberGroupID", 2, "MemberCode", "M1", "MemberFirstName", "Ann", "MemberLastName", "Lee", "MemberMobile", "081", "MemberProvince", 1)
        F.Insert("Members", "MemberID", 2, "MemberGroupID", 2, "MemberCode", "M2", "MemberFirstName", "Bob", "MemberLastName", "Lee", "MemberMobile", "081")
        ' The deleted duplicate lets the asserts below show which lookups skip Deleted rows and
        ' which do not.
        F.Insert("Members", "MemberID", 3, "MemberGroupID", 2, "MemberCode", "M1", "MemberFirstName", "Ann", "MemberLastName", "Lee", "MemberMobile", "081", "Deleted", 1)
    End Sub

    <Fact>
    Public Sub MemberLookUps()
        FillMembers()
        ' Looking up code "M1" with language 2 gives the LangID 2 province name and the group name
        ' from MemberGroup in row 0.
        Dim full As DataTable = POSMemberStaff.GetMemberFullDetail(F.Db, F.Cnn, "M1", 2)
        Assert.Equal("ภูเก็ต", CStr(full.Rows(0)("ProvinceName")))
        Assert.Equal("Gold", CStr(full.Rows(0)("MemberGroupName")))
        ' Member 2 has no MemberProvince, and the province name comes back as "-" instead of a
        ' null.
        Assert.Equal("-", CStr(POSMemberStaff.GetMemberFullDetail(F.Db, F.Cnn, 2, 1).Rows(0)("ProvinceName")))
        Assert.Equal("Phuket", CStr(POSMemberStaff.GetMemberFullDetail(F.Db, F.Cnn, 1, 1).Rows(0)("ProvinceName")))
        ' Both the name lookup and the code lookup return only member 1, although deleted member 3
        ' shares both; the lookup by ID 3 still returns the deleted row.
        Assert.Equal({1}, UtilTests.Ids(POSMemberStaff.GetMemberDetail(F.Db, F.Cnn, "Ann", "Lee"), "MemberID"))
        Assert.Equal({1}, UtilTests.Ids(POSMemberStaff.GetMemberDetail(F.Db, F.Cnn, "M1"), "MemberID"))
        Assert.Equal({3}, UtilTests.Ids(POSMemberStaff.GetMemberDetail(F.Db, F.Cnn, 3), "MemberID"))
        ' Members 1 and 2 share mobile "081" and both come back, while deleted member 3 with the
        ' same mobile does not.
        Assert.Equal({1, 2}, UtilTests.Ids(POSMemberStaff.GetMemberFromMemberMobile(F.Db, F.Cnn, "081"), "MemberID"))
        Assert.Equal("M2", POSMemberStaff.GetMemberCodeFromMemberID(F.Db, F.Cnn, 2))
        ' An unknown MemberID gives an empty string, not an exception or Nothing.
        Assert.Equal("", POSMemberStaff.GetMemberCodeFromMemberID(F.Db, F.Cnn, 9))
        Assert.Equal("Gold", POSMemberStaff.GetMemberGroupNameFromMemberID(F.Db, F.Cnn, 2))
        ' The number is the member to leave out of the check: with 2, code M1 is found on member 1
        ' (True); with 1, the only other holder is deleted member 3 (False).
        Assert.True(POSMemberStaff.IsMemberCodeExist(F.Db, F.Cnn, 2, "M1"))
        Assert.False(POSMemberStaff.IsMemberCodeExist(F.Db, F.Cnn, 1, "M1"))
        Assert.False(POSMemberStaff.IsMemberCodeExist(F.Db, F.Cnn, 0, "M3"))
    End Sub

    <Fact>
    Public Sub ImportRenewAndDeactivateMembers()
        FillMembers()
        ' All four online imports share one transaction, which is committed before the asserts
        ' read back through the same connection.
        Using trans As MySqlTransaction = F.Cnn.BeginTransaction()
            ' Group 5 is new and is inserted; group 2 already exists and gets its code and name
            ' overwritten, as the MemberGroup query below shows.
            POSMemberStaff.AddOrUpdateMemberGroupFromOnline(F.Db, F.Cnn, trans, 5, "S", "Silver")
            POSMemberStaff.AddOrUpdateMemberGroupFromOnline(F.Db, F.Cnn, trans, 2, "G2", "Gold Plus")
            ' The apostrophe in "O'Neil" has to survive the insert, and the date is passed as
            ' quoted SQL text. The new row reads back with Activated 1 and UpdateBy 4.
            POSMemberStaff.AddNewMemberDataFromOnline(F.Db, F.Cnn, trans, 10, 5, "M10", "Cy", "O'Neil", "a1", "a2", "02", "089", 4, "'2024-03-15'")
            ' No code is passed to the update, and member 2 keeps MemberCode M2 while its names,
            ' mobile and UpdateBy change.
            POSMemberStaff.UpdateMemberDataFromOnline(F.Db, F.Cnn, trans, 2, "Bobby", "Lee", "b1", "b2", "03", "082", 6, "'2024-03-16'")
            trans.Commit()
        End Using
        Assert.Equal({"2|G2|Gold Plus", "5|S|Silver"}, F.Rows("SELECT MemberGroupID, MemberGroupCode, MemberGroupName FROM MemberGroup ORDER BY 1"))
        Dim added As DataRow = POSMemberStaff.GetMemberDetail(F.Db, F.Cnn, 10).Rows(0)
        Assert.Equal("O'Neil|1|4", CStr(added("MemberLastName") & "|" & added("Activated") & "|" & added("UpdateBy")))
        Dim updated As DataRow = POSMemberStaff.GetMemberDetail(F.Db, F.Cnn, 2).Rows(0)
        Assert.Equal("Bobby|082|6|M2", CStr(updated("MemberFirstName") & "|" & updated("MemberMobile") & "|" & updated("UpdateBy") & "|" & updated("MemberCode")))

        ' Stamping every member with 'old' and AlreadyExportToHQ 1 makes it visible which rows the
        ' renewal changes.
        F.Db.sqlExecute("UPDATE Members SET MemberAdditional = 'old', AlreadyExportToHQ = 1", F.Cnn)
        ' Renewing member 10 over the list "1, 2" marks members 1 and 2 Deleted, appends ":(Delete
        ' This Record For ReNewMemberID = 10)" to their MemberAdditional and resets
        ' AlreadyExportToHQ to 0. Member 10 gets the new code, expiration and text.
        POSMemberStaff.ReNewMemberData(F.Db, F.Cnn, 10, "M10-R", "'2025-03-15'", "renewed", "1, 2", 7, "'2024-03-17'")
        Dim rows As DataTable = F.Db.List("SELECT MemberID, Deleted, MemberAdditional, MemberCode, MemberExpiration, AlreadyExportToHQ FROM Members WHERE MemberID IN (1, 2, 10) ORDER BY 1", F.Cnn)
        Assert.Equal("1|old:(Delete This Record For ReNewMemberID = 10)|0", CStr(rows.Rows(0)("Deleted") & "|" & rows.Rows(0)("MemberAdditional") & "|" & rows.Rows(0)("AlreadyExportToHQ")))
        Assert.Equal(1, CInt(rows.Rows(1)("Deleted")))
        Assert.Equal("0|renewed|M10-R|2025-03-15", CStr(rows.Rows(2)("Deleted") & "|" & rows.Rows(2)("MemberAdditional") & "|" & rows.Rows(2)("MemberCode") & "|" & CDate(rows.Rows(2)("MemberExpiration")).ToString("yyyy-MM-dd")))

        ' Deactivating sets Activated to 0 but leaves Deleted at 0 and records UpdateBy 8.
        POSMemberStaff.SetDeActivateMember(F.Db, F.Cnn, 10, 8, "'2024-03-18'")
        Assert.Equal("0|0|8", CStr(F.Scalar("SELECT CONCAT(Activated, '|', Deleted, '|', UpdateBy) FROM Members WHERE MemberID = 10")))
    End Sub

    <Fact>
    Public Sub ActivateRenewSettings()
        ' Settings 1 and 2 are linked to group 2 for SettingFor 1, setting 3 is the default for
        ' SettingFor 1, setting 4 is the default for SettingFor 2, and setting 5 is linked but
        ' deleted.
        F.Clear("MemberActivateRenewSetting", "MemberActivateSetting_MemberGroup")
        F.Insert("MemberActivateRenewSetting", "SettingID", 1, "SettingFor", 1)
        F.Insert("MemberActivateRenewSetting", "SettingID", 2, "SettingFor", 1)
        F.Insert("MemberActivateRenewSetting", "SettingID", 3, "SettingFor", 1, "IsDefaultSetting", 1)
        F.Insert("MemberActivateRenewSetting", "SettingID", 4, "SettingFor", 2, "IsDefaultSetting", 1)
        F.Insert("MemberActivateRenewSetting", "SettingID", 5, "SettingFor", 1, "Deleted", 1)
        F.Insert("MemberActivateSetting_MemberGroup", "SettingID", 1, "MemberGroupID", 2)
        F.Insert("MemberActivateSetting_MemberGroup", "SettingID", 2, "MemberGroupID", 2)
        F.Insert("MemberActivateSetting_MemberGroup", "SettingID", 5, "MemberGroupID", 2)
        ' Group 2 gets its two linked, undeleted settings with 2 before 1; deleted setting 5 and
        ' the defaults are left out.
        Assert.Equal({2, 1}, UtilTests.Ids(POSMemberStaff.GetMemberActivateReNewSetting(F.Db, F.Cnn, 1, 2), "SettingID"))
        ' A group with no linked settings falls back to the default for SettingFor 1 (3, not 4),
        ' and that row reports MemberGroupID -1.
        Dim defaults As DataTable = POSMemberStaff.GetMemberActivateReNewSetting(F.Db, F.Cnn, 1, -99)
        Assert.Equal({3}, UtilTests.Ids(defaults, "SettingID"))
        Assert.Equal(-1, CInt(defaults.Rows(0)("MemberGroupID")))
        ' Group 0 returns no rows at all, not the defaults that an unmatched group like -99 gets.
        Assert.Equal(0, POSMemberStaff.GetMemberActivateReNewSetting(F.Db, F.Cnn, 1, 0).Rows.Count)
    End Sub

    <Fact>
    Public Sub StaffLookUpsAndRoleLists()
        ' Staff 2 is active with role 5, staff 3 is deleted with role 6, and staff 4 has role 7,
        ' which is itself deleted. Every role gets ProductLevelID 3, and role 5 also gets 4.
        F.Clear("Staffs", "StaffRole", "StaffAccess", "Commission", "CommissionStaff")
        F.Insert("Staffs", "StaffID", 2, "StaffRoleID", 5, "StaffCode", "S2", "Activated", 1)
        F.Insert("Staffs", "StaffID", 3, "StaffRoleID", 6, "StaffCode", "S3", "Deleted", 1)
        F.Insert("Staffs", "StaffID", 4, "StaffRoleID", 7, "StaffCode", "S4")
        For Each r In {New With {.ID = 1, .N = "Admin", .D = 0}, New With {.ID = 5, .N = "Cashier", .D = 0}, New With {.ID = 6, .N = "Waiter", .D = 0}, New With {.ID = 7, .N = "Old", .D = 1}}
            F.Insert("StaffRole", "StaffRoleID", r.ID, "StaffRoleName", r.N, "Deleted", r.D)
            F.Insert("StaffAccess", "StaffRoleID", r.ID, "ProductLevelID", 3)
        Next
        F.Insert("StaffAccess", "StaffRoleID", 5, "ProductLevelID", 4)
        Assert.Equal("S2", CStr(POSMemberStaff.GetStaffDetail(F.Db, F.Cnn, 2).Rows(0)("StaffCode")))
        ' The code lookup skips deleted staff 3, so no rows come back.
        Assert.Equal(0, POSMemberStaff.GetStaffDetail(F.Db, F.Cnn, "S3").Rows.Count)
        ' The comma list returns deleted staff 3 as well and ignores the unknown ID 9.
        Assert.Equal({2, 3}, UtilTests.Ids(POSMemberStaff.GetGroupOfStaffDetail(F.Db, F.Cnn, "2, 3, 9"), "StaffID"))
        Assert.Equal("Cashier", POSMemberStaff.GetStaffRoleNameFromStaffID(F.Db, F.Cnn, 2))
        ' Only roles 5 and 6 are listed: deleted role 7 is dropped, and so is role 1.
        Assert.Equal({5, 6}, UtilTests.Ids(POSMemberStaff.ListStaffRole(F.Db, F.Cnn), "StaffRoleID"))
        ' Role 5 is the only role with access to product level 4.
        Assert.Equal({5}, UtilTests.Ids(POSMemberStaff.ListStaffRoleThisShopCanAccess(F.Db, F.Cnn, 4), "StaffRoleID"))
        ' Commission 1 is active with staff 2 and deleted staff 3, and commission 2 is inactive
        ' with staff 4. At level 3 only role 5 remains: role 6 comes only through deleted staff 3,
        ' and role 7 only through inactive commission 2 while being deleted itself.
        F.Insert("Commission", "CommissionID", 1, "Activated", 1, "CommStaffType", 0)
        F.Insert("Commission", "CommissionID", 2, "Activated", 0, "CommStaffType", 0)
        F.Insert("CommissionStaff", "CommissionID", 1, "StaffID", 2)
        F.Insert("CommissionStaff", "CommissionID", 1, "StaffID", 3)
        F.Insert("CommissionStaff", "CommissionID", 2, "StaffID", 4)
        Assert.Equal({5}, UtilTests.Ids(POSMemberStaff.ListCommissionStaffRoleThisShopCanAccess(F.Db, F.Cnn, 3), "StaffRoleID"))
    End Sub

    <Fact>
    Public Sub MemberGroupsAndDepartmentsToChooseFrom()
        ' Group 3 has access only to level 4 and the others to level 3; group 4 is deleted.
        F.Clear("MemberGroup", "MemberGroupAccess", "MemberDepartment")
        F.Insert("MemberGroup", "MemberGroupID", 1, "MemberGroupName", "Walk-in")
        F.Insert("MemberGroup", "MemberGroupID", 2, "MemberGroupName", "Silver")
        F.Insert("MemberGroup", "MemberGroupID", 3, "MemberGroupName", "Gold")
        F.Insert("MemberGroup", "MemberGroupID", 4, "MemberGroupName", "Old", "Deleted", 1)
        For id As Integer = 1 To 4
            F.Insert("MemberGroupAccess", "MemberGroupID", id, "ProductLevelID", If(id = 3, 4, 3))
        Next
        ' Deleted group 4 and group 1 are not listed, and group 3 comes before group 2.
        Assert.Equal({3, 2}, UtilTests.Ids(POSMemberStaff.ListMemberGroup(F.Db, F.Cnn), "MemberGroupID"))
        ' At level 3 only group 2 is returned: group 1 is left out as above, and group 3 has only
        ' level 4.
        Assert.Equal({2}, UtilTests.Ids(POSMemberStaff.ListMemberGroupThisShopCanAccess(F.Db, F.Cnn, 3), "MemberGroupID"))
        F.Insert("MemberDepartment", "DepartmentID", 1, "Ordering", 2)
        F.Insert("MemberDepartment", "DepartmentID", 2, "Ordering", 1)
        ' Departments come back by Ordering, so ID 2 with Ordering 1 comes first.
        Assert.Equal({2, 1}, UtilTests.Ids(POSMemberStaff.ListMemberDepartment(F.Db, F.Cnn), "DepartmentID"))
    End Sub

    <Fact>
    Public Sub MemberCustomFieldsAreSavedAndRead()
        ' Field 10 is an option field whose option 2 is "L", field 11 is a text field, and
        ' MemberFrontUDD puts 11 before 10.
        F.Clear("UserDefineValue", "UserDefineData", "UserDefineDataGroup", "UserDefineOption", "MemberFrontUDD")
        F.Insert("UserDefineDataGroup", "UDDGID", 1, "UDDGName", "Profile", "UDDGOrder", 1)
        F.Insert("UserDefineData", "UDDID", 10, "UDDGID", 1, "UDDName", "Size", "UDDPropID", 1, "UDDTypeID", 2)
        F.Insert("UserDefineData", "UDDID", 11, "UDDGID", 1, "UDDName", "Note", "UDDPropID", 1, "UDDTypeID", 1)
        F.Insert("UserDefineOption", "UDDID", 10, "OptionID", 2, "OptionName", "L")
        F.Insert("MemberFrontUDD", "UDDID", 11, "Ordering", 1)
        F.Insert("MemberFrontUDD", "UDDID", 10, "Ordering", 2)
        ' Member 7 gets option 2 on field 10 with blank text; the date arguments are SQL text
        ' ("NULL", "NOW()") rather than Date values.
        POSMemberStaff.AddMemberUDDData(F.Db, F.Cnn, 7, 10, 2, "  ", 0D, "NULL", "NOW()", 3)
        ' The second save goes through F.WithCommaDecimals with the decimal 1.5.
        F.WithCommaDecimals(Sub() POSMemberStaff.AddMemberUDDData(F.Db, F.Cnn, 7, 11, 0, "likes tea", 1.5D, "'2024-03-15'", "NOW()", 3))
        ' Member 8's row should survive the delete below, which the final COUNT confirms.
        POSMemberStaff.AddMemberUDDData(F.Db, F.Cnn, 8, 11, 0, "other", 0D, "NULL", "NOW()", 3)
        ' Values come back in MemberFrontUDD Ordering, 11 then 10, not in UDDID order.
        Assert.Equal({11, 10}, UtilTests.Ids(POSMemberStaff.GetMemberUDDValue(F.Db, F.Cnn, 7), "UDDID"))
        Dim full As DataTable = POSMemberStaff.GetMemberUDDFullDetail(F.Db, F.Cnn, 7)
        ' The option field shows its OptionName and reads its blank text back as empty; the text
        ' field has no option name.
        Assert.Equal({"Size|L|", "Note||likes tea"}, full.AsEnumerable().Select(Function(r) CStr(r("UDDName") & "|" & r("OptionName").ToString() & "|" & r("UDVText").ToString())))
        ' Deleting fields "10, 11" for member 7 removes only that member's rows.
        POSMemberStaff.DeleteMemberUDDData(F.Db, F.Cnn, 7, "10, 11")
        Assert.Empty(POSMemberStaff.GetMemberUDDValue(F.Db, F.Cnn, 7).Rows)
        Assert.Equal(1L, F.Scalar("SELECT COUNT(*) FROM UserDefineValue"))
    End Sub

    <Fact>
    Public Sub BirthdayPrivilegeOnASale()
        F.Clear("MemberPromotionPackageSetting")
        Dim birthday As Date = #3/10/1990#
        ' With no package settings, only the exact day and month of the birthday qualify, whatever
        ' the year; Date.MinValue counts as having no birthday.
        Assert.True(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/10/2024#))
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/11/2024#))
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, Date.MinValue, #3/10/2024#))
        ' With 3 days before and 2 after a birthday on the 10th, sale days 7 to 12 qualify.
        F.Insert("MemberPromotionPackageSetting", "ForMemberBirthDay", 1, "Activated", 1, "DayBeforeBirthDay", 3, "DayAfterBirthDay", 2)
        ' Three days before the birthday to two days after it.
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/6/2024#))
        Assert.True(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/7/2024#))
        Assert.True(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/12/2024#))
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/13/2024#))
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/28/2024#))
        ' A second active setting with IsInMonthOfBirthDay makes any day of the birth month
        ' qualify, so the 28th now passes and a day in the next month still fails.
        F.Insert("MemberPromotionPackageSetting", "ForMemberBirthDay", 1, "Activated", 1, "IsInMonthOfBirthDay", 1)
        Assert.True(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #3/28/2024#))
        Assert.False(POSMemberStaff.IsMemberBirthDayIsInSaleDateOrPromotionPackage(F.Db, F.Cnn, 1, birthday, #4/1/2024#))
    End Sub
End Class
