''' <summary>
''' Exercises the number generators and two helper modules against the shared test database. Each
''' test empties the tables it uses, seeds a few rows and checks the numbers handed out. Cash-out
''' and shop-expense numbers are counted per computer; document, batch and template numbers are
''' counted per shop and range. The remaining tests cover sync and action log rows and writing a
''' DataSet out as an SQL script. Every class joins the "db" collection, so all share one DbFixture
''' database and connection, and xUnit runs them one after another.
''' </summary>
<Collection("db")>
Public Class CreateIDTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub CashOutAndShopExpenseNumbersCountPerComputer()
        F.Clear("MaxIDByComputer", "CashOutOrderTransaction", "ExpenseOrderTransaction")
        F.Insert("CashOutOrderTransaction", "TransactionID", 57, "ComputerID", 2)
        F.Insert("CashOutOrderTransaction", "TransactionID", 90, "ComputerID", 3)
        F.Insert("ExpenseOrderTransaction", "TransactionID", -4, "ComputerID", 2)
        ' Computer 2's highest cash-out number is 57, so the first call gives 58; computer 3's 90
        ' plays no part.
        Assert.Equal(58, POSCreateIDSQL.GetNewCashOutTransactionID(F.Db, F.Cnn, Nothing, 2))
        ' No row 58 was inserted, yet the next call gives 59, so the number issued is kept between
        ' calls rather than re-read from the table.
        Assert.Equal(59, POSCreateIDSQL.GetNewCashOutTransactionID(F.Db, F.Cnn, Nothing, 2))
        ' Computer 2's only expense row is -4, and the sequence still starts at 1, so a negative
        ' maximum is not continued.
        Assert.Equal(1, POSCreateIDSQL.GetNewShopExpenseTransactionID(F.Db, F.Cnn, Nothing, 2))
        Assert.Equal(2, POSCreateIDSQL.GetNewShopExpenseTransactionID(F.Db, F.Cnn, Nothing, 2))
    End Sub
End Class

<Collection("db")>
Public Class DocumentIDTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub DocumentBatchAndTemplateNumbersPerShop()
        ' Emptying MaxDocumentID as well makes the first call of each kind start from the seeded
        ' rows alone.
        F.Clear("MaxDocumentID", "Document", "DocumentBatch", "DocumentTemplate")
        F.Insert("Document", "DocumentID", 1200, "ShopID", 5)
        F.Insert("DocumentBatch", "DocumentBatchID", 40, "ShopID", 5)
        F.Insert("DocumentTemplate", "TemplateID", 7, "TemplateShopID", 5)
        ' A branch numbers below 500000, each kind from its own table, then counts on.
        Assert.Equal(1201, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 1, 5))
        Assert.Equal(1202, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 1, 5))
        ' Batches continue from DocumentBatch's 40, not from the document sequence now at 1202, so
        ' each kind keeps its own sequence.
        Assert.Equal(41, POSDocumentIDSQL.GetNewDocumentBatchID(F.Db, F.Cnn, Nothing, 1, 5))
        Assert.Equal(8, POSDocumentIDSQL.GetNewTemplateID(F.Db, F.Cnn, Nothing, 1, 5))
        ' Head office numbers from 500000 up; its branch-range counter is dropped and rebuilt.
        Assert.Equal(500000, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 0, 5))
        Assert.Equal(500001, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 0, 5))
        ' With no rows to seed from, one argument set starts at 1 and the other at the head-office
        ' base of 500000.
        Assert.Equal(1, POSDocumentIDSQL.GetNewDocumentIDFromMaxDocumentID(F.Db, F.Cnn, Nothing, 6, 1, 0))
        Assert.Equal(500000, POSDocumentIDSQL.GetNewDocumentIDFromMaxDocumentID(F.Db, F.Cnn, Nothing, 6, 0, 2))
        ' Shop 1 is exempt from the ranges.
        F.Insert("Document", "DocumentID", 600000, "ShopID", 1)
        ' Shop 1's 600000 already lies above the head-office base, yet the branch call continues
        ' from it to 600001.
        Assert.Equal(600001, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 1, 1))
        ' The head-office call for shop 1 gives 600002, one past the branch result, so for this
        ' shop both calls draw from one sequence.
        Assert.Equal(1, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 0, 1) - 600001)
        ' Overwriting the counter sets where the next number starts.
        POSDocumentIDSQL.UpdateNextMaxDocumentIDInMaxDocumentID(F.Db, F.Cnn, Nothing, 3000, 5, 1)
        ' Without the overwrite the next batch number would be 42; getting 3001 shows that
        ' arguments 5 and 1 select the counter that batch numbering reads.
        Assert.Equal(3001, POSDocumentIDSQL.GetNewDocumentBatchID(F.Db, F.Cnn, Nothing, 1, 5))
    End Sub

    <Fact>
    Public Sub BranchPastTheRangeFallsBackWithinItsOwnKind()
        F.Clear("MaxDocumentID", "Document", "DocumentBatch")
        F.Insert("DocumentBatch", "DocumentBatchID", 3, "ShopID", 5)
        F.Insert("DocumentBatch", "DocumentBatchID", 600000, "ShopID", 5)
        F.Insert("Document", "DocumentID", 1200, "ShopID", 5)
        ' The result is 4 because the 600000 row lies above the branch range and is skipped, and
        ' the Document row 1200 belongs to another kind.
        Assert.Equal(4, POSDocumentIDSQL.GetNewDocumentBatchID(F.Db, F.Cnn, Nothing, 1, 5))
        F.Insert("Document", "DocumentID", 700000, "ShopID", 5)
        ' Document 700000 is skipped the same way, so the shop's first document number is 1201.
        Assert.Equal(1201, POSDocumentIDSQL.GetNewDocumentID(F.Db, F.Cnn, Nothing, 1, 5))
    End Sub
