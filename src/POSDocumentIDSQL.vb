Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSTypeLib.POSDocTypeClass

Public Class POSDocumentIDSQL

    ''' <summary>
    ''' Template numbers use counter kind 2 in MaxDocumentID.
    ''' </summary>
    Public Shared Function GetNewTemplateID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal headOrBranch As Integer, ByVal docShopID As Integer) As Integer
        Return GetNewDocumentIDFromMaxDocumentID(dbUtil, objCnn, objTrans, docShopID, headOrBranch, 2)
    End Function

    Public Shared Function GetNewDocumentBatchID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal headOrBranch As Integer, ByVal docShopID As Integer) As Integer
        Return GetNewDocumentIDFromMaxDocumentID(dbUtil, objCnn, objTrans, docShopID, headOrBranch, 1)
    End Function

    Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal headOrBranch As Integer, ByVal docShopID As Integer) As Integer
        Return GetNewDocumentIDFromMaxDocumentID(dbUtil, objCnn, objTrans, docShopID, headOrBranch, 0)
    End Function

    ''' <summary>
    ''' Issues the next number for one shop and counter kind (0 document, 1 batch, 2 template; any
    ''' other kind reads the Document table) and stores it in MaxDocumentID as the last number
    ''' issued. All reads and writes run on the caller's connection and transaction. Shop 1 skips
    ''' the head-office and branch range checks.
    ''' </summary>
    Public Shared Function GetNewDocumentIDFromMaxDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal docShopID As Integer, ByVal headOrBranch As Integer, ByVal isDocOrBatch As Integer) As Integer
        Dim newID As Integer
        'Head office IDs start from this value, branch IDs stay below it.
        Const BASE_ORDER_ID As Integer = 500000
        Dim needRebuild As Boolean
        Dim rstSet As DataTable
        Dim strSQL As String

        strSQL = "Select MaxDocumentID as MaxDocID From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        rstSet = dbUtil.List(strSQL, objCnn, objTrans)

        If rstSet.Rows.Count <> 0 Then ' there are records;

            ' The stored value is the last number issued, so the next one is one more.
            newID = rstSet.Rows(0)("MaxDocID") + 1

            'Check header or branch.if code is out of range then need to reset it.
            If docShopID <> 1 Then
                ' A stored counter outside its range is dropped and rebuilt from the data tables.
                ' Head office keeps only values above 500000: a stored 500000 gives 500001 and is
                ' kept, while a stored 499 gives 500 and is rebuilt. Branch keeps 1 to 500000.
                If headOrBranch = 0 Then '0 = headOffice, 1 = branch office 
                    If newID > BASE_ORDER_ID Then
                        needRebuild = False
                    Else
                        needRebuild = True 'True = need to reset the ID from the template table maximum ID.
                    End If
                Else
                    If (newID > 0 And newID <= BASE_ORDER_ID) Then
                        needRebuild = False
                    Else
                        needRebuild = True
                    End If
                End If

                ' The row is deleted here so the rebuild below can insert a fresh one without
                ' leaving two rows for the same shop and kind.
                If needRebuild = True Then
                    'Delete this record from the table.
                    strSQL = " Delete From MaxDocumentID Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
                    dbUtil.sqlExecute(strSQL, objCnn, objTrans)
                End If
            Else
                needRebuild = False
            End If
        Else
            needRebuild = True
        End If

        If needRebuild = True Then
            '  1. need go to template table to find the max id for this shop.
            '  2. check if there is any maximum for that shop with number less then 499999.
            '  3. if there is get the max id +1 for the next id.
            '  4. if no record at all new id is equal to 500000 for head office, 1 otherwise.
            '  Note if branch if no way for the id to be under 499999 then reset to 1.
            Select Case isDocOrBatch
                Case 0
                    strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID
                Case 1
                    strSQL = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch Where ShopID = " & docShopID
                Case 2
                    strSQL = "Select Max(TemplateID) as MaxDocID, Count(TemplateID) as RowCount From DocumentTemplate Where TemplateShopID = " & docShopID
                Case Else
                    strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID
            End Select
            rstSet = dbUtil.List(strSQL, objCnn, objTrans)
            ' An aggregate without GROUP BY always returns one row, and Max is NULL when nothing
            ' matches, so Count decides whether there is data.
            If rstSet.Rows(0)("RowCount") <> 0 Then ' there are records;
                newID = rstSet.Rows(0)("MaxDocID") + 1
            Else  ' there are no records;
                If docShopID <> 1 Then
                    If headOrBranch = 0 Then
                        newID = BASE_ORDER_ID   'Cover the existed shop for the cloud server
                    Else
                        newID = 1
                    End If
                Else
                    newID = 1
                End If
            End If
            ' Head office never issues below 500000. If the tables' highest number is 1200, then
            ' 1201 is raised to 500000.
            If docShopID <> 1 Then ' auto id for shopID = 1 then no need to reset
                If headOrBranch = 0 Then
                    If newID < BASE_ORDER_ID Then
                        newID = BASE_ORDER_ID
                    End If
                Else ' For branch reset if highter than 499999 for branch
                    ' A branch past 500000 falls back to the highest number below 500000 plus one,
                    ' so 4999 gives 5000. If that would reach 500000, the over-range value is
                    ' kept. With nothing below 500000, numbering restarts at 1.
                    If newID > BASE_ORDER_ID Then
                        Select Case isDocOrBatch
                            Case 0
                                strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID & " AND DocumentID < " & BASE_ORDER_ID
                            Case 1
                                strSQL = "Select Max(DocumentBatchID) as MaxDocID, Count(DocumentBatchID) as RowCount From DocumentBatch Where ShopID = " & docShopID & " AND DocumentBatchID < " & BASE_ORDER_ID
                            Case 2
                                strSQL = "Select Max(TemplateID) as MaxDocID, Count(TemplateID) as RowCount From DocumentTemplate Where TemplateShopID = " & docShopID & " AND TemplateID < " & BASE_ORDER_ID
                            Case Else
                                strSQL = "Select Max(DocumentID) as MaxDocID, Count(DocumentID) as RowCount From Document Where ShopID = " & docShopID & " AND DocumentID < " & BASE_ORDER_ID
                        End Select
                        rstSet = dbUtil.List(strSQL, objCnn, objTrans)
                        If rstSet.Rows(0)("RowCount") <> 0 Then ' there are records;
                            If (rstSet.Rows(0)("MaxDocID") + 1) < BASE_ORDER_ID Then
                                newID = rstSet.Rows(0)("MaxDocID") + 1
                            End If
                        Else
                            newID = 1
                        End If
                    End If
                End If
            End If
            ' Reached only when no counter row exists or it was just deleted above.
            strSQL = "Insert INTO MaxDocumentID(MaxDocumentID, ShopID, IsDocumentOrBatch) VALUES(" & newID & ", " & docShopID & ", " & isDocOrBatch & ")"
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Else
            strSQL = " Update MaxDocumentID Set MaxDocumentID = " & newID & " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
            dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        End If
        Return newID
    End Function

    ''' <summary>
    ''' Writes the given value as the last number issued for this shop and kind, with no range
    ''' check.
    ''' </summary>
    Public Shared Function UpdateNextMaxDocumentIDInMaxDocumentID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal nextMaxDocID As Integer, ByVal docShopID As Integer, ByVal isDocOrBatch As Integer) As Integer
        Dim strSQL As String
        Dim newID As Integer
        strSQL = " Update MaxDocumentID Set MaxDocumentID = " & nextMaxDocID & " Where ShopID = " & docShopID & " AND IsDocumentOrBatch = " & isDocOrBatch
        dbUtil.sqlExecute(strSQL, objCnn, objTrans)
        Return newID
    End Function


End Class
