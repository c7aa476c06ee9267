Imports Pelravia.Bank.RetailBanking

''' <summary>
''' Each test builds loans on the fresh databases from TestDatabase, plus one loan scheme and two
''' fixed deposits made in the constructor. Liens, the weighted average rate and the compounding
''' frequency all read these rows.
''' </summary>
Public Class LoanAccountTests
    Inherits TestDatabase

    ''' <summary>
    ''' These are the account ids of the two deposits the constructor creates. The lien tests pledge
    ''' them and then check their status codes and LienNotation.
    ''' </summary>
    Private ReadOnly _deposit As Integer = 50
    Private ReadOnly _secondDeposit As Integer = 51

    Public Sub New()
        ' Scheme 1 is the LoanSchemeId of every loan from NewLoan. Its compounding frequency 72 is
        ' what GetInterestCompoundingFrequency(1) returns.
        p_SchemeDetailsDalc.Insert(New p_SchemeDetails With {.SchemeId = 1, .InterestCompoundingFrequencyId = 72})
        ' Each row is id, deposit amount and rate: 100000 at 6 and 50000 at 9. Weighted by amount,
        ' these give (100000 × 6 + 50000 × 9) / 150000 = 7.
        For Each deposit As Object() In {New Object() {_deposit, 100000D, 6D}, New Object() {_secondDeposit, 50000D, 9D}}
            ' Both deposits start Open (status 8), with display numbers built from their ids.
            ' Passing a loan that pledges the first must move it to 13 while the second stays 8.
            b_AccountDalc.Insert(New b_Account With {.AccountId = deposit(0), .AccountHeadId = SavingHead, .AccountNumberForDisplay = "0012FD0000" & deposit(0), .AccountStatusCode = 8, .SuccessFlag = 3})
            ' LienNotation starts False so the tests can see it turned on and back off.
            d_FdDalc.Insert(New d_Fd With {.AccountId = deposit(0), .DepositAmount = deposit(1), .InterestRate = deposit(2), .LienNotation = False})
        Next
    End Sub

    ''' <summary>
    ''' Builds a loan ready to open under the given head: 100000 over 12 months at 12, with the
    ''' first instalment due 2/1/2026. The instalment 8884.88 equals the reducing EMI at 1% a month,
    ''' 100000 × 0.01 × 1.01^12 / (1.01^12 − 1). The penal rate of 2 is what the rate lookups add
    ''' after the 12/31/2026 expiry.
    ''' </summary>
    Private Shared Function NewLoan(Optional ByVal head As Integer = LoanHead) As LoanAccount
        Dim account As LoanAccount = Fill(New LoanAccount, "Kiran", head)
        With account
            .Loan = New c_Loan With {.LoanSchemeId = 1, .ApplicationDate = #12/20/2025#, .ApprovalDate = #1/1/2026#, .LoanPeriod = 12, .ExpiryDate = #12/31/2026#,
                .LoanAmount = 100000, .DisbursementAmount = 100000, .InstallmentAmount = 8884.88D, .InterestInstallmentAmount = 0, .InstallmentAppliedFrequency = 71,
                .InterestCalculationMethod = 124, .FirstPrincipleDueDate = #2/1/2026#, .CreatedBy = Clerk, .CreatedOn = #1/1/2026#}
            .LoanInterestHistory = New c_LoanInterestHistory With {.FromDate = #1/1/2026#, .InterestRate = 12, .PenalInterestRateAfterExpiry = 2}
        End With
        Return account
    End Function

    ''' <summary>
    ''' Reads a stored loan back through GetAccountDetails, so assertions see what was saved rather
    ''' than the objects that were opened. It throws when the loan has no interest history row.
    ''' </summary>
    Private Shared Function Load(ByVal accountId As Integer) As LoanAccount
        Dim account As New LoanAccount
        account.GetAccountDetails(accountId)
        Return account
    End Function

    <Fact>
    Public Sub TermLoanKeepsItsRecordsAndSchedule()
        Dim opened As LoanAccount = NewLoan()
        With opened
            .SubsidyList.Add(New c_Subsidy)
            Dim guarantor As New GuarantorWrapper With {.Address = Address("4 Guarantor Lane"), .OccupationAddress = Address("Mill Office")}
            .GuarantorList.Add(guarantor)
            .FdLienInfoList.Add(New c_FdLienInfo With {.DepositAccountId = _deposit, .LienAmount = 40000, .IsActive = True})
            .GoldDetailsList.Add(New c_GoldDetails)
            .OtherSecurityList.Add(New c_OtherSecurity)
            .LoanNscDetailList.Add(New c_LoanNscDetail)
            .StockDetailsList.Add(New c_StockDetails)
            .LoanEmployerDetail.EmployerName = "Mill Co"
            .LoanEmployerDetail.Address = Address("Mill Gate")
            .InsuranceList.Add(New InsuranceWrapper With {.Address = Address("Insurer House")})
            .DisbursementScheduleList.Add(New c_DisbursementSchedule)
        End With
        ' Opening saves the loan and every filled child list in one call. It also sets
        ' LienNotation on the pledged deposit at once.
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Assert.True(d_FdDalc.Retrieve(String.Format("AccountId = {0}", _deposit)).Single().LienNotation)

        ' After the reload, each child list holds exactly the one row added before opening. The
        ' repayment schedule has been generated too: 12 rows, a first EMI of 8884.88 and a last
        ' expected balance paid down to 0.
        Dim loan As LoanAccount = Load(accountId)
        Assert.Equal(100000D, loan.Loan.LoanAmount)
        Assert.Equal(12D, loan.LoanInterestHistory.InterestRate)
        Assert.Single(loan.SubsidyList)
        Assert.Equal("Mill Office", loan.GuarantorList.Single().OccupationAddress.AddressLine1)
        Assert.Equal(_deposit, loan.FdLienInfoList.Single().DepositAccountId)
        Assert.Single(loan.GoldDetailsList)
        Assert.Single(loan.OtherSecurityList)
        Assert.Single(loan.LoanNscDetailList)
        Assert.Single(loan.StockDetailsList)
        Assert.Equal("Mill Gate", loan.LoanEmployerDetail.Address.AddressLine1)
        Assert.Equal("Insurer House", loan.InsuranceList.Single().Address.AddressLine1)
        Assert.Single(loan.DisbursementScheduleList)
        Assert.Equal(12, loan.EmiChartList.Rows.Count)
        Assert.Equal(8884.88D, loan.EmiChartList.Rows(0)("EMI"))
        Assert.Equal(0D, loan.EmiChartList.Rows(11)("Expected Balance"))

        ' Doubling the period to 24 makes ModifyAccount rebuild the schedule with 24 rows. The
        ' gold row added here is stored beside the saved one rather than replacing it, giving two.
        loan.Loan.LoanPeriod = 24
        loan.Loan.LastModifiedBy = Clerk
        loan.Loan.LastModifiedOn = #2/1/2026#
        loan.AccountDetails.LastModifiedBy = Clerk
        loan.AccountDetails.LastModifiedOn = #2/1/2026#
        loan.LoanEmployerDetail.EmployerName = "Mill Company"
        loan.GoldDetailsList.Add(New c_GoldDetails)
        loan.ModifyAccount()
        Dim modified As LoanAccount = Load(accountId)
        Assert.Equal(24, modified.EmiChartList.Rows.Count)
        Assert.Equal(2, modified.GoldDetailsList.Count)
        Assert.Equal("Mill Company", modified.LoanEmployerDetail.EmployerName)
        ' The changed LastModifiedOn column shows up in the modification log for this account.
        Assert.Contains(b_ModificationLogDalc.Retrieve(String.Format("AccountId={0}", accountId)), Function(l) l.ColumnName = "LastModifiedOn")

        ' Deleting removes the account row and the rows counted by Rows in each listed child
        ' table. It also removes the lien rows, which are keyed by LoanAccountId rather than
        ' AccountId.
        opened.DeleteAccount(accountId)
        Assert.Null(b_AccountDalc.RetrieveByKey(accountId))
        For Each table As String In {"c_Loan", "c_Subsidy", "c_Guarantor", "c_GoldDetails", "c_Insurance", "c_OtherSecurity", "c_LoanNscDetail", "c_LoanEmployerDetail", "c_DisbursementSchedule", "c_LoanInterestHistory", "c_RepaymentSchedule"}
            Assert.Equal(0L, Rows(table, accountId))
        Next
        Assert.Empty(c_FdLienInfoDalc.Retrieve(String.Format("LoanAccountId = {0}", accountId)))
    End Sub

    <Fact>
    Public Sub RenewalAddsLimitAndHistoryAndHelpersDeleteChildren()
        Dim opened As LoanAccount = NewLoan()
        opened.SubsidyList.Add(New c_Subsidy)
        opened.GuarantorList.Add(New GuarantorWrapper With {.Address = Address("4 Guarantor Lane")})
        opened.GoldDetailsList.Add(New c_GoldDetails)
        opened.OtherSecurityList.Add(New c_OtherSecurity)
        opened.LoanNscDetailList.Add(New c_LoanNscDetail)
        opened.InsuranceList.Add(New InsuranceWrapper With {.Address = Address("Insurer House")})
        opened.DisbursementScheduleList.Add(New c_DisbursementSchedule)
        opened.LoanEmployerDetail.EmployerName = "Mill Co"
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId

        ' The renewal starts from a freshly loaded loan. ModifyAccount(True) with the flag "R"
        ' must write one limit row and one renewal history row.
        Dim renewal As LoanAccount = Load(accountId)
        renewal.Loan.LastModifiedBy = Clerk
        renewal.CCAddLimit.AddExtentionLimitFlag = "R"
        renewal.ModifyAccount(True)
        Assert.Equal("R", c_CCAddLimitDalc.Retrieve(String.Format("AccountId = {0}", accountId)).Single().AddExtentionLimitFlag)
        Assert.Single(c_CCRenewalHistoryDalc.Retrieve(String.Format("AccountId = {0}", accountId)))
        ' The pending limit is loaded back and updated, not added again.
        Dim again As LoanAccount = Load(accountId)
        Assert.NotNull(again.CCAddLimit.CcAddLimitId)
        again.ModifyAccount(True)
        Assert.Single(c_CCAddLimitDalc.Retrieve(String.Format("AccountId = {0}", accountId)))

        Dim loan As LoanAccount = Load(accountId)
        ' The shared Delete helpers need only the child's id, read here from a fresh load. Each
        ' removes its row without going through ModifyAccount.
        LoanAccount.DeleteSubsidy(loan.SubsidyList(0).SubsidyId)
        LoanAccount.DeleteGuarantor(loan.GuarantorList(0).GuarantorId)
        LoanAccount.DeleteGoldDetails(loan.GoldDetailsList(0).GoldDetailsId)
        LoanAccount.DeleteOtherSecurity(loan.OtherSecurityList(0).OtherSecurityDetailsId)
        LoanAccount.DeleteLoanNscDetail(loan.LoanNscDetailList(0).LoanNscDetailId)
        LoanAccount.DeleteInsurance(loan.InsuranceList(0).InsuranceId)
        LoanAccount.DeleteDisbursementSchedule(loan.DisbursementScheduleList(0).DisbursementScheduleId)
        LoanAccount.DeleteLoanEmployerDetail(loan.LoanEmployerDetail.LoanEmployerDetailId)
        Dim emptied As LoanAccount = Load(accountId)
        Assert.Empty(emptied.SubsidyList)
        Assert.Empty(emptied.GuarantorList)
        Assert.Empty(emptied.GoldDetailsList)
        Assert.Empty(emptied.OtherSecurityList)
        Assert.Empty(emptied.LoanNscDetailList)
        Assert.Empty(emptied.InsuranceList)
        Assert.Empty(emptied.DisbursementScheduleList)
        ' Employer detail is a single object, not a list. After its row is deleted, the reload
        ' still yields an object, just with no id.
        Assert.Null(emptied.LoanEmployerDetail.LoanEmployerDetailId)
    End Sub

    <Fact>
    Public Sub FdLiensMarkAndReleaseTheDeposit()
        Dim opened As LoanAccount = NewLoan()
        ' Two liens pledge the same deposit, 40000 and 20000, so that releasing one still leaves
        ' an active lien on it.
        opened.FdLienInfoList.Add(New c_FdLienInfo With {.DepositAccountId = _deposit, .LienAmount = 40000, .IsActive = True})
        opened.FdLienInfoList.Add(New c_FdLienInfo With {.DepositAccountId = _deposit, .LienAmount = 20000, .IsActive = True})
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId

        Dim loan As LoanAccount = Load(accountId)
        ' A lien not yet saved has no id and leaves its deposit as it is.
        Dim unsaved As New List(Of c_FdLienInfo)(loan.FdLienInfoList)
        ' Inserted at the front, this lien moves the two saved liens to indexes 1 and 2 of the
        ' passed list. The second deposit must still read Open (8) afterwards.
        unsaved.Insert(0, New c_FdLienInfo With {.DepositAccountId = _secondDeposit, .LienAmount = 10000, .IsActive = True})
        ' Passing by the officer leaves the loan's SuccessFlag at 3 and marks the pledged deposit
        ' Lien Marked (13).
        loan.PassAccount(Officer, True, unsaved)
        Assert.Equal(3, b_AccountDalc.RetrieveByKey(accountId).SuccessFlag)
        Assert.Equal(13, b_AccountDalc.RetrieveByKey(_deposit).AccountStatusCode)
        Assert.Equal(8, b_AccountDalc.RetrieveByKey(_secondDeposit).AccountStatusCode)
        ' A lien-marked deposit refuses modification. The message names the loan by its display
        ' number.
        Assert.Equal(" Cannot modify, Account Status is 'Lien Marked' (Lien noted - Loan A/c No. '0012TL000001')",
                     Assert.Throws(Of ApplicationException)(Function() BaseAccount.IsAccountStatusOpenForAccountModification(_deposit)).Message)

        ' Releasing one lien while the other stays active keeps the deposit marked.
        loan.FdLienInfo = loan.FdLienInfoList(0)
        loan.FdLienInfo.IsActive = False
        ' The True here goes with releasing a lien while another on the same deposit is still
        ' active. Status 13 and LienNotation stay as they were.
        loan.DeleteFdLienInfo(loan.FdLienInfo.FdLienInfoId, _deposit, True)
        Assert.Equal(13, b_AccountDalc.RetrieveByKey(_deposit).AccountStatusCode)
        Assert.True(d_FdDalc.Retrieve(String.Format("AccountId = {0}", _deposit)).Single().LienNotation)

        loan.FdLienInfo = loan.FdLienInfoList(1)
        loan.FdLienInfo.IsActive = False
        ' False goes with releasing the last active lien. Only then does the deposit return to
        ' Open (8) with LienNotation off, and both lien rows are gone on reload.
        loan.DeleteFdLienInfo(loan.FdLienInfo.FdLienInfoId, _deposit, False)
        Assert.Equal(8, b_AccountDalc.RetrieveByKey(_deposit).AccountStatusCode)
        Assert.False(d_FdDalc.Retrieve(String.Format("AccountId = {0}", _deposit)).Single().LienNotation)
        Assert.Empty(Load(accountId).FdLienInfoList)
    End Sub

    <Fact>
    Public Sub EmiByReducingAndFlatMethods()
        Dim principal, interest As Decimal?
        Dim chart As DataTable = Nothing
        ' Reducing method: 100000 at 12 over 12 instalments gives an EMI of 8884.88. The first
        ' month's interest is 1% of 100000 = 1000, leaving 8884.88 − 1000 = 7884.88 principal. The
        ' chart starts on the first due date, 2/1/2026.
        Dim reducing As Decimal? = LoanAccount.GetEMI(Enumerations.eEMICalculationMethod.Reducing, #12/31/2026#, 71, 0, #2/1/2026#, 100000, 0, 12, #1/1/2026#, 12, #1/1/2026#, principal, interest, Clerk, chart)
        Assert.Equal(8884.88D, reducing.Value)
        Assert.Equal(1000D, interest.Value)
        Assert.Equal(7884.88D, principal.Value)
        Assert.Equal(12, chart.Rows.Count)
        Assert.Equal("02-01-2026", CStr(chart.Rows(0)("Expected Date")))

        ' Flat method with frequency 72 and first due date 4/1/2026: the interest of 12% on 100000
        ' = 12000 spreads over four rows ending 01-01-2027. That gives 3000 interest per
        ' instalment and (100000 + 12000) / 4 = 28000.
        Dim flat As Decimal? = LoanAccount.GetEMI(Enumerations.eEMICalculationMethod.Flat, #12/31/2026#, 72, 0, #4/1/2026#, 100000, 0, 12, #1/1/2026#, 12, Nothing, Nothing, #1/1/2026#, principal, interest, Clerk, chart)
        Assert.Equal(28000D, flat.Value)
        Assert.Equal(3000D, interest.Value)
        Assert.Equal(4, chart.Rows.Count)
        Assert.Equal("01-01-2027", CStr(chart.Rows(3)("Expected Date")))
        ' Frequency 99 with no dates is rejected with an ApplicationException.
        Assert.Throws(Of ApplicationException)(Function() LoanAccount.GetEMI(Enumerations.eEMICalculationMethod.Flat, Nothing, 99, 0, Nothing, 100000, 0, 12, Nothing, 12, Nothing, principal, interest, Clerk, chart))
    End Sub

    <Fact>
    Public Sub InterestAmountAndExpectedBalance()
        ' Simple interest on a 365-day year: 100000 × 12 / 100 × 30 / 365 = 986.30.
        Assert.Equal(986.3D, Math.Round(LoanAccount.GetInterestAmount(30, 100000, 12).Value, 2))
        ' The expected values fit subtracting only the 5000 for Diminishing (95000) and both 5000
        ' and 1000 for FlatOnOutstanding (94000).
        Assert.Equal(95000D, LoanAccount.GetExpectedBalance(Enumerations.eInterestCalculationMethod.Diminishing, 100000, 5000, 1000))
        Assert.Equal(94000D, LoanAccount.GetExpectedBalance(Enumerations.eInterestCalculationMethod.FlatOnOutstanding, 100000, 5000, 1000))
        ' Method None fails inside and comes back wrapped, so the message is read from
        ' InnerException.
        Dim invalid = Assert.Throws(Of ApplicationException)(Function() LoanAccount.GetExpectedBalance(Enumerations.eInterestCalculationMethod.None, 100000, 5000, 1000))
        Assert.Equal("Invalid interest calculation method.", invalid.InnerException.Message)
    End Sub

    ''' <summary>
    ''' Opens a loan with LoanAmount 50000 at the given rate, then saves and passes a debit
    ''' disbursement of the given amount on 1/1/2026. The officer passes what the clerk entered,
    ''' because a user cannot pass their own entry. Interest then runs on the disbursed balance, not
    ''' on LoanAmount.
    ''' </summary>
    Private Function DisbursedLoan(ByVal head As Integer, ByVal amount As Decimal, Optional ByVal rate As Decimal = 12) As Integer
        Dim opened As LoanAccount = NewLoan(head)
        opened.Loan.LoanAmount = 50000
        opened.LoanInterestHistory.InterestRate = rate
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        Dim disbursement As Integer? = Transaction.SaveTransaction(New x_Transaction With {.OrgElementId = 1, .AccountHeadId = head, .AccountId = accountId, .TransactionDate = #1/1/2026#,
            .TransactionType = Enumerations.eTransactionType.Debit, .TransactionDescriptionId = Enumerations.eTransactionDescription.Loan_Disbursment_81_1, .EnteredBy = Clerk, .TransactionAmount = amount}, Nothing)
        Transaction.PassTransaction(disbursement, Officer, Nothing)
        Return accountId
    End Function

    <Fact>
    Public Sub LoanInterestIsTheDailyProductOfTheDebitBalance()
        Dim accountId As Integer = DisbursedLoan(LoanHead, 100000)
        Dim rate, interest, penal, total As Decimal?
        ' From 1/1 to 1/31 is 31 days, so 100000 × 0.12 × 31 / 365 = 1019.18. There is no penal
        ' amount before expiry.
        Dim result As DataSet = LoanAccount.LoanInterestCalculation(#1/1/2026#, #1/31/2026#, LoanHead, Enumerations.eInterestPostingType.RECEIVABLE, Officer, accountId, False, False, rate, interest, penal, total)
        Assert.Equal(1019.18D, interest.Value)
        Assert.Equal(0D, penal.Value)
        Assert.Equal(12D, rate.Value)
        Assert.Equal(1019.18D, result.Tables(0).Rows(0)("InterestAmount"))
        ' The accumulated amount over the same period matches the single calculation.
        Assert.Equal(1019.18D, LoanAccount.GetAccumulatedInterestAmount(#1/1/2026#, #1/31/2026#, LoanHead, Enumerations.eInterestPostingType.RECEIVABLE, Officer, accountId, False, False))
        ' After expiry the penal rate falls on the balance: 2 days at 12 + 2.
        LoanAccount.LoanInterestCalculation(#12/31/2026#, #1/1/2027#, LoanHead, Enumerations.eInterestPostingType.RECEIVABLE, Officer, accountId, False, False, rate, interest, penal, total)
        ' Two days at 12 on 100000 give 100000 × 0.12 × 2 / 365 = 65.75.
        Assert.Equal(65.75D, interest.Value)
        Assert.Equal(5.48D, penal.Value)

        ' With the history rows gone, neither the calculation nor GetAccountDetails can find a
        ' rate, so both throw.
        c_LoanInterestHistoryDalc.Delete(String.Format("AccountId = {0}", accountId))
        Assert.Throws(Of ApplicationException)(Function() LoanAccount.LoanInterestCalculation(#1/1/2026#, #1/31/2026#, LoanHead, Enumerations.eInterestPostingType.RECEIVABLE, Officer, accountId, False, False))
        Assert.Equal("Interest History does not exists.", Assert.Throws(Of ApplicationException)(Sub() Load(accountId)).Message)
    End Sub

    <Fact>
    Public Sub InterestPostingDebitsEachLoanOfTheHead()
        Dim accountId As Integer = DisbursedLoan(LoanHead, 100000)
        Dim sameRate As Integer = DisbursedLoan(LoanHead, 100000)
        Dim fractionalRate As Integer = DisbursedLoan(LoanHead, 60000, 10.75D)
        ' Posting covers every loan under the head for January. Each balance becomes its
        ' disbursement plus its own interest. For example, the third loan gets 60000 × 0.1075 × 31
        ' / 365 = 547.81, giving −60547.81.
        Dim posted As DataSet = LoanAccount.LoanInterestPosting(LoanHead, 1, #1/1/2026#, #1/31/2026#, Officer)
        ' The first result row refers to an interest transaction that is already passed (PassFlag
        ' 1).
        Dim interest As x_Transaction = Transaction.GetTransaction(posted.Tables(0).Rows(0)("TransactionId"))
        Assert.Equal(1019.18D, interest.TransactionAmount)
        Assert.Equal(1, interest.PassFlag)
        ' Each loan gets its own interest; 10.75 is read with its fraction among whole-number rates.
        Assert.Equal(-101019.18D, b_AccountDalc.RetrieveByKey(accountId).Balance)
        Assert.Equal(-101019.18D, b_AccountDalc.RetrieveByKey(sameRate).Balance)
        Assert.Equal(-60547.81D, b_AccountDalc.RetrieveByKey(fractionalRate).Balance)
    End Sub

    <Fact>
    Public Sub CashCreditAboveItsLimitPaysPenalInterest()
        Dim accountId As Integer = DisbursedLoan(CashCreditHead, 60000)
        Dim rate, interest, penal, total As Decimal?
        ' The 60000 disbursement runs above the 50000 LoanAmount set by DisbursedLoan. This
        ' overload returns the rate and amounts through ByRef arguments, while the two calls below
        ' return a DataSet whose first row carries the same total.
        LoanAccount.LoanCCODCalculation(#1/1/2026#, #1/10/2026#, CashCreditHead, accountId, False, True, Officer, rate, interest, penal, total)
        ' 10 days: 60000 at 12 and the 10000 above the 50000 limit at 2.
        Assert.Equal(197.26D, interest.Value)
        ' Worked out: 60000 × 0.12 × 10 / 365 = 197.26 and 10000 × 0.02 × 10 / 365 = 5.48,
        ' together 202.74.
        Assert.Equal(5.48D, penal.Value)
        Assert.Equal(202.74D, total.Value)
        Assert.Equal(202.74D, LoanAccount.LoanCCODCalculation(#1/1/2026#, #1/10/2026#, CashCreditHead, accountId, False, Officer).Tables(0).Rows(0)("TotalInterestAmount"))
        Assert.Equal(202.74D, LoanAccount.LoanCCODCalculation(#1/1/2026#, #1/10/2026#, CashCreditHead, accountId, False, False, Officer).Tables(0).Rows(0)("TotalInterestAmount"))
    End Sub

    <Fact>
    Public Sub UpdatedInstalmentMovesTheLaterBalances()
        Dim opened As LoanAccount = NewLoan()
        opened.OpenNewAccount()
        ' The plain column names (False) expose RepaymentScheduleId and the raw balance and
        ' interest columns that UpdateRepayment works with.
        Dim schedule As DataTable = LoanAccount.GetEmiChartList(opened.AccountDetails.AccountId, False)
        Dim second As DataRow = schedule.Rows(1)
        ' Raising instalment 2 to 20000 sets its balance to the previous balance minus 20000 less
        ' its interest. Every later balance drops by 20000 − 8884.88 = 11115.12, and earlier rows
        ' are untouched.
        Dim updated As DataTable = LoanAccount.UpdateRepayment(second("RepaymentScheduleId"), 20000, Officer).Tables(0)
        Dim expected As Decimal = CDec(schedule.Rows(0)("ExpectedBalance")) - (20000 - CDec(second("ExpectedInterestAmount")))
        Assert.Equal(expected, updated.Rows(1)("ExpectedBalance"))
        Assert.Equal(20000D, updated.Rows(1)("EMI"))
        Assert.Equal(CDec(schedule.Rows(11)("ExpectedBalance")) - (20000 - 8884.88D), updated.Rows(11)("ExpectedBalance"))
        Assert.Equal(schedule.Rows(0)("ExpectedBalance"), updated.Rows(0)("ExpectedBalance"))
        ' An unknown schedule id throws.
        Assert.Throws(Of ApplicationException)(Function() LoanAccount.UpdateRepayment(999, 1, Officer))
    End Sub

    <Fact>
    Public Sub RatesFromDepositsHistoryAndScheme()
        Dim liens As New DataTable
        liens.Columns.Add("DepositAccountId", GetType(Integer))
        liens.Rows.Add(_deposit)
        liens.Rows.Add(_secondDeposit)
        Assert.Equal(7D, LoanAccount.GetWeightedAverageInterestRate(liens))

        ' The current rate is open-ended; the past period's row is entered after it.
        Dim opened As LoanAccount = NewLoan()
        opened.LoanInterestHistory.FromDate = #7/1/2026#
        opened.LoanInterestHistory.InterestRate = 11
        opened.OpenNewAccount()
        Dim accountId As Integer = opened.AccountDetails.AccountId
        ' The past period goes in directly with a closed range. The rates read back are 12 inside
        ' it and 11 from 7/1/2026. On 2/1/2027 the rate is 13, which is 11 plus the penal 2 after
        ' the 12/31/2026 expiry.
        c_LoanInterestHistoryDalc.Insert(New c_LoanInterestHistory With {.AccountId = accountId, .FromDate = #1/1/2026#, .ToDate = #6/30/2026#, .InterestRate = 12})
        Assert.Equal(12D, New LoanAccount().GetApplicableInterestRate(accountId, #3/15/2026#))
        Assert.Equal(11D, New LoanAccount().GetApplicableInterestRate(accountId, #7/1/2026#))
        Assert.Equal(13D, New LoanAccount().GetApplicableInterestRate(accountId, #2/1/2027#))
        Assert.Equal(CShort(72), New LoanAccount().GetInterestCompoundingFrequency(1))
    End Sub

    <Fact>
    Public Sub EmiChartListWithAndWithoutDisplayNames()
        Dim opened As LoanAccount = NewLoan()
        opened.OpenNewAccount()
        ' The default call renames columns for display and returns dates as date values. The
        ' second instalment falls a month after the first, on 3/1/2026.
        Dim named As DataTable = LoanAccount.GetEmiChartList(opened.AccountDetails.AccountId)
        Assert.True(named.Columns.Contains("Install.No."))
        Assert.True(named.Columns.Contains("Expected Int Amuont"))
        Assert.Equal(#3/1/2026#, named.Rows(1)("Expected Date"))
        Dim plain As DataTable = LoanAccount.GetEmiChartList(opened.AccountDetails.AccountId, False)
        Assert.True(plain.Columns.Contains("CurrentInstallmentNumber"))
        Assert.Equal(12, plain.Rows.Count)
    End Sub

    <Fact>
    Public Sub EachMissingLoanFieldNamesItself()
        ' Each entry clears one required loan field. Its key is the name that must appear in the
        ' validation message.
        Dim checks As New Dictionary(Of String, Action(Of c_Loan)) From {
            {"Application Date", Sub(l) l.ApplicationDate = Nothing}, {"Approval Date", Sub(l) l.ApprovalDate = Nothing},
            {"Loan Period", Sub(l) l.LoanPeriod = Nothing}, {"Expiry Date", Sub(l) l.ExpiryDate = Nothing},
            {"Loan Amount", Sub(l) l.LoanAmount = Nothing}, {"Installment Amount", Sub(l) l.InstallmentAmount = Nothing},
            {"Interest Installment Amount", Sub(l) l.InterestInstallmentAmount = Nothing}}
        For Each check In checks
            Dim account As LoanAccount = NewLoan()
            check.Value.Invoke(account.Loan)
            ' Validation throws a plain Exception, and Assert.Throws matches that exact type, not
            ' a subclass.
            Assert.Equal(check.Key & " is required.", Assert.Throws(Of Exception)(Function() account.OpenNewAccount()).Message)
        Next
        Dim noCategory As LoanAccount = NewLoan()
        noCategory.AccountDetails.CategoryCode = Nothing
        Assert.Equal("Category is required.", Assert.Throws(Of Exception)(Function() noCategory.OpenNewAccount()).Message)
        ' No failed opening left a row under the loan head.
        Assert.Empty(b_AccountDalc.Retrieve("AccountHeadId = 2"))
    End Sub
End Class