End Class

<Collection("db")>
Public Class SyncAndActionTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub SyncQueueRowsAreWrittenAndRemoved()
        F.Clear("SyncDataLogFront")
        Dim t As String = "'2024-03-15 10:00:00'"
        ' The apostrophe in "k'1" must survive into KeyText. The dates are passed as ready SQL
        ' text, quotes included.
        POSSyncAndActionDataSQL.InsertSyncDataLogFront(F.Db, F.Cnn, Nothing, 3, 9, t, 1, 2, 3, 4, "k'1", "note", t)
        ' The member, reward and coupon helpers write SyncType 2, 3 and 4, with the member ID or a
        ' text key as the row's key.
        POSSyncAndActionDataSQL.SynctData_InsertActivateOrUpdateMember(F.Db, F.Cnn, Nothing, 3, t, 77, 2, "m", t)
        POSSyncAndActionDataSQL.SynctData_InsertRewardPointHistory(F.Db, F.Cnn, Nothing, 3, t, "H-5", 8, "r", t)
        POSSyncAndActionDataSQL.SynctData_InsertCouponVoucherStatus(F.Db, F.Cnn, Nothing, 3, t, 6, "CP-1", "c", t)
        Dim rows As DataTable = F.Db.List("SELECT SyncID, SyncType, KeyID1, KeyText, SyncSuccess FROM SyncDataLogFront ORDER BY SyncID", F.Cnn)
        Assert.Equal({"9 1 k'1 0", "2 77  0", "3 8 H-5 0", "4 6 CP-1 0"},
                     rows.AsEnumerable().Select(Function(r) r("SyncType") & " " & r("KeyID1") & " " & r("KeyText") & " " & r("SyncSuccess")))
        ' The delete matches on the SyncID and on the first value given at insert, 3. With 4
        ' nothing matches, so the count returned is 0.
        Assert.Equal(0, POSSyncAndActionDataSQL.DeleteSyncDataLogFront(F.Db, F.Cnn, Nothing, CInt(rows.Rows(0)("SyncID")), 4))
        Assert.Equal(1, POSSyncAndActionDataSQL.DeleteSyncDataLogFront(F.Db, F.Cnn, Nothing, CInt(rows.Rows(0)("SyncID")), 3))
        Assert.Equal(3L, F.Scalar("SELECT COUNT(*) FROM SyncDataLogFront"))
    End Sub

    <Fact>
    Public Sub MemberActionsStampTheShopForInsertUpdateAndActivateOnly()
        F.Clear("ActionDataLog", "Members", "ProductLevel")
        F.Insert("ProductLevel", "ProductLevelID", 3, "ProductLevelCode", "B", "ProductLevelName", "Beach")
        For id As Integer = 1 To 4
            F.Insert("Members", "MemberID", id, "MemberCode", "M" & id)
            ' Each member gets an action whose type equals its ID, so members 1 to 4 receive
            ' action types 1 to 4 at product level 3.
            POSSyncAndActionDataSQL.ActionData_InsertMemberAction(F.Db, F.Cnn, Nothing, id, id, "n", "'2024-03-15 10:00:00'", 3, 2)
        Next
        Dim m As DataTable = F.Db.List("SELECT InsertAtProductLevelName, UpdateAtProductLevelCode, ActivateAtProductLevelID, " &
                                       "UpdateAtProductLevelID, InsertAtProductLevelID FROM Members ORDER BY MemberID", F.Cnn)
        ' Type 1 stamps the insert columns with ProductLevel 3's name, type 2 stamps the update
        ' columns with its code, and type 3 stamps the activate columns with its ID.
        Assert.Equal("Beach", CStr(m.Rows(0)("InsertAtProductLevelName")))
        Assert.Equal("B", CStr(m.Rows(1)("UpdateAtProductLevelCode")))
        Assert.Equal(3, CInt(m.Rows(2)("ActivateAtProductLevelID")))
        ' Type 4 leaves all three IDs at their starting value, so they sum to 0.
        Assert.Equal(0, CInt(m.Rows(3)("InsertAtProductLevelID")) + CInt(m.Rows(3)("UpdateAtProductLevelID")) + CInt(m.Rows(3)("ActivateAtProductLevelID")))
        Dim log As DataTable = F.Db.List("SELECT ActionUDID, ActionType, KeyID1, ActionAtShopID FROM ActionDataLog ORDER BY ActionType", F.Cnn)
        Assert.Equal({1, 2, 3, 4}, UtilTests.Ids(log, "KeyID1"))
        ' Every log row gets its own ActionUDID, which the delete below uses as its key.
        Assert.Equal(4, log.AsEnumerable().Select(Function(r) r("ActionUDID")).Distinct().Count())
        POSSyncAndActionDataSQL.InsertActionDataLog(F.Db, F.Cnn, Nothing, 9, 1, 0, 0, 0, "", "", "NOW()", 3, 2)
        ' Row 0 is the type 1 row, because the list is ordered by ActionType; deleting it leaves
        ' 2, 3, 4 and the new 9.
        POSSyncAndActionDataSQL.DeleteActionDataLog(F.Db, F.Cnn, Nothing, CStr(log.Rows(0)("ActionUDID")))
        Assert.Equal({2, 3, 4, 9}, UtilTests.Ids(F.Db.List("SELECT ActionType FROM ActionDataLog ORDER BY ActionType", F.Cnn), "ActionType"))
    End Sub
