''' <summary>
''' Exercises the product queries in POSProductSQL (lookup by id or code, scanning, search, dated
''' prices, set contents, menu navigation, stock and master shop) against the database shared by the
''' "db" collection. xUnit builds a new instance for each test, so the constructor wipes the product
''' tables and reseeds the same four groups, their departments, eight products, price rows, one set
''' and one favourite before every test. Tests that need tables outside that list clear and seed
''' those tables themselves first. Every expectation below is traced from this seed data.
''' </summary>
<Collection("db")>
Public Class ProductTests
    Private ReadOnly F As DbFixture
    ''' <summary>
    ''' Kept as a quoted SQL literal because the methods under test take the date as text to place
    ''' in their SQL. 15 March 2024 falls inside the 2024 price rows and after the set's StartDate.
    ''' </summary>
    Private Const SaleDate As String = "'2024-03-15'"

    Public Sub New(ByVal fixture As DbFixture)
        F = fixture
        ' Only the tables seeded here are cleared. ProductLevel, OutOfStockProduct,
        ' ProductRealTimeStock and Delivery tables are cleared by the tests that use them.
        F.Clear("Products", "ProductDept", "ProductGroup", "ProductLevelLinkProductGroup", "ProductComponent", "ProductPrice",
                "PComponentGroup", "FavoriteProducts", "ProductGroupByComputer")
        ' ID is the group, Shop its owning ProductLevelID, T its take-away flag, and L whether
        ' shop 3 links to it. Shop 3 therefore links 10 and 13, owns but does not link 12, and
        ' shop 4 owns 11 with no links at all.
        For Each g In {New With {.ID = 10, .Shop = 3, .T = 0, .L = True}, New With {.ID = 11, .Shop = 4, .T = 0, .L = False},
                       New With {.ID = 12, .Shop = 3, .T = 0, .L = False}, New With {.ID = 13, .Shop = 3, .T = 1, .L = True}}
            F.Insert("ProductGroup", "ProductGroupID", g.ID, "ProductGroupCode", "G" & g.ID, "ProductGroupName", "Group " & g.ID, "ProductLevelID", g.Shop, "ProductGroupTakeAway", g.T)
            ' Each group gets one department numbered group × 10 (10 → 100, 11 → 110) with the
            ' group's take-away flag.
            F.Insert("ProductDept", "ProductDeptID", g.ID * 10, "ProductGroupID", g.ID, "ProductDeptName", "Dept " & g.ID, "ProductDeptTakeAway", g.T)
            If g.L Then F.Insert("ProductLevelLinkProductGroup", "ProductLevelID", 3, "ProductGroupID", g.ID)
        Next
        ' Gives group 10 a second, take-away department, so the dine-in and take-away department
        ' lists differ (100 versus 101).
        F.Insert("ProductDept", "ProductDeptID", 101, "ProductGroupID", 10, "ProductDeptName", "Dept 10 B", "ProductDeptTakeAway", 1)
        ' Products 1 (Tea, ordering 2) and 2 (Coffee, ordering 1) are the normal sellable ones. 3
        ' expired on 1 Jan 2024, 4 is a set, 5 and 7 are inactive sizes, 6 sits in shop 4's group
        ' 11, and 8 is deleted.
        F.Insert("Products", "ProductID", 1, "ProductCode", "TEA", "ProductBarCode", "885001", "ProductName", "Tea", "ProductName1", "ชา", "ProductDeptID", 100, "ProductOrdering", 2)
        F.Insert("Products", "ProductID", 2, "ProductCode", "COF", "ProductName", "Coffee", "ProductDeptID", 100, "ProductOrdering", 1)
        F.Insert("Products", "ProductID", 3, "ProductCode", "OLD", "ProductName", "Old tea", "ProductDeptID", 100, "ProductExpireDateTime", #1/1/2024#)
        F.Insert("Products", "ProductID", 4, "ProductCode", "SET", "ProductName", "Set A", "ProductDeptID", 100, "ProductSet", 2)
        F.Insert("Products", "ProductID", 5, "ProductCode", "SIZEL", "ProductName", "Size L", "ProductDeptID", 100, "ProductActivate", 0)
        F.Insert("Products", "ProductID", 6, "ProductCode", "TEA2", "ProductName", "Tea other", "ProductDeptID", 110)
        F.Insert("Products", "ProductID", 7, "ProductCode", "SIZEM", "ProductName", "Size M", "ProductDeptID", 100, "ProductActivate", 0)
        F.Insert("Products", "ProductID", 8, "ProductCode", "GONE", "ProductName", "Gone", "ProductDeptID", 100, "Deleted", 1)
        ' Tea's rows isolate each filter: 20 is the sale-mode-1 main price for 2024, 25 the mode-2
        ' price, 18 a 2023 price, and 15 a non-main price.
        F.Insert("ProductPrice", "ProductID", 1, "SaleMode", 1, "MainPrice", 1, "ProductPrice", 20, "FromDate", #1/1/2024#, "ToDate", #12/31/2024#)
        F.Insert("ProductPrice", "ProductID", 1, "SaleMode", 2, "MainPrice", 1, "ProductPrice", 25, "FromDate", #1/1/2024#, "ToDate", #12/31/2024#)
        F.Insert("ProductPrice", "ProductID", 1, "SaleMode", 1, "MainPrice", 1, "ProductPrice", 18, "FromDate", #1/1/2023#, "ToDate", #12/31/2023#)
        F.Insert("ProductPrice", "ProductID", 1, "SaleMode", 1, "MainPrice", 0, "ProductPrice", 15, "FromDate", #1/1/2024#, "ToDate", #12/31/2024#)
        ' Coffee has two main mode-1 prices that both cover 15 March, 30 from January and 32 from
        ' March.
        F.Insert("ProductPrice", "ProductID", 2, "SaleMode", 1, "MainPrice", 1, "ProductPrice", 30, "FromDate", #1/1/2024#, "ToDate", #12/31/2024#)
        F.Insert("ProductPrice", "ProductID", 2, "SaleMode", 1, "MainPrice", 1, "ProductPrice", 32, "FromDate", #3/1/2024#, "ToDate", #12/31/2024#)
        ' Component group 7 of set product 4 starts on 1 Jan 2024 and holds sizes 5 (ordering 1)
        ' and 7 (ordering 2).
        F.Insert("PComponentGroup", "PGroupID", 7, "ProductID", 4, "SaleMode", 1, "SetGroupNo", 1, "SetGroupName", "Size", "StartDate", #1/1/2024#)
        F.Insert("ProductComponent", "PGroupID", 7, "ProductID", 4, "SaleMode", 1, "MaterialID", 5, "MaterialAmount", 1, "Ordering", 1)
        F.Insert("ProductComponent", "PGroupID", 7, "ProductID", 4, "SaleMode", 1, "MaterialID", 7, "MaterialAmount", 2, "Ordering", 2)
        F.Insert("FavoriteProducts", "ProductID", 7, "ComputerType", 2, "ButtonOrder", 1)
    End Sub

    ''' <summary>
    ''' Reads the named column (ProductID by default) as an integer array through the helper shared
    ''' with other test classes, so results compare as id lists.
    ''' </summary>
    Private Shared Function Ids(ByVal dt As DataTable, Optional ByVal column As String = "ProductID") As Integer()
        Return UtilTests.Ids(dt, column)
    End Function

    <Fact>
    Public Sub ProductRowsByIdOrCode()
        Assert.Equal("Tea", CStr(POSProductSQL.GetProductDetail(F.Db, F.Cnn, 1).Rows(0)("ProductName")))
        ' The id list is passed as one comma-separated string. Deleted product 8 drops out, but
        ' expired product 3 stays, so this lookup does not filter on expiry.
        Assert.Equal({1, 3}, Ids(POSProductSQL.GetGroupOfProductDetail(F.Db, F.Cnn, "1, 3, 8")))
        ' GONE is deleted, and the code with a quote in it must match nothing rather than break
        ' the statement.
        Assert.Equal({2}, Ids(POSProductSQL.GetGroupOfProductDetailByCode(F.Db, F.Cnn, {"COF", "GONE", "X'1"})))
        ' An empty code array must give an empty table, not an error.
        Assert.Empty(POSProductSQL.GetGroupOfProductDetailByCode(F.Db, F.Cnn, New String() {}).Rows)
    End Sub

    <Fact>
    Public Sub SellableProductForAScannedCode()
        Assert.Equal({1}, Ids(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "TEA", 1, SaleDate)))
        Assert.Equal({1}, Ids(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "885001", 1, SaleDate)))
        ' OLD expired before SaleDate and TEA2 lives in group 11, which shop 3 does not link, so
        ' both give no rows.
        Assert.Empty(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "OLD", 1, SaleDate).Rows)
        Assert.Empty(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "TEA2", 1, SaleDate).Rows)
        ' The scan still finds product 5 in sale mode 1 even though its ProductActivate is 0. The
        ' same code in sale mode 2 returns nothing.
        Assert.Equal({5}, Ids(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "SIZEL", 1, SaleDate)))
        Assert.Empty(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 3, "SIZEL", 2, SaleDate).Rows)
        ' A shop without linked groups sells from the groups it owns.
        Assert.Equal({6}, Ids(POSProductSQL.GetProductDetailByCode(F.Db, F.Cnn, 4, "TEA2", 1, SaleDate)))
    End Sub

    <Fact>
    Public Sub SearchListsEachProductOnceWithItsPrice()
        ' Of the codes and names containing "o", Old tea is expired, Gone is deleted and Tea other
        ' belongs to shop 4, which leaves only Coffee.
        Dim found As DataTable = POSProductSQL.SearchProductByCodeAndName(F.Db, F.Cnn, "o", 3, SaleDate, True, 1, "")
        Assert.Equal({2}, Ids(found))
        Assert.Contains(CDec(found.Rows(0)("ProductPrice")), {30D, 32D})
        Assert.Equal({2}, Ids(POSProductSQL.SearchProductByCode(F.Db, F.Cnn, "CO", 3, SaleDate, True, 1, "", False)))
        Assert.Equal({2}, Ids(POSProductSQL.SearchProductByProductName(F.Db, F.Cnn, "Cof", 3, SaleDate, True, 1, "")))
        ' "TEA" also matches product 6 (TEA2, Tea other), which is dropped because its group is
        ' not linked to shop 3.
        Assert.Equal({1}, Ids(POSProductSQL.SearchProductByCodeAndName(F.Db, F.Cnn, "TEA", 3, SaleDate, False, 1, "")))
        ' Shop 1 sees every shop's products.
        Assert.Equal({1, 6}, Ids(POSProductSQL.SearchProductByCodeAndName(F.Db, F.Cnn, "TEA", 1, SaleDate, False, 1, "")).OrderBy(Function(i) i))
        ' Exact search on chosen columns; unknown columns are ignored.
        Assert.Equal({1}, Ids(POSProductSQL.SearchProductByCodeAndName(F.Db, F.Cnn, "885001", 3, SaleDate, False, 1, "", "ProductBarCode, Price", True)))
        ' With exact matching on, a barcode prefix finds nothing.
        Assert.Empty(POSProductSQL.SearchProductByCodeAndName(F.Db, F.Cnn, "8850", 3, SaleDate, False, 1, "", "ProductBarCode", True).Rows)
        ' With the trailing flag set, the code search returns product 5 even though its
        ' ProductActivate is 0.
        Assert.Equal({5}, Ids(POSProductSQL.SearchProductByCode(F.Db, F.Cnn, "SIZEL", 3, SaleDate, False, 1, "", True)))
        ' "S" matches Set A, Size L and Size M. The last argument "2" leaves only product 4, the
        ' one seeded with ProductSet 2.
        Assert.Equal({4}, Ids(POSProductSQL.SearchProductByProductName(F.Db, F.Cnn, "S", 3, SaleDate, False, 1, "2")))
    End Sub

    <Fact>
    Public Sub MainPriceOfASaleModeOnADate()
        ' Only the 20 row fits sale mode 1, MainPrice 1 and a 2024 range. The 18 row is dated 2023
        ' and the 15 row is non-main.
        Assert.Equal({20D}, POSProductSQL.GetProductPrice(F.Db, F.Cnn, 1, 1, SaleDate).AsEnumerable().Select(Function(r) CDec(r("ProductPrice"))))
        Assert.Equal({25D}, POSProductSQL.GetProductMainPrice(F.Db, F.Cnn, 1, 2, SaleDate).AsEnumerable().Select(Function(r) CDec(r("ProductPrice"))))
        ' Moving the date into 2023 selects the 18 row, so the price range comes from the date
        ' passed in.
        Assert.Equal({18D}, POSProductSQL.GetProductMainPrice(F.Db, F.Cnn, 1, 1, "'2023-06-01'").AsEnumerable().Select(Function(r) CDec(r("ProductPrice"))))
        ' No sale mode 3 price exists. This call also relies on the default date argument.
        Assert.Empty(POSProductSQL.GetProductMainPrice(F.Db, F.Cnn, 1, 3).Rows)
    End Sub

    <Fact>
    Public Sub WhatASetProductContains()
        ' For set 4 in sale mode 1 on 15 Mar 2024, the only component group is 7.
        Assert.Equal({7}, Ids(POSProductSQL.GetGroupOfFlexible(F.Db, F.Cnn, 4, #3/15/2024#, 1), "PGroupID"))
        Assert.Equal({7}, Ids(POSProductSQL.GetProductPComponentGroup(F.Db, F.Cnn, Nothing, 4), "PGroupID"))
        Assert.Equal({5, 7}, Ids(POSProductSQL.GetProductInProductSet(F.Db, F.Cnn, 4, #3/15/2024#, 1)))
        ' December 2023 is before the group's StartDate, so the set has no contents then.
        Assert.Empty(POSProductSQL.GetProductInProductSet(F.Db, F.Cnn, 4, #12/15/2023#, 1).Rows)
        Assert.Equal({5, 7}, Ids(POSProductSQL.GetProductAndOutOfStockInProductSet(F.Db, F.Cnn, 4, SaleDate, 1)))
        Assert.Equal({5, 7}, Ids(POSProductSQL.GetProductInFlexible(F.Db, F.Cnn, 7, 4, #3/15/2024#, 1)))
        Dim favourites As DataTable = POSProductSQL.GetProductInFlexibleFavoriteForm(F.Db, F.Cnn, 7, 4, #3/15/2024#, 1)
        ' Size 7 has FavoriteProducts ButtonOrder 1, so it comes first. Size 5 has no favourite
        ' row, gets ButtonOrder 100000 and sorts after it.
        Assert.Equal({7, 5}, Ids(favourites))
        Assert.Equal({1, 100000}, Ids(favourites, "ButtonOrder"))
        Assert.Equal({5, 7}, Ids(POSProductSQL.ListProductSizeName(F.Db, F.Cnn, 4, SaleDate, 1, "")))
        ' This result's order is not asserted, so the ids are sorted before comparing.
        Assert.Equal({5, 7}, Ids(POSProductSQL.ListAllProductInProductSize(F.Db, F.Cnn, 3, 9, SaleDate)).OrderBy(Function(i) i))
    End Sub

    <Fact>
    Public Sub MenuNavigation()
        ' Shop 3's link rows are joined as a comma-separated string, here "10, 13".
        Assert.Equal("10, 13", POSProductSQL.GetProductGroupFromProductLevelLinkGroup(F.Db, F.Cnn, 3))
        ' Shop 4 has no link rows, so the result is an empty string.
        Assert.Equal("", POSProductSQL.GetProductGroupFromProductLevelLinkGroup(F.Db, F.Cnn, Nothing, 4))
        ' Group 12 belongs to shop 3 but is not linked, and group 13 is take-away, so the normal
        ' list holds only 10.
        Assert.Equal({10}, Ids(POSProductSQL.ListProductGroup(F.Db, F.Cnn, 3, ""), "GroupID"))
        ' A shop with no links falls back to the groups it owns, here group 11.
        Assert.Equal({11}, Ids(POSProductSQL.ListProductGroup(F.Db, F.Cnn, 4, ""), "GroupID"))
        Assert.Equal({13}, Ids(POSProductSQL.ListTakeAwayProductGroup(F.Db, F.Cnn, 3, ""), "GroupID"))
        ' A computer's own group list stays within the groups linked to the shop.
        F.Insert("ProductGroupByComputer", "ComputerID", 9, "ProductGroupCode", "G10")
        F.Insert("ProductGroupByComputer", "ComputerID", 9, "ProductGroupCode", "G12")
        F.Insert("ProductGroupByComputer", "ComputerID", 9, "ProductGroupCode", "G13")
        Assert.Equal({10}, Ids(POSProductSQL.ListProductGroup(F.Db, F.Cnn, 3, 9, ""), "GroupID"))
        Assert.Equal({13}, Ids(POSProductSQL.ListTakeAwayProductGroup(F.Db, F.Cnn, 3, 9, ""), "GroupID"))
        Assert.Equal({100}, Ids(POSProductSQL.ListProductDept(F.Db, F.Cnn, 10, ""), "DeptID"))
        Assert.Equal({101}, Ids(POSProductSQL.ListTakeAwayProductDept(F.Db, F.Cnn, 10, ""), "DeptID"))
        ' Without a date, expired product 3 stays while inactive 5 and 7 and deleted 8 drop out.
        ' The two products with no ProductOrdering come first, then Coffee (1) and Tea (2).
        Assert.Equal({3, 4, 2, 1}, Ids(POSProductSQL.ListProductName(F.Db, F.Cnn, 100, "")))
        ' With a date, expired product 3 drops out. With prices in sale mode 2, Tea in the third
        ' row carries its mode-2 price of 25.
        Dim priced As DataTable = POSProductSQL.ListProductName(F.Db, F.Cnn, 100, SaleDate, True, 2, "")
        Assert.Equal({4, 2, 1}, Ids(priced))
        Assert.Equal(25D, CDec(priced.Rows(2)("ProductPrice")))
        Assert.Equal({4, 2, 1}, Ids(POSProductSQL.ListProductName(F.Db, F.Cnn, 100, SaleDate, False, 1, "")))
        Assert.Equal("Group 10", CStr(POSProductSQL.GetProductGroupDetail(F.Db, F.Cnn, 10).Rows(0)("ProductGroupName")))
        Assert.Equal("Dept 10", CStr(POSProductSQL.GetProductDeptDetail(F.Db, F.Cnn, 100).Rows(0)("ProductDeptName")))
    End Sub

    <Fact>
    Public Sub OutOfStockAndRealTimeStock()
        ' The stock tables are not in the constructor's list, so this test clears them itself.
        F.Clear("OutOfStockProduct", "ProductRealTimeStock")
        F.Insert("OutOfStockProduct", "ShopID", 3, "ProductID", 1, "CurrentStock", 5)
        F.Insert("OutOfStockProduct", "ShopID", 3, "ProductID", 2, "CurrentStock", 0)
        F.WithCommaDecimals(Sub() Assert.Equal(1, POSProductSQL.UpdateOutOfStockProduct(F.Db, F.Cnn, Nothing, 1, 3, 2.5D, "NOW()", 7)))
        Dim stock As DataTable = POSProductSQL.GetCurrentOutOfStockProduct(F.Db, F.Cnn, "1", 3)
        Assert.Equal("Tea|2.5000|7", CStr(stock.Rows(0)("ProductName") & "|" & stock.Rows(0)("CurrentStock") & "|" & stock.Rows(0)("UpdateStaffID")))
        ' An empty product list returns every out-of-stock row of shop 3, here both seeded
        ' products.
        Assert.Equal(2, POSProductSQL.GetCurrentOutOfStockProduct(F.Db, F.Cnn, "", 3).Rows.Count)
        F.Insert("ProductRealTimeStock", "ProductID", 1, "ProductLevelID", 8)
        F.Insert("ProductRealTimeStock", "ProductID", 2, "ProductLevelID", 0)
        ' Product 1's real-time stock row is for level 8, so the check holds for 8 but not for 0.
        ' Product 2's row is for level 0, which matches 0.
        Assert.True(POSProductSQL.IsProductCheckRealTimeStock(F.Db, F.Cnn, 1, 3, 8))
        Assert.False(POSProductSQL.IsProductCheckRealTimeStock(F.Db, F.Cnn, 1, 3, 0))
        Assert.True(POSProductSQL.IsProductCheckRealTimeStock(F.Db, F.Cnn, 2, 3, 0))
    End Sub

    <Fact>
    Public Sub LanguageAwareNameExpressions()
        ' Only dept 100 and group 10 get second-language names, while Tea already has
        ' ProductName1. The product 6 row therefore tests the fallback.
        F.Db.sqlExecute("UPDATE ProductDept SET ProductDeptName1 = 'แผนก' WHERE ProductDeptID = 100", F.Cnn)
        F.Db.sqlExecute("UPDATE ProductGroup SET ProductGroupName1 = 'กลุ่ม' WHERE ProductGroupID = 10", F.Cnn)
        Dim sql As String = "SELECT " & POSProductSQL.StringForProductNameInSQLStatement(0) & ", " & POSProductSQL.StringForProductNameInSQLStatement(1) &
                            ", " & POSProductSQL.StringForProductDeptNameInSQLStatement(0) & ", " & POSProductSQL.StringForProductDeptNameInSQLStatement(1) &
                            ", " & POSProductSQL.StringForProductGroupNameInSQLStatement(0) & ", " & POSProductSQL.StringForProductGroupNameInSQLStatement(1) &
                            " FROM Products p, ProductDept pd, ProductGroup pg WHERE p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND p.ProductID IN (1, 6) ORDER BY p.ProductID"
        ' Language 0 yields the base names. Language 1 yields the "1" columns where they are set
        ' and falls back to the base names for product 6, dept 110 and group 11.
        Assert.Equal({"Tea|ชา|Dept 10|แผนก|Group 10|กลุ่ม", "Tea other|Tea other|Dept 11|Dept 11|Group 11|Group 11"}, F.Rows(sql))
    End Sub

    <Fact>
    Public Sub MasterShopOfAShop()
        F.Clear("ProductLevel")
        ' Shop 2 is marked MasterShop 5 and shop 3 links to 5, so shop 3's master resolves to 2.
        ' Shop 6 links to 9, which no shop claims.
        F.Insert("ProductLevel", "ProductLevelID", 2, "MasterShop", 5)
        F.Insert("ProductLevel", "ProductLevelID", 3, "MasterShopLink", 5)
        F.Insert("ProductLevel", "ProductLevelID", 4)
        F.Insert("ProductLevel", "ProductLevelID", 6, "MasterShopLink", 9)
        Assert.Equal(2, POSProductSQL.GetMasterShopID(F.Db, F.Cnn, 3))
        ' Shops with no link (4), an unmatched link (6) or no ProductLevel row at all (7) resolve
        ' to themselves.
        Assert.Equal(4, POSProductSQL.GetMasterShopID(F.Db, F.Cnn, 4))
        Assert.Equal(6, POSProductSQL.GetMasterShopID(F.Db, F.Cnn, 6))
        Assert.Equal(7, POSProductSQL.GetMasterShopID(F.Db, F.Cnn, 7))
    End Sub
End Class
