Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Public Class POSProductSQL

    ''' <summary>
    ''' Returns every column of the Products row with this ID with no Deleted or activation filter,
    ''' so deleted products are still found; an unknown ID yields an empty table.
    ''' </summary>
    Public Shared Function GetProductDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal productID As Integer) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM Products Where ProductID = " & productID
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' groupOfProductID is spliced verbatim into the IN list, so it must already be comma-separated
    ''' numeric IDs such as "4, 9, 12"; unlike GetProductDetail, rows marked Deleted are excluded.
    ''' </summary>
    Public Shared Function GetGroupOfProductDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal groupOfProductID As String) As DataTable
        Dim strSQL As String

        strSQL = "SELECT * FROM Products Where ProductID IN (" & groupOfProductID & ") AND Deleted = 0 "
        Return dbUtil.List(strSQL, objCnn)
    End Function

    Public Shared Function GetGroupOfProductDetailByCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                             ByVal productCode() As String) As DataTable
        Dim strSQL As String
        Dim I As Integer
        Dim groupOfProductCode As String

        ' An empty array returns a fresh DataTable with no columns and never touches the database,
        ' so the IN list built below always has at least one entry.
        If productCode.Length = 0 Then Return New DataTable
        groupOfProductCode = ""
        ' Each code passes through ReplaceSuitableStringForSQL, is wrapped in single quotes and
        ' followed by ", "; for {"A01", "B2"} the text becomes "'A01', 'B2', ".
        For I = 0 To productCode.Length - 1
            groupOfProductCode = groupOfProductCode & "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(productCode(I)) & "', "
        Next
        ' Dropping the last two characters removes the trailing ", ", turning the example into
        ' "'A01', 'B2'"; the length check above guarantees the string is long enough for this cut.
        groupOfProductCode = Mid(groupOfProductCode, 1, Len(groupOfProductCode) - 2)

        strSQL = "SELECT * FROM Products Where ProductCode IN (" & groupOfProductCode & ") AND Deleted = 0 "
        Return dbUtil.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Collects the ProductGroupID values linked to a product level in ProductLevelLinkProductGroup
    ''' as a comma-separated list, e.g. linked rows 3 and 8 give "3, 8". Returns "" when there are
    ''' no links, which the search and lookup methods read as the signal to filter by
    ''' ProductGroup.ProductLevelID instead.
    ''' </summary>
    Public Shared Function GetProductGroupFromProductLevelLinkGroup(ByVal dbUtil As CDBUtil, _
                        ByVal objCnn As MySqlConnection, ByVal inShopID As Integer) As String

        Dim dtTable As DataTable
        Dim strSQL As String
        Dim strResult As String
        Dim I As Integer

        Try
            strSQL = "Select * From ProductLevelLinkProductGroup Where ProductLevelID = " & inShopID
            dtTable = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        If dtTable.Rows.Count = 0 Then
            GetProductGroupFromProductLevelLinkGroup = ""
        Else
            strResult = ""
            For I = 0 To dtTable.Rows.Count - 1
                strResult = strResult & dtTable.Rows(I)("ProductGroupID") & ", "
            Next
            ' Removes the trailing ", " left by the loop; rows 3 and 8 produce "3, 8, " which
            ' becomes "3, 8". The row-count check above guarantees the string is never empty here.
            strResult = Mid(strResult, 1, Len(strResult) - 2)
            GetProductGroupFromProductLevelLinkGroup = strResult
        End If

    End Function

    ''' <summary>
    ''' Same lookup and same "" fallback as the overload above, but the query runs inside objTrans,
    ''' so it sees rows written earlier in that transaction.
    ''' </summary>
    Public Shared Function GetProductGroupFromProductLevelLinkGroup(ByVal dbUtil As CDBUtil, _
                        ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal inShopID As Integer) As String

        Dim dtTable As DataTable
        Dim strSQL As String
        Dim strResult As String
        Dim I As Integer

        Try
            strSQL = "Select * From ProductLevelLinkProductGroup Where ProductLevelID = " & inShopID
            dtTable = dbUtil.List(strSQL, objCnn, objTrans)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        If dtTable.Rows.Count = 0 Then
            GetProductGroupFromProductLevelLinkGroup = ""
        Else
            strResult = ""
            For I = 0 To dtTable.Rows.Count - 1
                strResult = strResult & dtTable.Rows(I)("ProductGroupID") & ", "
            Next
            strResult = Mid(strResult, 1, Len(strResult) - 2)
            GetProductGroupFromProductLevelLinkGroup = strResult
        End If

    End Function

    ''' <summary>
    ''' Finds a product by exact ProductCode or ProductBarCode. The first UNION branch returns
    ''' active products; the second returns inactive ones only when they appear as a material in
    ''' ProductComponent for the given saleMode under a product whose ProductSet is 2. Both exclude
    ''' deleted products, departments and groups and products that expired before saleDate, which is
    ''' inserted unquoted and must already be a SQL date literal.
    ''' </summary>
    Public Shared Function GetProductDetailByCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal inShopID As Integer, ByVal productCode As String, _
                        ByVal saleMode As Integer, _
                        ByVal saleDate As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim previousProductID As Integer
        Dim I As Integer
        Dim productSet As String
        Dim strProductGroupInProductLevelLinkGroup As String

        ' The code is passed through ReplaceSuitableStringForSQL once and then placed between
        ' quotes in all four code and barcode comparisons.
        productCode = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(productCode)
        ' Unlike the search methods, the shop restriction is applied for every shop ID, including
        ' 1. With linked groups the filter is pg.ProductGroupID IN (...); without them it is
        ' pg.ProductLevelID equal to the shop.
        strProductGroupInProductLevelLinkGroup = GetProductGroupFromProductLevelLinkGroup(dbUtil, objCnn, inShopID)
        If strProductGroupInProductLevelLinkGroup = "" Then
            strProductGroupInProductLevelLinkGroup = " AND pg.ProductLevelID = " & inShopID & " "
        Else
            strProductGroupInProductLevelLinkGroup = " AND pg.ProductGroupID IN (" & strProductGroupInProductLevelLinkGroup & ") "
        End If

        'New Query with Set group
        'ProductSet = 2
        productSet = "2"
        ' The shop filter is appended as the last condition of each branch, and the final Order By
        ' ProductID sorts the whole UNION, which the duplicate removal below depends on.
        strSQL = "SELECT p.* " & _
                "FROM Products p, ProductDept pd, ProductGroup pg " & _
                "Where ((ProductCode = '" & productCode & "') OR (ProductBarCode = '" & productCode & "')) AND  " & _
                "p.ProductDeptID = pd.ProductDeptID AND  " & _
                "pd.ProductGroupID = pg.ProductGroupID AND " & _
                "p.Deleted = 0 AND  " & _
                "p.ProductActivate = 1 AND " & _
                "(p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) AND  " & _
                "pd.Deleted = 0 AND " & _
                "pg.Deleted = 0 " & strProductGroupInProductLevelLinkGroup & _
                " UNION " & _
                "SELECT p.* " & _
                "FROM Products p, ProductDept pd, ProductGroup pg, ProductComponent pc, Products p2 " & _
                "Where ((p.ProductCode = '" & productCode & "') OR (p.ProductBarCode = '" & productCode & "')) AND  " & _
                "p.ProductDeptID = pd.ProductDeptID AND " & _
                "pd.ProductGroupID = pg.ProductGroupID AND  " & _
                "p.Deleted = 0 AND " & _
                "p.ProductActivate = 0 AND " & _
                "(p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) AND  " & _
                "pd.Deleted = 0 AND " & _
                "pg.Deleted = 0 AND " & _
                "pc.MaterialID = p.ProductID AND " & _
                "pc.ProductID = p2.ProductID AND  " & _
                "p2.ProductSet = " & productSet & " AND pc.SaleMode = " & saleMode & strProductGroupInProductLevelLinkGroup & " " & _
                "Order By ProductID "

        dtTable = dbUtil.List(strSQL, objCnn)

        ' Starts at -1 so the first row can never be taken for a repeat of a previous one.
        previousProductID = -1
        For I = 0 To dtTable.Rows.Count - 1
            If I >= dtTable.Rows.Count Then Exit For
            If previousProductID = dtTable.Rows(I)("ProductID") Then
                dtTable.Rows.RemoveAt(I)
                I = I - 1
            End If

            previousProductID = dtTable.Rows(I)("ProductID")
        Next
        Return dtTable
    End Function

    ''' <summary>
    ''' Returns ProductPrice rows flagged MainPrice = 1 for the sale mode whose FromDate to ToDate
    ''' range includes saleDate, both ends inclusive. Overlapping ranges give several rows; an empty
    ''' table means no current main price.
    ''' </summary>
    Public Shared Function GetProductPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer, _
                    ByVal saleMode As Integer, _
                    ByVal saleDate As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable

        strSQL = "Select * From ProductPrice " & _
                "Where ProductID = " & productID & " AND MainPrice = 1 AND SaleMode = " & saleMode & " AND  " & _
                "FromDate <= " & saleDate & " AND ToDate >= " & saleDate

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Lists the component products of a set product for the sale mode through PComponentGroup
    ''' groups whose StartDate is on or before the sale date and whose EndDate is strictly after it
    ''' or NULL. The price join is LEFT OUTER, so a component with no current main price still
    ''' appears with a NULL ProductPrice. PrintStatus and OrderStatus are constant 0 columns, and
    ''' rows follow component ordering, then product ordering and name.
    ''' </summary>
    Public Shared Function GetProductInProductSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer, _
                                            ByVal saleDate As Date, ByVal saleMode As Integer) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim strSaleDate As String

        ' saleDate arrives as a Date here, so it is formatted once and the same literal is reused
        ' in every date comparison of the query.
        strSaleDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)

        'Change query, with new PComponentGroup table
        strSQL = "Select p.*, pc.MaterialAmount as ProductAmount, pp.ProductPrice, pp.PriceRemark, pcg.PGroupID, 0 as PrintStatus, 0 as OrderStatus " & _
                    "From PComponentGroup pcg JOIN ProductComponent pc ON pcg.PGroupID = pc.PGroupID AND " & _
                    "pcg.SaleMode = pc.SaleMode AND " & _
                    " pcg.ProductID = pc.ProductID JOIN Products p ON p.ProductID = pc.MaterialID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & strSaleDate & " AND pp.ToDate >= " & strSaleDate & " " & _
                    "Where pcg.ProductID = " & productID & " AND pcg.SaleMode = " & saleMode & " AND pcg.StartDate <= " & strSaleDate & " AND  ((pcg.EndDate > " & strSaleDate & ") OR (pcg.EndDate Is NULL)) AND p.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & strSaleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    "Order by pc.Ordering, p.ProductOrdering, p.ProductName "

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable

    End Function

    ''' <summary>
    ''' Same joins and date rules as GetProductInProductSet, but only ProductID and IsOutOfStock of
    ''' each component are returned and there is no price join. saleDate is a String here and must
    ''' already be a SQL date literal.
    ''' </summary>
    Public Shared Function GetProductAndOutOfStockInProductSet(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer, _
                        ByVal saleDate As String, ByVal saleMode As Integer) As DataTable
        Dim strSQL As String

        'Change query, with new PComponentGroup table
        strSQL = "Select p.ProductID, p.IsOutOfStock " & _
                    "From PComponentGroup pcg JOIN ProductComponent pc ON pcg.PGroupID = pc.PGroupID AND " & _
                    "pcg.SaleMode = pc.SaleMode AND " & _
                    " pcg.ProductID = pc.ProductID JOIN Products p ON p.ProductID = pc.MaterialID " & _
                    "Where pcg.ProductID = " & productID & " AND pcg.SaleMode = " & saleMode & " AND pcg.StartDate <= " & saleDate & " AND  ((pcg.EndDate > " & saleDate & ") OR (pcg.EndDate Is NULL)) AND p.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    "Order by p.ProductOrdering, p.ProductName "

        Return dbUtil.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Lists the materials of one component group (pGroupID) of a product for the sale mode, with
    ''' the flexible price columns from ProductComponent and the current main price through a LEFT
    ''' OUTER join. No PComponentGroup date check is made here; a PGroupID taken from
    ''' GetGroupOfFlexible is already limited to groups active on the date. ButtonOrder and
    ''' ButtonColorCode are constant 0, the same column names GetProductInFlexibleFavoriteForm fills
    ''' from FavoriteProducts.
    ''' </summary>
    Public Shared Function GetProductInFlexible(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal pGroupID As Integer, ByVal productID As _
                                            Integer, ByVal saleDate As Date, ByVal saleMode As Integer) As DataTable

        Dim strSQL As String
        Dim dtTable As DataTable
        Dim strSaleDate As String

        strSaleDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        'Get list of Materials
        strSQL = "Select p.*, pc.FlexibleProductPrice, pc.FlexibleProductIncludePrice as FlexibleIncludePrice, pc.MaterialAmount as ProductAmount,  pc.ShowOnOrder, pc.DataType, " & _
                    "pp.ProductPrice, pp.PriceRemark, pc.PGroupID, 0 as ButtonOrder, 0 as ButtonColorCode " & _
                    "From Products p JOIN ProductComponent pc ON p.ProductID = pc.MaterialID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & strSaleDate & " AND pp.ToDate >= " & strSaleDate & " " & _
                    "Where pc.ProductID = " & productID & " AND p.Deleted = 0 AND pc.SaleMode = " & saleMode & " AND pc.PGroupID = " & pGroupID & " AND " & _
                    " (p.ProductExpireDateTime >= " & strSaleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    "Order by pc.Ordering, p.ProductName "

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable

    End Function

    ''' <summary>
    ''' Same material list as GetProductInFlexible plus FavoriteProducts entries for ComputerType 2.
    ''' A material with no favorite row gets ButtonOrder 100000 and ButtonColorCode 0, so ordering
    ''' by ButtonOrder puts favorites first (orders 1 and 5 before 100000), then the rest by
    ''' component ordering, product ordering and name.
    ''' </summary>
    Public Shared Function GetProductInFlexibleFavoriteForm(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal pGroupID As Integer, ByVal productID As _
                         Integer, ByVal saleDate As Date, ByVal saleMode As Integer) As DataTable

        Dim strSQL As String
        Dim dtTable As DataTable
        Dim strSaleDate As String

        strSaleDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        'Get list of Materials
        strSQL = "Select p.*, pc.FlexibleProductPrice, pc.FlexibleProductIncludePrice as FlexibleIncludePrice, pc.MaterialAmount as ProductAmount,  pc.ShowOnOrder, pc.DataType, " & _
                    "pp.ProductPrice, pp.PriceRemark, pc.PGroupID,  IF (f.ButtonOrder IS NULL, 100000, f.ButtonOrder) as ButtonOrder, IF (f.ButtonColorCode IS NULL, 0, f.ButtonColorCode) as ButtonColorCode " & _
                    "From Products p JOIN ProductComponent pc ON p.ProductID = pc.MaterialID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & strSaleDate & " AND pp.ToDate >= " & strSaleDate & " " & _
                    " LEFT OUTER JOIN FavoriteProducts f ON p.ProductID = f.ProductID AND f.ComputerType= 2 " & _
                    "Where pc.ProductID = " & productID & " AND p.Deleted = 0 AND pc.SaleMode = " & saleMode & " AND pc.PGroupID = " & pGroupID & " AND " & _
                    " (p.ProductExpireDateTime >= " & strSaleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    "Order by ButtonOrder, pc.Ordering, p.ProductOrdering, p.ProductName "

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable

    End Function

    ''' <summary>
    ''' Returns the PComponentGroup rows of a product for the sale mode that are active on the date
    ''' (StartDate on or before it, EndDate strictly after it or NULL), ordered by SetGroupNo,
    ''' PGroupID and SetGroupName. Each PGroupID can be passed to GetProductInFlexible or
    ''' GetProductInFlexibleFavoriteForm to list that group's materials.
    ''' </summary>
    Public Shared Function GetGroupOfFlexible(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer, ByVal saleDate As Date, ByVal saleMode As Integer) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim strSaleDate As String

        strSaleDate = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)

        'Change query, with new PComponentGroup table
        strSQL = "Select pcg.* " & _
                    "From PComponentGroup pcg " & _
                    "Where pcg.ProductID = " & productID & " AND pcg.SaleMode = " & saleMode & " AND  pcg.StartDate <= " & strSaleDate & " AND ((pcg.EndDate > " & strSaleDate & ") OR (pcg.EndDate Is NULL)) " & _
                    "Order by SetGroupNo, PGroupID, SetGroupName "

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Prices at the current moment by formatting Now with FormatDateForMySQL and passing the
    ''' result as the saleDate literal of the overload below.
    ''' </summary>
    Public Shared Function GetProductMainPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal productID As Integer, ByVal saleMode As Integer) As DataTable
        Return GetProductMainPrice(dbUtil, objCnn, productID, saleMode, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(Now))
    End Function

    ''' <summary>
    ''' Inner-joins the main price with the product, so unlike the LEFT OUTER price joins elsewhere
    ''' a product with no current MainPrice row for the sale mode yields an empty table.
    ''' ProductPrice comes first, followed by all Products columns; saleDate must already be a SQL
    ''' literal.
    ''' </summary>
    Public Shared Function GetProductMainPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal productID As Integer, ByVal saleMode As Integer, ByVal saleDate As String) As DataTable
        Dim dtTable As DataTable
        Dim strSQL As String

        strSQL = "SELECT pp.ProductPrice, p.* " & _
                "FROM ProductPrice pp, Products p " & _
                "Where p.ProductID = " & productID & " AND " & _
                "p.ProductID = pp.ProductID AND " & _
                "pp.MainPrice = 1 AND  " & _
                "pp.SaleMode = " & saleMode & " AND " & _
                "pp.FromDate <= " & saleDate & " AND " & _
                "pp.ToDate >= " & saleDate

        dtTable = dbUtil.List(strSQL, objCnn)

        Return dtTable
    End Function

    ''' <summary>
    ''' Lists the components of a set product with their current main price. Here the
    ''' PComponentGroup EndDate test is inclusive (EndDate on or after saleDate), while
    ''' GetProductInProductSet requires EndDate strictly after the date. saleDate must already be a
    ''' SQL literal.
    ''' </summary>
    Public Shared Function ListProductSizeName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal productID As Integer, _
                    ByVal saleDate As String, ByVal saleMode As Integer, ByVal orderBy As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable

        ' An empty orderBy selects this default; any other value is used verbatim as the entire
        ' ORDER BY clause.
        If orderBy = "" Then orderBy = " pc.Ordering, p.ProductOrdering, ProductCode ASC, ProductName ASC "

        strSQL = "Select p.*, pp.ProductPrice, pp.PriceRemark " & _
                "From  PComponentGroup pcg JOIN ProductComponent pc ON " & _
                "pcg.PGroupID = pc.PGroupID AND " & _
                "pcg.ProductID = pc.ProductID AND " & _
                " pcg.SaleMode = pc.SaleMode JOIN Products p ON " & _
                "pc.MaterialID = p.ProductID " & _
                " LEFT OUTER JOIN ProductPrice pp ON " & _
                "pp.ProductID = p.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                "Where pcg.ProductID = " & productID & " AND p.Deleted = 0 AND pcg.SaleMode = " & saleMode & " AND  " & _
                " pcg.StartDate <= " & saleDate & " AND (pcg.EndDate IS null OR pcg.EndDate >= " & saleDate & ") AND  " & _
                " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                "Order by " & orderBy
        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable

    End Function

    ''' <summary>
    ''' Lists the distinct inactive products (p2) that are components of active ProductSet 2
    ''' products in the non-take-away groups visible to this computer in this shop, excluding
    ''' components that are themselves ProductSet 2. Groups, departments and the set product must be
    ''' active and not deleted, and the set's component group must be active on saleDate.
    ''' </summary>
    Public Shared Function ListAllProductInProductSize(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                        ByVal shopID As Integer, ByVal computerID As Integer, _
                                        ByVal saleDate As String) As DataTable

        Dim dtProductGroup As DataTable
        Dim I As Integer
        Dim strProductGroupID As String
        Dim strSQL As String

        ' GetProductGroupIDByComputer returns "" when the computer has no mapped groups, and
        ' GetProductGroup then returns every non-take-away group of the shop.
        dtProductGroup = GetProductGroup(dbUtil, objCnn, shopID, GetProductGroupIDByComputer(dbUtil, objCnn, shopID, computerID), 0, "")

        strProductGroupID = ""
        For I = 0 To dtProductGroup.Rows.Count - 1
            strProductGroupID = strProductGroupID & dtProductGroup.Rows(I).Item("GroupID") & ", "
        Next
        ' Rows 3 and 8 give "3, 8"; with no groups the list becomes "-1" so the IN clause stays
        ' valid and matches no group unless one has ID -1.
        If strProductGroupID <> "" Then
            strProductGroupID = Mid(strProductGroupID, 1, Len(strProductGroupID) - 2)
        Else
            strProductGroupID = "-1"
        End If

        strSQL = "Select Distinct p2.* " & _
                    "From ProductGroup pg INNER JOIN ProductDept pd ON pg.ProductGroupID = pd.ProductGroupID " & _
                        " INNER JOIN Products p ON pd.ProductDeptID = p.ProductDeptID " & _
                        " INNER JOIN PComponentGroup pcg ON p.ProductID = pcg.ProductID " & _
                        " INNER JOIN ProductComponent pc ON pcg.PGroupID = pc.PGroupID AND pcg.ProductID = pc.ProductID " & _
                        " INNER JOIN Products p2 ON pc.MaterialID = p2.ProductID " & _
                "Where pg.ProductGroupID IN (" & strProductGroupID & ") AND pg.Deleted = 0 AND pd.Deleted = 0 AND p.Deleted = 0 AND  " & _
                    " pcg.StartDate <= " & saleDate & " AND (pcg.EndDate IS null OR pcg.EndDate >= " & saleDate & ") AND  " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) AND " & _
                        " pg.ProductGroupActivate = 1 AND pd.ProductDeptActivate = 1 AND p.ProductActivate = 1 AND p2.ProductActivate = 0 AND " & _
                            " p.ProductSet = 2" & _
                            " AND p2.ProductSet <> 2 AND  p2.Deleted = 0 " & _
                "Order by p2.ProductOrdering, p2.ProductCode ASC, p2.ProductName ASC "

        Return dbUtil.List(strSQL, objCnn)

    End Function

    ''' <summary>
    ''' Returns GroupID, GroupCode and GroupName of active, non-deleted, non-comment groups of a
    ''' shop, filtered by take-away flag and optionally by a comma-separated ID list. Groups are
    ''' first read through ProductLevelLinkProductGroup; if that yields no rows or throws, the
    ''' groups owned directly by the shop through ProductGroup.ProductLevelID are read instead.
    ''' </summary>
    Private Shared Function GetProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal groupOfProductGroupID As String, _
                            ByVal isTakeAway As Integer, ByVal orderBy As String) As DataTable
        Dim strSQL As String
        Dim strTakeAway As String
        Dim strProductGroupID As String
        Dim dtTable As DataTable


        If orderBy = "" Then orderBy = " ProductGroupOrdering, GroupName ASC "

        ' Only 1 selects take-away groups; any other value, not just 0, selects groups with
        ' ProductGroupTakeAway = 0.
        If isTakeAway = 1 Then
            strTakeAway = " AND ProductGroupTakeAway = 1 "
        Else
            strTakeAway = " AND ProductGroupTakeAway = 0 "
        End If

        ' An empty list applies no ID filter, so all of the shop's matching groups are returned.
        If groupOfProductGroupID <> "" Then
            strProductGroupID = " AND pg.ProductGroupID IN (" & groupOfProductGroupID & ") "
        Else
            strProductGroupID = " "
        End If

        Try
            strSQL = "SELECT pg.ProductGroupID as GroupID, pg.ProductGroupCode as GroupCode, pg.ProductGroupName as GroupName " & _
                    "FROM ProductLevelLinkProductGroup pgl, ProductGroup pg " & _
                    "Where pgl.ProductLevelID = " & shopID & _
                    " And pgl.ProductGroupID = pg.ProductGroupID AND " & _
                        " pg.Deleted = 0 AND pg.ProductGroupActivate = 1 AND IsComment = 0 " & strTakeAway & strProductGroupID & _
                    "Order by " & orderBy

            dtTable = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        ' The fallback reuses the same take-away, ID-list and ordering fragments, and a default
        ' orderBy naming GroupName still works because both queries expose that alias.
        If dtTable.Rows.Count = 0 Then
            strSQL = "SELECT ProductGroupID as GroupID, ProductGroupCode as GroupCode, ProductGroupName as GroupName " & _
                    "FROM ProductGroup pg " & _
                    "Where ProductLevelID = " & shopID & _
                    " And Deleted = 0 AND ProductGroupActivate = 1 AND  IsComment = 0 " & strTakeAway & strProductGroupID & _
                    "Order by " & orderBy

            Return dbUtil.List(strSQL, objCnn)

        Else
            Return dtTable
        End If

    End Function

    ''' <summary>
    ''' Returns DeptID, DeptCode and DeptName for the active, non-deleted departments of one group,
    ''' filtered by take-away flag (1 selects take-away, any other value ProductDeptTakeAway = 0).
    ''' An empty orderBy defaults to department ordering then name.
    ''' </summary>
    Private Shared Function GetProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer, _
                            ByVal isTakeAway As Integer, ByVal orderBy As String) As DataTable
        Dim strSQL As String
        Dim strTakeAway As String
        Dim dtTable As DataTable

        If orderBy = "" Then orderBy = " ProductDeptOrdering, DeptName ASC "

        If isTakeAway = 1 Then
            strTakeAway = " AND ProductDeptTakeAway = 1 "
        Else
            strTakeAway = " AND ProductDeptTakeAway = 0 "
        End If

        strSQL = "SELECT ProductDeptID as DeptID, ProductDeptCode as DeptCode, ProductDeptName as DeptName " & _
                "FROM ProductDept " & _
                "Where ProductGroupID = " & groupID & _
                " And Deleted = 0 AND ProductDeptActivate = 1 " & _
                strTakeAway & _
                "Order by " & orderBy

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Maps a computer to its product groups in this shop and returns their IDs as a list such as
    ''' "3, 8". No mapping and a failing query both give "", which GetProductGroup reads as no ID
    ''' filter at all.
    ''' </summary>
    Private Shared Function GetProductGroupIDByComputer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal computerID As Integer) As String
        Dim strSQL As String
        Dim dtProductGroupByComputer As DataTable
        Dim strProductGroupID As String
        Dim I As Integer
        Dim retProductGroupID As String

        ' The join is by group code rather than ID and is limited to non-deleted groups of this
        ' shop, so a mapped code resolves only to this shop's group carrying that code.
        strSQL = "Select pg.ProductGroupID From ProductGroupByComputer pc, ProductGroup pg Where pc.ComputerID = " & computerID & " AND pc.ProductGroupCode = pg.ProductGroupCode AND " & _
                " pg.Deleted = 0 AND pg.ProductLevelID = " & shopID
        Try
            dtProductGroupByComputer = dbUtil.List(strSQL, objCnn)
            strProductGroupID = ""

            For I = 0 To dtProductGroupByComputer.Rows.Count - 1
                strProductGroupID = strProductGroupID & dtProductGroupByComputer.Rows(I).Item("ProductGroupID") & ", "
            Next

            If strProductGroupID <> "" Then
                retProductGroupID = Mid(strProductGroupID, 1, Len(strProductGroupID) - 2)
            Else
                retProductGroupID = ""
            End If
        Catch ex As Exception
            retProductGroupID = ""
        End Try

        Return retProductGroupID
    End Function

    ''' <summary>
    ''' Non-take-away groups of the shop, limited to the computer's mapped groups when it has any.
    ''' </summary>
    Public Shared Function ListProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal shopID As Integer, ByVal computerID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductGroup(dbUtil, objCnn, shopID, GetProductGroupIDByComputer(dbUtil, objCnn, shopID, computerID), 0, orderBy)

    End Function

    ''' <summary>
    ''' Non-take-away groups of the shop with no per-computer limit.
    ''' </summary>
    Public Shared Function ListProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal shopID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductGroup(dbUtil, objCnn, shopID, "", 0, orderBy)

    End Function

    ''' <summary>
    ''' Non-take-away departments of one group.
    ''' </summary>
    Public Shared Function ListProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal groupID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductDept(dbUtil, objCnn, groupID, 0, orderBy)
    End Function

    ''' <summary>
    ''' Take-away groups of the shop, limited to the computer's mapped groups when it has any.
    ''' </summary>
    Public Shared Function ListTakeAwayProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                                ByVal shopID As Integer, ByVal computerID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductGroup(dbUtil, objCnn, shopID, GetProductGroupIDByComputer(dbUtil, objCnn, shopID, computerID), 1, orderBy)


    End Function

    ''' <summary>
    ''' Take-away groups of the shop with no per-computer limit.
    ''' </summary>
    Public Shared Function ListTakeAwayProductGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal shopID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductGroup(dbUtil, objCnn, shopID, "", 1, orderBy)

    End Function

    ''' <summary>
    ''' Take-away departments of one group.
    ''' </summary>
    Public Shared Function ListTakeAwayProductDept(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal groupID As Integer, ByVal orderBy As String) As DataTable

        Return GetProductDept(dbUtil, objCnn, groupID, 1, orderBy)
    End Function

    ''' <summary>
    ''' Active, non-deleted products of a department that have not expired before saleDate. With
    ''' isDisplayPrice the current main price for saleMode is LEFT OUTER joined, adding ProductPrice
    ''' and PriceRemark (NULL when no price row matches); otherwise only Products columns are
    ''' returned. saleDate must already be a SQL literal.
    ''' </summary>
    Public Shared Function ListProductName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal deptID As Integer, ByVal saleDate As String, ByVal isDisplayPrice As Boolean, ByVal saleMode As Integer, ByVal orderBy As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable

        If orderBy = "" Then orderBy = " ProductOrdering, ProductName ASC "

        If isDisplayPrice = True Then
            strSQL = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p LEFT OUTER JOIN ProductPrice pp ON  p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & _
                    "Where p.ProductDeptID = " & deptID & " And p.Deleted = 0 AND p.ProductActivate = 1 AND  (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    "Order by " & orderBy
        Else
            strSQL = "SELECT * FROM Products Where ProductDeptID = " & deptID & " And Deleted = 0 AND ProductActivate = 1 AND " & _
                        " (ProductExpireDateTime >= " & saleDate & " OR ProductExpireDateTime IS NULL) " & _
                        "Order by " & orderBy
        End If

        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Lists the same department without any expiry check or price, so every active, non-deleted
    ''' product of the department is returned.
    ''' </summary>
    Public Shared Function ListProductName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                            ByVal deptID As Integer, ByVal orderBy As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable

        If orderBy = "" Then orderBy = " ProductOrdering, ProductName ASC "

        strSQL = "SELECT * FROM Products Where ProductDeptID = " & deptID & " And Deleted = 0 AND ProductActivate = 1 Order by " & orderBy
        dtTable = dbUtil.List(strSQL, objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Searches with no column list, partial matching and active-group filtering. Its mainPrice
    ''' argument is passed into the saleMode position of the full overload.
    ''' </summary>
    Public Shared Function SearchProductByCodeAndName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal pCode As String, ByVal curShopID As Integer, _
                        ByVal saleDate As String, _
                        ByVal isDisplayPrice As Boolean, _
                        ByVal mainPrice As Integer, _
                        ByVal selProductSet As String) As DataTable

        Return SearchProductByCodeAndName(dbUtil, objCnn, pCode, curShopID, saleDate, isDisplayPrice, mainPrice, selProductSet, "", False, False)

    End Function

    ''' <summary>
    ''' Lets the caller choose search columns and exact matching while still excluding products
    ''' whose department or group is deactivated.
    ''' </summary>
    Public Shared Function SearchProductByCodeAndName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal pCode As String, ByVal curShopID As Integer, _
                        ByVal saleDate As String, _
                        ByVal isDisplayPrice As Boolean, _
                        ByVal mainPrice As Integer, _
                        ByVal selProductSet As String, _
                        ByVal searchColumnName As String, _
                        ByVal matchOnly As Boolean) As DataTable
        Return SearchProductByCodeAndName(dbUtil, objCnn, pCode, curShopID, saleDate, isDisplayPrice, mainPrice, selProductSet, searchColumnName, matchOnly, False)
    End Function

    ''' <summary>
    ''' Searches by pCode and unions two branches like GetProductDetailByCode: active products, and
    ''' inactive products that are materials of a non-deleted ProductSet 2 product. selProductSet is
    ''' a raw comma-separated list for p.ProductSet IN (...), empty meaning any set type. Shop 1
    ''' gets no group restriction; other shops are limited to linked or owned groups. Rows are
    ''' sorted by department, name and ID, then repeated ProductIDs are removed.
    ''' </summary>
    Public Shared Function SearchProductByCodeAndName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                        ByVal pCode As String, ByVal curShopID As Integer, _
                        ByVal saleDate As String, _
                        ByVal isDisplayPrice As Boolean, _
                        ByVal saleMode As Integer, _
                        ByVal selProductSet As String, _
                        ByVal searchColumnName As String, _
                        ByVal matchOnly As Boolean, _
                        ByVal includeProductInNotActiveGroup As Boolean) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim I As Integer
        Dim previousProductID As Integer
        Dim strProductSet, strProductGroupInProductLevelLinkGroup As String
        Dim strSQLQuery1, strSQLQuery2 As String
        Dim strProductActivateCondition As String
        Dim productSet As String
        Dim arrColumnSearch() As String
        Dim strColumnSearch As String
        Dim J As Integer
        Dim strColName As String

        pCode = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(pCode)
        productSet = "2"
        If selProductSet <> "" Then
            strProductSet = " AND p.ProductSet IN (" & selProductSet & ") "
        Else
            strProductSet = " "
        End If

        strColumnSearch = ""
        If searchColumnName <> "" Then
            ' Only the five code, barcode and name columns are accepted, compared
            ' case-insensitively after trimming, so " productName" is accepted and "Price" is
            ' skipped. The untrimmed original entry is what gets written after "p.". matchOnly
            ' chooses between a Like '%code%' substring test and an equality test.
            arrColumnSearch = Split(searchColumnName, ",")
            strColumnSearch = ""
            For J = 0 To arrColumnSearch.Length - 1
                strColName = UCase(Trim(arrColumnSearch(J)))
                Select Case strColName
                    Case "PRODUCTBARCODE", "PRODUCTCODE", "PRODUCTNAME", "PRODUCTNAME1", "PRODUCTNAME2"
                        If matchOnly = False Then
                            strColumnSearch = strColumnSearch & "(p." & arrColumnSearch(J) & " Like '%" & _
                                        pCode & "%') OR "
                        Else
                            strColumnSearch = strColumnSearch & "(p." & arrColumnSearch(J) & " = '" & _
                                        pCode & "') OR "
                        End If
                    Case Else
                        'Do nothing
                End Select
            Next
        End If


        ' Cutting three characters drops the final "OR " of the chain, so "(p.ProductCode Like
        ' '%ab%') OR " becomes "(p.ProductCode Like '%ab%') " before being wrapped in AND ( ). If
        ' no listed column was accepted, the search falls back to code, name and barcode.
        If strColumnSearch <> "" Then
            strColumnSearch = " AND (" & Mid(strColumnSearch, 1, Len(strColumnSearch) - 3) & ") "
        Else
            If matchOnly = False Then
                strColumnSearch = " AND ((p.ProductCode Like '%" & pCode & "%') Or (p.ProductName Like '%" & pCode & "%') OR " & _
                        " (p.ProductBarCode Like '%" & pCode & "%')) "
            Else
                strColumnSearch = " AND ((p.ProductCode = '" & pCode & "') Or (p.ProductName = '" & pCode & "') OR " & _
                        " (p.ProductBarCode = '" & pCode & "')) "
            End If
        End If

        ' When true, products whose department or group is deactivated are still found; deleted
        ' ones are excluded either way.
        If includeProductInNotActiveGroup = True Then
            strProductActivateCondition = " "
        Else
            strProductActivateCondition = " AND pd.ProductDeptActivate = 1 AND pg.ProductGroupActivate = 1 "
        End If

        ' With prices, the LEFT OUTER join adds ProductPrice and PriceRemark and can yield several
        ' rows per product when more than one main price row matches the date.
        If isDisplayPrice = True Then
            strSQLQuery1 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.Deleted = 0 AND p.ProductActivate = 1 AND pd.Deleted = 0 AND pg.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet & strColumnSearch & strProductActivateCondition

            ' The second branch joins ProductComponent and the parent product p2, so an inactive
            ' product is found only through a non-deleted parent whose ProductSet is 2; unlike
            ' GetProductDetailByCode, pc.SaleMode is not checked.
            strSQLQuery2 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " INNER JOIN ProductComponent pc ON p.ProductID = pc.MaterialID " & _
                    " INNER JOIN Products p2 ON pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.Deleted = 0 AND p.ProductActivate = 0 AND pd.Deleted = 0 AND pg.Deleted = 0 AND p2.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet & strColumnSearch & strProductActivateCondition
        Else
            strSQLQuery1 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd " & _
                    "Where p.Deleted = 0 AND p.ProductActivate = 1 AND pd.Deleted = 0 AND pg.Deleted = 0 AND " & _
                    " p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet & strColumnSearch & strProductActivateCondition

            strSQLQuery2 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd, ProductComponent pc, Products p2 " & _
                    "Where p.Deleted = 0 AND p.ProductActivate = 0 AND pd.Deleted = 0 AND pg.Deleted = 0 AND " & _
                    " p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                    " p.ProductID = pc.MaterialID AND pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & " AND p2.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet & strColumnSearch & strProductActivateCondition
        End If

        ' Shop 1 searches all groups; any other shop gets its linked-group list or, without links,
        ' its own ProductLevelID, appended to both branches.
        If curShopID <> 1 Then
            strProductGroupInProductLevelLinkGroup = GetProductGroupFromProductLevelLinkGroup(dbUtil, objCnn, curShopID)

            If strProductGroupInProductLevelLinkGroup = "" Then
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductLevelID = " & curShopID & " "
            Else
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductGroupID IN (" & strProductGroupInProductLevelLinkGroup & ") "
            End If
            strSQLQuery1 = strSQLQuery1 & strProductGroupInProductLevelLinkGroup
            strSQLQuery2 = strSQLQuery2 & strProductGroupInProductLevelLinkGroup
        End If

        ' The ORDER BY after the second branch sorts the whole UNION by ProductDeptID,
        ' ProductName, ProductID, which keeps rows of one product adjacent for the loop below.
        strSQL = strSQLQuery1 & " UNION " & strSQLQuery2 & "Order by ProductDeptID, ProductName, ProductID "

        dtTable = dbUtil.List(strSQL, objCnn)

        ' Same adjacent-duplicate removal as GetProductDetailByCode, starting from 0. UNION
        ' already drops identical rows, so this removes rows sharing a ProductID but differing
        ' elsewhere, such as different matching price rows, and keeps the first.
        previousProductID = 0
        For I = 0 To dtTable.Rows.Count - 1
            If I >= dtTable.Rows.Count Then Exit For
            If previousProductID = dtTable.Rows(I)("ProductID") Then
                dtTable.Rows.RemoveAt(I)
                I = I - 1
            End If

            previousProductID = dtTable.Rows(I)("ProductID")
        Next
        Return dtTable

    End Function

    ''' <summary>
    ''' Same two-branch search and shop scoping as SearchProductByCodeAndName, matched on
    ''' ProductCode and ProductBarCode only, and without checking the department and group
    ''' activation flags.
    ''' </summary>
    Public Shared Function SearchProductByCode(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal pCode As String, ByVal curShopID As Integer, _
                    ByVal saleDate As String, ByVal isDisplayProductPrice As Boolean, _
                    ByVal saleMode As Integer, _
                    ByVal selProductSet As String, ByVal searchExactMatch As Boolean) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim I As Integer
        Dim previousProductID As Integer
        Dim strProductSet, strProductGroupInProductLevelLinkGroup As String
        Dim strSQLQuery1, strSQLQuery2 As String
        Dim strSearchCode As String
        Dim productSet As String

        pCode = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(pCode)
        productSet = "2"
        If selProductSet <> "" Then
            strProductSet = " AND p.ProductSet IN (" & selProductSet & ") "
        Else
            strProductSet = " "
        End If

        ' Exact mode uses Like without wildcards; otherwise a trailing % makes it a prefix search,
        ' so "12" matches "123" but not "012".
        If searchExactMatch = True Then
            strSearchCode = " ((p.ProductCode Like '" & pCode & "') OR " & _
                        "(p.ProductBarCode Like '" & pCode & "')) "
        Else
            strSearchCode = " ((p.ProductCode Like '" & pCode & "%') OR (p.ProductBarCode Like '" & pCode & "%') )"
        End If

        If isDisplayProductPrice = True Then
            strSQLQuery1 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.Deleted = 0 AND " & strSearchCode & " AND p.ProductActivate = 1 AND pd.Deleted = 0 AND pg.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & strProductSet

            strSQLQuery2 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " INNER JOIN ProductComponent pc ON p.ProductID = pc.MaterialID " & _
                    " INNER JOIN Products p2 ON pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.Deleted = 0 AND " & strSearchCode & " AND p.ProductActivate = 0 AND pd.Deleted = 0 AND pg.Deleted = 0 AND  p2.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet
        Else
            strSQLQuery1 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd " & _
                    "Where p.Deleted = 0 AND " & strSearchCode & " AND p.ProductActivate = 1 AND p.ProductDeptID = pd.ProductDeptID AND " & _
                    " pd.ProductGroupID = pg.ProductGroupID AND pd.Deleted = 0 AND pg.Deleted = 0 AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet

            strSQLQuery2 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd, ProductComponent pc, Products p2 " & _
                    "Where p.Deleted = 0 AND " & strSearchCode & " AND p.ProductActivate = 0 AND p.ProductDeptID = pd.ProductDeptID AND " & _
                    " pd.ProductGroupID = pg.ProductGroupID AND pd.Deleted = 0 AND pg.Deleted = 0 AND p2.Deleted = 0 AND " & _
                    " p.ProductID = pc.MaterialID AND pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & " AND " & _
                    " (p.ProductExpireDateTime >= " & saleDate & " OR p.ProductExpireDateTime IS NULL) " & _
                    strProductSet
        End If

        If curShopID <> 1 Then
            strProductGroupInProductLevelLinkGroup = GetProductGroupFromProductLevelLinkGroup(dbUtil, objCnn, curShopID)

            If strProductGroupInProductLevelLinkGroup = "" Then
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductLevelID = " & curShopID & " "
            Else
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductGroupID IN (" & strProductGroupInProductLevelLinkGroup & ") "
            End If
            strSQLQuery1 = strSQLQuery1 & strProductGroupInProductLevelLinkGroup
            strSQLQuery2 = strSQLQuery2 & strProductGroupInProductLevelLinkGroup
        End If

        strSQL = strSQLQuery1 & " UNION " & strSQLQuery2 & "Order by ProductDeptID, ProductName, ProductID "

        dtTable = dbUtil.List(strSQL, objCnn)

        ' Same adjacent-duplicate removal as the other searches, relying on the department, name
        ' and ID ordering above.
        previousProductID = 0
        For I = 0 To dtTable.Rows.Count - 1
            If I >= dtTable.Rows.Count Then Exit For
            If previousProductID = dtTable.Rows(I)("ProductID") Then
                dtTable.Rows.RemoveAt(I)
                I = I - 1
            End If

            previousProductID = dtTable.Rows(I)("ProductID")
        Next
        Return dtTable

    End Function

    ''' <summary>
    ''' Same two-branch search and shop scoping as SearchProductByCode, matching ProductName as a
    ''' prefix with Like 'name%', so "Tea" finds "Tea Latte" but not "Iced Tea".
    ''' </summary>
    Public Shared Function SearchProductByProductName(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal pName As String, ByVal curShopID As Integer, _
                    ByVal saleDate As String, ByVal isDisplayProductPrice As Boolean, _
                    ByVal saleMode As Integer, ByVal selProductSet As String) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim I As Integer
        Dim previousProductID As Integer
        Dim strProductSet, strProductGroupInProductLevelLinkGroup As String
        Dim strSQLQuery1, strSQLQuery2 As String
        Dim productSet As String

        pName = pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(pName)
        productSet = "2"
        If selProductSet <> "" Then
            strProductSet = " AND p.ProductSet IN (" & selProductSet & ") "
        Else
            strProductSet = " "
        End If

        If isDisplayProductPrice = True Then
            strSQLQuery1 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.ProductName Like '" & pName & "%' And p.Deleted = 0 AND p.ProductActivate = 1 AND " & _
                    " pd.Deleted = 0 AND pg.Deleted = 0 AND (p.ProductExpireDateTime >= " & saleDate & " OR " & _
                    " p.ProductExpireDateTime IS NULL) " & strProductSet

            strSQLQuery2 = "SELECT p.*, pp.ProductPrice, pp.PriceRemark " & _
                    "FROM Products p INNER JOIN ProductDept pd ON p.ProductDeptID = pd.ProductDeptID " & _
                    " INNER JOIN ProductGroup pg ON pd.ProductGroupID = pg.ProductGroupID " & _
                    " INNER JOIN ProductComponent pc ON p.ProductID = pc.MaterialID " & _
                    " INNER JOIN Products p2 ON pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & _
                    " LEFT OUTER JOIN ProductPrice pp ON p.ProductID = pp.ProductID AND pp.MainPrice = 1 AND pp.SaleMode = " & saleMode & " AND  pp.FromDate <= " & saleDate & " AND pp.ToDate >= " & saleDate & " " & _
                    "Where p.ProductName Like '" & pName & "%' And p.Deleted = 0 AND p.ProductActivate = 0 AND " & _
                    "p2.Deleted = 0 AND  pd.Deleted = 0 AND pg.Deleted = 0 AND (p.ProductExpireDateTime >= " & saleDate & " OR " & _
                    " p.ProductExpireDateTime IS NULL) " & strProductSet
        Else
            strSQLQuery1 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd " & _
                    "Where p.ProductName Like '" & pName & "%' And p.Deleted = 0 AND p.ProductActivate = 1 AND " & _
                    " p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                    " pd.Deleted = 0 AND pg.Deleted = 0 AND (p.ProductExpireDateTime >= " & saleDate & " OR " & _
                    " p.ProductExpireDateTime IS NULL) " & strProductSet

            strSQLQuery2 = "SELECT p.* " & _
                    "FROM Products p, ProductGroup pg, ProductDept pd, ProductComponent pc, Products p2 " & _
                    "Where p.ProductName Like '" & pName & "%' And p.Deleted = 0 AND p.ProductActivate = 0 AND " & _
                    " p.ProductDeptID = pd.ProductDeptID AND pd.ProductGroupID = pg.ProductGroupID AND " & _
                    " p.ProductID = pc.MaterialID AND pc.ProductID = p2.ProductID AND p2.ProductSet = " & _
                        productSet & " AND " & _
                    " p2.Deleted = 0 AND pd.Deleted = 0 AND pg.Deleted = 0 AND (p.ProductExpireDateTime >= " & saleDate & " OR " & _
                    " p.ProductExpireDateTime IS NULL) " & strProductSet
        End If

        If curShopID <> 1 Then
            strProductGroupInProductLevelLinkGroup = GetProductGroupFromProductLevelLinkGroup(dbUtil, objCnn, curShopID)

            If strProductGroupInProductLevelLinkGroup = "" Then
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductLevelID = " & curShopID & " "
            Else
                strProductGroupInProductLevelLinkGroup = " AND pg.ProductGroupID IN (" & strProductGroupInProductLevelLinkGroup & ") "
            End If
            strSQLQuery1 = strSQLQuery1 & strProductGroupInProductLevelLinkGroup
            strSQLQuery2 = strSQLQuery2 & strProductGroupInProductLevelLinkGroup
        End If

        strSQL = strSQLQuery1 & " UNION " & strSQLQuery2 & "Order by ProductDeptID, ProductName, ProductID "

        dtTable = dbUtil.List(strSQL, objCnn)

        previousProductID = 0
        For I = 0 To dtTable.Rows.Count - 1
            If I >= dtTable.Rows.Count Then Exit For
            If previousProductID = dtTable.Rows(I)("ProductID") Then
                dtTable.Rows.RemoveAt(I)
                I = I - 1
            End If

            previousProductID = dtTable.Rows(I)("ProductID")
        Next
        Return dtTable

    End Function

    ''' <summary>
    ''' Reads every PComponentGroup of a product in PGroupID order inside objTrans, with no date or
    ''' sale-mode filter, unlike GetGroupOfFlexible.
    ''' </summary>
    Public Shared Function GetProductPComponentGroup(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal productID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "SELECT * FROM PComponentGroup Where ProductID = " & productID & " Order By PGroupID "
        Return dbUtil.List(strSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Sets CurrentStock, UpdateDate and UpdateStaffID of the OutOfStockProduct row for this shop
    ''' and product inside objTrans and returns the sqlExecute result. Nothing is inserted when no
    ''' row exists. updateDate is inserted unquoted and must already be a SQL literal.
    ''' </summary>
    Public Shared Function UpdateOutOfStockProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                    ByVal productID As Integer, ByVal shopID As Integer, _
                                    ByVal currentAmount As Decimal, _
                                    ByVal updateDate As String, ByVal updateStaffID As Integer) As Integer
        Dim strSQL As String
        ' Formatting with InvariantCulture keeps a dot as decimal separator whatever the machine's
        ' locale, so 12.5 is written as 12.5 and never as 12,5.
        strSQL = "Update OutOfStockProduct Set CurrentStock = " & currentAmount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", UpdateDate = " & updateDate & _
                ", UpdateStaffID = " & updateStaffID & _
                " Where ShopID = " & shopID & " AND ProductID = " & productID
        UpdateOutOfStockProduct = dbUtil.sqlExecute(strSQL, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Lists OutOfStockProduct rows of a shop with product code and name; an empty groupOfProductID
    ''' lists all of them, otherwise it is a raw comma-separated ID list. A failing query returns an
    ''' empty table.
    ''' </summary>
    Public Shared Function GetCurrentOutOfStockProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                ByVal groupOfProductID As String, ByVal shopID As Integer) As DataTable
        Dim strSQL As String
        Dim dtTable As DataTable
        Dim strProductID As String

        If groupOfProductID <> "" Then
            strProductID = " AND o.ProductID IN (" & groupOfProductID & ") "
        Else
            strProductID = " "
        End If

        strSQL = "Select p.ProductCode, p.ProductName, o.* " & _
        "From Products p, OutOfStockProduct o " & _
        "Where o.ShopID = " & shopID & _
                " AND o.ProductID = p.ProductID " & _
                strProductID

        Try
            dtTable = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        Return dtTable

    End Function

    ''' <summary>
    ''' True when ProductRealTimeStock has a row for the product at level 0, at the shop or at
    ''' masterShopLink; no row, or a failing query, gives False.
    ''' </summary>
    Public Shared Function IsProductCheckRealTimeStock(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
                    ByVal productID As Integer, ByVal shopID As Integer, _
                    ByVal masterShopLink As Integer) As Boolean
        Dim strSQL As String
        Dim dtTable As DataTable

        strSQL = "Select * From ProductRealTimeStock " & _
                "Where ProductID = " & productID & " AND ProductLevelID IN (0, " & shopID & ", " & masterShopLink & ")"
        Try
            dtTable = dbUtil.List(strSQL, objCnn)
        Catch ex As Exception
            dtTable = New DataTable
        End Try

        If dtTable.Rows.Count = 0 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Full ProductGroup row by ID with no Deleted filter; an empty table when the ID is unknown.
    ''' </summary>
    Public Shared Function GetProductGroupDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "Select * From ProductGroup Where ProductGroupID = " & groupID
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Full ProductDept row by ID with no Deleted filter; an empty table when the ID is unknown.
    ''' </summary>
    Public Shared Function GetProductDeptDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal deptID As Integer) As DataTable
        Dim strSQL As String
        strSQL = "Select * From ProductDept Where ProductDeptID = " & deptID
        Return dbUtil.List(strSQL, objCnn)
    End Function

    ''' <summary>
    ''' Returns a SQL expression for the product name in a language, for queries aliasing Products
    ''' as p. 0 gives p.ProductName; any other number n reads column p.ProductNamen and uses MySQL
    ''' IF to fall back to p.ProductName when it is empty or NULL, e.g. 2 gives If ((p.ProductName2
    ''' = '' OR p.ProductName2 IS NULL), p.ProductName, p.ProductName2).
    ''' </summary>
    Public Shared Function StringForProductNameInSQLStatement(ByVal langIDForProductName _
                            As Integer) As String
        Dim fieldName As String

        Select Case langIDForProductName
            Case 0
                'Default Language
                StringForProductNameInSQLStatement = "p.ProductName"

            Case Else
                fieldName = "p.ProductName" & langIDForProductName
                StringForProductNameInSQLStatement = "If ((" & fieldName & " = '' OR " & _
                                fieldName & " IS NULL), p.ProductName, " & fieldName & ") "
        End Select

    End Function

    ''' <summary>
    ''' Same pattern for department names; the expression needs ProductDept aliased as pd in the
    ''' query it is placed into.
    ''' </summary>
    Public Shared Function StringForProductDeptNameInSQLStatement(ByVal langIDForProductDeptName As Integer) As String
        Dim fieldName As String

        Select Case langIDForProductDeptName
            Case 0
                'Default Language
                StringForProductDeptNameInSQLStatement = "pd.ProductDeptName"

            Case Else
                fieldName = "pd.ProductDeptName" & langIDForProductDeptName
                StringForProductDeptNameInSQLStatement = "If ((" & fieldName & " = '' OR " & _
                                fieldName & " IS NULL), pd.ProductDeptName, " & fieldName & ") "
        End Select

    End Function

    ''' <summary>
    ''' Same pattern for group names; the expression needs ProductGroup aliased as pg in the query
    ''' it is placed into.
    ''' </summary>
    Public Shared Function StringForProductGroupNameInSQLStatement(ByVal langIDForProductGroupName As Integer) As String
        Dim fieldName As String

        Select Case langIDForProductGroupName
            Case 0
                'Default Language
                StringForProductGroupNameInSQLStatement = "pg.ProductGroupName"

            Case Else
                fieldName = "pg.ProductGroupName" & langIDForProductGroupName
                StringForProductGroupNameInSQLStatement = "If ((" & fieldName & " = '' OR " & _
                                fieldName & " IS NULL), pg.ProductGroupName, " & fieldName & ") "
        End Select

    End Function

    ''' <summary>
    ''' Resolves the product level whose MasterShop value equals this shop's MasterShopLink. The
    ''' shop's own ID comes back when its row is missing, its MasterShopLink is 0, or no level
    ''' carries that MasterShop value; with several matches the first returned row wins.
    ''' </summary>
    Public Shared Function GetMasterShopID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, _
            ByVal shopID As Integer) As Integer

        Dim strSQL As String
        Dim dtTable As DataTable

        strSQL = "Select * From ProductLevel Where ProductLevelID = " & shopID
        dtTable = dbUtil.List(strSQL, objCnn)
        If dtTable.Rows.Count = 0 Then Return shopID

        ' A MasterShopLink of 0 ends the lookup here without the second query.
        If dtTable.Rows(0)("MasterShopLink") = 0 Then Return shopID

        strSQL = "Select ProductLevelID From ProductLevel Where MasterShop = " & dtTable.Rows(0)("MasterShopLink")
        dtTable = dbUtil.List(strSQL, objCnn)
        If dtTable.Rows.Count = 0 Then Return shopID

        Return dtTable.Rows(0)("ProductLevelID")

    End Function

End Class