End Class

<Collection("db")>
Public Class GenerateDBTests
    Private ReadOnly F As DbFixture

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub DataSetScriptRestoresTheRows(ByVal multiRow As Boolean)
        F.Clear("ErrorLog", "SessionEndDayDetail", "CompanyProfile")
        ' The apostrophe and the backslash must both be escaped in the script for the text to come
        ' back unchanged.
        F.Insert("ErrorLog", "ErrorID", 1, "ErrorMessage", "it's a \ test", "ErrorTime", #3/15/2024 10:05:09 PM#)
        F.Insert("ErrorLog", "ErrorID", 2, "ErrorMessage", DBNull.Value, "ErrorTime", DBNull.Value)
        F.Insert("SessionEndDayDetail", "ProductLevelID", 3, "SessionDate", #3/15/2024#)
        F.Insert("CompanyProfile", "CompanyID", 3, "CompanyVAT", 7.5D)
        Dim ds As New DataSet
        For Each table As String In {"ErrorLog", "SessionEndDayDetail", "CompanyProfile"}
            Dim dt As DataTable = F.Db.List("SELECT * FROM " & table & " ORDER BY 1", F.Cnn)
            dt.TableName = table
            ds.Tables.Add(dt)
        Next
        ' A caller's DataSet may hold a flag as a boolean.
        ds.Tables("SessionEndDayDetail").Columns.Remove("IsEndDay")
        ds.Tables("SessionEndDayDetail").Columns.Add("IsEndDay", GetType(Boolean))
        ds.Tables("SessionEndDayDetail").Rows(0)("IsEndDay") = True
        Dim file As String = IO.Path.GetTempFileName()
        ' Under de-DE, 7.5 formats as 7,5. CompanyVAT coming back as 7.5 shows that the script
        ' writes a point whatever the culture.
        F.WithCommaDecimals(Sub() Assert.True(POSGenerateDBSQL.WriteDataSetToSQLScript(F.Db, F.Cnn, file, ds, multiRow)))
        ' The restored ProductLevelID is 4, not the inserted 3, so this statement lands in the
        ' same file after the inserts.
        Assert.True(POSGenerateDBSQL.WriteUpdateScriptArrayInventoryToSQLScript(file, {"UPDATE SessionEndDayDetail SET ProductLevelID = 4;"}))
        Dim script As String = IO.File.ReadAllText(file)
        IO.File.Delete(file)
        ' Only the script written with multiRow False opens by turning autocommit off.
        Assert.Equal(Not multiRow, script.StartsWith("Set AutoCommit = 0;"))
        F.Clear("ErrorLog", "SessionEndDayDetail", "CompanyProfile")
        Call New MySqlScript(F.Cnn, script).Execute()
        ' The script can leave autocommit off on the shared connection, which would keep later
        ' tests' writes uncommitted.
        F.Db.sqlExecute("SET AutoCommit = 1", F.Cnn)
        Dim log As DataTable = F.Db.List("SELECT * FROM ErrorLog ORDER BY 1", F.Cnn)
        Assert.Equal("it's a \ test", CStr(log.Rows(0)("ErrorMessage")))
        Assert.Equal(#3/15/2024 10:05:09 PM#, CDate(log.Rows(0)("ErrorTime")))
        Assert.True(IsDBNull(log.Rows(1)("ErrorMessage")) AndAlso IsDBNull(log.Rows(1)("ErrorTime")))
        Dim day As DataRow = F.Db.List("SELECT * FROM SessionEndDayDetail", F.Cnn).Rows(0)
        Assert.Equal(#3/15/2024#, CDate(day("SessionDate")))
        Assert.Equal("1|4", CInt(day("IsEndDay")) & "|" & CInt(day("ProductLevelID")))
        Assert.Equal(7.5D, CDec(F.Scalar("SELECT CompanyVAT FROM CompanyProfile")))
    End Sub

    <Fact>
    Public Sub ColumnListsOfALiveTable()
        Dim exists As Boolean
        ' The columns keep their table order, carry the prefix, are joined by commas without
        ' spaces, and leave out the excluded ErrorID.
        Assert.Equal("e.ErrorMessage,e.ErrorTime", POSGenerateDBSQL.GenerateAllColumnSQL(F.Db, F.Cnn, Nothing, "ErrorLog", "e.", {"ErrorID"}, exists))
        Assert.True(exists)
        Assert.Equal("ErrorID,ErrorMessage,ErrorTime", POSGenerateDBSQL.GenerateAllColumnSQL(F.Db, F.Cnn, Nothing, "ErrorLog", New String() {}, exists))
        Assert.Equal("ErrorID,ErrorMessage,ErrorTime", POSGenerateDBSQL.GenerateAddColumnSQL(POSGenerateDBSQL.GetTableInfo(F.Db, "ErrorLog", F.Cnn)))
        ' An unknown table gives an empty list and sets the ByRef flag to False.
        Assert.Equal("", POSGenerateDBSQL.GenerateAllColumnSQL(F.Db, F.Cnn, Nothing, "NoSuchTable", New String() {}, exists))
        Assert.False(exists)
    End Sub
End Class
