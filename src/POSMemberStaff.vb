' Builds MySQL statements for members, member groups, staff, staff roles and member user-defined
' values, and runs them through the caller's CDBUtil on the caller's connection. Read methods
' return the DataTable from dbUtil.List, or one column as a string with "" when no row is found.
' Write methods return whatever dbUtil.sqlExecute returns. Only the three FromOnline writes take
' the caller's transaction; every other statement runs on the bare connection. Comma-separated id
' arguments go through ToIntegerList before they are put into an IN clause. Every member is Shared
' and no state is kept between calls.
Imports System.Collections.Generic
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSTypeClass.POSTypeClass

''' <summary>
''' Has no fields, so each call depends only on its arguments and the database contents.
''' </summary>
Public Class POSMemberStaff

    ''' <summary>
    ''' Turns a comma-separated id string into a canonical list for an SQL IN clause by parsing
    ''' every item as an integer and rebuilding the text. Any item that is not an integer raises a
    ''' FormatException or OverflowException before the caller has built or run any SQL. An empty
    ''' string splits into one empty item, so it throws too, and callers must pass at least one id.
    ''' </summary>
    Private Shared Function ToIntegerList(ByVal idList As String) As String
        Dim ids As New List(Of String)
        For Each item As String In idList.Split(","c)
            ' NumberStyles.Integer allows surrounding blanks and a leading sign, so " +5,12 , 7"
            ' becomes "5, 12, 7". The invariant culture keeps the output the same on every machine
            ' locale.
            ids.Add(Integer.Parse(item.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        Return String.Join(", ", ids)
    End Function

    ''' <summary>
    ''' Returns the non-deleted member with this code plus its group name and province name in
    ''' displayLangID. The member must have a matching MemberGroup row in both branches of the
    ''' UNION.
    ''' </summary>
    Public Shared Function GetMemberFullDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberCode As String, ByVal displayLangID As Integer) As DataTable
        Dim strSQL As String

        ' The first branch covers members whose province has a Provinces row in the requested
        ' language. The second covers MemberProvince = 0 and supplies '-' as ProvinceName. A
        ' member with a non-zero province that has no row for displayLangID falls in neither
        ' branch and yields no rows. UNION also drops rows that are exact duplicates.
        strSQL = "Select m.*, mg.MemberGroupName, p.ProvinceName " & _
                    "From Members m, MemberGroup mg, Provinces p " & _
                    "Where m.MemberCode = '" & _
                        ReplaceSuitableStringForSQL(memberCode) & "' " & _
                    "AND   m.MemberGroupID = mg.MemberGroupID " & _
                    "AND m.Deleted = 0 " & _
                    "AND MemberProvince = p.ProvinceID " & _
                    "AND   p.LangID = " & displayLangID & " " & _
                    "UNION " & _
                 "Select m.*, mg.MemberGroupName, '-' as ProvinceName " & _
                    "From Members m, MemberGroup mg " & _
                    "Where m.MemberCode = '" & _
                        ReplaceSuitableStringForSQL(memberCode) & "' " & _
                    "AND       m.MemberGroupID = mg.MemberGroupID " & _
                    "AND m.Deleted = 0 " & _
                    "AND MemberProvince = 0 "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Same two-branch query as the code overload, matched on MemberID, with the same rule that a
    ''' province lacking a row in displayLangID gives an empty result.
    ''' </summary>
    Public Shared Function GetMemberFullDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer, ByVal displayLangID As Integer) As DataTable
        Dim strSQL As String

        strSQL = "Select m.*, mg.MemberGroupName, p.ProvinceName " & _
                    "From Members m, MemberGroup mg, Provinces p " & _
                    "Where m.MemberID = " & memberID & _
                    " AND   m.MemberGroupID = mg.MemberGroupID " & _
                    "AND m.Deleted = 0 " & _
                    "AND MemberProvince = p.ProvinceID " & _
                    "AND   p.LangID = " & displayLangID & " " & _
                    "UNION " & _
                 "Select m.*, mg.MemberGroupName, '-' as ProvinceName " & _
                    "From Members m, MemberGroup mg " & _
                    "Where m.MemberID = " & memberID & _
                    " AND       m.MemberGroupID = mg.MemberGroupID " & _
                    "AND m.Deleted = 0 " & _
                    "AND MemberProvince = 0 "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Exact match on both first and last name among non-deleted members. The join with MemberGroup
    ''' drops members whose group id has no group row, yet only the member's own columns are
    ''' returned. Members who share a name all come back.
    ''' </summary>
    Public Shared Function GetMemberDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberFirstName As String, ByVal memberLastName As String) As DataTable
        Dim strSQL As String

        strSQL = "Select m.* From Members m, MemberGroup mg " & _
                 "Where MemberFirstName = '" & _
                        ReplaceSuitableStringForSQL(memberFirstName) & "' " & _
                 "AND   MemberLastName = '" & _
                        ReplaceSuitableStringForSQL(memberLastName) & "' " & _
                 "AND   m.MemberGroupID = mg.MemberGroupID " & _
                 "AND m.Deleted = 0"

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Unlike the code-based lookups, this one does not filter on Deleted, so deleted members are
    ''' returned as well.
    ''' </summary>
    Public Shared Function GetMemberDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As DataTable
        Dim strSQL As String

        strSQL = " Select *  From Members  Where MemberID = " & memberID

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' No Deleted filter, so a deleted staff row is still found by its id.
    ''' </summary>
    Public Shared Function GetStaffDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As DataTable
        Dim strSQL As String

        strSQL = " Select *  From Staffs  Where StaffID = " & staffID

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Takes a comma-separated list of staff ids. Deleted and inactive staff are included, with
    ''' their Deleted and Activated columns returned so the caller can tell them apart. An empty or
    ''' non-numeric list throws from ToIntegerList.
    ''' </summary>
    Public Shared Function GetGroupOfStaffDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfStaffID As String) As DataTable
        Dim strSQL As String

        strSQL = " Select StaffID, StaffCode, StaffRoleID, StaffFirstName, StaffLastName, Deleted, Activated " & _
                 " From Staffs " & _
                 " Where StaffID IN (" & ToIntegerList(groupOfStaffID) & ") "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Only non-deleted members match. Several rows come back if more than one live member carries
    ''' the code.
    ''' </summary>
    Public Shared Function GetMemberDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberCode As String) As DataTable
        Dim strSQL As String

        strSQL = " Select * " & _
                 " From Members " & _
                 " Where MemberCode = '" & _
                    ReplaceSuitableStringForSQL(memberCode) & "' AND Deleted = 0 "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Only non-deleted staff match the code.
    ''' </summary>
    Public Shared Function GetStaffDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffCode As String) As DataTable
        Dim strSQL As String

        strSQL = " Select * " & _
                 " From Staffs " & _
                 " Where StaffCode = '" & _
                    ReplaceSuitableStringForSQL(staffCode) & "' AND Deleted = 0 "

        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Reports whether some other live member already uses memberCode. The member's own row is
    ''' excluded by MemberID, so re-saving a member with its unchanged code returns False.
    ''' </summary>
    Public Shared Function IsMemberCodeExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer, ByVal memberCode As String) As Boolean
        Dim strSQL As String
        Dim oData As DataTable

        strSQL = "Select MemberID " & _
                 "From Members " & _
                 "Where Deleted = 0 " & _
                 "AND MemberCode = '" & _
                    ReplaceSuitableStringForSQL(memberCode) & "' " & _
                 "AND MemberID <> " & memberID

        oData = dbUtil.List(strSQL, objCnn)

        ' Any row at all means a clash; the ids in the result are not read.
        If oData.Rows.Count = 0 Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Inserts or updates a member group keyed by memberGroupID and returns the sqlExecute result
    ''' of whichever statement ran.
    ''' </summary>
    Public Shared Function AddOrUpdateMemberGroupFromOnline(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                    ByVal memberGroupID As Integer, ByVal memberGroupCode As String, ByVal memberGroupName As String) As Integer
        Dim oData As DataTable
        Dim strSQL As String

        strSQL = "Select * " & _
                    "From MemberGroup " & _
                    "Where MemberGroupID = " & memberGroupID

        ' The lookup runs inside objTrans, so it sees rows written earlier in the same
        ' transaction. It matches deleted groups as well, so a deleted group is updated in place
        ' rather than inserted again.
        oData = dbUtil.List(strSQL, objCnn, objTrans)

        If oData.Rows.Count = 0 Then
            strSQL = "Insert INTO MemberGroup(MemberGroupID, MemberGroupCode, MemberGroupName, Deleted) " & _
                        "VALUES(" & memberGroupID & ", '" & _
                        ReplaceSuitableStringForSQL(memberGroupCode) & "', '" & _
                        ReplaceSuitableStringForSQL(memberGroupName) & "', 0 )"
        Else
            ' The update leaves Deleted untouched, so a group that was deleted stays deleted; only
            ' the insert path sets Deleted = 0.
            strSQL = "Update MemberGroup " & _
                        "Set MemberGroupCode = '" & _
                            ReplaceSuitableStringForSQL(memberGroupCode) & "', " & _
                        "MemberGroupName = '" & _
                            ReplaceSuitableStringForSQL(memberGroupName) & "' " & _
                        " Where MemberGroupID = " & memberGroupID

        End If

        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Inserts a member with the id supplied by the caller, marked not deleted and activated,
    ''' inside the caller's transaction.
    ''' </summary>
    Public Shared Function AddNewMemberDataFromOnline(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                               ByVal memberID As Integer, ByVal memberGroupID As Integer, _
                                               ByVal memberCode As String, ByVal memberFirstName As String, ByVal memberLastName As String, _
                                               ByVal address1 As String, ByVal address2 As String, _
                                               ByVal telephone As String, ByVal mobile As String, _
                                               ByVal inputBy As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String

        ' updateDate is inserted without quotes, so it must already be a complete SQL date
        ' expression. It fills both InputDate and UpdateDate, and inputBy fills both InputBy and
        ' UpdateBy.
        strSQL = "Insert INTO Members(MemberID, MemberGroupID, MemberCode, MemberFirstName, MemberLastName, " & _
                    "MemberAddress1, MemberAddress2,  MemberTelephone, MemberMobile, Deleted, Activated, " & _
                    "InputDate, InputBy, UpdateDate, UpdateBy) " & _
                    "VALUES(" & memberID & ", " & memberGroupID & ", '" & _
                    ReplaceSuitableStringForSQL(memberCode) & "', '" & _
                    ReplaceSuitableStringForSQL(memberFirstName) & "', '" & _
                    ReplaceSuitableStringForSQL(memberLastName) & "', '" & _
                    ReplaceSuitableStringForSQL(address1) & "', '" & _
                    ReplaceSuitableStringForSQL(address2) & "', '" & _
                    ReplaceSuitableStringForSQL(telephone) & "', '" & _
                    ReplaceSuitableStringForSQL(mobile) & "', 0, 1, " & _
                    updateDate & ", " & inputBy & ", " & updateDate & ", " & inputBy & ") "

        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Overwrites the name, address and phone columns of one member. MemberCode, group, Deleted,
    ''' Activated and AlreadyExportToHQ are left as they were, and updateDate must be a ready SQL
    ''' expression as in the insert.
    ''' </summary>
    Public Shared Function UpdateMemberDataFromOnline(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                               ByVal memberID As Integer, ByVal memberFirstName As String, ByVal memberLastName As String, _
                                               ByVal address1 As String, ByVal address2 As String, _
                                               ByVal telephone As String, ByVal mobile As String, _
                                               ByVal updateBy As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String

        strSQL = "Update Members " & _
                 "Set MemberFirstName = '" & _
                    ReplaceSuitableStringForSQL(memberFirstName) & "', " & _
                 "MemberLastName = '" & _
                    ReplaceSuitableStringForSQL(memberLastName) & "', " & _
                 "MemberAddress1 = '" & _
                    ReplaceSuitableStringForSQL(address1) & "', " & _
                 "MemberAddress2 = '" & _
                    ReplaceSuitableStringForSQL(address2) & "', " & _
                 "MemberTelephone = '" & _
                    ReplaceSuitableStringForSQL(telephone) & "', " & _
                 "MemberMobile = '" & _
                    ReplaceSuitableStringForSQL(mobile) & "', " & _
                 "UpdateDate = " & updateDate & ", " & _
                 "UpdateBy = " & updateBy & _
                 " Where MemberID = " & memberID

        Return dbUtil.sqlExecute(strSQL, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Renews a member in up to two separate statements on the bare connection. If the second
    ''' fails, the deletions from the first are still in place.
    ''' </summary>
    Public Shared Function ReNewMemberData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                           ByVal memberID As Integer, ByVal newMemberCode As String, _
                                           ByVal newExpireDate As String, ByVal remark As String, ByVal groupOfMemberIDForSetDelete As String, _
                                           ByVal updateBy As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String

        ' Runs only when ids to retire are given. With memberID 5 and "8,9", rows 8 and 9 get
        ' Deleted = 1 and ":(Delete This Record For ReNewMemberID = 5)" appended to
        ' MemberAdditional.
        If groupOfMemberIDForSetDelete <> "" Then
            ' A NULL MemberAdditional counts as empty, so the note is kept.
            strSQL = "Update Members Set Deleted = 1, MemberAdditional = CONCAT(IFNULL(MemberAdditional, ''), ':(Delete This Record For ReNewMemberID = " & memberID & ")'), " & _
                        "UpdateDate = " & updateDate & ", UpdateBy = " & updateBy & ", AlreadyExportToHQ = 0 " & _
                        "Where MemberID IN (" & ToIntegerList(groupOfMemberIDForSetDelete) & ") "
            ' The result of this statement is not checked or returned.
            dbUtil.sqlExecute(strSQL, objCnn)
        End If

        ' Replaces MemberAdditional with remark outright and does not touch Deleted. If memberID
        ' was also in the delete list, the renewed row therefore stays deleted. Both statements
        ' clear AlreadyExportToHQ.
        strSQL = "Update Members " & _
                        "Set MemberCode = '" & ReplaceSuitableStringForSQL(newMemberCode) & "',  " & _
                        "MemberExpiration = " & newExpireDate & ", " & _
                        "MemberAdditional = '" & ReplaceSuitableStringForSQL(remark) & "', " & _
                        "UpdateDate = " & updateDate & ", UpdateBy = " & updateBy & ", AlreadyExportToHQ = 0 " & _
                 "Where MemberID = " & memberID

        ' The return value reflects only this second statement.
        Return dbUtil.sqlExecute(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' No Deleted filter; returns "" only when no row has this id.
    ''' </summary>
    Public Shared Function GetMemberCodeFromMemberID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As String
        Dim strSQL As String
        Dim oData As DataTable

        strSQL = " Select MemberCode  " & _
                 " From Members " & _
                 " Where MemberID = " & memberID

        oData = dbUtil.List(strSQL, objCnn)
        If oData.Rows.Count = 0 Then Return ""

        Return oData.Rows(0).Item("MemberCode")
    End Function

    ''' <summary>
    ''' Returns "" both when the member does not exist and when its group id has no MemberGroup row.
    ''' Otherwise it takes the first row.
    ''' </summary>
    Public Shared Function GetMemberGroupNameFromMemberID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As String
        Dim strSQL As String
        Dim oData As DataTable

        strSQL = " Select mg.MemberGroupName " & _
                 " From Members m, MemberGroup mg " & _
                 " Where m.MemberID = " & memberID & " AND m.MemberGroupID = mg.MemberGroupID "

        oData = dbUtil.List(strSQL, objCnn)
        If oData.Rows.Count = 0 Then Return ""

        Return oData.Rows(0).Item("MemberGroupName")
    End Function

    ''' <summary>
    ''' Returns "" when the staff row or its role row is missing. Otherwise it takes the first row.
    ''' </summary>
    Public Shared Function GetStaffRoleNameFromStaffID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal staffID As Integer) As String
        Dim strSQL As String
        Dim oData As DataTable

        strSQL = " Select sr.StaffRoleName " & _
                 " From Staffs s, StaffRole sr " & _
                 " Where s.StaffID = " & staffID & " AND s.StaffRoleID = sr.StaffRoleID "

        oData = dbUtil.List(strSQL, objCnn)
        If oData.Rows.Count = 0 Then Return ""

        Return oData.Rows(0).Item("StaffRoleName")
    End Function

    ''' <summary>
    ''' Returns every non-deleted member whose mobile matches the string exactly; an empty table
    ''' means no match.
    ''' </summary>
    Public Shared Function GetMemberFromMemberMobile(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberMobile As String) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        strSQL = "Select * From Members Where Deleted = 0 AND MemberMobile = '" & _
            ReplaceSuitableStringForSQL(memberMobile) & "' "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListMemberGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' Group id 1 is always left out of this list, which is sorted by group name.
        strSQL = "Select * From MemberGroup Where Deleted = 0 AND MemberGroupID <> 1 Order by MemberGroupName "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListMemberDepartment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' Returns all departments with no Deleted filter, in their Ordering sequence.
        strSQL = "Select * From MemberDepartment Order by Ordering "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListMemberGroupThisShopCanAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' shopID is matched against MemberGroupAccess.ProductLevelID. A group appears once for
        ' each access row that links it to that shop, and id 1 is excluded here too.
        strSQL = "Select mg.* From MemberGroup mg, MemberGroupAccess ma " & _
                 "Where Deleted = 0 AND mg.MemberGroupID <> 1 " & _
                 "AND mg.MemberGroupID = ma.MemberGroupID  " & _
                 "AND ma.ProductLevelID = " & shopID & " Order by MemberGroupName "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListStaffRole(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' Excludes role id 1 and deleted roles. No sort order is given, so row order is up to the
        ' database.
        strSQL = "Select StaffRoleID, StaffRoleName From StaffRole Where Deleted = 0 AND StaffRoleID <> 1 "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListStaffRoleThisShopCanAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' Same exclusions as ListStaffRole, limited to roles that have a StaffAccess row for this
        ' shop.
        strSQL = "Select sr.StaffRoleID, StaffRoleName From StaffRole sr, StaffAccess sa " & _
                 "Where Deleted = 0 AND sr.StaffRoleID <> 1 " & _
                 "AND sr.StaffRoleID = sa.StaffRoleID " & _
                 "AND  sa.ProductLevelID = " & shopID

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function ListCommissionStaffRoleThisShopCanAccess(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' A role qualifies when at least one non-deleted staff member in it is attached to an
        ' activated commission with CommStaffType = 0 and the shop can access the role. The
        ' five-table join yields a row for every staff-commission pair, so Distinct collapses them
        ' to one row per role.
        strSQL = "Select Distinct sr.StaffRoleID, sr.StaffRoleName From Commission c, CommissionStaff cs, Staffs s, StaffRole sr, StaffAccess sa " & _
                    "Where s.StaffID = cs.StaffID AND s.Deleted = 0 AND cs.CommissionID = c.CommissionID " & _
                    "AND  c.Activated = 1 AND c.CommStaffType = 0 " & _
                    "AND s.StaffRoleID = sr.StaffRoleID " & _
                    "AND  sr.StaffRoleID = sa.StaffRoleID " & _
                    "AND sa.ProductLevelID = " & shopID & " " & _
                    "AND sr.Deleted =0 " & _
                    "Order by sr.StaffRoleID "

        oData = dbUtil.List(strSQL, objCnn)

        Return oData
    End Function

    Public Shared Function DeleteMemberUDDData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                               ByVal memberID As Integer, ByVal UDDID As String) As Integer
        Dim strSQL As String

        ' MemberOrStaff = 1 limits the delete to this member's values. UDDID is a comma-separated
        ' list, and an empty list throws before anything runs.
        strSQL = "Delete From UserDefineValue " & _
                 "Where MemberStaffID = " & memberID & " " & _
                 "AND MemberOrStaff = 1 " & _
                 "AND UDDID IN (" & ToIntegerList(UDDID) & ") "
        Return dbUtil.sqlExecute(strSQL, objCnn)

    End Function

    Public Shared Function AddMemberUDDData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                            ByVal memberID As Integer, ByVal UDDID As Integer, ByVal optionID As Integer, _
                                            ByVal UDVText As String, ByVal UDVValue As Decimal, ByVal UDVDate As String, _
                                            ByVal insertDate As String, ByVal insertStaffID As Integer) As Integer
        Dim strSQL As String
        Dim strUDVText As String

        ' Blank or whitespace-only text is stored as SQL NULL rather than an empty string. VB's
        ' Trim turns Nothing into "", so Nothing is stored as NULL as well.
        If Trim(UDVText) = "" Then
            strUDVText = "NULL"
        Else
            strUDVText = "'" & ReplaceSuitableStringForSQL(UDVText) & "'"
        End If

        ' The decimal is formatted with the invariant culture, so 12.5 is written as 12.5. A comma
        ' decimal separator would split it into two values. UDVDate and insertDate go in unquoted
        ' and must already be SQL expressions, and MemberOrStaff = 1 is what the member read
        ' methods filter on.
        strSQL = "Insert INTO UserDefineValue(MemberStaffID, UDDID, OptionID, UDVText, UDVValue, UDVDate, " & _
                    " MemberOrStaff, InsertDate, InputStaff) " & _
                    " VALUES (" & memberID & "," & UDDID & ", " & optionID & ", " & _
                               strUDVText & ", " & UDVValue.ToString(CultureInfo.InvariantCulture) & ", " & UDVDate & ", 1, " & insertDate & ", " & insertStaffID & ") "

        Return dbUtil.sqlExecute(strSQL, objCnn)

    End Function

    Public Shared Function GetMemberUDDValue(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' Returns only values whose definition is listed in MemberFrontUDD and is not deleted, in
        ' that table's Ordering sequence.
        strSQL = "Select udv.* From MemberFrontUDD mfu, UserDefineData udd, UserDefineValue udv " & _
                    "Where mfu.UDDID = udd.UDDID AND udd.Deleted = 0 AND udv.MemberOrStaff = 1 AND udv.MemberStaffID = " & memberID & " " & _
                        "AND udv.UDDID = udd.UDDID " & _
                        "Order By mfu.Ordering "

        oData = dbUtil.List(strSQL, objCnn)
        Return oData
    End Function

    Public Shared Function GetMemberUDDFullDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal memberID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' The inner joins require the definition and its group to exist. The left join keeps
        ' values with no matching option row, whose OptionName comes back null. Sorting by group
        ' order, then definition, then option keeps the several option rows of one definition
        ' together.
        strSQL = "Select udd.UDDName, udv.*, udo.OptionName, udg.UDDGName, udd.UDDGID, udd.UDDTypeID " & _
                "From UserDefineData udd " & _
                    "INNER JOIN UserDefineValue udv " & _
                    "ON udv.UDDID = udd.UDDID  " & _
                    "INNER JOIN UserDefineDataGroup udg " & _
                    "ON udg.UDDGID = udd.UDDGID  " & _
                    "LEFT OUTER JOIN UserDefineOption udo " & _
                        "ON  udv.UDDID = udo.UDDID " & _
                        "AND udv.OptionID = udo.OptionID " & _
                "Where udd.Deleted = 0 " & _
                    "AND udv.MemberOrStaff = 1 " & _
                    "AND  udv.MemberStaffID = " & memberID & " " & _
                    "AND udg.Deleted = 0 " & _
                    "AND udd.UDDPropID = 1 " & _
                    "Order By udg.UDDGOrder, " & _
                        "udd.UDDID, " & _
                        "udv.OptionID "

        oData = dbUtil.List(strSQL, objCnn)
        Return oData
    End Function

    Public Shared Function GetMemberActivateReNewSetting(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                                         ByVal settingFor As Integer, ByVal memberGroupID As Integer) As DataTable
        Dim strSQL As String
        Dim oData As DataTable

        ' The memberGroupID argument picks the query. Above 0 means settings linked to that group;
        ' -99 means the default settings; 0 and every other negative value return an empty table
        ' without querying.
        Select Case memberGroupID
            Case Is > 0
                Dim memberGroupCondition As String
                If memberGroupID > 0 Then
                    memberGroupCondition = " AND mg.MemberGroupID = " & memberGroupID
                Else : memberGroupCondition = " "
                End If

                ' Newest settings come first because of the descending SettingID.
                strSQL = "Select ma.*, mg.MemberGroupID " & _
                            "From MemberActivateRenewSetting ma, MemberActivateSetting_MemberGroup mg " & _
                            "Where ma.Deleted = 0 " & _
                                "AND ma.SettingID = mg.SettingID " & _
                                "AND ma.SettingFor = " & settingFor & _
                                 memberGroupCondition & _
                            " Order By ma.SettingID DESC "
            ' Default settings are not tied to a group, so a constant -1 fills the MemberGroupID
            ' column to keep the same shape as the group query.
            Case -99
                strSQL = "Select ma.*, -1 as MemberGroupID " & _
                            "From MemberActivateRenewSetting ma  " & _
                            "Where ma.Deleted = 0 " & _
                                "AND ma.SettingFor = " & settingFor & _
                                " AND IsDefaultSetting = 1 " & _
                                " Order By ma.SettingID DESC "
            Case Else
                Return New DataTable
        End Select

        ' A failing query gives an empty table, so callers cannot tell an error apart from having
        ' no settings.
        Try
            oData = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            oData = New DataTable
        End Try

        Return oData
    End Function

    Public Shared Function SetDeActivateMember(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                              ByVal memberID As Integer, ByVal updateBy As Integer, ByVal updateDate As String) As Integer
        Dim strSQL As String
        ' Deactivation clears Activated but leaves Deleted alone. Clearing AlreadyExportToHQ puts
        ' the row in the same state that ReNewMemberData leaves it in.
        strSQL = "Update Members " & _
                "Set Activated = 0, AlreadyExportToHQ = 0, " & _
                     "UpdateDate = " & updateDate & ", UpdateBy = " & updateBy & " " & _
                 "Where MemberID = " & memberID

        Return dbUtil.sqlExecute(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' True when the sale falls on the birthday or inside any active birthday promotion setting;
    ''' otherwise False.
    ''' </summary>
    Public Shared Function IsMemberBirthDayIsInSaleDateOrPromotionPackage(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                ByVal memberID As Integer, ByVal birthDay As Date, ByVal saleDate As Date) As Boolean
        Dim strSQL As String
        Dim oData As DataTable

        ' Date.MinValue is taken to mean no birthday is on record.
        If birthDay = Date.MinValue Then Return False
        ' Month and day are compared and the year is ignored, so this returns True even when no
        ' promotion setting exists.
        If birthDay.Month = saleDate.Month And birthDay.Day = saleDate.Day Then Return True

        strSQL = "Select * From MemberPromotionPackageSetting Where ForMemberBirthDay = 1 AND Deleted = 0 AND Activated = 1"
        Try
            oData = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            oData = New DataTable
        End Try
        ' No active birthday settings, or a failed query, means only the exact-day test above
        ' could have matched.
        If oData.Rows.Count = 0 Then Return False

        Dim saleDate_BirthDay As Date
        Dim birthDayDayOfMonth As Integer
        ' The birthday is moved into the sale's year, with the day clamped to that month's length.
        ' A 29 February birthday with a 2023 sale becomes 28 February 2023. A 30 December birthday
        ' is placed in the sale's own year, so a sale on 2 January is 363 days away from it.
        birthDayDayOfMonth = Math.Min(birthDay.Day, Date.DaysInMonth(saleDate.Year, birthDay.Month))
        saleDate_BirthDay = New Date(saleDate.Year, birthDay.Month, birthDayDayOfMonth)

        Dim i As Integer
        ' Settings are tried in the returned order, and the first one that matches returns True.
        For i = 0 To oData.Rows.Count - 1
            ' Month-of-birthday settings accept any sale in that month. A 10 March birthday
            ' matches a sale on 25 March.
            If oData.Rows(i)("IsInMonthOfBirthDay") = 1 Then
                If saleDate_BirthDay.Month = saleDate.Month Then
                    Return True
                End If
            Else
                Dim dateForCompareStart As Date
                Dim dateForCompareEnd As Date
                ' The window is built around the sale and then tested against the birthday. A sale
                ' therefore qualifies from DayBeforeBirthDay days before the birthday up to
                ' DayAfterBirthDay days after it. With a 10 March birthday, DayBeforeBirthDay = 3
                ' and DayAfterBirthDay = 2, sales from 7 to 12 March match.
                dateForCompareStart = saleDate.AddDays(-oData.Rows(i)("DayAfterBirthDay"))
                dateForCompareEnd = saleDate.AddDays(oData.Rows(i)("DayBeforeBirthDay"))

                ' saleDate keeps its time of day while saleDate_BirthDay is at midnight. A
                ' birthday exactly DayAfterBirthDay days before the sale therefore matches only
                ' when saleDate is at midnight.
                If saleDate_BirthDay >= dateForCompareStart And _
                    saleDate_BirthDay <= dateForCompareEnd Then
                    Return True
                End If
            End If
        Next

        ' Reached only when no setting's rule covered the sale date.
        Return False
    End Function

End Class
