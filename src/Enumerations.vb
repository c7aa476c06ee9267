''' <summary>
''' Holds the numeric enumerations shared by the banking code, plus three functions that treat
''' eTransactionDescription member names as data. Most enumerations pin a starting value and let the
''' following members count up by one, with further pins restarting the count. Each
''' eTransactionDescription name ends in an account type code and a transaction type digit,
''' separated by underscores. GetTransactionDescriptions splits these names to filter by
''' eAccountTypeCode, and optionally by eTransactionType, and rebuilds readable text from the
''' leading words. GetTransactionType reads only the final digit, so renaming a member in that
''' enumeration changes what these lookups return.
''' </summary>
Public Class Enumerations

    Public Enum eScreenMode
        [New] = 1
        Update
        Delete
    End Enum
    Public Enum eAccountDetailsSuccessFlag
        N = 1
        M = 2
        Y = 3
    End Enum

    Public Enum eTag
        DEBIT = 1
        CREDIT
        CASH
        TRANSFER
        INWARD_CLEARING
    End Enum

    ''' <summary>
    ''' Members count up from 110, so CASH_RECEIPT is 111 and OTHER_TRANSFER is 117.
    ''' </summary>
    Public Enum eTransactionCode
        STANDING_INSTRUCTION = 110
        CASH_RECEIPT
        CASH_PAYMENT
        BATCH_TRANSFER
        DORMANT_TRANSFER
        INTEREST_TRANSFER
        MATURED_TRANSFER
        OTHER_TRANSFER
    End Enum

    Public Enum ePassFlag
        UnPass = 0
        Pass = 1
        WithHeld = 2
    End Enum

    Public Enum eDisbursementType
        Disbursement = 0
        Tod
    End Enum

    ''' <summary>
    ''' Credit 0 and Debit 1 are the same digits that end each eTransactionDescription name;
    ''' CreditDebit 2 matches only the names ending in _2.
    ''' </summary>
    Public Enum eTransactionType
        Credit = 0
        Debit = 1
        CreditDebit = 2
    End Enum

    Public Enum eTemplateType
        TrailBalance = 1
        BalanceSheet
        ProfitLoss
        CashBook
    End Enum

    ''' <summary>
    ''' Monthly through Yearly take 71 to 74; Bi_Monthly restarts the count at 240, making
    ''' On_Expiry_Or_On_Maturity 241.
    ''' </summary>
    Public Enum ePeriodicFrequency
        Monthly = 71
        Quarterly
        Half_Yearly
        Yearly
        Bi_Monthly = 240
        On_Expiry_Or_On_Maturity
    End Enum

    Public Enum eProcess
        Application = 311
        Dayend = 312
        Interest_Calculation = 400
    End Enum

    Public Enum eTransactionMode
        Cash = 61
        Transfer = 63
        Clearing = 65
    End Enum

    Public Enum eClearingType
        MICR = 167
        National
        HighValue
        Internal
        Others
    End Enum

    ''' <summary>
    ''' Three pins split the values: Simple 87 and Compound 88, Discounted 95 on its own, then FLAT
    ''' 239 counting up to None at 246.
    ''' </summary>
    Public Enum eInterestCalculationMethod
        Simple = 87
        Compound
        Discounted = 95
        FLAT = 239
        Diminishing
        FlatOnOutstanding
        FlatOnSanction
        SimpleInterest
        FlatSimpleInterest
        Deposit
        None
    End Enum

    Public Enum eDepositInterestCalculationMethod
        SIMPLE_TO_PRINCIPAL = 271
        SIMPLE_TO_PAYABLE
        COMPOUND_TO_PRINCIPAL
        COMPOUND_TO_PAYABLE
        RECURRING_SIMPLE_TO_ACCOUNT
        RECURRING_DISCOUNTED_TO_ACCOUNT
    End Enum

    Public Enum eInterestRateRule
        MANUAL = 255
        ON_SCHEME_SLAB
        ON_WEIGHTED_AVERAGE
        FROM_FDR
        VARIABLE
    End Enum

    Public Enum eUnAppliedDescription
        UN_APPLIED_INTEREST = 502
        UN_APPLIED_PENAL_INTEREST
    End Enum

    Public Enum eInterestPostingType
        RECEIVABLE = 504
        PRINCIPAL
        UN_APPLIED
    End Enum

    Public Enum eEMICalculationMethod
        Reducing = 124
        Flat
    End Enum

    Public Enum eGender
        Male = 1
        Female
    End Enum

    ''' <summary>
    ''' State_Holiday 103 through Other_Holiday 105 are consecutive, with Bank_Closing set apart at
    ''' 127.
    ''' </summary>
    Public Enum eHolidayType
        State_Holiday = 103
        National_Holiday
        Other_Holiday
        Bank_Closing = 127
    End Enum

    ''' <summary>
    ''' Cheque 130 through Dividand_Warrant 135 run consecutively; Hundi_Invoice is pinned at 421.
    ''' </summary>
    Public Enum eInstrumentType
        Cheque = 130
        Demand_Draft
        Pay_Order
        Advice
        Chalan
        Dividand_Warrant
        Hundi_Invoice = 421
    End Enum

    Public Enum ePeriodUnit
        Days = 68
        Months
        Years
    End Enum

    ''' <summary>
    ''' USED starts at 221, so RETURNED is 226.
    ''' </summary>
    Public Enum eChequeStatus
        USED = 221
        UN_USED
        STOP_PAYMENT
        CANCELED
        RELEASED
        RETURNED
    End Enum

    ''' <summary>
    ''' Open 8 through Lock_for_credit 14 are consecutive, and Dormant stands alone at 102. This is
    ''' a separate scale from eDormantStatus, whose Open is 1.
    ''' </summary>
    Public Enum eAccountStatus
        Open = 8
        Close
        Seized
        Deceased
        Locked
        Lock_for_debit
        Lock_for_credit
        Dormant = 102
    End Enum

    Public Enum eDormantStatus
        Open = 1
        Close
        Dormant
    End Enum

    ''' <summary>
    ''' Pins are not in ascending order here: Transaction_Adjusted 174 through Batch_Final 177 come
    ''' first, then 139, 178 and 179, and 143. The numbers line up with eTransactionSource; for
    ''' example, Batch_Transaction and BATCH are both 139, and Ho_Transaction and
    ''' HEAD_OFFICE_TRANSACTION are both 143.
    ''' </summary>
    Public Enum eTransactionNature
        Transaction_Adjusted = 174
        Transaction_Final
        Batch_Adjusted
        Batch_Final
        Batch_Transaction = 139
        Ho_Transaction_Adjusted = 178
        Ho_Transaction_Final
        Ho_Transaction = 143
        Inward_Clearing_Transaction = 186
        Fixed_Deposit_Auto_Transfer = 208
        Daily_Deposit_Transaction = 260
    End Enum

    ''' <summary>
    ''' Implicit counting fills the runs after each pin: STANDING_INSTRUCTION 136 leads to
    ''' HEAD_OFFICE_TRANSACTION 143, SALARY_GENERATION 147 to BRANCH_TO_BRANCH_TRANSACTION 148,
    ''' FIXED_DEPOSIT_AUTO_TRANSFER 208 to LOAN_REPAYMENT_TRANSACTION 209, and
    ''' DAILY_DEPOSIT_TRANSACTION 260 to DATA_ENTRY_MODE 265.
    ''' </summary>
    Public Enum eTransactionSource
        RECONCILIATION = 129
        STANDING_INSTRUCTION = 136
        BILLS_COLLECTION
        DEMAND_DRAFT
        BATCH
        DORMANT
        CHEST
        EXTERNAL
        HEAD_OFFICE_TRANSACTION
        SALARY_GENERATION = 147
        BRANCH_TO_BRANCH_TRANSACTION
        TRANSACTION_ADJUSTED = 174
        TRANSACTION_FINAL
        BATCH_ADJUSTED
        BATCH_FINAL
        HO_TRANSACTION_ADJUSTED
        HO_TRANSACTION_FINAL
        INWARD_CLEARING_TRANSACTION = 186
        EXTERNAL_TREASURY_TRANSACTION = 197
        FIXED_DEPOSIT_AUTO_TRANSFER = 208
        LOAN_REPAYMENT_TRANSACTION
        CLEARING_RETURN = 211
        STOCK_PENALTY_TRANSFER = 245
        DAILY_DEPOSIT_TRANSACTION = 260
        BILL_PURCHASE_ACCOUNT
        ECS_TRANSACTION
        LOCKER_CHARGES
        BACK_DATED_ENTRY
        DATA_ENTRY_MODE
        PROFIT_AND_LOSS_TRANSFER = 401
        MISCELLANEOUS_CHARGES = 552
    End Enum

    Public Enum eNatureOfTransaction
        Regular = 1
        Adjusted
        Final
    End Enum

    Public Enum eOtherReceivable
        Loan_Advances = 451
        Deposit
    End Enum

    Public Enum eOccupation
        Service = 22
    End Enum

    ''' <summary>
    ''' Individual 1 through Nri 7 count up; Group is pinned at 128.
    ''' </summary>
    Public Enum eCategoryCode
        Individual = 1
        Joint
        Minor
        Society
        Firm
        Proprioter
        Nri
        Group = 128
    End Enum

    ''' <summary>
    ''' Fixed_Deposit 75 through Other 86, and 101, 108, 109 and 173, are the numbers embedded as
    ''' the second-to-last segment of eTransactionDescription names. Income 84, Expenditure 85 and
    ''' Daily_Suspence 172 have no matching description, so lookups for them return an empty list.
    ''' </summary>
    Public Enum eAccountTypeCode
        Fixed_Deposit = 75
        Reinvestment
        Recurring_deposit
        Saving_Deposit
        Current_Deposit
        Voucher_Entry_Head
        Term_Loan
        Cash_Credit
        Overdraft
        Income
        Expenditure
        Other
        Investment = 101
        Bank_Account = 109
        Call_Deposit = 108
        Daily_Suspence = 172
        Daily_Deposit = 173
    End Enum


    ''' <summary>
    ''' Each name follows the pattern Words_AccountType_TransactionType. The second-to-last segment
    ''' must equal an eAccountTypeCode value and the last must be 0, 1 or 2 as in eTransactionType,
    ''' or the functions below never match it. Values come in blocks per account type, e.g. 301
    ''' onward for 75 and 101 onward for 78, with pins skipping single numbers such as 311 and 711.
    ''' </summary>
    Public Enum eTransactionDescription
        New_Deposit_Amount_75_0 = 301
        Withdrawal_Before_Maturity_75_1
        Interest_Recovery_Before_Maturity_75_1
        Withdrawal_After_Maturity_75_1
        Periodic_Interest_Credit_75_0
        Periodic_Interest_debit_75_1
        Tax_Deducted_at_Source_75_1
        Interest_Payable_75_2
        Matured_But_Not_Paid_75_2
        Current_Interest_75_2
        Miscellaneous_Debit_75_1 = 312
        Miscellaneous_Credit_75_0
        Other_Receivable_75_2

        ''' <summary>
        ''' In this block the payable, matured and current interest items end in _0, where their
        ''' counterparts for 75 end in _2, so here they are listed under Credit instead of
        ''' CreditDebit.
        ''' </summary>
        New_Deposit_Amount_76_0 = 701
        Withdrawal_Before_Maturity_76_1
        Interest_Recovery_Before_Maturity_76_1
        Withdrawal_After_Maturity_76_1
        Periodic_Interest_Credit_76_0
        Periodic_Interest_debit_76_1
        Tax_Deducted_at_Source_76_1
        Interest_Payable_76_0
        Matured_But_Not_Paid_76_0
        Current_Interest_76_0
        Miscellaneous_Debit_76_1 = 712
        Miscellaneous_Credit_76_0
        Other_Receivable_76_2

        Monthly_Installment_Amount_77_0 = 401
        Debit_Installment_Amount_77_1
        Withdrawal_Before_Maturity_77_1
        Withdrawal_After_Maturity_77_1
        Periodic_Interest_Credit_77_0
        Periodic_Interest_Debit_77_1
        Tax_Deducted_At_Source_77_1
        Penalty_Charges_77_1
        Interest_Payable_77_0
        Miscellaneous_Debit_77_1 = 411
        Miscellaneous_Credit_77_0
        Other_Receivable_77_2

        Deposit_78_0 = 101
        Cheque_Withdrawal_78_1
        Voucher_Withdrawal_78_1
        Cheque_Returned_78_1
        Periodic_Interest_Credit_78_0
        Periodic_Interest_Debit_78_1
        By_Flexi_Deposit_78_0
        To_Flexi_Deposit_78_1
        Account_Close_78_1
        Dormant_Debit_78_1
        Dormant_Credit_78_0
        Miscellaneous_Debit_78_1
        Miscellaneous_Credit_78_0
        Loose_Cheque_Withdrawal_78_1

        Deposit_79_0 = 201
        Cheque_Withdrawal_79_1
        Voucher_Debit_79_1
        Cheque_Returned_79_1
        Periodic_Interest_Credit_79_0
        Periodic_Interest_Debit_79_1
        Account_Close_79_1
        Miscellaneous_Debit_79_1
        Miscellaneous_Credit_79_0
        Loose_Cheque_Withdrawal_79_1

        Debit_Transaction_80_1 = 800
        Credit_Transaction_80_0

        Loan_Disbursment_81_1 = 601
        Principal_Amount_Received_81_0
        Interest_Received_81_0
        ''' <summary>
        ''' Double underscores split into empty segments, so this name yields the text "EMI Princi
        ''' Intt  Received " with two spaces at each gap and a trailing space.
        ''' </summary>
        EMI_Princi__Intt__Received_81_0
        Interest_Debit_81_1
        Interest_Credit_81_0
        Adj__Loan_Disbursement_81_0
        Adj__Principal_Amount_Debited_81_1
        Adj__EMI_Princi__Interest_81_1
        Interest_Receivable_81_1
        Loan_Margin_Credit_81_0
        Current_Interest_81_0
        Miscellaneous_Debit_81_1 = 614
        Miscellaneous_Credit_81_0
        Loose_Cheque_Withdrawal_81_1
        Other_Receivable_81_2
        Penal_Interest_Debit_81_1
        Penal_Interest_Receivable_81_0

        Credit_Transaction_82_0 = 501
        Cheque_Withdrawal_82_1
        Voucher_Debit_82_1
        Cheque_Returned_82_1
        Interest_Debit_82_1
        Interest_Credit_82_0
        Interest_Receivable_82_2
        Miscellaneous_Debit_82_1 = 509
        Miscellaneous_Credit_82_0
        Loose_Cheque_Withdrawal_82_1
        Other_Receivable_82_2
        Penal_Interest_Debit_82_1
        Penal_Interest_Receivable_82_2

        Credit_Transaction_83_0 = 1201
        Cheque_Withdrawal_83_1
        Voucher_Debit_83_1
        Cheque_Returned_83_1
        Interest_Debit_83_1
        Interest_Credit_83_0
        Interest_Receivable_83_2
        Miscellaneous_Debit_83_1
        Miscellaneous_Credit_83_0
        Loose_Cheque_Withdrawal_83_1
        Other_Receivable_83_2
        Penal_Interest_Debit_83_1
        Penal_Interest_Receivable_83_2

        Miscellaneous_Debit_86_1 = 900
        Miscellaneous_Credit_86_0

        Investment_Debit_101_1 = 1005
        Investment_Credit_101_0 = 1006

        Call_Deposit_Debit_108_1 = 1003
        Call_Deposit_Credit_108_0 = 1004

        BK_Debit_109_1 = 1001
        BK_Credit_109_0 = 1002

        Deposit_173_0 = 1101
        Voucher_Withdrawal_173_1 = 1102
        Periodic_Interest_Credit_173_0 = 1103
        Periodic_Interest_Debit_173_1 = 1104
        Miscellaneous_Debit_173_1 = 1105
        Miscellaneous_Credit_173_0 = 1106
        Account_Close_173_1 = 1107
    End Enum

    ''' <summary>
    ''' Walks every member in ascending value order and splits each name on underscores. A member is
    ''' kept when its second-to-last segment equals accountTypeCode and its last segment equals
    ''' transactionType. For example, Fixed_Deposit with Credit keeps New_Deposit_Amount_75_0,
    ''' giving id 301 and the text "New Deposit Amount " with a trailing space. CreditDebit matches
    ''' only names ending in _2, not the credit or debit ones.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As eAccountTypeCode, ByVal transactionType As eTransactionType) As List(Of Model.x_TransactionDescription)

        Dim transactionDescriptions As New List(Of Model.x_TransactionDescription)
        Dim transactionDescription As String = Nothing
        For Each value As eTransactionDescription In [Enum].GetValues(GetType(eTransactionDescription))
            transactionDescription = [Enum].GetName(GetType(eTransactionDescription), value)
            ' Val returns a Double, and the enum value is widened for the comparison; a
            ' non-numeric segment would read as 0, which matches no account type.
            If accountTypeCode = Val(transactionDescription.Split("_")(transactionDescription.Split("_").Length - 2)) Then
                If Val(transactionDescription.Split("_")(transactionDescription.Split("_").Length - 1)) = transactionType Then
                    Dim descriptionText As String = String.Empty
                    ' The loop stops two segments short of the end to drop the account type and
                    ' transaction type numbers, appending one space after each remaining word.
                    For i As Integer = 0 To transactionDescription.Split("_").Length - 3
                        descriptionText &= transactionDescription.Split("_")(i) & Space(1)
                    Next
                    transactionDescriptions.Add(New Model.x_TransactionDescription(value, descriptionText))
                End If
            End If
        Next
        Return transactionDescriptions
    End Function

    ''' <summary>
    ''' Uses the same parsing as the overload above but without the transaction type filter, so
    ''' credit, debit and _2 items all come back. For example, Saving_Deposit returns the 14 items
    ''' numbered 101 to 114.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As eAccountTypeCode) As List(Of Model.x_TransactionDescription)
        Dim transactionDescriptions As New List(Of Model.x_TransactionDescription)
        Dim transactionDescription As String = Nothing
        For Each value As eTransactionDescription In [Enum].GetValues(GetType(eTransactionDescription))
            transactionDescription = [Enum].GetName(GetType(eTransactionDescription), value)
            If accountTypeCode = Val(transactionDescription.Split("_")(transactionDescription.Split("_").Length - 2)) Then
                Dim descriptionText As String = String.Empty
                For i As Integer = 0 To transactionDescription.Split("_").Length - 3
                    descriptionText &= transactionDescription.Split("_")(i) & Space(1)
                Next
                transactionDescriptions.Add(New Model.x_TransactionDescription(value, descriptionText))
            End If
        Next
        Return transactionDescriptions
    End Function

    ''' <summary>
    ''' Reads only the final name segment, so Cheque_Withdrawal_78_1 gives Debit and
    ''' Interest_Payable_75_2 gives CreditDebit. A value with no defined member has no name, so
    ''' Split is called on Nothing and a NullReferenceException is raised.
    ''' </summary>
    Public Shared Function GetTransactionType(ByVal transactionDescriptionId As eTransactionDescription) As eTransactionType
        Dim transactionDescription As String = [Enum].GetName(GetType(eTransactionDescription), transactionDescriptionId)
        Return Val(transactionDescription.Split("_")(transactionDescription.Split("_").Length - 1))
    End Function

    ''' <summary>
    ''' Sunday is 1 here, whereas System.DayOfWeek numbers Sunday as 0, so converting between the
    ''' two needs an offset of one.
    ''' </summary>
    Public Enum eWeekDay
        Sunday = 1
        Monday
        Tuesday
        Wednesday
        Thursday
        Friday
        Saturday
    End Enum

    Public Enum eSociety
        Agricultural = 460
        Non_Agricultural
        Weavers
    End Enum

    Public Enum eInterestType
        NORMAL = 242
        PLR
        FLOATING
    End Enum

    ''' <summary>
    ''' Messers shares the value 22 with eOccupation.Service; the two are separate enumerations, so
    ''' the number alone does not tell them apart.
    ''' </summary>
    Public Enum eTitle
        Messers = 22
    End Enum

    Public Enum eReceiptPayment
        Receipt = 0
        Payment = 1
    End Enum

    ''' <summary>
    ''' Self 29 through Any_three 35 count up; By_Guardian is set apart at 246.
    ''' </summary>
    Public Enum eModeOfOperation
        Self = 29
        Jointly
        Any_one
        Either_or_survivor
        Former_or_survivor
        Any_two
        Any_three
        By_Guardian = 246
    End Enum

    Public Enum eOrgElementType
        Head_Office = 1
        Zone
        Department
        Branch
    End Enum

    ''' <summary>
    ''' AUDITOR 601, CASHIER 602 and DIRECTOR 603 are consecutive, then TELLER jumps to 606, leaving
    ''' 604 and 605 unused.
    ''' </summary>
    Public Enum eResponsibility
        AUDITOR = 601
        CASHIER
        DIRECTOR
        TELLER = 606
    End Enum

    ''' <summary>
    ''' Administrator 50 through Auditor 55 are consecutive; System_Administrator is pinned at 126.
    ''' </summary>
    Public Enum eUserLevel
        Administrator = 50
        Branch_Manager
        Officer
        Passing_Officer
        Clerk
        Auditor
        System_Administrator = 126
    End Enum

End Class
