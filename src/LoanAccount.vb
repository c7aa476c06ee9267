' Keeps a loan account with its collateral, guarantors, insurance, subsidies, schedules and
' interest history, and stores them as one unit on top of the base account. Opening, modifying and
' deleting each come as a pair: a public wrapper opens a connection and transaction, commits when
' the work succeeds and rolls back on any error, and an overload does the work inside a
' transaction the caller supplies, so it can join larger operations. Saving runs validation first,
' then the base account, then the loan-specific rows. For term loans it then asks a stored
' procedure to build and store the repayment schedule. The shared functions that wrap stored
' procedures (EMI preview, interest calculation, posting, repayment update) turn a returned error
' message or return code into an ApplicationException.
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Bank.Model
Imports System.Data.Common
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Text

Public Class LoanAccount
    Inherits StandardAccount

#Region "Properties"
    ''' <summary>
    ''' The loan row itself. Both save paths write it, and GetAccountDetails replaces it with the
    ''' first stored loan row for the account.
    ''' </summary>
    Private _loan As New c_Loan
    ''' <summary>
    ''' Pending credit-limit addition or extension. Only the renewal paths write it, and
    ''' GetAccountDetails loads one only while its PassedBy is still null.
    ''' </summary>
    Private _ccAddLimit As New c_CCAddLimit
    ''' <summary>
    ''' Renewal history row. It is written next to CCAddLimit only when the limit flag is "R" on a
    ''' modifying renewal.
    ''' </summary>
    Private _ccRenewalHistory As New c_CCRenewalHistory
    ''' <summary>
    ''' Repayment chart for display. GetAccountDetails fills it from the stored repayment schedule,
    ''' with column names changed for display.
    ''' </summary>
    Private _emiChartList As New DataTable
    Private _disbursementScheduleList As New List(Of c_DisbursementSchedule)
    ''' <summary>
    ''' This is the only field here that stays unset at construction. SaveEmiChart assigns a new
    ''' object to it for each chart row before inserting that row.
    ''' </summary>
    Private _repaymentSchedule As c_RepaymentSchedule
    ''' <summary>
    ''' Current interest history row. Its InterestRate feeds the repayment schedule, and
    ''' OpenNewAccount inserts it only when a rate is present.
    ''' </summary>
    Private _loanInterestHistory As New c_LoanInterestHistory
    Private _insuranceList As New List(Of InsuranceWrapper)
    Private _subsidyList As New List(Of c_Subsidy)
    Private _guarantorList As New List(Of GuarantorWrapper)
    Private _fdLienInfoList As New List(Of c_FdLienInfo)
    ''' <summary>
    ''' A single lien used by DeleteFdLienInfo. It is separate from FdLienInfoList, which the save
    ''' paths walk.
    ''' </summary>
    Private _fdLienInfo As New c_FdLienInfo
    Private _goldDetailsList As New List(Of c_GoldDetails)
    Private _otherSecurityList As New List(Of c_OtherSecurity)
    Private _stockDetailsList As New List(Of c_StockDetails)
    Private _loanNscDetailList As New List(Of c_LoanNscDetail)
    ''' <summary>
    ''' Employer details. The insert paths treat an empty EmployerName as no employer and skip both
    ''' the address and the detail insert.
    ''' </summary>
    Private _loanEmployerDetail As New LoanEmployerWrapper

    ''' <summary>
    ''' Each property below hands out its field directly, with no copy or check. Callers edit the
    ''' same objects and lists that the save methods later write.
    ''' </summary>
    Public Property Loan() As c_Loan
        Get
            Return _loan
        End Get
        Set(ByVal value As c_Loan)
            _loan = value
        End Set
    End Property
    Public Property CCAddLimit() As c_CCAddLimit
        Get
            Return _ccAddLimit
        End Get
        Set(ByVal value As c_CCAddLimit)
            _ccAddLimit = value
        End Set
    End Property

    Public Property CCRenewalHistory() As c_CCRenewalHistory
        Get
            Return _ccRenewalHistory
        End Get
        Set(ByVal value As c_CCRenewalHistory)
            _ccRenewalHistory = value
        End Set
    End Property
    Public Property EmiChartList() As DataTable
        Get
            Return _emiChartList
        End Get
        Set(ByVal value As DataTable)
            _emiChartList = value
        End Set
    End Property

    Public Property DisbursementScheduleList() As List(Of c_DisbursementSchedule)
        Get
            Return _disbursementScheduleList
        End Get
        Set(ByVal Value As List(Of c_DisbursementSchedule))
            _disbursementScheduleList = Value
        End Set
    End Property

    Public Property RepaymentSchedule() As c_RepaymentSchedule
        Get
            Return _repaymentSchedule
        End Get
        Set(ByVal value As c_RepaymentSchedule)
            _repaymentSchedule = value
        End Set
    End Property

    Public Property LoanInterestHistory() As c_LoanInterestHistory
        Get
            Return _loanInterestHistory
        End Get
        Set(ByVal value As c_LoanInterestHistory)
            _loanInterestHistory = value
        End Set
    End Property

    Public Property InsuranceList() As List(Of InsuranceWrapper)
        Get
            Return _insuranceList
        End Get
        Set(ByVal value As List(Of InsuranceWrapper))
            _insuranceList = value
        End Set
    End Property

    Public Property SubsidyList() As List(Of c_Subsidy)
        Get
            Return _subsidyList
        End Get
        Set(ByVal value As List(Of c_Subsidy))
            _subsidyList = value
        End Set
    End Property

    Public Property GuarantorList() As List(Of GuarantorWrapper)
        Get
            Return _guarantorList
        End Get
        Set(ByVal value As List(Of GuarantorWrapper))
            _guarantorList = value
        End Set
    End Property

    Public Property FdLienInfoList() As List(Of c_FdLienInfo)
        Get
            Return _fdLienInfoList
        End Get
        Set(ByVal value As List(Of c_FdLienInfo))
            _fdLienInfoList = value
        End Set
    End Property

    Public Property FdLienInfo() As c_FdLienInfo
        Get
            Return _fdLienInfo
        End Get
        Set(ByVal value As c_FdLienInfo)
            _fdLienInfo = value
        End Set
    End Property

    Public Property GoldDetailsList() As List(Of c_GoldDetails)
        Get
            Return _goldDetailsList
        End Get
        Set(ByVal value As List(Of c_GoldDetails))
            _goldDetailsList = value
        End Set
    End Property

    Public Property OtherSecurityList() As List(Of c_OtherSecurity)
        Get
            Return _otherSecurityList
        End Get
        Set(ByVal value As List(Of c_OtherSecurity))
            _otherSecurityList = value
        End Set
    End Property

    Public Property StockDetailsList() As List(Of c_StockDetails)
        Get
            Return _stockDetailsList
        End Get
        Set(ByVal value As List(Of c_StockDetails))
            _stockDetailsList = value
        End Set
    End Property

    Public Property LoanNscDetailList() As List(Of c_LoanNscDetail)
        Get
            Return _loanNscDetailList
        End Get
        Set(ByVal value As List(Of c_LoanNscDetail))
            _loanNscDetailList = value
        End Set
    End Property

    Public Property LoanEmployerDetail() As LoanEmployerWrapper
        Get
            Return _loanEmployerDetail
        End Get
        Set(ByVal value As LoanEmployerWrapper)
            _loanEmployerDetail = value
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs the whole modification on one new connection and transaction. If the work overload
    ''' throws, every write it made is rolled back before the exception is rethrown; otherwise all
    ''' of them commit together.
    ''' </summary>
    Public Function ModifyAccount(Optional ByVal renewal As Boolean = False) As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using con As DbConnection = db.CreateConnection
            ''Open Connection
            con.Open()
            ''Begin Transction
            Dim trans As DbTransaction = con.BeginTransaction
            Try
                ' Both branches reach the transactional overload. Renewal False keeps the
                ' disbursement schedule upserts and the term-loan schedule rebuild; renewal True
                ' swaps them for credit-limit handling.
                If Not renewal Then
                    ModifyAccount(trans)
                Else
                    ModifyAccount(trans, renewal)
                End If
                ''Commit the Transaction
                trans.Commit()
            Catch ex As Exception
                ''rollback Transaction in case of error
                trans.Rollback()
                Throw ex
            Finally
                ''Close Connection
                con.Close()
                db = Nothing
                trans = Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Saves edits to an existing loan inside the caller's transaction. The steps run in order:
    ''' validation, the base account update, the old-values log call, an upsert of each child
    ''' collection, the loan row, an optional schedule rebuild, and the closing log call. For each
    ''' child row, a non-null id means update; otherwise the row is stamped with this account's id
    ''' and inserted.
    ''' </summary>
    Public Function ModifyAccount(ByVal transaction As DbTransaction, Optional ByVal renewal As Boolean = False) As Boolean
        With Me
            'calls in account class and loanaccount class 
            MyBase.ApplyBussinessLogic()
            ' Validation runs before any write. A missing required loan field therefore stops the
            ' save before the transaction touches the database.
            .ApplyBussinessLogic()
        End With

        ' The base account fields are written first. The loan-specific tables follow in the same
        ' transaction, so a later failure rolls back the base update as well.
        MyBase.ModifyAccount(transaction)


        ' LogOldValues fills this id through its ByRef argument. The final LogModifications call
        ' passes the same id back, which links the two log calls made for this save.
        Dim logGuid As Guid?
        LogOldValues(logGuid, transaction)

        For iSubsidy As Integer = 0 To SubsidyList.Count - 1
            Dim subsidy As c_Subsidy = SubsidyList(iSubsidy)
            ' The id test here drives every collection loop below. An existing id updates the
            ' stored row; a null id marks a new row, which first receives the account id and is
            ' then inserted.
            If (subsidy.SubsidyId IsNot Nothing) Then
                c_SubsidyDalc.Update(subsidy, transaction)
            Else
                subsidy.AccountId = AccountDetails.AccountId
                c_SubsidyDalc.Insert(subsidy, transaction)
            End If
        Next
        'Guarantor
        Dim addressId As Integer


        For iGuarantors As Integer = 0 To GuarantorList.Count - 1
            Dim current As c_Guarantor = GuarantorList(iGuarantors)
            ' Existing guarantor: the main address is updated. The occupation address is updated
            ' if it is already stored, or inserted only when AddressLine1 has text, and that new
            ' id is copied onto the guarantor before the guarantor row is updated.
            If (Not current.GuarantorId Is Nothing) Then
                b_AddressDalc.Update(GuarantorList(iGuarantors).Address, transaction)
                If (GuarantorList(iGuarantors).OccupationAddress.AddressId IsNot Nothing) Then
                    b_AddressDalc.Update(GuarantorList(iGuarantors).OccupationAddress, transaction)
                Else
                    If (Not String.IsNullOrEmpty(GuarantorList(iGuarantors).OccupationAddress.AddressLine1)) Then
                        b_AddressDalc.Insert(GuarantorList(iGuarantors).OccupationAddress, transaction, addressId)
                        current.OccupationAddressId = addressId
                    End If
                End If
                c_GuarantorDalc.Update(current, transaction)
            Else
                ' New guarantor: the main address is always inserted and the occupation address
                ' only when AddressLine1 has text. Both new ids, plus the account id, are copied
                ' onto the guarantor before its own insert.
                Dim guarantor As GuarantorWrapper = GuarantorList(iGuarantors)
                b_AddressDalc.Insert(guarantor.Address, transaction, addressId)
                guarantor.AddressId = addressId
                If (Not String.IsNullOrEmpty(guarantor.OccupationAddress.AddressLine1)) Then
                    b_AddressDalc.Insert(guarantor.OccupationAddress, transaction, addressId)
                    guarantor.OccupationAddressId = addressId
                End If
                guarantor.AccountId = AccountDetails.AccountId
                c_GuarantorDalc.Insert(guarantor, transaction)
            End If
        Next


        ' FD Lien Information
        For iFdLien As Integer = 0 To FdLienInfoList.Count - 1
            Dim lienInfo As c_FdLienInfo = FdLienInfoList(iFdLien)
            ' Only a newly inserted lien touches the deposit record. Existing liens are updated in
            ' place and leave the deposit as it is.
            If (lienInfo.FdLienInfoId IsNot Nothing) Then
                c_FdLienInfoDalc.Update(lienInfo, transaction)
            Else
                lienInfo.LoanAccountId = AccountDetails.AccountId
                c_FdLienInfoDalc.Insert(lienInfo, transaction)
                ' A fresh d_Fd carrying only the deposit account id and LienNotation True is
                ' written with a where clause on that account id. This marks the deposit as held
                ' under lien.
                Dim bankFd As New d_Fd
                With bankFd
                    .AccountId = lienInfo.DepositAccountId
                    .LienNotation = True
                    d_FdDalc.Update(bankFd, " accountid=" & .AccountId, transaction)
                End With

            End If
        Next


        'Gold Details
        For iGoldDetails As Integer = 0 To GoldDetailsList.Count - 1
            ' The gold, other-security, NSC and stock loops use the plain upsert, with no
            ' addresses involved.
            Dim goldDetails As c_GoldDetails = GoldDetailsList(iGoldDetails)
            If (goldDetails.GoldDetailsId IsNot Nothing) Then
                c_GoldDetailsDalc.Update(goldDetails, transaction)
            Else
                goldDetails.AccountId = AccountDetails.AccountId
                c_GoldDetailsDalc.Insert(goldDetails, transaction)
            End If
        Next

        For iOtherSecurity As Integer = 0 To OtherSecurityList.Count - 1
            Dim otherSecurity As c_OtherSecurity = OtherSecurityList(iOtherSecurity)
            If (otherSecurity.OtherSecurityDetailsId IsNot Nothing) Then
                c_OtherSecurityDalc.Update(otherSecurity, transaction)
            Else
                otherSecurity.AccountId = AccountDetails.AccountId
                c_OtherSecurityDalc.Insert(otherSecurity, transaction)
            End If
        Next


        'Loan_NSC_Detail
        For iLoanNscDetail As Integer = 0 To LoanNscDetailList.Count - 1
            Dim loanNscDetail As c_LoanNscDetail = LoanNscDetailList(iLoanNscDetail)
            If (loanNscDetail.LoanNscDetailId IsNot Nothing) Then
                c_LoanNscDetailDalc.Update(loanNscDetail, transaction)
            Else
                loanNscDetail.AccountId = AccountDetails.AccountId
                c_LoanNscDetailDalc.Insert(loanNscDetail, transaction)
            End If
        Next

        'Stock Details
        For iStockDetails As Integer = 0 To StockDetailsList.Count - 1
            Dim stockDetails As c_StockDetails = StockDetailsList(iStockDetails)
            If (stockDetails.StockDetailsId IsNot Nothing) Then
                c_StockDetailsDalc.Update(stockDetails, transaction)
            Else
                stockDetails.AccountId = AccountDetails.AccountId
                c_StockDetailsDalc.Insert(stockDetails, transaction)
            End If
        Next

        'LoanEmployerDetail
        If (LoanEmployerDetail.LoanEmployerDetailId IsNot Nothing) Then
            b_AddressDalc.Update(LoanEmployerDetail.Address, transaction)
            c_LoanEmployerDetailDalc.Update(LoanEmployerDetail, transaction)
        Else
            If (Not String.IsNullOrEmpty(LoanEmployerDetail.EmployerName)) Then
                b_AddressDalc.Insert(LoanEmployerDetail.Address, transaction, addressId)
                LoanEmployerDetail.AddressId = addressId
                LoanEmployerDetail.AccountId = AccountDetails.AccountId
                c_LoanEmployerDetailDalc.Insert(LoanEmployerDetail, transaction)
            End If

        End If

        ' Insurance follows the guarantor pattern. Existing rows update their address and then
        ' themselves; new rows insert the address, take its id and the account id, and are then
        ' inserted.
        For iInsurance As Integer = 0 To InsuranceList.Count - 1
            Dim current As c_Insurance = InsuranceList(iInsurance)
            If (current.InsuranceId IsNot Nothing) Then
                b_AddressDalc.Update(InsuranceList(iInsurance).Address, transaction)
                c_InsuranceDalc.Update(current, transaction)
            Else
                Dim insurance As InsuranceWrapper = InsuranceList(iInsurance)
                b_AddressDalc.Insert(insurance.Address, transaction, addressId)
                current.AddressId = addressId
                current.AccountId = AccountDetails.AccountId
                c_InsuranceDalc.Insert(insurance, transaction)
            End If
        Next

        'disbursement schedule will be edited for term loan
        If Not (renewal) Then
            For iDisbursmentSchedule As Integer = 0 To DisbursementScheduleList.Count - 1
                Dim disbursementSchedule As c_DisbursementSchedule = DisbursementScheduleList(iDisbursmentSchedule)
                If (disbursementSchedule.DisbursementScheduleId IsNot Nothing) Then
                    c_DisbursementScheduleDalc.Update(disbursementSchedule, transaction)
                Else
                    disbursementSchedule.AccountId = AccountDetails.AccountId
                    c_DisbursementScheduleDalc.Insert(disbursementSchedule, transaction)
                End If
            Next
        End If

        'cc add extension limit
        If renewal Then
            ' Credit-limit handling runs only on renewal, and only when AddExtentionLimitFlag has
            ' text.
            If Not String.IsNullOrEmpty(CCAddLimit.AddExtentionLimitFlag) Then
                CCAddLimit.AccountId = AccountDetails.AccountId
                ' A stored request that has not been passed yet (PassedBy null) is updated. A
                ' stored request with PassedBy set falls to the Else branch, fails the null-id
                ' test there, and nothing is written for it.
                If CCAddLimit.CcAddLimitId IsNot Nothing And CCAddLimit.PassedBy Is Nothing Then
                    c_CCAddLimitDalc.Update(CCAddLimit, transaction)
                    'only for renewal history
                    If CCAddLimit.AddExtentionLimitFlag = "R" Then
                        CCRenewalHistory.AccountId = AccountDetails.AccountId
                        c_CCRenewalHistoryDalc.Update(CCRenewalHistory, transaction)
                    End If
                Else
                    ' No id yet means a new request. It is inserted, and for flag "R" a renewal
                    ' history row for this account is inserted as well.
                    If CCAddLimit.CcAddLimitId Is Nothing Then
                        ''renewal insertion

                        c_CCAddLimitDalc.Insert(CCAddLimit, transaction)
                        'only for renewal history
                        If CCAddLimit.AddExtentionLimitFlag = "R" Then

                            CCRenewalHistory.AccountId = AccountDetails.AccountId
                            c_CCRenewalHistoryDalc.Insert(CCRenewalHistory, transaction)
                        End If

                    End If

                End If


            End If
        End If


        ' The loan row is written after all child rows, still inside the same transaction.
        c_LoanDalc.Update(Loan, transaction)

        ' Non-renewal saves of term loans rebuild the repayment schedule through LoanRepayment
        ' with saveEMIChart True. With that flag no chart table is read back.
        If renewal = False Then
            Dim accountType As Nullable(Of Integer) = g_AccountHeadDalc.RetrieveByKey(AccountDetails.AccountHeadId).AccountTypeCode
            If accountType.Value = Enumerations.eAccountTypeCode.Term_Loan Then
                Dim repaymentAmount As Nullable(Of Decimal)
                ' The compounding frequency comes from the loan scheme, and the user and time come
                ' from the loan's last-modified fields. One repaymentAmount local receives all
                ' three ByRef outputs, which this caller ignores.
                LoanRepayment(CType(_loan.InterestCalculationMethod, Enumerations.eEMICalculationMethod), _loan.ExpiryDate, _
                                         CShort(_loan.InstallmentAppliedFrequency), GetInterestCompoundingFrequency(Loan.LoanSchemeId), _
                                         _loan.FirstPrincipleDueDate, CDec(_loan.DisbursementAmount), CDec(_loan.InstallmentAmount), _
                                         CDec(_loanInterestHistory.InterestRate), _loan.ApprovalDate, CDec(Loan.LoanPeriod), CInt(AccountDetails.AccountHeadId), _
                                         CInt(AccountDetails.AccountId), CInt(Loan.LastModifiedBy), True, Loan.LastModifiedOn, repaymentAmount, repaymentAmount, repaymentAmount, Nothing, transaction)
            End If
        End If
        ' Closes the log pair begun by LogOldValues, using the same id.
        LogModifications(logGuid, transaction)
    End Function


    'one function for term loan  another one for ccod loan'
    Public Function OpenNewAccount(Optional ByVal renewal As Boolean = False, Optional ByRef accountId As Integer = 0) As Boolean

        ' One new connection and transaction cover the whole account creation. The transaction
        ' commits when the transactional overload returns, and on any exception it rolls back
        ' before the exception is rethrown.
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using con As DbConnection = db.CreateConnection
            ''Open Connection
            con.Open()
            ''Begin Transction
            Dim trans As DbTransaction = con.BeginTransaction
            Try
                ' Only the renewal branch forwards accountId. The other branch uses the overload's
                ' defaults for both renewal and accountId.
                If renewal Then
                    Me.OpenNewAccount(trans, renewal, accountId)
                Else
                    Me.OpenNewAccount(trans)
                End If
                ''Commit the Transaction
                trans.Commit()
            Catch ex As Exception
                ''rollback Transaction in case of error
                trans.Rollback()
                Throw ex
            Finally
                ''Close Connection
                con.Close()
                db = Nothing
                trans = Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Inserts a new loan account inside the caller's transaction. The steps run in order:
    ''' validation, the base account, the loan row and interest history, every child collection,
    ''' then for term loans the disbursement and repayment schedules, and for renewals the
    ''' credit-limit record. Unlike ModifyAccount there is no id test: every item in every list is
    ''' inserted. The account id is handed back through accountId.
    ''' </summary>
    Public Function OpenNewAccount(ByVal transaction As DbTransaction, Optional ByVal renewal As Boolean = False, Optional ByRef accountId As Integer = 0) As Boolean
        Dim addressId As Integer
        Dim loanId As Integer
        Try

            With Me
                ' Both validations run before MyBase.OpenNewAccount. A missing required field
                ' therefore fails before any insert is made.
                MyBase.ApplyBussinessLogic()
                .ApplyBussinessLogic()

                'Calling Base_OpenNewAccount Function
                MyBase.OpenNewAccount(transaction)
                'LoanDetail
                accountId = AccountDetails.AccountId
                ' The loan and every child row take AccountDetails.AccountId as it stands after
                ' the base insert.
                .Loan.AccountId = AccountDetails.AccountId
                ' Insert hands back the generated loan id through loanId. It is copied onto the
                ' Loan object so later reads see it.
                c_LoanDalc.Insert(.Loan, transaction, loanId)
                .Loan.LoanId = loanId
                ' Interest history is stored only when a rate was entered.
                If _loanInterestHistory.InterestRate IsNot Nothing Then
                    .LoanInterestHistory.AccountId = AccountDetails.AccountId
                    c_LoanInterestHistoryDalc.Insert(.LoanInterestHistory, transaction)
                End If


                'Subsidy
                For Each subsidy As c_Subsidy In SubsidyList
                    subsidy.AccountId = AccountDetails.AccountId
                    c_SubsidyDalc.Insert(subsidy, transaction)
                Next


                ' Same address pattern as in ModifyAccount: the main address is always inserted,
                ' and the occupation address only when AddressLine1 has text. Each new id is
                ' copied straight away, because addressId is reused for every address insert.
                For Each guarantor As GuarantorWrapper In GuarantorList
                    b_AddressDalc.Insert(guarantor.Address, transaction, addressId)
                    guarantor.AddressId = addressId
                    If Not String.IsNullOrEmpty(guarantor.OccupationAddress.AddressLine1) Then
                        b_AddressDalc.Insert(guarantor.OccupationAddress, transaction, addressId)
                        guarantor.OccupationAddressId = addressId
                    End If
                    guarantor.AccountId = AccountDetails.AccountId
                    c_GuarantorDalc.Insert(guarantor, transaction)
                Next

                'FD lien Information
                For Each lienInfo As c_FdLienInfo In FdLienInfoList


                    ' Each lien is tied to the new loan account, and the deposit's d_Fd row is
                    ' flagged as under lien with the same where-clause update used when modifying.
                    lienInfo.LoanAccountId = accountId
                    c_FdLienInfoDalc.Insert(lienInfo, transaction)
                    Dim bankFd As New d_Fd
                    With bankFd
                        .AccountId = lienInfo.DepositAccountId
                        .LienNotation = True
                        d_FdDalc.Update(bankFd, " accountid=" & .AccountId, transaction)
                    End With


                Next

                'Gold Details
                For Each goldDetail As c_GoldDetails In GoldDetailsList
                    goldDetail.AccountId = accountId
                    c_GoldDetailsDalc.Insert(goldDetail, transaction)
                Next

                'Other Security
                For Each otherSecurity As c_OtherSecurity In OtherSecurityList
                    otherSecurity.AccountId = accountId
                    c_OtherSecurityDalc.Insert(otherSecurity, transaction)
                Next

                'Loan_NSC_Detail
                For Each loanNscDetail As c_LoanNscDetail In LoanNscDetailList
                    loanNscDetail.AccountId = accountId
                    c_LoanNscDetailDalc.Insert(loanNscDetail, transaction)
                Next


                'Stock_Details
                For Each stockDetails As c_StockDetails In StockDetailsList
                    stockDetails.AccountId = accountId
                    c_StockDetailsDalc.Insert(stockDetails, transaction)
                Next

                'LoanEmployerDetail
                If (Not String.IsNullOrEmpty(LoanEmployerDetail.EmployerName)) Then
                    b_AddressDalc.Insert(LoanEmployerDetail.Address, transaction, addressId)
                    LoanEmployerDetail.AddressId = addressId
                    LoanEmployerDetail.AccountId = accountId
                    c_LoanEmployerDetailDalc.Insert(LoanEmployerDetail, transaction)
                End If


                For Each insurance As InsuranceWrapper In InsuranceList
                    b_AddressDalc.Insert(insurance.Address, transaction, addressId)
                    insurance.AddressId = addressId
                    insurance.AccountId = accountId
                    c_InsuranceDalc.Insert(insurance, transaction)
                Next

                ' Disbursement and repayment schedules apply only to term loans. The repayment
                ' schedule is built only when an installment frequency is set.
                Dim accountType As Nullable(Of Integer) = g_AccountHeadDalc.RetrieveByKey(AccountDetails.AccountHeadId).AccountTypeCode
                If accountType.Value = Enumerations.eAccountTypeCode.Term_Loan Then
                    For Each disbursementSchedule As c_DisbursementSchedule In DisbursementScheduleList
                        disbursementSchedule.AccountId = AccountDetails.AccountId
                        c_DisbursementScheduleDalc.Insert(disbursementSchedule, transaction)
                    Next

                    'For All the Loans except CCOD, CCHypo, Other Loan
                    If (Loan.InstallmentAppliedFrequency IsNot Nothing) Then

                        Dim iNoOfInstallments As Integer = GetNoofInstallments()

                        'query added on 30-12-2009 to insert in RepaymentSchedule table
                        Dim repaymentAmount As Nullable(Of Decimal)
                        ' The schedule is created with compounding frequency 0 and the loan's
                        ' creator and creation time, and is saved through the stored procedure.
                        ' The three ByRef outputs land in one local that this caller ignores.
                        LoanRepayment(CType(_loan.InterestCalculationMethod, Enumerations.eEMICalculationMethod), _loan.ExpiryDate, _
                                         CShort(_loan.InstallmentAppliedFrequency), 0, _loan.FirstPrincipleDueDate, CDec(_loan.DisbursementAmount), CDec(_loan.InstallmentAmount), _
                                         CDec(_loanInterestHistory.InterestRate), _loan.ApprovalDate, CDec(Loan.LoanPeriod), CInt(AccountDetails.AccountHeadId), _
                                         CInt(AccountDetails.AccountId), CInt(Loan.CreatedBy), True, Loan.CreatedOn, repaymentAmount, repaymentAmount, repaymentAmount, Nothing, transaction)
                    End If
                End If

                ' A renewal inserts the credit-limit record when AddExtentionLimitFlag has text.
                ' This path writes no renewal history row.
                If (renewal AndAlso Not String.IsNullOrEmpty(CCAddLimit.AddExtentionLimitFlag)) Then
                    CCAddLimit.AccountId = AccountDetails.AccountId
                    c_CCAddLimitDalc.Insert(CCAddLimit, transaction)

                End If
            End With
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Previews an EMI without saving. It passes no account head or account id and uses
    ''' saveEMIChart False, so LoanRepayment returns the chart through emiChartTable. The principal
    ''' and interest parts come back ByRef, and no transaction is used.
    ''' </summary>
    Public Shared Function GetEMI(ByVal emiCalculationMethod As Enumerations.eEMICalculationMethod, ByVal expiryDate As Date?, _
                                  ByVal installmentApplicableFrequency As Int16?, ByVal interestCompoundingFrequency As Int16?, _
                                  ByVal firstInstallmentDate As Date?, ByVal amount As Decimal?, ByVal installmentAmount As Decimal?, _
                                  ByVal interestRate As Decimal?, ByVal sacntionedDate As Date?, ByVal periodInMonths As Decimal?, _
                                  ByVal effectiveDate As Date?, ByRef principalInstallment As Decimal?, ByRef intetrestInstallment As Decimal?, _
                                  ByVal userid As Integer?, ByRef emiChartTable As DataTable) As Decimal?
        Dim emi As Decimal? = Nothing
        Try
            LoanRepayment(emiCalculationMethod, expiryDate, installmentApplicableFrequency, interestCompoundingFrequency, _
            firstInstallmentDate, amount, installmentAmount, interestRate, sacntionedDate, periodInMonths, _
            Nothing, Nothing, userid, False, effectiveDate, emi, principalInstallment, intetrestInstallment, emiChartTable, Nothing)
            GetEMI = emi
        Catch ex As ApplicationException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same preview as the other overload, but the account head and account ids are passed through
    ''' to the stored procedure.
    ''' </summary>
    Public Shared Function GetEMI(ByVal emiCalculationMethod As Enumerations.eEMICalculationMethod, _
                                  ByVal expiryDate As Date?, ByVal installmentApplicableFrequency As Int16?, _
                                  ByVal interestCompoundingFrequency As Int16?, ByVal firstInstallmentDate As Date?, _
                                  ByVal amount As Decimal?, ByVal installmentAmount As Decimal?, ByVal interestRate As Decimal?, _
                                  ByVal sacntionedDate As Date?, ByVal periodInMonths As Decimal?, ByVal accountHeadId As Integer?, _
                                  ByVal accountId As Integer?, ByVal effectiveDate As Date?, ByRef principalInstallment As Decimal?, _
                                  ByRef intetrestInstallment As Decimal?, ByVal userid As Integer?, ByRef emiChartTable As DataTable) As Decimal?
        Dim emi As Decimal? = Nothing
        Try

            LoanRepayment(emiCalculationMethod, expiryDate, installmentApplicableFrequency, interestCompoundingFrequency, _
                          firstInstallmentDate, amount, installmentAmount, interestRate, sacntionedDate, periodInMonths, _
                          accountHeadId, accountId, userid, False, effectiveDate, emi, principalInstallment, intetrestInstallment, _
                          emiChartTable, Nothing)
            Return emi
        Catch ex As ApplicationException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The single route to pr_c_LoanRepayment, used both for previews and for saved schedules. With
    ''' saveEMIChart True the call runs in the given transaction and skips reading the chart. With
    ''' False, the first returned table is copied into emiChartTable. The procedure fills emi,
    ''' principalInstallment and intetrestInstallment ByRef, and emi is also the return value.
    ''' </summary>
    Private Shared Function LoanRepayment(ByVal emiCalculationMethod As Enumerations.eEMICalculationMethod, ByVal expiryDate As Date?, _
                                          ByVal installmentApplicableFrequency As Int16?, ByVal interestCompoundingFrequency As Int16?, _
                                          ByVal firstInstallmentDate As Date?, ByVal amount As Decimal?, ByVal installmentAmount As Decimal?, _
                                          ByVal interestRate As Decimal?, ByVal sacntionedDate As Date?, ByVal periodInMonths As Decimal?, _
                                          ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal userid As Integer?, _
                                          ByVal saveEMIChart As Boolean?, ByVal effectiveDate As Date?, ByRef emi As Decimal?, _
                                          ByRef principalInstallment As Decimal?, ByRef intetrestInstallment As Decimal?, ByRef emiChartTable As DataTable, _
                                          ByVal transaction As System.Data.Common.DbTransaction) As Decimal?
        Try
            Dim errorMessage As String = String.Empty
            Dim returnCode As Integer
            ' The rate is sent rounded to two decimals through Val and FormatNumber. For example,
            ' 10.456 is sent as 10.46.
            Dim returnedValue As DataSet = SqlStoredProcedureExecutor.pr_c_LoanRepayment(transaction, returnCode, emiCalculationMethod, _
                                                                       accountHeadId, accountId, expiryDate, installmentApplicableFrequency, _
                                                                       interestCompoundingFrequency, firstInstallmentDate, amount, _
                                                                       installmentAmount, FormatNumber(Val(interestRate), 2), sacntionedDate, _
                                                                       periodInMonths, userid, saveEMIChart, effectiveDate, emi, principalInstallment, intetrestInstallment, errorMessage, False)
            ' An error message takes priority over the return code, and a positive return code
            ' becomes the exception text. A zero or negative code counts as success in this
            ' wrapper.
            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            ElseIf returnCode > 0 Then
                Throw New ApplicationException(CStr(returnCode))
            Else
                If Not saveEMIChart.Value Then
                    emiChartTable = returnedValue.Tables(0)
                End If
            End If
            Return emi
        Catch ex As ApplicationException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deletes the account on its own connection and transaction. If any delete fails, everything
    ''' is rolled back and the error is rethrown.
    ''' </summary>
    Public Overloads Function DeleteAccount(ByVal accountId As Integer) As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using con As DbConnection = db.CreateConnection
            'Open Connection
            con.Open()
            Dim trans As DbTransaction = con.BeginTransaction
            Try
                DeleteAccount(accountId, trans)
                trans.Commit()
            Catch ex As Exception
                trans.Rollback()
                Throw ex
            Finally
                con.Close()
                trans = Nothing
                db = Nothing
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Deletes only an account that has no transactions; otherwise it throws "Account can not be
    ''' deleted". Loan-specific rows go first, then the loan row, then the base account, all in the
    ''' caller's transaction. FD lien rows are matched on LoanAccountId; the other tables are
    ''' matched on AccountId.
    ''' </summary>
    Public Overloads Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Try
            If Not Pelravia.Bank.RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then
                ''Check Account is Passed / Modified or Not
                CheckAccountPassedOrModified(accountId)

                ''Delete Subsidy
                c_SubsidyDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'guarantor
                c_GuarantorDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'goldDetails
                c_GoldDetailsDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                ''Delete InsuranceList
                'insurance
                c_InsuranceDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'fdLienInfo
                c_FdLienInfoDalc.Delete(String.Format("LoanAccountId={0}", accountId), transaction)
                'otherSecurity
                c_OtherSecurityDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'LoanNSC_Detail
                c_LoanNscDetailDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'LoanEmployerDetail
                c_LoanEmployerDetailDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'DisbursementScheduleList
                c_DisbursementScheduleDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'LoanInterestHistory
                c_LoanInterestHistoryDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'repaymentschedule
                c_RepaymentScheduleDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'CCAddlimt
                c_CCAddLimitDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                'Loan
                c_LoanDalc.Delete(String.Format("AccountId={0}", accountId), transaction)

                ''Delete Base Account
                MyBase.DeleteAccount(accountId, transaction)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    'Not deleting occupation address, because attached to Client. Also not deleting account 
    'address because used for receivable payable

    Public Shared Sub DeleteSubsidy(ByVal subsidyId As Integer)
        ' Each of these shared Delete helpers removes one row by its id through a Dalc call that
        ' takes no transaction argument.
        Try
            c_SubsidyDalc.Delete(String.Format("SubsidyId={0}", subsidyId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteGuarantor(ByVal guarantorId As Integer)
        Try
            c_GuarantorDalc.Delete(String.Format("GuarantorId={0}", guarantorId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteLoanEmployerDetail(ByVal loanEmployerDetailId As Integer)
        Try
            c_LoanEmployerDetailDalc.Delete(String.Format("LoanEmployerDetailId={0}", loanEmployerDetailId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Ends a lien in four steps. It writes the FdLienInfo property as the caller left it, clears
    ''' the deposit's lien flag when isLienExist is False, and then sets the deposit account back to
    ''' Open if no other active lien remains. None of these calls takes a transaction argument.
    ''' </summary>
    Public Overloads Sub DeleteFdLienInfo(ByVal bankFdLienInfoId As Integer, ByVal depositAccountId As Integer, ByVal isLienExist As Boolean)
        Dim account As New b_Account
        Dim bankFd As New d_Fd

        Try
            c_FdLienInfoDalc.Update(_fdLienInfo)
            ' isLienExist True leaves the deposit's LienNotation as it is.
            If Not isLienExist Then
                With bankFd
                    .AccountId = depositAccountId
                    .LienNotation = False
                    d_FdDalc.Update(bankFd, " accountid=" & .AccountId)
                End With
            End If
            ' GetLienAmountBalance sums the other active liens on the deposit, leaving this
            ' lien out. Example: active liens of 50000 and 30000 with this one being the 30000
            ' gives 50000, so the status stays. With no other active lien the sum is empty,
            ' Val gives 0 and the deposit account is Open again. A null FdLienInfoId
            ' converts to 0, so nothing is left out of the sum.
            If GetLienAmountBalance(depositAccountId, FdLienInfo.FdLienInfoId) <= 0 Then
                ' The new b_Account carries only the id and the Open status into the update.
                account.AccountId = depositAccountId
                account.AccountStatusCode = Enumerations.eAccountStatus.Open
                b_AccountDalc.Update(account)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            account = Nothing

        End Try
    End Sub

    Public Shared Sub DeleteInsurance(ByVal insuranceId As Integer)
        Try
            c_InsuranceDalc.Delete(String.Format("InsuranceId={0}", insuranceId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteGoldDetails(ByVal goldDetailsId As Integer)
        Try
            c_GoldDetailsDalc.Delete(String.Format("GoldDetailsId={0}", goldDetailsId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteOtherSecurity(ByVal otherSecurityDetailsId As Integer)
        Try
            c_OtherSecurityDalc.Delete(String.Format("OtherSecurityDetailsId={0}", otherSecurityDetailsId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteDisbursementSchedule(ByVal disbursementScheduleId As Integer)
        Try
            c_DisbursementScheduleDalc.Delete(String.Format("DisbursementScheduleId={0}", disbursementScheduleId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Shared Sub DeleteLoanNscDetail(ByVal loanNscDetailId As Integer)
        Try
            c_LoanNscDetailDalc.Delete(String.Format("LoanNscDetailId={0}", loanNscDetailId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Validation hook run by both save paths. It runs the base checks, then throws on the first of
    ''' seven required loan fields that has no value. For example, a missing LoanPeriod gives "Loan
    ''' Period is required.".
    ''' </summary>
    Public Overloads Sub ApplyBussinessLogic()

        With Loan

            MyBase.ApplyBussinessLogic()
            'checking application Date Validation
            If Not .ApplicationDate.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Application Date"))
            End If

            'checking approval date validation
            If Not .ApprovalDate.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Approval Date"))
            End If

            'checking Loan Period
            If Not .LoanPeriod.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Loan Period"))
            End If

            'checking expiry date validation
            If Not .ExpiryDate.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Expiry Date"))
            End If

            'checking loan amount validation
            If Not .LoanAmount.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Loan Amount"))
            End If

            'checking installment amount validation
            If Not .InstallmentAmount.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Installment Amount"))
            End If

            'checking interest installment amount validation
            If Not .InterestInstallmentAmount.HasValue Then
                Throw New Exception(String.Format("{0} is required.", "Interest Installment Amount"))
            End If

        End With


    End Sub

    ''' <summary>
    ''' Loads an account and all its loan data into this instance. The order is: base details, the
    ''' first loan row, the current interest history, each child collection, and finally the stored
    ''' repayment chart. Child rows are appended to the existing lists, so a second call on the same
    ''' instance adds them again.
    ''' </summary>
    Public Sub GetAccountDetails(ByVal accountId As Integer)
        Dim loanList As List(Of c_Loan)
        Dim rSubsidyList As List(Of c_Subsidy)
        Dim rGuarantorList As List(Of c_Guarantor)
        Dim rFdLienInfoList As List(Of c_FdLienInfo)
        Dim rGoldDetailsList As List(Of c_GoldDetails)
        Dim rInsuranceList As List(Of c_Insurance)
        Dim rDisbursementScheduleList As List(Of c_DisbursementSchedule)
        Dim rLoanEmployerDetail As List(Of c_LoanEmployerDetail)
        Dim rLoanInterestHistory As List(Of c_LoanInterestHistory)
        Dim rLoanNscDetailList As List(Of c_LoanNscDetail)
        Dim rOtherSecurityList As List(Of c_OtherSecurity)
        Dim rStockDetailsList As List(Of c_StockDetails)

        Try

            'Getting Account Details
            MyBase.GetAccountDetails(accountId)
            'Getting  LoanDetail
            loanList = c_LoanDalc.Retrieve(String.Format("AccountID={0}", accountId))
            If loanList.Count > 0 Then
                Loan = loanList.Item(0)
            End If

            ' Keeps rows with no ToDate (null or empty) or with the latest ToDate for the account,
            ' and the first returned row becomes current. An account with no interest history
            ' throws an ApplicationException, which stops the rest of the load.
            rLoanInterestHistory = c_LoanInterestHistoryDalc.Retrieve(String.Format("AccountId={0} and (isnull(ToDate,'') = '' or Todate = (select max(Todate) from c_LoanInterestHistory where accountid={1}))", accountId, accountId))
            If rLoanInterestHistory.Count > 0 Then
                LoanInterestHistory = rLoanInterestHistory.Item(0)
            Else
                Throw New ApplicationException("Interest History does not exists.")
            End If


            'Getting Subsidy
            rSubsidyList = c_SubsidyDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each subsidy As c_Subsidy In rSubsidyList
                SubsidyList.Add(subsidy)
            Next


            'Getting pending CC add limit
            If c_CCAddLimitDalc.Retrieve(String.Format("AccountId={0} and passedby is null", accountId)).Count > 0 Then
                CCAddLimit = c_CCAddLimitDalc.Retrieve(String.Format("AccountId={0} and passedby is null", accountId)).Item(0)
            End If

            'Getting Guarantor
            rGuarantorList = c_GuarantorDalc.Retrieve(String.Format("accountId = {0}", accountId))
            ' Each guarantor is wrapped together with its addresses. The occupation address is
            ' fetched only when an id is stored.
            For Each guarantor In rGuarantorList
                Dim guarantorW As New GuarantorWrapper(guarantor)
                guarantorW.Address = b_AddressDalc.RetrieveByKey(guarantor.AddressId)

                If guarantor.OccupationAddressId IsNot Nothing Then
                    guarantorW.OccupationAddress = b_AddressDalc.RetrieveByKey(guarantor.OccupationAddressId)
                End If
                GuarantorList.Add(guarantorW)
                guarantorW = Nothing
            Next

            'Getting FdLienInfo
            rFdLienInfoList = c_FdLienInfoDalc.Retrieve(String.Format("LoanAccountID={0} and IsActive=1", accountId))
            For Each lienInfo As c_FdLienInfo In rFdLienInfoList
                FdLienInfoList.Add(lienInfo)
            Next


            'Getting OtherSecurity
            rOtherSecurityList = c_OtherSecurityDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each otherSecurity As c_OtherSecurity In rOtherSecurityList
                OtherSecurityList.Add(otherSecurity)
            Next


            'Getting GoldDetails
            rGoldDetailsList = c_GoldDetailsDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each goldDetails As c_GoldDetails In rGoldDetailsList
                GoldDetailsList.Add(goldDetails)
            Next


            'Getting Insurance
            rInsuranceList = c_InsuranceDalc.Retrieve(String.Format("AccountId={0}", accountId))
            ' Each insurance row is wrapped with the address its AddressId points to.
            For Each insurance As c_Insurance In rInsuranceList
                Dim insuranceW As New InsuranceWrapper(insurance)
                insuranceW.Address = b_AddressDalc.RetrieveByKey(insurance.AddressId)
                InsuranceList.Add(insuranceW)
                insuranceW = Nothing
            Next

            'Getting DisbursementScheduleList
            rDisbursementScheduleList = c_DisbursementScheduleDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each disbursementSchedule As c_DisbursementSchedule In rDisbursementScheduleList
                DisbursementScheduleList.Add(disbursementSchedule)
            Next

            'Getting LoanNscDetailList
            rLoanNscDetailList = c_LoanNscDetailDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each loanNscDetail As c_LoanNscDetail In rLoanNscDetailList
                LoanNscDetailList.Add(loanNscDetail)
            Next

            'Getting StockDetailsList
            rStockDetailsList = c_StockDetailsDalc.Retrieve(String.Format("AccountId={0}", accountId))
            For Each stockDetails As c_StockDetails In rStockDetailsList
                StockDetailsList.Add(stockDetails)
            Next

            'Getting LoanEmployerDetail
            rLoanEmployerDetail = c_LoanEmployerDetailDalc.Retrieve(String.Format("AccountId={0}", accountId))
            ' Only the first stored employer row is used, together with its address.
            If rLoanEmployerDetail.Count > 0 Then
                LoanEmployerDetail = New LoanEmployerWrapper(rLoanEmployerDetail(0))
                'Retrieving LoanEmployerDetail Address
                LoanEmployerDetail.Address = b_AddressDalc.RetrieveByKey(LoanEmployerDetail.AddressId)
            End If
            ' Uses GetEmiChartList's default, so the chart columns carry their display names.
            EmiChartList = GetEmiChartList(accountId)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Calls pr_b_LogOldValues for this account inside the transaction. The procedure fills guid
    ''' ByRef, and the caller keeps that value for LogModifications.
    ''' </summary>
    Protected Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Calls pr_b_logModification with the same guid and the account's last-modified user and time.
    ''' </summary>
    Protected Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    'to track modifications for Modify Account
    Private Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        ' Pairs stored values with in-memory values by position. A fresh LoanAccount is loaded
        ' from the database. For the loan, interest history, employer and each list, the type, old
        ' object and new object are added to the three ArrayLists, and the base LogModifications
        ' then receives them.
        Dim tempExistingloan As New LoanAccount
        Try
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim l As Integer
            Dim m As Integer
            Dim n As Integer
            Dim p As Integer

            tempExistingloan.GetAccountDetails(AccountDetails.AccountId)
            'For Loan
            types.Add(GetType(c_Loan))
            oldValueObjects.Add(tempExistingloan._loan)
            newValueObjects.Add(_loan)
            'For Guarantor
            For i = 0 To GuarantorList.Count - 1
                types.Add(GetType(c_Guarantor))

                ' When the in-memory list has more items than are stored, indexing the stored list
                ' throws ArgumentOutOfRangeException. That exception is swallowed, so the new item
                ' and its type are still added but no old object goes with them.
                Try
                    oldValueObjects.Add(tempExistingloan.GuarantorList(i))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(GuarantorList(i))

            Next
            'For InterstHistory
            types.Add(GetType(c_LoanInterestHistory))
            oldValueObjects.Add(tempExistingloan.LoanInterestHistory)
            newValueObjects.Add(LoanInterestHistory)
            'For DisbursmentScheduleList
            For j = 0 To DisbursementScheduleList.Count - 1
                types.Add(GetType(c_DisbursementSchedule))

                Try
                    oldValueObjects.Add(tempExistingloan.DisbursementScheduleList(j))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(DisbursementScheduleList(j))

            Next
            'For FDLein Details
            For k = 0 To FdLienInfoList.Count - 1
                types.Add(GetType(c_FdLienInfo))

                Try
                    oldValueObjects.Add(tempExistingloan.FdLienInfoList(k))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(FdLienInfoList(k))

            Next
            'For gold details
            For l = 0 To GoldDetailsList.Count - 1
                types.Add(GetType(c_GoldDetails))

                Try
                    oldValueObjects.Add(tempExistingloan.GoldDetailsList(l))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(GoldDetailsList(l))
            Next
            'other security  other_security
            For m = 0 To OtherSecurityList.Count - 1
                types.Add(GetType(c_OtherSecurity))

                Try
                    oldValueObjects.Add(tempExistingloan.OtherSecurityList(m))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(OtherSecurityList(m))

            Next


            'Insurance-AddressID
            For n = 0 To InsuranceList.Count - 1
                types.Add(GetType(c_Insurance))

                Try
                    oldValueObjects.Add(tempExistingloan.InsuranceList(n))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(InsuranceList(n))

            Next

            'Loan_NSC_Detail
            For p = 0 To LoanNscDetailList.Count - 1
                types.Add(GetType(c_LoanNscDetail))

                Try
                    oldValueObjects.Add(tempExistingloan.LoanNscDetailList(p))

                Catch ex As System.ArgumentOutOfRangeException

                End Try
                newValueObjects.Add(LoanNscDetailList(p))
            Next


            'LoanEmployerDetail
            types.Add(GetType(c_LoanEmployerDetail))
            oldValueObjects.Add(tempExistingloan.LoanEmployerDetail)
            newValueObjects.Add(LoanEmployerDetail)


            MyBase.LogModifications(types, oldValueObjects, newValueObjects)
        Catch ex As Exception

            Throw ex
        Finally

            ' Only the local reference is cleared here; the loaded instance is not used after this
            ' point.
            tempExistingloan = Nothing
        End Try


    End Function

#End Region
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Sets only the account id; no data is loaded here.
    ''' </summary>
    Public Sub New(ByVal accountId As Integer)
        MyBase.New()
        AccountDetails.AccountId = accountId
    End Sub


    ''' <summary>
    ''' Simple interest for a day count, on a 365-day year with the rate as a percentage. For
    ''' example, 30 days on 100000 at 10 gives 30 × 100000 × 10 / 36500 ≈ 821.92. Any failure is
    ''' wrapped in an ApplicationException, with the cause kept as the inner exception.
    ''' </summary>
    Public Shared Function GetInterestAmount(ByVal noOfDays As Integer, ByVal amount As Decimal, ByVal rate As Decimal) As Decimal?
        Try
            Return (CDec(noOfDays) * amount * rate) / 36500
        Catch ex As ArithmeticException
            Throw New ApplicationException("Unable to calculate interest amount(ArithmeticException).", ex)
        Catch ex As Exception
            Throw New ApplicationException("Unable to calculate interest amount.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Balance after one instalment. With Diminishing, 100000 less an EMI of 5000 gives 95000. With
    ''' FlatOnOutstanding the interest is subtracted too, so an interest of 1000 makes it 94000.
    ''' </summary>
    Public Shared Function GetExpectedBalance(ByVal interestCalculationMethod As Enumerations.eInterestCalculationMethod, _
                                              ByVal amount As Decimal, ByVal emi As Decimal, ByVal interestAmount As Decimal) As Decimal?
        Try
            Select Case interestCalculationMethod
                Case Enumerations.eInterestCalculationMethod.Diminishing
                    Return amount - emi
                Case Enumerations.eInterestCalculationMethod.FlatOnOutstanding
                    Return amount - emi - interestAmount
                Case Enumerations.eInterestCalculationMethod.FlatOnSanction
                Case Enumerations.eInterestCalculationMethod.SimpleInterest
                Case Enumerations.eInterestCalculationMethod.FlatSimpleInterest
                Case Enumerations.eInterestCalculationMethod.Deposit
                Case Enumerations.eInterestCalculationMethod.None
                    ' This ApplicationException is caught by the general Catch below. It comes out
                    ' wrapped as "Unable to calculate expected balance.", with itself as the inner
                    ' exception.
                    Throw New ApplicationException("Invalid interest calculation method.")
            End Select
        Catch ex As ArithmeticException
            Throw New ApplicationException("Unable to calculate expected balance(ArithmeticException).", ex)
        Catch ex As Exception
            Throw New ApplicationException("Unable to calculate expected balance.", ex)
        End Try
    End Function

    'EMI Chart added 20090921
    Private Sub SaveEmiChart(ByVal dtEmiTable As DataTable, ByVal transaction As DbTransaction)
        ' Turns an EMI chart table into repayment schedule rows within the given transaction. The
        ' installment count is the loan period in months divided by the months per installment, so
        ' 24 months quarterly gives 8. Each chart row becomes one c_RepaymentSchedule stamped with
        ' that count, the current rate, and the loan's creator and creation time.
        Dim totalInstallments As Integer
        Try
            With _loan
                If .InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Monthly Then
                    totalInstallments = .LoanPeriod
                ElseIf .InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Quarterly Then
                    ' CInt rounds half to even. For example, 10 months quarterly gives 3.33 and so
                    ' 3, and 15 months half-yearly gives 2.5 and so 2.
                    totalInstallments = CInt(.LoanPeriod / 3)
                ElseIf .InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Yearly Then
                    totalInstallments = CInt(.LoanPeriod / 12)
                ElseIf .InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Half_Yearly Then
                    totalInstallments = CInt(.LoanPeriod / 6)
                End If
            End With
            For i As Integer = 0 To dtEmiTable.Rows.Count - 1
                RepaymentSchedule = New c_RepaymentSchedule
                With RepaymentSchedule
                    .AccountId = AccountDetails.AccountId
                    .TotalInstallments = totalInstallments
                    .InterestRate = LoanInterestHistory.InterestRate
                    ' ENH_24042012 changed the expected date format in loan emi chart table from dd-MMM-yyyy to MM-dd-yyyy
                    .ExpectedDate = DateValue(CStr(dtEmiTable.Rows(i)("expected date")))
                    ' DataTable column lookup ignores case, so these lower-case names also match
                    ' the display names set by GetEmiChartList. Val turns a blank or non-numeric
                    ' cell into 0.
                    .CurrentInstallmentNumber = CInt(Val(dtEmiTable.Rows(i)("install.no.").ToString))
                    .EMI = CDec(Val(dtEmiTable.Rows(i)("emi").ToString))
                    .ExpectedBalance = CDec(Val(dtEmiTable.Rows(i)("expected balance").ToString))
                    .ExpectedInterestAmount = CDec(Val(dtEmiTable.Rows(i)("expected int amuont").ToString))
                    .CreatedBy = Loan.CreatedBy
                    .CreatedOn = Loan.CreatedOn
                End With
                c_RepaymentScheduleDalc.Insert(RepaymentSchedule, transaction)
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Discards the rate and amount outputs. One local is passed for all four ByRef arguments, so
    ''' only the DataSet reaches the caller.
    ''' </summary>
    Public Shared Function LoanInterestCalculation(ByVal startdate As Date?, ByVal enddate As Date?, ByVal accountheadid As Integer?, _
                                                   ByVal receivableprinciple As Enumerations.eInterestPostingType, _
                                                   ByVal userid As Integer?, ByVal accountid As Integer?, _
                                                   ByVal interestflag As Boolean?, ByVal calculateInterestUnposted As Boolean?) As DataSet
        Try
            Dim interestRate As Decimal?
            Return LoanInterestCalculation(startdate, enddate, accountheadid, receivableprinciple, userid, accountid, interestflag, calculateInterestUnposted, interestRate, interestRate, interestRate, interestRate)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs pr_c_LoanInterestCalculation without a transaction and returns its DataSet; the rate,
    ''' interest, penal interest and total come back ByRef. A message is raised as an
    ''' ApplicationException, and a positive code is raised with the code as its text.
    ''' </summary>
    Public Shared Function LoanInterestCalculation(ByVal startdate As Date?, ByVal enddate As Date?, ByVal accountheadid As Integer?, _
                                                   ByVal receivableprinciple As Enumerations.eInterestPostingType, _
                                                   ByVal userid As Integer?, ByVal accountid As Integer?, _
                                                   ByVal interestflag As Boolean?, ByVal calculateInterestUnposted As Boolean?, _
                                                   ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, _
                                                   ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?) As DataSet
        Try
            Dim errorMessage As String = String.Empty
            Dim returnCode As Integer
            Dim dataSet As DataSet = SqlStoredProcedureExecutor.pr_c_LoanInterestCalculation(returnCode, startdate, enddate, _
                                 accountheadid, receivableprinciple, userid, accountid, interestflag, calculateInterestUnposted, _
                                 interestRate, interestAmount, penalInterestAmount, totalInterestAmount, errorMessage, False)
            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            ElseIf returnCode > 0 Then
                Throw New ApplicationException(CStr(returnCode))
            Else
                Return dataSet
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads InterestAmount from the first row of the first table and returns it rounded to two
    ''' places, by formatting with "#.00" and converting back; 1234.567 gives 1234.57. DBNull gives
    ''' 0. A missing DataSet also yields 0, because the function then ends without a Return.
    ''' </summary>
    Public Shared Function GetAccumulatedInterestAmount(ByVal startdate As Date?, ByVal enddate As Date?, ByVal accountheadid As Integer?, _
                                                        ByVal receivableprinciple As Enumerations.eInterestPostingType, _
                                                        ByVal userid As Integer?, ByVal accountid As Integer?, _
                                                        ByVal interestflag As Boolean?, ByVal calculateInterestUnposted As Boolean?) As Decimal
        Dim ds As DataSet
        Try
            ds = LoanAccount.LoanInterestCalculation(startdate, enddate, accountheadid, receivableprinciple, userid, accountid, interestflag, calculateInterestUnposted)
            If Not ds Is Nothing Then
                If Not IsDBNull(ds.Tables(0).Rows(0)("InterestAmount")) Then
                    Return Decimal.Parse(CStr(ds.Tables(0).Rows(0)("InterestAmount"))).ToString("#.00")
                Else
                    Return 0
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ds = Nothing
        End Try
    End Function

    Public Shared Function LoanInterestPosting(ByVal accountheadid As Integer?, _
                     ByVal orgelementid As Integer?, ByVal fromdate As Date?, ByVal todate As Date?, _
                     ByVal passofficer As Integer?) As System.Data.DataSet
        Try
            ' Posting outside any transaction. It delegates with Nothing, which also tells the
            ' procedure that no transaction was supplied.
            Return LoanInterestPosting(accountheadid, orgelementid, fromdate, todate, passofficer, Nothing)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function LoanInterestPosting(ByVal accountheadid As Integer?, _
                     ByVal orgelementid As Integer?, ByVal fromdate As Date?, ByVal todate As Date?, _
                     ByVal passofficer As Integer?, ByVal transaction As System.Data.Common.DbTransaction) As System.Data.DataSet

        Try

            Dim errorMessage As String = String.Empty
            Dim returnCode As Integer
            ' The procedure is told whether a transaction was supplied. Here any non-zero code,
            ' negative included, is an error, unlike the calculation wrappers that reject only
            ' positive codes.
            Dim returnedValue As DataSet = SqlStoredProcedureExecutor.pr_c_LoanInterestPosting(transaction, returnCode, _
                                        accountheadid, orgelementid, fromdate, todate, passofficer, transaction IsNot Nothing, errorMessage, False)

            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            ElseIf returnCode <> 0 Then
                Throw New ApplicationException(CStr(returnCode))
            Else
                LoanInterestPosting = returnedValue
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Shared Function LoanCCODCalculation(ByVal sDate As Date?, ByVal eDate As Date?, ByVal accountHeadId As Integer?, _
                                                  ByVal accountId As Integer?, ByVal calculateUnpostedInterest As Boolean?, ByVal userId As Integer?) As DataSet
        Try
            ' interestFlag is fixed to False on this shortest overload.
            LoanCCODCalculation = LoanCCODCalculation(sDate, eDate, accountHeadId, accountId, calculateUnpostedInterest, False, userId)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function LoanCCODCalculation(ByVal sDate As Date?, ByVal eDate As Date?, ByVal accountHeadId As Integer?, _
                                            ByVal accountId As Integer?, ByVal calculateUnpostedInterest As Boolean?, ByVal interestFlag As Boolean?, _
                                            ByVal userId As Integer?) As DataSet
        Try
            Dim interestRate As Decimal?
            ' One throwaway local is passed for all four ByRef results, so callers of this
            ' overload get only the DataSet.
            Return LoanCCODCalculation(sDate, eDate, accountHeadId, accountId, calculateUnpostedInterest, interestFlag, userId, interestRate, interestRate, interestRate, interestRate)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function LoanCCODCalculation(ByVal sDate As Date?, ByVal eDate As Date?, ByVal accountHeadId As Integer?, _
                                                   ByVal accountId As Integer?, ByVal calculateUnpostedInterest As Boolean?, ByVal interestFlag As Boolean?, _
                                                   ByVal userId As Integer?, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, _
                                                   ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?) As DataSet
        Try
            Dim errorMessage As String = Nothing
            Dim returnCode As Integer
            ' Cash credit interest through pr_c_CCIntProductCalculationWithLimit, without a
            ' transaction. A message or any non-zero code becomes an ApplicationException, and the
            ' rate and amounts come back ByRef.
            Dim returnedValue As DataSet = SqlStoredProcedureExecutor.pr_c_CCIntProductCalculationWithLimit(returnCode, _
            sDate, eDate, accountHeadId, accountId, calculateUnpostedInterest, interestFlag, userId, interestRate, _
            interestAmount, penalInterestAmount, totalInterestAmount, errorMessage, False)

            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            ElseIf returnCode <> 0 Then
                Throw New ApplicationException(CStr(returnCode))
            Else
                LoanCCODCalculation = returnedValue
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same period-to-count mapping as SaveEmiChart. A frequency outside the four listed leaves the
    ''' result at 0, the Integer default.
    ''' </summary>
    Private Function GetNoofInstallments() As Integer
        If _loan.InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Monthly Then
            GetNoofInstallments = _loan.LoanPeriod
        ElseIf _loan.InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Quarterly Then
            GetNoofInstallments = CInt(_loan.LoanPeriod / 3)
        ElseIf _loan.InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Yearly Then
            GetNoofInstallments = CInt(_loan.LoanPeriod / 12)
        ElseIf _loan.InstallmentAppliedFrequency = Enumerations.ePeriodicFrequency.Half_Yearly Then
            GetNoofInstallments = CInt(_loan.LoanPeriod / 6)
        End If
    End Function

    Public Shared Function UpdateRepayment(ByVal repaymentScheduleId As Integer?, ByVal amount As Decimal?, ByVal userid As Integer?) As DataSet
        Try
            Dim errorMessage As String = String.Empty
            Dim returnCode As Integer
            ' Calls pr_c_UpdateRepayment outside any transaction for one schedule row. A message,
            ' or a positive code passed as text, becomes an ApplicationException.
            Dim returnedValue As DataSet = SqlStoredProcedureExecutor.pr_c_UpdateRepayment(returnCode, _
                                                       repaymentScheduleId, amount, userid, errorMessage, False)
            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            ElseIf returnCode > 0 Then
                Throw New ApplicationException(CStr(returnCode))
            Else
                Return returnedValue
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Sums the active lien amounts on a deposit account, leaving out the given lien row when its
    ''' id is non-zero. The query runs without a transaction.
    ''' </summary>
    Private Shared Function GetLienAmountBalance(ByVal accountId As Integer, Optional ByVal fdLienInfoId As Integer = 0) As Decimal
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Dim fdBalanceInfoBuilder As New StringBuilder
        Dim dataSet As DataSet
        Try
            ' isnull(IsActive,0) counts a null IsActive as inactive, so such rows add nothing to
            ' the sum.
            fdBalanceInfoBuilder.AppendFormat("select sum(lienamount) 'LienBalance' from c_FdLienInfo where depositaccountid={0} and isnull(IsActive,0) = 1", accountId)
            If fdLienInfoId <> 0 Then
                fdBalanceInfoBuilder.AppendFormat(" and FdLienInfoId <> {0}", fdLienInfoId)
            End If
            dataSet = db.ExecuteDataSet(CommandType.Text, fdBalanceInfoBuilder.ToString)
            Return CDec(Val(dataSet.Tables(0).Rows(0)("LienBalance").ToString))
        Catch ex As Exception
            Throw ex
        Finally
            fdBalanceInfoBuilder = Nothing
            dataSet = Nothing
            db = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deposit-weighted average of the rates of the deposits named in each row's DepositAccountId.
    ''' For example, 100000 at 7 and 50000 at 8 give (700000 + 400000) / 150000 ≈ 7.33. Each row
    ''' costs one query on vw_DepositDetails, and only that query's first row is used. An empty
    ''' table leaves the sum at zero, and the division throws.
    ''' </summary>
    Public Shared Function GetWeightedAverageInterestRate(ByVal fdLienInfoList As DataTable) As Decimal
        Dim sumOfAmount As Decimal
        Dim multipleOfAmountAndRate As Decimal
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Dim dataSet As DataSet

        Try
            For Each fdlienDetails As DataRow In fdLienInfoList.Rows
                dataSet = db.ExecuteDataSet(CommandType.Text, String.Format("select DepositAmount,InterestRate from vw_DepositDetails where AccountId = {0}", CInt(fdlienDetails("DepositAccountId"))))
                multipleOfAmountAndRate += dataSet.Tables(0).Rows(0)("DepositAmount") * dataSet.Tables(0).Rows(0)("InterestRate")
                sumOfAmount += dataSet.Tables(0).Rows(0)("DepositAmount")
            Next
            Return multipleOfAmountAndRate / sumOfAmount
        Catch ex As Exception
            Throw ex
        Finally
            dataSet = Nothing
            db = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the account into this instance and picks the interest history row for the working
    ''' date. Once the working date is past expiry, the penal rate for after expiry is added when it
    ''' is set. For example, a rate of 12 with a penal rate of 2 gives 14 after expiry, while a
    ''' working date equal to the expiry date still gives 12. With no matching row, Nothing is
    ''' returned.
    ''' </summary>
    Public Function GetApplicableInterestRate(ByVal accountId As Integer, ByVal workingDate As DateTime) As Decimal?
        Dim loanInterestHistoryList As New List(Of c_LoanInterestHistory)
        Dim loanInterestHistoryCriteria As New StringBuilder
        Try
            GetAccountDetails(accountId)
            Dim expiryDate As DateTime?
            With _loan
                If Not .ExpiryDate Is Nothing Then
                    expiryDate = .ExpiryDate
                End If
            End With

            loanInterestHistoryCriteria.AppendFormat(" AccountId = {0} and (ToDate is null", accountId)
            ' Picks the open-ended row (no ToDate) or the row whose range contains the working
            ' date. The date is written as MM-dd-yyyy inside the SQL literal. If both match, the
            ' row whose range contains the working date is used.
            loanInterestHistoryCriteria.AppendFormat(" or ('{0}' between FromDate and ToDate))", workingDate.Date.ToString("MM-dd-yyyy"))
            loanInterestHistoryList = c_LoanInterestHistoryDalc.Retrieve(loanInterestHistoryCriteria.ToString).OrderBy(Function(history) history.ToDate Is Nothing).ToList()
            Dim interestRate As Decimal?
            If loanInterestHistoryList.Count > 0 Then
                interestRate = loanInterestHistoryList(0).InterestRate
                If expiryDate IsNot Nothing AndAlso expiryDate < workingDate.Date Then
                    If loanInterestHistoryList(0).PenalInterestRateAfterExpiry IsNot Nothing Then
                        interestRate = loanInterestHistoryList(0).InterestRate + loanInterestHistoryList(0).PenalInterestRateAfterExpiry
                    End If
                End If
            End If
            Return interestRate
        Catch ex As Exception
            Throw ex
        Finally
            loanInterestHistoryList = Nothing
            loanInterestHistoryCriteria = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the compounding frequency of the loan's scheme from the first p_SchemeDetails row. No
    ''' row, or a row without a frequency, gives Nothing.
    ''' </summary>
    Public Function GetInterestCompoundingFrequency(ByVal loanSchemeId As Integer) As Int16?
        Try
            Dim schemeDetail As List(Of p_SchemeDetails) = p_SchemeDetailsDalc.Retrieve(String.Format("SchemeId = {0}", loanSchemeId))
            If schemeDetail.Count > 0 Then
                If schemeDetail(0).InterestCompoundingFrequencyId IsNot Nothing Then
                    Return CShort(schemeDetail(0).InterestCompoundingFrequencyId)
                End If
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds the repayment chart from the stored c_RepaymentSchedule rows for the account. By
    ''' default four columns get display names; passing False keeps the property names.
    ''' </summary>
    Public Shared Function GetEmiChartList(ByVal accountId As Integer, Optional ByVal renameDatatableColumn As Boolean = True) As DataTable
        Dim emiChartList As New DataTable
        Try
            emiChartList = c_RepaymentScheduleDalc.ToDataTable(c_RepaymentScheduleDalc.Retrieve(String.Format("AccountId = {0}", accountId)))
            If emiChartList IsNot Nothing Then
                If renameDatatableColumn Then
                    emiChartList.Columns("ExpectedDate").ColumnName = "Expected Date"
                    emiChartList.Columns("CurrentInstallmentNumber").ColumnName = "Install.No."
                    emiChartList.Columns("ExpectedBalance").ColumnName = "Expected Balance"
                    emiChartList.Columns("ExpectedInterestAmount").ColumnName = "Expected Int Amuont"
                End If
            End If
            Return emiChartList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
