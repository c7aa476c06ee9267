Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports Pelravia.Bank.Model

Partial Public Class SqlStoredProcedureExecutor

    ''' <summary>Interest Debit of a loan account (eTransactionDescription.Interest_Debit_81_1).</summary>
    Private Const LoanInterestDebit As Integer = 605

    ''' <summary>
    ''' EMI and repayment chart. Reducing (124): EMI = P·r/(1−(1+r)^−n), interest on the falling
    ''' balance; Flat (125): interest on the whole amount, spread evenly. With saveEMIChart the
    ''' chart replaces the account's c_RepaymentSchedule rows.
    ''' </summary>
    Public Shared Function pr_c_LoanRepayment(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal emiCalculationMethod As Integer?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal expiryDate As Date?, ByVal installmentFrequency As Short?, ByVal interestCompoundingFrequency As Short?, ByVal firstInstallmentDate As Date?, ByVal amount As Decimal?, ByVal installmentAmount As Decimal?, ByVal interestRate As Decimal?, ByVal sanctionedDate As Date?, ByVal periodInMonths As Decimal?, ByVal userId As Integer?, ByVal saveEMIChart As Boolean?, ByVal effectiveDate As Date?, ByRef emi As Decimal?, ByRef principalInstallment As Decimal?, ByRef interestInstallment As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        returnValue = 0
        ' MonthsPer gives 0 for an unknown or missing frequency, and the next check treats that
        ' like a missing argument.
        Dim monthsPerInstallment As Integer = MonthsPer(installmentFrequency)
        If monthsPerInstallment = 0 OrElse Not amount.HasValue OrElse Not interestRate.HasValue OrElse Not periodInMonths.HasValue Then
            errorMessage = "Amount, interest rate, period and installment frequency are required."
            Return Nothing
        End If
        ' The instalment count is the period divided by the months per instalment, rounded by CInt
        ' to the nearest whole number (ties to even) and never below 1. For example, 12 months
        ' paid monthly gives 12, 10 months paid quarterly gives 3, and 6 months paid yearly gives
        ' 0.5, which rounds to 0 and is raised to 1.
        Dim count As Integer = Math.Max(1, CInt(periodInMonths.Value / monthsPerInstallment))
        ' Turns the yearly percent into a rate per instalment: 12 percent paid quarterly gives
        ' 0.12 × 3 / 12 = 0.03.
        Dim rate As Double = interestRate.Value / 100 * monthsPerInstallment / 12
        Dim installment As Decimal
        Dim flatInterest As Decimal
        If emiCalculationMethod = 125 Then
            ' The whole period's interest is split evenly over the instalments. For example,
            ' 100000 at 12 percent over 12 monthly instalments gives 100000 × 0.12 × 12 / 12 / 12
            ' = 1000 of interest each time, and an instalment of 8333.33 + 1000 = 9333.33.
            flatInterest = Math.Round(amount.Value * interestRate.Value / 100 * periodInMonths.Value / 12 / count, 2)
            installment = Math.Round(amount.Value / count, 2) + flatInterest
        ElseIf emiCalculationMethod = 124 Then
            ' For the same loan reducing, r = 0.01 and EMI = 1000 / (1 − 1.01^−12) = 8884.88. A
            ' zero rate would divide by zero here, so the amount is just split by the count.
            installment = CDec(Math.Round(If(rate = 0, amount.Value / count, amount.Value * rate / (1 - Math.Pow(1 + rate, -count))), 2))
        Else
            ' Any method other than 124 or 125, Nothing included, stops here with no chart.
            errorMessage = String.Format("EMI calculation method {0} is not known.", emiCalculationMethod)
            Return Nothing
        End If

        ' The save loop below reads these columns by position, 0 to 4, so their order must stay as
        ' it is.
        Dim chart As New DataTable("EMIChart")
        chart.Columns.Add("Install.No.", GetType(Integer))
        chart.Columns.Add("Expected Date", GetType(String))
        chart.Columns.Add("EMI", GetType(Decimal))
        chart.Columns.Add("Expected Balance", GetType(Decimal))
        chart.Columns.Add("Expected Int Amuont", GetType(Decimal))
        Dim balance As Decimal = amount.Value
        ' The first due date is firstInstallmentDate. Failing that, it is one period after the
        ' sanctioned date, falling back to effectiveDate and then to today.
        Dim dueDate As Date = If(firstInstallmentDate, If(sanctionedDate, If(effectiveDate, Date.Today)).AddMonths(monthsPerInstallment))
        For number As Integer = 1 To count
            ' Flat rows all carry the same interest. Reducing rows take interest on the balance
            ' still owed: in the 8884.88 example, row 1 has 1000 interest and 7884.88 principal,
            ' and leaves 92115.12.
            Dim interest As Decimal = If(emiCalculationMethod = 125, flatInterest, Math.Round(balance * CDec(rate), 2))
            ' The last row takes whatever balance remains, so the balance ends at exactly 0 and
            ' absorbs the rounding. Its EMI cell can therefore differ slightly from emi. Math.Min
            ' keeps earlier rows from taking the balance below zero.
            Dim principal As Decimal = If(number = count, balance, Math.Min(balance, installment - interest))
            balance -= principal
            ' The date is stored as MM-dd-yyyy text, the same pattern ParseExact reads back when
            ' the chart is saved, so the two must change together.
            chart.Rows.Add(number, dueDate.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture), principal + interest, balance, interest)
            ' principalInstallment and interestInstallment describe the first instalment only.
            If number = 1 Then
                principalInstallment = principal
                interestInstallment = interest
            End If
            dueDate = dueDate.AddMonths(monthsPerInstallment)
        Next
        ' emi is the computed instalment, not the last row's adjusted figure.
        emi = installment

        ' A saveEMIChart of Nothing counts as False, and the chart is then only returned.
        If saveEMIChart Then
            InTransaction(transaction, Nothing,
                Sub(tx)
                    ' The account's old rows are removed first, on the same tx as the inserts, so
                    ' the new chart replaces the old one instead of adding to it.
                    Scalar(tx, "delete from c_RepaymentSchedule where AccountId = @p0", accountId)
                    For Each row As DataRow In chart.Rows
                        ' TotalInstallments is the count on every row, and CreatedOn takes
                        ' effectiveDate, not the clock.
                        c_RepaymentScheduleDalc.Insert(New c_RepaymentSchedule With {.AccountId = accountId, .CurrentInstallmentNumber = row(0), .TotalInstallments = count,
                            .ExpectedDate = Date.ParseExact(CStr(row(1)), "MM-dd-yyyy", CultureInfo.InvariantCulture), .EMI = row(2), .ExpectedBalance = row(3),
                            .ExpectedInterestAmount = row(4), .InterestRate = interestRate, .CreatedBy = userId, .CreatedOn = effectiveDate}, tx)
                    Next
                End Sub)
        End If
        Dim result As New DataSet
        result.Tables.Add(chart)
        Return result
    End Function

    ''' <summary>Loan interest by daily product, with the penal rate after expiry; a row per account.</summary>
    Public Shared Function pr_c_LoanInterestCalculation(ByRef returnValue As Integer, ByVal startDate As Date?, ByVal endDate As Date?, ByVal accountHeadId As Integer?, ByVal receivablePrinciple As Integer?, ByVal userId As Integer?, ByVal accountId As Integer?, ByVal interestFlag As Boolean?, ByVal calculateInterestUnposted As Boolean?, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        returnValue = 0
        ' Delegates with no transaction, no branch filter and withLimit False, so penal interest
        ' is due only after expiry. The other flags and ids given here are not passed on.
        Return InterestProducts(Nothing, startDate, endDate, accountHeadId, Nothing, accountId, False, interestRate, interestAmount, penalInterestAmount, totalInterestAmount, errorMessage)
    End Function

    ''' <summary>Cash credit / overdraft interest by daily product, with penal interest on the debit balance above the sanctioned limit.</summary>
    Public Shared Function pr_c_CCIntProductCalculationWithLimit(ByRef returnValue As Integer, ByVal startDate As Date?, ByVal endDate As Date?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal calculateUnpostedInterest As Boolean?, ByVal interestFlag As Boolean?, ByVal userId As Integer?, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        returnValue = 0
        ' Same as loan interest, except withLimit is True: penal interest falls on the debit
        ' balance above LoanAmount, whatever the expiry date.
        Return InterestProducts(Nothing, startDate, endDate, accountHeadId, Nothing, accountId, True, interestRate, interestAmount, penalInterestAmount, totalInterestAmount, errorMessage)
    End Function

    ''' <summary>Posts each loan account's interest for the period as a passed interest debit; returns what it posted.</summary>
    Public Shared Function pr_c_LoanInterestPosting(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountHeadId As Integer?, ByVal orgElementId As Integer?, ByVal fromDate As Date?, ByVal toDate As Date?, ByVal passOfficer As Integer?, ByVal isInTransaction As Boolean?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        returnValue = 0
        Dim posted As DataSet = Nothing
        ' posted and refusal are locals because a VB lambda cannot use a ByRef parameter such as
        ' errorMessage; refusal is copied out once the work is done.
        Dim refusal As String = Nothing
        InTransaction(transaction, Nothing,
            Sub(tx)
                Dim rate, interest, penal, total As Decimal?
                ' accountId is Nothing, so every account of the head and branch is calculated, on
                ' the same tx that the postings use.
                posted = InterestProducts(tx, fromDate, toDate, accountHeadId, orgElementId, Nothing, False, rate, interest, penal, total, refusal)
                ' If any account lacks an interest history, nothing is posted, and the partial
                ' table comes back without a TransactionId column.
                If refusal IsNot Nothing Then Return
                posted.Tables(0).Columns.Add("TransactionId", GetType(Integer))
                For Each row As DataRow In posted.Tables(0).Rows
                    ' An account with no interest posts nothing, and its row keeps a DBNull
                    ' TransactionId.
                    If CDec(row("TotalInterestAmount")) <= 0 Then Continue For
                    ' TransactionType 1 is the debit side, so Pass below lowers the account's
                    ' Balance by the interest. The entry is saved with PassFlag 0 because Pass
                    ' both sets the flag and moves the balance. passOfficer is recorded as both
                    ' the entering and the passing officer.
                    Dim id As Integer = Save(tx, New x_Transaction With {.OrgElementId = orgElementId, .AccountHeadId = accountHeadId, .AccountId = row("AccountId"),
                        .TransactionDate = toDate, .TransactionType = 1, .TransactionDescriptionId = LoanInterestDebit, .PassFlag = 0, .EnteredBy = passOfficer,
                        .TransactionAmount = row("TotalInterestAmount"), .Remarks = String.Format("Interest {0:dd-MM-yyyy} to {1:dd-MM-yyyy}", fromDate, toDate)})
                    Pass(tx, id, passOfficer)
                    row("TransactionId") = id
                Next
            End Sub)
        errorMessage = refusal
        Return posted
    End Function

    ''' <summary>Sets one instalment's amount and recomputes the expected balances from it on; returns the account's schedule.</summary>
    Public Shared Function pr_c_UpdateRepayment(ByRef returnValue As Integer, ByVal repaymentScheduleId As Integer?, ByVal amount As Decimal?, ByVal userId As Integer?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        returnValue = 0
        Dim changed As c_RepaymentSchedule = c_RepaymentScheduleDalc.RetrieveByKey(repaymentScheduleId)
        ' A missing amount gets the same message as a missing row.
        If changed Is Nothing OrElse Not amount.HasValue Then
            errorMessage = String.Format("Repayment schedule {0} does not exist.", repaymentScheduleId)
            Return Nothing
        End If
        ' The rows are ordered by instalment number, so at and at − 1 are the changed row and the
        ' row before it.
        Dim schedule As List(Of c_RepaymentSchedule) = c_RepaymentScheduleDalc.Retrieve("AccountId = @p0 order by CurrentInstallmentNumber", Nothing, {changed.AccountId})
        Dim at As Integer = schedule.FindIndex(Function(s) s.RepaymentScheduleId = repaymentScheduleId)
        ' This is the balance before the changed row: the previous row's expected balance, or for
        ' the first row, its own expected balance plus its principal (EMI − interest). These
        ' values must be present, because .Value on Nothing throws.
        Dim balance As Decimal = If(at = 0, changed.ExpectedBalance.Value + changed.EMI.Value - changed.ExpectedInterestAmount.Value, schedule(at - 1).ExpectedBalance.Value)
        InTransaction(Nothing, Nothing,
            Sub(tx)
                For i As Integer = at To schedule.Count - 1
                    ' Only the changed row takes the new amount. Later rows keep their EMI and
                    ' interest, and no interest amount is recomputed.
                    If i = at Then schedule(i).EMI = amount
                    ' Principal is EMI minus interest, with missing interest taken as 0. For
                    ' example, from 92115.12, a new EMI of 10000 with 921.15 interest pays 9078.85
                    ' and leaves 83036.27, which then feeds the next row.
                    balance -= schedule(i).EMI.Value - If(schedule(i).ExpectedInterestAmount, 0)
                    schedule(i).ExpectedBalance = balance
                    ' Update by key writes every property that is not Nothing, so each later row
                    ' is rewritten whole.
                    c_RepaymentScheduleDalc.Update(schedule(i), tx)
                Next
            End Sub)
        Dim result As New DataSet
        ' The returned table holds the full schedule, including rows before the change.
        result.Tables.Add(c_RepaymentScheduleDalc.ToDataTable(schedule))
        Return result
    End Function

    Private Shared Function MonthsPer(ByVal frequency As Short?) As Integer
        Select Case frequency
            ' Frequency codes map to months per instalment: 71 to 1, 72 to 3, 73 to 6 and 74 to
            ' 12.
            Case 71 : Return 1
            Case 72 : Return 3
            Case 73 : Return 6
            Case 74 : Return 12
        End Select
        ' Any other code, or Nothing, gives 0, which pr_c_LoanRepayment refuses.
        Return 0
    End Function

    ''' <summary>
    ''' Daily product of each account's outstanding debit balance from passed transactions, from
    ''' startDate to endDate: days × balance × rate / 36500 at the c_LoanInterestHistory rate of the
    ''' day. Penal interest at PenalInterestRateAfterExpiry falls on the whole balance after the
    ''' loan's ExpiryDate, or with a limit, on the part above the sanctioned LoanAmount.
    ''' </summary>
    Private Shared Function InterestProducts(ByVal transaction As DbTransaction, ByVal startDate As Date?, ByVal endDate As Date?, ByVal accountHeadId As Integer?, ByVal orgElementId As Integer?, ByVal accountId As Integer?, ByVal withLimit As Boolean, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?, ByRef errorMessage As String) As DataSet
        Dim result As New DataTable("Interest")
        For Each column As String In {"AccountId", "Products", "InterestRate", "InterestAmount", "PenalInterestAmount", "TotalInterestAmount"}
            result.Columns.Add(column, If(column = "AccountId", GetType(Integer), GetType(Decimal)))
        Next
        ' totals(2) declares three slots, 0 to 2: interest, penal, and their sum.
        Dim totals(2) As Decimal
        Dim lastRate As Decimal? = Nothing
        Dim refusal As String = Nothing
        InTransaction(transaction, Nothing,
            Sub(tx)
                ' A filter that is Nothing matches every row. The left join keeps accounts with no
                ' c_Loan row: their null expiry means no penal interest after expiry, and their
                ' limit of 0 makes the whole debit balance penal when a limit applies.
                Dim accounts As DataTable = Table(tx, "select a.AccountId, l.ExpiryDate, l.LoanAmount from b_Account a left join c_Loan l on l.AccountId = a.AccountId where (@p0 is null or a.AccountId = @p0) and (@p1 is null or a.AccountHeadId = @p1) and (@p2 is null or a.OrgElementId = @p2)", accountId, accountHeadId, orgElementId)
                For Each account As DataRow In accounts.Rows
                    Dim id As Integer = CInt(account("AccountId"))
                    Dim rates As DataTable = Table(tx, "select FromDate, ToDate, InterestRate, PenalInterestRateAfterExpiry from c_LoanInterestHistory where AccountId = @p0", id)
                    If rates.Rows.Count = 0 Then
                        ' Return leaves the whole account loop, so later accounts get no row, and
                        ' the totals cover only the accounts before this one.
                        refusal = String.Format("Interest History does not exists for account {0}.", id)
                        Return
                    End If
                    ' Passed entries from before startDate are read too, so the first day's
                    ' balance includes earlier history; entries after endDate are left out.
                    Dim entries As DataTable = Table(tx, "select TransactionDate, TransactionType, TransactionAmount from x_Transaction where AccountId = @p0 and PassFlag = 1 and TransactionDate <= @p1", id, endDate)
                    Dim expiry As Date? = DbValue(Of Date)(account("ExpiryDate"))
                    Dim limit As Decimal = If(DbValue(Of Decimal)(account("LoanAmount")), 0D)
                    Dim products As Decimal = 0, interest As Decimal = 0, penal As Decimal = 0
                    Dim rate As Decimal = 0
                    ' startDate and endDate must have values. An end before the start gives zeros
                    ' for every account.
                    Dim day As Date = startDate.Value.Date
                    While day <= endDate.Value.Date
                        Dim balance As Decimal = 0
                        For Each entry As DataRow In entries.Rows
                            ' The balance is rebuilt from all the entries for each day. Type 1
                            ' counts as a debit (minus), and any other type as a credit.
                            If DbValue(Of Date)(entry("TransactionDate")).Value.Date <= day Then balance += CDec(entry("TransactionAmount")) * If(CInt(entry("TransactionType")) = 1, -1, 1)
                        Next
                        ' Interest runs only on a debit balance; a credit balance counts as 0.
                        Dim outstanding As Decimal = Math.Max(0, -balance)
                        ' The first history row whose range holds the day applies, and a null
                        ' FromDate or ToDate leaves that end open. If ranges overlap, the row that
                        ' comes first in the table wins.
                        Dim applicable As DataRow = rates.Select().FirstOrDefault(Function(r) DbValue(Of Date)(r("FromDate")).GetValueOrDefault(Date.MinValue) <= day AndAlso DbValue(Of Date)(r("ToDate")).GetValueOrDefault(Date.MaxValue) >= day)
                        ' On a day no row covers, no interest accrues, but the day's balance still
                        ' adds to products and rate keeps its earlier value.
                        If applicable IsNot Nothing Then
                            rate = CDec(applicable("InterestRate"))
                            Dim penalRate As Decimal = If(DbValue(Of Decimal)(applicable("PenalInterestRateAfterExpiry")), 0D)
                            ' With a limit, the base is the part above LoanAmount: 60000 owed on a
                            ' 50000 limit gives 10000. Otherwise it is the whole balance, and only
                            ' on days strictly after ExpiryDate.
                            Dim penalBase As Decimal = If(withLimit, Math.Max(0, outstanding - limit), If(expiry.HasValue AndAlso day > expiry.Value, outstanding, 0))
                            ' Rate percent over 365 days per day: 10000 owed at 12 gives 10000 ×
                            ' 12 / 36500 = 3.2877 a day, about 98.63 over 30 days.
                            interest += outstanding * rate / 36500
                            penal += penalBase * penalRate / 36500
                        End If
                        products += outstanding
                        day = day.AddDays(1)
                    End While
                    ' Rounded once, after the whole period, so the daily fractions add up before
                    ' any rounding.
                    interest = Math.Round(interest, 2)
                    penal = Math.Round(penal, 2)
                    ' The row's InterestRate is the rate of the last day a history row covered.
                    result.Rows.Add(id, products, rate, interest, penal, interest + penal)
                    ' interestRate ends up as the last account's rate, while the three amounts are
                    ' sums over all accounts.
                    lastRate = rate
                    totals(0) += interest
                    totals(1) += penal
                    totals(2) += interest + penal
                Next
            End Sub)
        ' The outputs are written even after a refusal, and then hold what was summed before it.
        errorMessage = refusal
        interestRate = lastRate
        interestAmount = totals(0)
        penalInterestAmount = totals(1)
        totalInterestAmount = totals(2)
        Dim dataSet As New DataSet
        dataSet.Tables.Add(result)
        Return dataSet
    End Function

End Class
