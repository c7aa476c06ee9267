Imports Pelravia.Bank.RetailBanking

''' <summary>
''' Covers GeneralAccount and the shared BaseAccount checks: opening, numbering, passing, closing,
''' locking, required fields and the delete rule.
''' </summary>
Public Class GeneralAccountTests
    Inherits TestDatabase

    ''' <summary>
    ''' A fresh object is loaded each time, so every check reads stored state rather than the object
    ''' that made the change.
    ''' </summary>
    Private Shared Function Load(ByVal accountId As Integer) As GeneralAccount
        Dim account As New GeneralAccount
        account.GetAccountDetails(accountId)
        Return account
    End Function

    <Fact>
    Public Sub OpenLoadModifyAndDeleteAccount()
        Dim opened As GeneralAccount = NewGeneralAccount()
        opened.SpecialInstructions.Add(New b_SpecialInstruction With {.InstructionDescription = "Call before paying"})
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId

        ' A second account of the same client keeps the client row.
        Dim second As GeneralAccount = NewGeneralAccount()
        ' Giving the second account the first one's ClientId and AddressId makes opening reuse
        ' that client, so only one client row exists.
        second.AccountDetails.ClientId = opened.AccountDetails.ClientId
        second.Client.AddressId = opened.Client.AddressId
        second.OpenNewAccount()
        Assert.Equal(opened.AccountDetails.ClientId, second.AccountDetails.ClientId)
        Assert.Single(b_ClientDalc.Retrieve("1=1"))

        Dim account As GeneralAccount = Load(accountId)
        Assert.Equal("Asha", account.Client.Name1)
        Assert.Equal("1 Main Road", account.Client.Address.AddressLine1)
        ' Instruction numbers start at 1, and opening also writes exactly one b_Interest row for
        ' the account.
        Assert.Equal(1, account.SpecialInstructions.Single().InstructionNumber)
        Assert.Single(b_InterestDalc.Retrieve(String.Format("AccountId={0}", accountId)))

        account.Client.Name1 = "Asha Devi"
        account.AccountDetails.CategoryCode = 3
        ' LastModifiedOn, set before ModifyAccount, becomes the TransactionDate of the log rows.
        account.AccountDetails.LastModifiedBy = Clerk
        account.AccountDetails.LastModifiedOn = #2/3/2026#
        account.ModifyAccount()
        Dim log As List(Of b_ModificationLog) = b_ModificationLogDalc.Retrieve(String.Format("AccountId={0}", accountId))
        Dim name As b_ModificationLog = log.Single(Function(l) l.ColumnName = "Name1")
        Assert.Equal("b_Client", name.TableName)
        Assert.Equal("Asha", name.OldValue)
        Assert.Equal("Asha Devi", name.NewValue)
        Assert.Equal(#2/3/2026#, name.TransactionDate.Value)
        Assert.Contains(log, Function(l) l.ColumnName = "CategoryCode" AndAlso l.NewValue = "3")
        ' Only changed columns are logged; Name3 was left as it was, so it has no row.
        Assert.DoesNotContain(log, Function(l) l.ColumnName = "Name3")
        Assert.Equal("Asha Devi", Load(accountId).Client.Name1)

        ' Deleting through the original object also removes the account's special instructions and
        ' its modification log.
        opened.DeleteAccount(accountId)
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
        Assert.Empty(b_SpecialInstructionDalc.Retrieve(String.Format("AccountId={0}", accountId)))
        Assert.Empty(b_ModificationLogDalc.Retrieve(String.Format("AccountId={0}", accountId)))
    End Sub

    <Fact>
    Public Sub AccountNumbersFollowOnUnderTheHeadAndOrgElement()
        Dim first As GeneralAccount = NewGeneralAccount()
        first.OpenNewAccount()
        Dim second As GeneralAccount = NewGeneralAccount("Bina")
        second.OpenNewAccount()
        ' Numbers count from 1 under the same head and org element, and the display form pads them
        ' to six digits after a prefix. GetMaxAccountNumber gives 3 once 1 and 2 are used.
        Assert.Equal(1, first.AccountDetails.AccountNumber)
        Assert.Equal("0012SB000001", first.AccountDetails.AccountNumberForDisplay)
        Assert.Equal("0012SB000002", second.AccountDetails.AccountNumberForDisplay)
        Assert.Equal(3, BaseAccount.GetMaxAccountNumber(SavingHead, 1))

        Dim headOffice As GeneralAccount = NewGeneralAccount("Chitra")
        ' With OrgElementId 0 the prefix becomes XXXX, and numbering starts again at 1 under it.
        headOffice.AccountDetails.OrgElementId = 0
        headOffice.OpenNewAccount()
        Assert.Equal("XXXXSB000001", headOffice.AccountDetails.AccountNumberForDisplay)
    End Sub

    <Fact>
    Public Sub PassingNewAndModifiedAccounts()
        Dim opened As GeneralAccount = NewGeneralAccount()
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Assert.Single(opened.GetUnPassedAccounts(SavingHead))
        ' CheckSameUserPassingAccount throws for Clerk but not for Officer on this new, unpassed
        ' account.
        Assert.Throws(Of Exception)(Sub() BaseAccount.CheckSameUserPassingAccount(accountId, Clerk))
        BaseAccount.CheckSameUserPassingAccount(accountId, Officer)

        Dim account As GeneralAccount = Load(accountId)
        ' Passing sets SuccessFlag to 3 and PassedBy, and it removes the account from the unpassed
        ' list.
        account.PassAccount(Officer)
        Dim passed As b_Account = b_AccountDalc.RetrieveByKey(accountId)
        Assert.Equal(3, passed.SuccessFlag)
        Assert.Equal(Officer, passed.PassedBy)
        Assert.Empty(account.GetUnPassedAccounts(SavingHead))

        account = Load(accountId)
        account.Client.Name3 = "Iyer"
        ' A modification after passing sets SuccessFlag back to 2, and CheckAccountModified then
        ' refuses until the change is passed.
        account.ModifyAccount()
        Assert.Equal(2, b_AccountDalc.RetrieveByKey(accountId).SuccessFlag)
        Assert.Equal("Account already modified, first pass it", Assert.Throws(Of Exception)(Sub() BaseAccount.CheckAccountModified(accountId)).Message)

        ' Rejecting leaves the change unpassed.
        Load(accountId).PassAccount(Officer, False)
        Assert.Equal(2, b_AccountDalc.RetrieveByKey(accountId).SuccessFlag)
        Assert.All(b_ModificationLogDalc.Retrieve(String.Format("AccountId={0}", accountId)), Sub(l) Assert.Null(l.PassedBy))

        ' Passing with True accepts the change: SuccessFlag returns to 3, CheckAccountModified no
        ' longer throws, and every log row is marked accepted and passed by the officer.
        Load(accountId).PassAccount(Officer, True)
        Assert.Equal(3, b_AccountDalc.RetrieveByKey(accountId).SuccessFlag)
        BaseAccount.CheckAccountModified(accountId)
        Dim log As List(Of b_ModificationLog) = b_ModificationLogDalc.Retrieve(String.Format("AccountId={0}", accountId))
        Assert.Contains(log, Function(l) l.ColumnName = "Name3" AndAlso l.NewValue = "Iyer")
        Assert.All(log, Sub(l)
                            Assert.True(l.AcceptRejectFlag)
                            Assert.Equal(Officer, l.PassedBy)
                        End Sub)
    End Sub

    <Fact>
    Public Sub ClosedAccountIsNotOpenForModification()
        Dim opened As GeneralAccount = NewGeneralAccount()
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Assert.True(BaseAccount.IsAccountStatusOpenForAccountModification(accountId))
        Assert.False(BaseAccount.IsAccountClosed(accountId))

        BaseAccount.CloseAccount(accountId)
        Assert.True(BaseAccount.IsAccountClosed(accountId))
        Assert.Equal("Asha", Load(accountId).Client.Name1)
        ' Once the account is closed, the status check throws instead of returning False, with a
        ' message that begins with a space. The account still loads, but ModifyAccount throws.
        Dim refused = Assert.Throws(Of ApplicationException)(Function() BaseAccount.IsAccountStatusOpenForAccountModification(accountId))
        Assert.Equal(" Cannot modify, Account Status is 'Close'", refused.Message)
        Assert.Throws(Of ApplicationException)(Sub() Load(accountId).ModifyAccount())
    End Sub

    <Fact>
    Public Sub LockedAccountIsRefusedToAnotherUser()
        Dim opened As GeneralAccount = NewGeneralAccount()
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Dim message As String = Nothing
        Assert.False(BaseAccount.isAccountLocked(accountId, 1, message))

        BaseAccount.LockAccount(accountId, Clerk, 1, "Modification")
        ' The same user may take the same lock twice. Another user's attempt is refused, and the
        ' message names the purpose the lock is held for.
        BaseAccount.LockAccount(accountId, Clerk, 1, "Modification")
        Dim refused = Assert.Throws(Of ApplicationException)(Sub() BaseAccount.LockAccount(accountId, Officer, 1, "Closing"))
        Assert.Contains("Modification", refused.Message)
        Assert.True(BaseAccount.isAccountLocked(accountId, 1, message))
        ' The ByRef message reports which user holds the lock and for what.
        Assert.Equal(String.Format("Account is locked by user {0} for Modification.", Clerk), message)

        BaseAccount.UnlockAccount(accountId, Clerk, 1)
        Assert.False(BaseAccount.isAccountLocked(accountId, 1, message))
        ' Once the lock is released, another user can take it.
        BaseAccount.LockAccount(accountId, Officer, 1, "Closing")
        Assert.True(BaseAccount.isAccountLocked(accountId, 1, message))
    End Sub

    <Fact>
    Public Sub OpeningChecksRequiredFieldsAndTheAccountNumber()
        Dim noHead As GeneralAccount = NewGeneralAccount()
        ' Each missing required field raises its own message, and nothing is written.
        noHead.AccountDetails.AccountHeadId = Nothing
        Assert.Equal("AccountHead ID is required.", Assert.Throws(Of Exception)(Function() noHead.OpenNewAccount()).Message)
        Dim noName As GeneralAccount = NewGeneralAccount()
        noName.Client.Name1 = Nothing
        Assert.Equal("First Name is required.", Assert.Throws(Of Exception)(Function() noName.OpenNewAccount()).Message)
        ' A firm's name in Title stands in for Name1.
        noName.Client.Title = "Rao Traders"
        noName.OpenNewAccount()
        Dim noAddress As GeneralAccount = NewGeneralAccount()
        ' An empty string counts as missing for the address line, not only Nothing.
        noAddress.Client.Address.AddressLine1 = ""
        Assert.Equal("Address1 is required.", Assert.Throws(Of Exception)(Function() noAddress.OpenNewAccount()).Message)

        Dim duplicate As GeneralAccount = NewGeneralAccount("Bina")
        duplicate.AccountDetails.AccountNumber = 1
        ' An account number already in use is refused. Only the account opened through Title and
        ' its client remain, so every failed open wrote neither an account row nor a client row.
        Assert.Equal("Account Number '1' already exists.", Assert.Throws(Of Exception)(Function() duplicate.OpenNewAccount()).Message)
        Assert.Single(b_AccountDalc.Retrieve("1=1"))
        Assert.Single(b_ClientDalc.Retrieve("1=1"))
    End Sub

    <Fact>
    Public Sub PassedAccountCannotBeDeleted()
        Dim opened As GeneralAccount = NewGeneralAccount()
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Load(accountId).PassAccount(Officer)
        ' Once passed, an account refuses deletion, and its row stays.
        Assert.Equal("Account can not be deleted, it is passed", Assert.Throws(Of Exception)(Function() opened.DeleteAccount(accountId)).Message)
        Assert.NotNull(b_AccountDalc.RetrieveByKey(accountId))
    End Sub
End Class
