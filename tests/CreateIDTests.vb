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
        Assert.Equal(58, POSCreateIDSQL.GetNewCashOutTransactionID(F.Db, F.Cnn, Nothing, 2))
        Assert.Equal(59, POSCreateIDSQL.GetNewCashOutTransactionID(F.Db, F.Cnn, Nothing, 2))
        Assert.Equal(1, POSCreateIDSQL.GetNewShopExpenseTransactionID(F.Db, F.Cnn, Nothing, 2))
        Assert.Equal(2, POSCreateIDSQL.GetNewShopExpenseTransactionID(F.Db, F.Cnn, Nothing, 2))
    End Sub
End Class
