' Hands out the next transaction ID for cash-out or shop-expense records on one computer, keeping
' a counter per computer and type in MaxIDByComputer. Both public functions pass their type to
' GetNewIDByComputer. That function reads the counter and increments it. When no counter row
' exists, it starts from the largest positive TransactionID in the matching transaction table. All
' queries run on the caller's connection and transaction.
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Public Class POSCreateIDSQL

    ''' <summary>
    ''' Values stored in the ForIDType column so the two counters stay apart for the same computer.
    ''' </summary>
    Public Const IDTYPE_CASHINOUT = 0
    Public Const IDTYPE_SHOPEXPENSE = 1

    Public Shared Function GetNewCashOutTransactionID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal computerID As Integer) As Integer
        Return GetNewIDByComputer(dbUtil, objCnn, objTrans, computerID, IDTYPE_CASHINOUT)
    End Function

    Public Shared Function GetNewShopExpenseTransactionID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                        ByVal computerID As Integer) As Integer
        Return GetNewIDByComputer(dbUtil, objCnn, objTrans, computerID, IDTYPE_SHOPEXPENSE)
    End Function

    Private Shared Function GetNewIDByComputer(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                              ByVal comID As Integer, ByVal forIDType As Integer) As Integer

        Dim needRebuild As Boolean
        Dim doNormalTask As Boolean
        Dim rstSet As DataTable
        Dim strSQL As String
        Dim newID As Integer
        Dim excep As Exception
        ' Cleared when the counter lookup throws. The ID is then still worked out from the
        ' transaction table, but MaxIDByComputer is neither inserted nor updated.
        doNormalTask = True
        'forIDType noo for not serial number for this type, just same job
        strSQL = "Select MaxID From MaxIDByComputer Where ComputerID = " & comID & " AND ForIDType = " & forIDType
        Try
            rstSet = dbUtil.List(strSQL, objCnn, objTrans)
        Catch excep
            rstSet = New DataTable
            doNormalTask = False
        End Try

        If rstSet.Rows.Count <> 0 Then ' there are records;
            ' For example, a stored MaxID of 41 gives 42, which the Update below writes back as
            ' the new MaxID.
            newID = rstSet.Rows(0)("MaxID") + 1
            needRebuild = False
        Else  ' there are no records;
            needRebuild = True
        End If

        ' The aggregate query returns a row even when nothing matches, so RowCount, not the row
        ' count, decides between max plus 1 and starting at 1.
        If needRebuild = True Then
            Select Case forIDType
                Case IDTYPE_CASHINOUT
                    strSQL = "Select Max(TransactionID) as MaxID, Count(TransactionID) as RowCount From CashOutOrderTransaction Where ComputerID = " & comID & " AND TransactionID > 0 "
                Case IDTYPE_SHOPEXPENSE
                    strSQL = "Select Max(TransactionID) as MaxID, Count(TransactionID) as RowCount From ExpenseOrderTransaction Where ComputerID = " & comID & " AND TransactionID > 0 "
                ' Any other type reads the cash-out table.
                Case Else
                    strSQL = "Select Max(TransactionID) as MaxID, Count(TransactionID) as RowCount From CashOutOrderTransaction Where ComputerID = " & comID & " AND TransactionID > 0 "
            End Select

            rstSet = dbUtil.List(strSQL, objCnn, objTrans)

            If rstSet.Rows(0)("RowCount") <> 0 Then ' there are records;
                newID = rstSet.Rows(0)("MaxID") + 1
            Else  ' there are no records;
                ' For example, a computer with no positive TransactionID starts at 1.
                newID = 1
            End If
            If doNormalTask = True Then
                strSQL = "Insert INTO MaxIDByComputer(MaxID, ComputerID, ForIDType) VALUES(" & newID & ", " & comID & ", " & forIDType & ")"
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            End If
        Else
            If doNormalTask = True Then
                strSQL = " Update MaxIDByComputer Set MaxID = " & newID & " Where ComputerID = " & comID & " AND ForIDType = " & forIDType
                dbUtil.sqlExecute(strSQL, objCnn, objTrans)
            End If
        End If
        Return newID
    End Function


End Class
