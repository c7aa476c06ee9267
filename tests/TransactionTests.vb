Imports System.Data.Common
Imports Pelravia.Bank.RetailBanking
Imports Pelravia.Practices.EnterpriseLibrary.Data

''' <summary>
''' Tests the Transaction module against two open general accounts, which are created fresh for each
''' test, and three transaction descriptions.
''' </summary>
Public Class TransactionTests
    Inherits TestDatabase

    Private ReadOnly _first As Integer
    Private ReadOnly _second As Integer

    ''' <summary>
    ''' The two clients get different names. The second account carries the display number
    ''' 0012SB000002, which the quick-entry test looks up.
    ''' </summary>
    Public Sub New()
        Dim first As GeneralAccount = NewGeneralAccount()
        first.OpenNewAccount()
        _first = first.AccountDetails.AccountId
        Dim second As GeneralAccount = NewGeneralAccount("Bina")
        second.OpenNewAccount()
        _second = second.AccountDetails.AccountId
        ' Descriptions 101 and 102 belong to account type 78 and 614 to type 81, so the savings
        ' descriptions number two. Asking for debits returns only the one stored with DebitCredit
        ' 1.
        x_TransactionDescriptionDalc.Insert(New x_TransactionDescription(101, "Deposit") With {.AccountTypeCode = 78, .DebitCredit = 0})
        x_TransactionDescriptionDalc.Insert(New x_TransactionDescription(102, "Cheque Withdrawal") With {.AccountTypeCode = 78, .DebitCredit = 1})
        x_TransactionDescriptionDalc.Insert(New x_TransactionDescription(614, "Miscellaneous Debit") With {.AccountTypeCode = 81, .DebitCredit = 1})
    End Sub

    ''' <summary>
    ''' Builds an unsaved entry on the savings head dated 3/1/2026, entered by the clerk. The
    ''' description follows the direction: 101 for credit, 102 otherwise.
    ''' </summary>
    Private Function Entry(ByVal accountId As Integer, ByVal type As Enumerations.eTransactionType, ByVal amount As Decimal) As x_Transaction
        Return New x_Transaction With {.OrgElementId = 1, .AccountHeadId = SavingHead, .AccountId = accountId, .TransactionDate = #3/1/2026#,
            .TransactionType = type, .TransactionDescriptionId = If(type = Enumerations.eTransactionType.Credit, 101, 102), .EnteredBy = Clerk, .TransactionAmount = amount}
    End Function

    ''' <summary>
    ''' Reads the stored balance, which saving alone never changes. Value fails if the balance is
    ''' null.
    ''' </summary>
    Private Shared Function Balance(ByVal accountId As Integer) As Decimal
        Return b_AccountDalc.RetrieveByKey(accountId).Balance.Value
    End Function

    <Fact>
    Public Sub SavedTransactionsWaitUnpassed()
        ' Saved entries start with PassFlag 0 and leave the balance at 0. The 250 credit goes
        ' through the overload with two extra arguments.
        Dim deposit As Integer? = Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Credit, 500), Nothing)
        Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Credit, 250), 1, 1, Nothing)
        Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 100), Nothing)
        Dim saved As x_Transaction = Transaction.GetTransaction(deposit)
        Assert.Equal(500D, saved.TransactionAmount)
        Assert.Equal(0, saved.PassFlag)
        Assert.True(Transaction.IsAccountHavingTransactions(_first))
        Assert.False(Transaction.IsAccountHavingTransactions(_second))
        ' A model that holds its TransactionId edits that unpassed row.
        saved.TransactionAmount = 550
        ' Saving a model with an existing TransactionId updates that row and returns the same id,
        ' so the count stays at three. An id not in the table throws.
        Assert.Equal(deposit, Transaction.SaveTransaction(saved, Nothing))
        Assert.Equal(3, x_TransactionDalc.Retrieve("1=1").Count)
        saved.TransactionId = 99
        Assert.Equal("Transaction 99 does not exist.", Assert.Throws(Of ApplicationException)(Function() Transaction.SaveTransaction(saved, Nothing)).Message)
        ' Unpassed credits now total 550 + 250 = 800, counting the edited amount. The debit total
        ' is read with the database named explicitly.
        Assert.Equal(800D, Transaction.GetUnPassedTransactionAmount(_first, Enumerations.eTransactionType.Credit))
        Assert.Equal(100D, Transaction.GetUnPassedTransactionAmount(_first, Enumerations.eTransactionType.Debit, "Branch"))
        Assert.Equal(0D, Balance(_first))
        ' An account with transactions can no longer be deleted.
        Assert.Equal("Account can not be deleted", Assert.Throws(Of Exception)(Function() New GeneralAccount().DeleteAccount(_first)).Message)
    End Sub

    <Fact>
    Public Sub QuickTransactionFindsTheAccountByDisplayNumber()
        Dim number As Integer?
        Dim instrumentType As Integer?
        Dim ledger As Integer?
        Dim message As String = Nothing
        ' Quick entry by display number: the account is found from 0012SB000002 and description
        ' 102 makes it a debit. The balance is already −300 when the call returns, so the entry
        ' was passed as well as saved.
        Transaction.SaveTransaction(Nothing, Nothing, "0012SB000002", Nothing, Nothing, 300D, 102, "S1", "cash", Clerk, number, False, Nothing, True, ledger, Nothing, instrumentType, message, False, Nothing)
        Dim saved As x_Transaction = Transaction.GetTransaction(number)
        Assert.Equal(_second, saved.AccountId)
        Assert.Equal(Enumerations.eTransactionType.Debit, CType(saved.TransactionType, Enumerations.eTransactionType))
        Assert.Equal(-300D, Balance(_second))

        ' An unknown display number and a known one looked up in the wrong database both give the
        ' same not-found message.
        Dim missing = Assert.Throws(Of ApplicationException)(Sub() Transaction.SaveTransaction(Nothing, Nothing, "0012SB000009", Nothing, Nothing, 300D, 102, "S1", "cash", Clerk, number, False, Nothing, True, ledger, Nothing, instrumentType, message, False, Nothing))
        Assert.Equal("Account 0012SB000009 does not exist.", missing.Message)
        ' The named branch holds no such account.
        Dim elsewhere = Assert.Throws(Of ApplicationException)(Sub() Transaction.SaveTransaction(Nothing, Nothing, "0012SB000002", Nothing, Nothing, 300D, 102, "S1", "cash", Clerk, number, False, Nothing, True, ledger, Nothing, instrumentType, message, False, "OtherBranch"))
        Assert.Equal("Account 0012SB000002 does not exist.", elsewhere.Message)
    End Sub

    <Fact>
    Public Sub TransferWritesBothLegsAndPostingPassesTheBatch()
        Dim contra As Integer?
        ' A transfer saves a debit on the first account and a credit on the second. The contra id
        ' comes back ByRef; that leg carries the remarks, and its BatchNumber is the main entry's
        ' id.
        Dim main As Integer? = Transaction.SaveTransaferTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 200), SavingHead, _second, Enumerations.eTransactionType.Credit, 101, "from Asha", contra, Nothing, Nothing)
        Dim contraLeg As x_Transaction = Transaction.GetTransaction(contra)
        Assert.Equal(_second, contraLeg.AccountId)
        Assert.Equal("from Asha", contraLeg.Remarks)
        Assert.Equal(main, contraLeg.BatchNumber)

        ' Posting the batch passes both legs under the officer, moving −200 and +200.
        Transaction.PostBatchTransaction(main, 1, #3/1/2026#, Officer, Nothing, Nothing)
        Assert.Equal(-200D, Balance(_first))
        Assert.Equal(200D, Balance(_second))
        Assert.Equal(Officer, Transaction.GetTransaction(contra).PassedBy)

        ' Passed at once.
        Dim passedContra As Integer?
        ' This overload passes at once: 50 going back from the second account leaves −150 and 150.
        Transaction.SaveTransaferTransaction(Entry(_second, Enumerations.eTransactionType.Debit, 50), SavingHead, _first, Enumerations.eTransactionType.Credit, 101, Nothing, True, passedContra, Nothing, Nothing, Nothing, Nothing)
        Assert.Equal(-150D, Balance(_first))
        Assert.Equal(150D, Balance(_second))
        ' An unknown destination account makes the transfer throw.
        Assert.Equal("Account 99 does not exist.", Assert.Throws(Of ApplicationException)(Function() Transaction.SaveTransaferTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 1), SavingHead, 99, 0, 101, Nothing, passedContra, Nothing, Nothing)).Message)
    End Sub

    <Fact>
    Public Sub PassingMovesTheBalanceOnce()
        Dim deposit As Integer? = Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Credit, 500), Nothing)
        Dim withdrawal As Integer? = Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 120.3D), Nothing)
        ' Whole-number amounts outnumber the fractional one; it still moves the balance exactly.
        Transaction.SaveTransaction(Entry(_second, Enumerations.eTransactionType.Credit, 40), Nothing)
        ' The user who entered a transaction is refused as its passer. The officer then passes
        ' both entries: 500 − 120.30 = 379.70.
        Assert.Equal("Same user can not pass transaction.", Assert.Throws(Of ApplicationException)(Sub() Transaction.PassTransaction(deposit, Clerk, Nothing)).Message)
        Transaction.PassTransaction(deposit, Officer, Nothing)
        Transaction.PassTransaction(withdrawal, Officer, Nothing)
        Assert.Equal(379.7D, Balance(_first))
        ' Passed credits drop out of the unpassed total. Passing twice, or passing an unknown id,
        ' throws and leaves the balance as it was.
        Assert.Equal(0D, Transaction.GetUnPassedTransactionAmount(_first, Enumerations.eTransactionType.Credit))
        Assert.Throws(Of ApplicationException)(Sub() Transaction.PassTransaction(deposit, Officer, Nothing))
        Assert.Throws(Of ApplicationException)(Sub() Transaction.PassTransaction(999, Officer, Nothing))
        Assert.Equal(379.7D, Balance(_first))
    End Sub

    <Fact>
    Public Sub UnpassedTransactionsAndBatchesCanBeDeleted()
        Dim contra As Integer?
        Dim transfer As Integer? = Transaction.SaveTransaferTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 200), SavingHead, _second, 0, 101, Nothing, contra, Nothing, Nothing)
        ' Deleting either entry of a transfer deletes both.
        Transaction.DeleteTransaction(contra, Clerk)
        ' The main entry is gone after its contra is deleted.
        Assert.Null(Transaction.GetTransaction(transfer))

        Dim batch As Integer? = Transaction.SaveTransaferTransaction(Entry(_first, Enumerations.eTransactionType.Debit, 70), SavingHead, _second, 0, 101, Nothing, contra, Nothing, Nothing)
        ' The batch delete runs inside a rolled-back transaction, so the contra still exists
        ' afterwards. The real delete that follows clears the second account entirely.
        RolledBack(Sub(tx) Transaction.DeleteBatchTransaction(batch, Clerk, tx))
        Assert.NotNull(Transaction.GetTransaction(contra))
        Transaction.DeleteBatchTransaction(batch, Clerk)
        Assert.False(Transaction.IsAccountHavingTransactions(_second))

        Dim passed As Integer? = Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Credit, 10), Nothing)
        Transaction.PassTransaction(passed, Officer, Nothing)
        ' A passed entry cannot be deleted, and it remains in place.
        Assert.Throws(Of ApplicationException)(Sub() Transaction.DeleteTransaction(passed, Clerk, Nothing))
        Assert.NotNull(Transaction.GetTransaction(passed))
    End Sub

    <Fact>
    Public Sub DeletingWithTheUserLevelCheck()
        ' The clerk enters four credits of 10, 20, 30 and 40, and user 9 enters one of 50.
        Dim entries As Integer?() = Enumerable.Range(1, 4).Select(Function(i) Transaction.SaveTransaction(Entry(_first, Enumerations.eTransactionType.Credit, 10 * i), Nothing)).ToArray()
        Dim peer As x_Transaction = Entry(_first, Enumerations.eTransactionType.Credit, 50)
        peer.EnteredBy = 9
        Dim peers As Integer? = Transaction.SaveTransaction(peer, Nothing)
        ' Levels compare as numbers: the clerk's 2 is below the officer's 10.
        b_CodeDalc.Insert(New b_Code With {.CodeId = 52, .MainCode = "UL", .SubCode = "10", .Description = "Officer"})
        b_CodeDalc.Insert(New b_Code With {.CodeId = 54, .MainCode = "UL", .SubCode = "2", .Description = "Clerk"})

        ' Without the check, and with no delete mode, the transaction is deleted.
        Assert.True(Transaction.DeleteTransaction(False, 52, 1, entries(0), Officer))
        Assert.True(Transaction.DeleteTransaction(True, 52, 1, entries(1), Officer))
        Assert.Null(Transaction.GetTransaction(entries(0)))
        Assert.Null(Transaction.GetTransaction(entries(1)))
        ' Setting TRANSACTION_DELETE_MODE to 1 brings the level check into effect for the deletes
        ' that follow.
        g_BankVariablesDalc.Insert(New g_BankVariables With {.Name = "TRANSACTION_DELETE_MODE", .Value = "1"})
        ' No active user below the officer's level.
        Assert.False(Transaction.DeleteTransaction(True, 52, 1, entries(2), Officer))
        Assert.NotNull(Transaction.GetTransaction(entries(2)))

        ' The clerk gets level 54 (subcode 2) and user 9 level 52 (subcode 10), both active in org
        ' element 1. With these rows, the officer may delete the clerk's entry.
        a_UserDalc.Insert(New a_User With {.UserId = Clerk, .Level = 54, .Status = 1, .OrgElementId = 1})
        a_UserDalc.Insert(New a_User With {.UserId = 9, .Level = 52, .Status = 1, .OrgElementId = 1})
        Assert.True(Transaction.DeleteTransaction(True, 52, 1, entries(2), Officer))
        Assert.Null(Transaction.GetTransaction(entries(2)))
        ' The entry of a user of the same level, and the user's own entry, are left in place.
        Assert.False(Transaction.DeleteTransaction(True, 52, 1, peers, Officer))
        Assert.NotNull(Transaction.GetTransaction(peers))
        Assert.False(Transaction.DeleteTransaction(True, 52, 1, entries(3), Clerk))
        Assert.NotNull(Transaction.GetTransaction(entries(3)))
    End Sub

    <Fact>
    Public Sub AnyWhereTransactionIsPassedInBothBranches()
        ' The other branch (org element 2) keeps the account; the head office config names its database.
        b_ApplicationConfigDalc.Insert(New b_ApplicationConfig With {.OrgElementId = 2, .ConnectionStringName = "OtherBranch"})
        Using connection As DbConnection = New Database("OtherBranch").CreateConnection()
            connection.Open()
            Dim tx As DbTransaction = connection.BeginTransaction()
            ' The account exists only in OtherBranch, committed there with balance 100 before the
            ' pass.
            b_AccountDalc.Insert(New b_Account With {.AccountId = 40, .AccountHeadId = SavingHead, .OrgElementId = 2, .Balance = 100}, tx)
            tx.Commit()
        End Using
        ' TransactionType 0 here raises the balance: passing adds 60, giving 160.
        x_TransactionAnyWhereDalc.Insert(New x_TransactionAnyWhere With {.TransactionAnyWhereId = 5, .OrgElementId = 2, .AccountHeadId = SavingHead, .AccountId = 40,
            .TransactionDate = #3/1/2026#, .TransactionType = 0, .TransactionDescriptionId = 101, .TransactionAmount = 60, .PassFlag = 0})

        ' Passing sets PassFlag 1 on the request in this database and posts a transaction in the
        ' other branch with the second remarks.
        Transaction.PassAnyWhereTransaction(5, 1, Officer, "ours", "theirs", "Branch")
        Assert.Equal(1, x_TransactionAnyWhereDalc.RetrieveByKey(5).PassFlag)
        Dim posted As x_Transaction = x_TransactionDalc.Retrieve("AccountId = 40", "OtherBranch").Single()
        Assert.Equal("theirs", posted.Remarks)
        Assert.Equal(160D, b_AccountDalc.Retrieve("AccountId = 40", "OtherBranch").Single().Balance)

        ' Passing it again fails on our side and rolls back the other branch too.
        Assert.Throws(Of ApplicationException)(Function() Transaction.PassAnyWhereTransaction(5, 1, Officer, "ours", "theirs", "Branch"))
        ' The other side still holds just one posted transaction.
        Assert.Single(x_TransactionDalc.Retrieve("AccountId = 40", "OtherBranch"))
        ' Without the config row the other branch's database cannot be found, and passing fails
        ' with that message.
        b_ApplicationConfigDalc.Delete("1=1")
        Assert.Equal("Other branch connection string name not found.", Assert.Throws(Of ApplicationException)(Function() Transaction.PassAnyWhereTransaction(5, 1, Officer, "ours", "theirs", "Branch")).Message)
    End Sub

    <Fact>
    Public Sub DescriptionsAreReadByAccountTypeAndDirection()
        ' Only type 78 descriptions count here. One direction narrows the list to one, both
        ' directions give both, and a description id narrows it to 101.
        Assert.Equal(2, Transaction.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit).Count)
        Assert.Equal("Cheque Withdrawal", Transaction.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit, Enumerations.eTransactionType.Debit).Single().Description)
        Assert.Equal(2, Transaction.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit, Enumerations.eTransactionType.Credit, Enumerations.eTransactionType.Debit).Count)
        Assert.Equal(101, Transaction.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit, Enumerations.eTransactionType.Credit, Enumerations.eTransactionType.Debit, Enumerations.eTransactionDescription.Deposit_78_0).Single().TransactionDescriptionId)
    End Sub
End Class
