Imports Pelravia.Bank.RetailBanking

''' <summary>
''' Each test takes one account kind through open, reload, modify, reload and delete. It checks the
''' values read back, the b_ModificationLog rows that ModifyAccount writes, and the child rows left
''' after deleting. The kinds that wrap a SavingAccount are built by passing a filled saving account
''' to their constructor.
''' </summary>
Public Class AccountKindTests
    Inherits TestDatabase

    ''' <summary>
    ''' Single throws when a column was logged zero times or more than once, so every caller also
    ''' proves that a modification logs each changed column exactly once.
    ''' </summary>
    Private Shared Function Logged(ByVal accountId As Integer, ByVal column As String) As b_ModificationLog
        Return b_ModificationLogDalc.Retrieve(String.Format("AccountId = {0} and ColumnName = '{1}'", accountId, column)).Single()
    End Function

    <Fact>
    Public Sub StandardAccountWithJointHolders()
        Dim joint As StandardAccount = Fill(New StandardAccount)
        ' Choosing the Joint category makes opening depend on JointDetails, so the first attempt
        ' must fail with the joint message before any joint exists.
        joint.AccountDetails.CategoryCode = Enumerations.eCategoryCode.Joint
        Assert.Equal("Joint Account Detail is required.", Assert.Throws(Of Exception)(Function() joint.OpenNewAccount()).Message)
        ' One joint with its own address is enough for the second attempt to succeed. The new
        ' account id is then read from AccountDetails, which OpenNewAccount fills.
        joint.JointDetails.Add(New JointWrapper With {.Address = Address("Joint Street")})
        joint.OpenNewAccount()
        Dim accountId As Integer = joint.AccountDetails.AccountId

        Dim loaded As New StandardAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal("Joint Street", loaded.JointDetails.Single().Address.AddressLine1)
        ' A single ModifyAccount covers three kinds of change at once: an edited existing joint
        ' address, a newly added joint and a changed client name field.
        loaded.JointDetails(0).Address.AddressLine1 = "New Joint Street"
        loaded.JointDetails.Add(New JointWrapper With {.Address = Address("Second Joint")})
        loaded.Client.Name2 = "K"
        loaded.ModifyAccount()
        Dim modified As New StandardAccount
        modified.GetAccountDetails(accountId)
        ' The array comparison relies on joints being read back in the order they were added.
        Assert.Equal({"New Joint Street", "Second Joint"}, modified.JointDetails.Select(Function(j) j.Address.AddressLine1).ToArray())
        Assert.Equal("K", Logged(accountId, "Name2").NewValue)
        ' The joint's changed address, and the added joint with its address.
        Dim log As List(Of b_ModificationLog) = b_ModificationLogDalc.Retrieve(String.Format("AccountId = {0}", accountId))
        ' The edited address is logged with its old value. The added address and the added joint's
        ' JointId are logged with OldValue Nothing, and the JointId entry is matched against the
        ' id from the reloaded account.
        Assert.Contains(log, Function(l) l.TableName = "b_Address" AndAlso l.OldValue = "Joint Street" AndAlso l.NewValue = "New Joint Street")
        Assert.Contains(log, Function(l) l.TableName = "b_Address" AndAlso l.OldValue Is Nothing AndAlso l.NewValue = "Second Joint")
        Assert.Contains(log, Function(l) l.TableName = "b_Joint" AndAlso l.ColumnName = "JointId" AndAlso l.OldValue Is Nothing AndAlso l.NewValue = CStr(modified.JointDetails(1).JointId))

        ' DeleteJoint removes one joint by id and leaves the account, so one joint row remains.
        ' DeleteAccount then removes that row along with the account. This kind passes Nothing as
        ' a second argument to DeleteAccount.
        StandardAccount.DeleteJoint(modified.JointDetails(1).JointId)
        Assert.Equal(1L, Rows("b_Joint", accountId))
        modified.DeleteAccount(accountId, Nothing)
        Assert.Equal(0L, Rows("b_Joint", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub

    <Fact>
    Public Sub SavingAccountWithNominees()
        Dim saving As SavingAccount = Fill(New SavingAccount)
        saving.Nominees.Add(New NomineeWrapper With {.Address = Address("Nominee Nagar")})
        saving.OpenNewAccount()
        Dim accountId As Integer = saving.AccountDetails.AccountId

        Dim loaded As New SavingAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal("Nominee Nagar", loaded.Nominees.Single().Address.AddressLine1)
        loaded.Nominees(0).Address.AddressLine1 = "Nominee Colony"
        loaded.Nominees.Add(New NomineeWrapper With {.Address = Address("Second Nominee")})
        ' The category change is logged as the text "3", as the Logged check below shows.
        loaded.AccountDetails.CategoryCode = 3
        loaded.ModifyAccount()
        Dim modified As New SavingAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal({"Nominee Colony", "Second Nominee"}, modified.Nominees.Select(Function(n) n.Address.AddressLine1).ToArray())
        Assert.Equal("3", Logged(accountId, "CategoryCode").NewValue)

        ' chequeBookId starts at -1 so the test can see whether IsChequeBookIssued writes back
        ' through it. A book with no PassedBy gives False and leaves -1, while book 71 with
        ' PassedBy set gives True and hands back 71.
        Dim chequeBookId As Integer = -1
        x_ChequeBookDalc.Insert(New x_ChequeBook With {.ChequeBookId = 70, .AccountId = accountId})
        Assert.False(SavingAccount.IsChequeBookIssued(accountId, chequeBookId))
        Assert.Equal(-1, chequeBookId)
        x_ChequeBookDalc.Insert(New x_ChequeBook With {.ChequeBookId = 71, .AccountId = accountId, .PassedBy = Officer})
        Assert.True(SavingAccount.IsChequeBookIssued(accountId, chequeBookId))
        Assert.Equal(71, chequeBookId)
        ' With a third argument, an empty string still finds the passed book, while "OtherBranch"
        ' finds none.
        Assert.True(SavingAccount.IsChequeBookIssued(accountId, chequeBookId, ""))
        Assert.False(SavingAccount.IsChequeBookIssued(accountId, chequeBookId, "OtherBranch"))

        ' As with joints, deleting one nominee keeps the other, and deleting the account removes
        ' the rest.
        SavingAccount.DeleteNominee(modified.Nominees(1).NomineeId)
        Assert.Equal(1L, Rows("b_Nominee", accountId))
        modified.DeleteAccount(accountId)
        Assert.Equal(0L, Rows("b_Nominee", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub

    <Fact>
    Public Sub CallDepositAccountKeepsItsDeposit()
        ' Validation stops at the first missing field. With no amount the amount message comes
        ' first; once amount and period are set, the interest rate message follows. For this kind
        ' OpenNewAccount, ModifyAccount and DeleteAccount all return True on success.
        Dim callDeposit As New CallDepositAccount(Fill(New SavingAccount))
        Assert.Equal("Deposit Amount is required.", Assert.Throws(Of Exception)(Function() callDeposit.OpenNewAccount()).Message)
        callDeposit.Fd.DepositAmount = 25000
        callDeposit.Fd.DepositPeriod = 3
        Assert.Equal("Interest Rate is required.", Assert.Throws(Of Exception)(Function() callDeposit.OpenNewAccount()).Message)
        callDeposit.Fd.InterestRate = 4.5D
        Assert.True(callDeposit.OpenNewAccount())
        Dim accountId As Integer = callDeposit.AccountDetails.AccountId

        Dim loaded As New CallDepositAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal(25000D, loaded.Fd.DepositAmount)
        loaded.Fd.DepositAmount = 30000
        loaded.Client.Name1 = "Asha Devi"
        Assert.True(loaded.ModifyAccount())
        Dim modified As New CallDepositAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal(30000D, modified.Fd.DepositAmount)
        Assert.Equal("Asha Devi", Logged(accountId, "Name1").NewValue)

        ' Deleting the account also removes its d_Fd row.
        Assert.True(modified.DeleteAccount(accountId))
        Assert.Equal(0L, Rows("d_Fd", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub

    ''' <summary>
    ''' Fills every field the fixed deposit requires, with figures that agree: 100000 at rate 7 for
    ''' 12 months matures at 107000, and the maturity date is one year after the deposit date.
    ''' </summary>
    Private Shared Sub FillDeposit(ByVal fd As d_Fd)
        fd.DepositSchemeId = 4
        fd.DepositDate = #1/5/2026#
        fd.DepositPeriod = 12
        fd.DepositAmount = 100000
        fd.InterestRate = 7
        fd.MaturityDate = #1/5/2027#
        fd.MaturityAmount = 107000
    End Sub

    <Fact>
    Public Sub FdAccountNamesEachMissingDepositField()
        Dim fixedDeposit As New FdAccount(Fill(New SavingAccount))
        Dim required As New Dictionary(Of String, Action(Of d_Fd)) From {
            {"Deposit Scheme", Sub(f) f.DepositSchemeId = Nothing}, {"Effective Date", Sub(f) f.DepositDate = Nothing},
            {"Deposit Period", Sub(f) f.DepositPeriod = Nothing}, {"Deposit Amount", Sub(f) f.DepositAmount = Nothing},
            {"Interest Rate", Sub(f) f.InterestRate = Nothing}, {"Maturity Date", Sub(f) f.MaturityDate = Nothing},
            {"Maturity Amount", Sub(f) f.MaturityAmount = Nothing}}
        ' All fields are refilled before each entry clears one of them, so exactly one field is
        ' missing each time. Each message then proves the check for that field alone, and its key
        ' must prefix the message.
        For Each field In required
            FillDeposit(fixedDeposit.Fd)
            field.Value.Invoke(fixedDeposit.Fd)
            Assert.Equal(field.Key & " is required.", Assert.Throws(Of Exception)(Function() fixedDeposit.OpenNewAccount()).Message)
        Next
        ' With no d_Fd at all, a different message is raised. After all these failures no account
        ' row exists, which shows validation runs before anything is written.
        fixedDeposit.Fd = Nothing
        Assert.Equal("FD Detail is required.", Assert.Throws(Of Exception)(Function() fixedDeposit.OpenNewAccount()).Message)
        Assert.Empty(b_AccountDalc.Retrieve("1=1"))

        ' A fresh d_Fd is needed because Fd was just set to Nothing.
        fixedDeposit.Fd = New d_Fd
        FillDeposit(fixedDeposit.Fd)
        fixedDeposit.OpenNewAccount()
        Dim accountId As Integer = fixedDeposit.AccountDetails.AccountId
        Dim loaded As New FdAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal(107000D, loaded.Fd.MaturityAmount)
        loaded.Fd.MaturityAmount = 107500
        loaded.AccountDetails.AccountStatusCode = 8
        loaded.Client.Pan = "FDPAN"
        loaded.ModifyAccount()
        Dim modified As New FdAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal(107500D, modified.Fd.MaturityAmount)
        Assert.Equal("FDPAN", Logged(accountId, "Pan").NewValue)
        ' The maturity change is logged under table d_Fd, with the old and new amounts as text:
        ' 107000 and 107500.
        Dim maturity As b_ModificationLog = Logged(accountId, "MaturityAmount")
        Assert.Equal({"d_Fd", "107000", "107500"}, {maturity.TableName, maturity.OldValue, maturity.NewValue})
        modified.DeleteAccount(accountId)
        Assert.Equal(0L, Rows("d_Fd", accountId))
    End Sub

    <Fact>
    Public Sub RdAccountKeepsItsInstalments()
        Dim recurring As New RdAccount(Fill(New SavingAccount))
        With recurring.Rd
            .SchemeCodeId = 5
            .DepositPeriod = 24
            .InstallmentAmount = 1000
            .InterestRate = 6.5D
            .MaturityDate = #1/5/2028#
            .MaturityAmount = 25700
        End With
        ' Every recurring-deposit field except the frequency is set, so the frequency message is
        ' the one expected.
        Assert.Equal("Installment Frequency is required.", Assert.Throws(Of Exception)(Function() recurring.OpenNewAccount()).Message)
        recurring.Rd.InstallmentFreeqency = 71
        recurring.OpenNewAccount()
        Dim accountId As Integer = recurring.AccountDetails.AccountId

        Dim loaded As New RdAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal(1000D, loaded.Rd.InstallmentAmount)
        loaded.Rd.InstallmentAmount = 1500
        loaded.Client.Name3 = "Pillai"
        loaded.ModifyAccount()
        Dim modified As New RdAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal(1500D, modified.Rd.InstallmentAmount)
        Assert.Equal("Pillai", Logged(accountId, "Name3").NewValue)
        modified.DeleteAccount(accountId)
        Assert.Equal(0L, Rows("d_Rd", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub

    <Fact>
    Public Sub InvestmentAccountIsStoredWithoutScheme()
        Dim investment As New InvestmentAccount(Fill(New SavingAccount))
        investment.Fd.DepositSchemeId = 4
        investment.Fd.DepositPeriod = 12
        investment.Fd.DepositAmount = 500000
        ' Unlike the fixed deposit, this kind is opened without deposit or maturity dates; here
        ' only the interest rate is demanded.
        Assert.Equal("Interest Rate is required.", Assert.Throws(Of Exception)(Function() investment.OpenNewAccount()).Message)
        investment.Fd.InterestRate = 8
        investment.Fd.MaturityAmount = 540000
        investment.OpenNewAccount()
        Dim accountId As Integer = investment.AccountDetails.AccountId

        Dim loaded As New InvestmentAccount
        loaded.GetAccountDetails(accountId)
        ' Scheme 4 was set before opening, yet the reloaded deposit has no scheme, so this kind
        ' stores its d_Fd without the scheme id.
        Assert.Null(loaded.Fd.DepositSchemeId)
        Assert.Equal(500000D, loaded.Fd.DepositAmount)
        loaded.Fd.InterestRate = 8.25D
        loaded.AccountDetails.CategoryCode = 5
        ' ModifyAccount is handed the transaction that RolledBack supplies. The category still
        ' reads 1 afterwards, so nothing written through that transaction persisted.
        RolledBack(Sub(tx) loaded.ModifyAccount(tx))
        Assert.Equal(1, b_AccountDalc.RetrieveByKey(accountId).CategoryCode)
        loaded.ModifyAccount()
        Dim modified As New InvestmentAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal(8.25D, modified.Fd.InterestRate)
        Assert.Equal("5", Logged(accountId, "CategoryCode").NewValue)
        modified.DeleteAccount(accountId)
        Assert.Equal(0L, Rows("d_Fd", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub

    <Fact>
    Public Sub AgentAccountWithGuarantors()
        Dim agent As New AgentAccount(Fill(New SavingAccount))
        agent.AgentGuarantorList.Add(New AgentGuarantorWrapper With {.Address = Address("Guarantor Gali")})
        agent.OpenNewAccount()
        Dim accountId As Integer = agent.AccountDetails.AccountId
        ' Opening creates the agent row and fills AgentId. Guarantors are counted by that AgentId
        ' rather than by the account id in the checks below.
        Assert.NotNull(agent.Agent.AgentId)

        Dim loaded As New AgentAccount
        loaded.GetAccountDetails(accountId)
        Assert.Equal(agent.Agent.AgentId, loaded.Agent.AgentId)
        Assert.Equal("Guarantor Gali", loaded.AgentGuarantorList.Single().Address.AddressLine1)
        loaded.AgentGuarantorList(0).Address.AddressLine1 = "Guarantor Marg"
        loaded.AgentGuarantorList.Add(New AgentGuarantorWrapper With {.Address = Address("Second Guarantor")})
        loaded.Client.Name2 = "R"
        loaded.ModifyAccount()
        Dim modified As New AgentAccount
        modified.GetAccountDetails(accountId)
        Assert.Equal({"Guarantor Marg", "Second Guarantor"}, modified.AgentGuarantorList.Select(Function(g) g.Address.AddressLine1).ToArray())
        Assert.Equal("R", Logged(accountId, "Name2").NewValue)

        AgentAccount.DeleteGuarantor(modified.AgentGuarantorList(1).AgentGuarantorId)
        Assert.Single(b_AgentGuarantorDalc.Retrieve(String.Format("AgentId = {0}", agent.Agent.AgentId)))
        modified.DeleteAccount(accountId)
        Assert.Empty(b_AgentGuarantorDalc.Retrieve(String.Format("AgentId = {0}", agent.Agent.AgentId)))
        ' The b_Agent row goes with the account, as do all of its guarantors.
        Assert.Equal(0L, Rows("b_Agent", accountId))
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
    End Sub
End Class
