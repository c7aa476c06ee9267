''' <summary>
''' One plain class per table. The first property of each is the table's key.
''' </summary>

Public Class a_User
    ''' <summary>
    ''' Not among the account records, so changes to users never reach b_ModificationLog.
    ''' </summary>
    Public Property UserId As Integer?
    Public Property Level As Integer?
    Public Property Status As Integer?
    Public Property OrgElementId As Integer?
End Class

''' <summary>
''' Root of the account records: the modification snapshot starts from this table's row for the
''' account id, and b_Client is reached through this row's ClientId. Changing ClientId therefore
''' changes which client row is captured.
''' </summary>
Public Class b_Account
    Public Property AccountId As Integer?
    Public Property AccountHeadId As Integer?
    ''' <summary>
    ''' pr_b_GetMaxAccountNumber hands out the next number as one more than the highest among rows
    ''' with the same AccountHeadId and OrgElementId. Numbers therefore run separately per head and
    ''' org element, starting at 1.
    ''' </summary>
    Public Property AccountNumber As Integer?
    Public Property AccountNumberForDisplay As String
    Public Property AccountOpenDate As Date?
    Public Property AccountStatusCode As Integer?
    ''' <summary>
    ''' Like every column of the account records, a change here between the two snapshots is logged
    ''' as invariant-culture text.
    ''' </summary>
    Public Property Balance As Decimal?
    Public Property CategoryCode As Integer?
    Public Property ClientId As Integer?
    Public Property EnteredBy As Integer?
    Public Property LastModifiedBy As Integer?
    Public Property LastModifiedOn As Date?
    ''' <summary>
    ''' A null value is matched as 0 when numbering accounts, so accounts without one share the
    ''' sequence of org element 0.
    ''' </summary>
    Public Property OrgElementId As Integer?
    Public Property PassedBy As Integer?
    Public Property SuccessFlag As Integer?
End Class

''' <summary>
''' The lock code reads only the first row for an account when locking, and unlocking deletes every
''' row for it whichever user holds it.
''' </summary>
Public Class b_AccountLockDetails
    Public Property AccountId As Integer?
    ''' <summary>
    ''' Compared with the requesting user. Another user's id refuses the lock with a message naming
    ''' this id and OperationDescription. The same id leaves the row as it is.
    ''' </summary>
    Public Property UserId As Integer?
    Public Property OrgElementId As Integer?
    Public Property OperationDescription As String
End Class

''' <summary>
''' One of the account records tied by AccountId, so its rows appear in both snapshots and their
''' changes are logged.
''' </summary>
Public Class b_AccountSocietyMapping
    Public Property AccountId As Integer?
    Public Property RegistrationNo As String
End Class

''' <summary>
''' Not tied to the account directly. A row is captured only when an AddressId, GuardianAddressId or
''' OccupationAddressId column of an account record names it, and a row named several times is read
''' once.
''' </summary>
Public Class b_Address
    Public Property AddressId As Integer?
    Public Property AddressLine1 As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property AddressLine4 As String
End Class

Public Class b_Agent
    Public Property AgentId As Integer?
    Public Property AccountId As Integer?
End Class

''' <summary>
''' Not among the account records, so its AddressId is not followed, and neither this row nor the
''' address it names is captured in the snapshots.
''' </summary>
Public Class b_AgentGuarantor
    Public Property AgentGuarantorId As Integer?
    Public Property AgentId As Integer?
    Public Property AddressId As Integer?
End Class

Public Class b_ApplicationConfig
    Public Property OrgElementId As Integer?
    Public Property ConnectionStringName As String
End Class

''' <summary>
''' Captured through the account's ClientId rather than by AccountId. All three of its address
''' columns are names CurrentValues follows, so each address row they point to is captured with the
''' client.
''' </summary>
Public Class b_Client
    Public Property ClientId As Integer?
    Public Property TitleId As Integer?
    Public Property Title As String
    Public Property Name1 As String
    Public Property Name2 As String
    Public Property Name3 As String
    Public Property Pan As String
    Public Property AddressId As Integer?
    Public Property GuardianAddressId As Integer?
    Public Property OccupationAddressId As Integer?
End Class

Public Class b_Code
    Public Property CodeId As Integer?
    Public Property MainCode As String
    Public Property SubCode As String
    Public Property Description As String
    Public Property Param1 As String
End Class

''' <summary>
''' Keyed by account but not among the account records, so interest figures stay outside the
''' modification log.
''' </summary>
Public Class b_Interest
    Public Property AccountId As Integer?
    Public Property ToDate As Date?
    Public Property OpeningBalance As Decimal?
    Public Property OpeningInterest As Decimal?
    Public Property CurrentInterest As Decimal?
    Public Property InterestReceivablePayable As Decimal?
    Public Property InterestReceivedPaid As Decimal?
End Class

''' <summary>
''' Each row, and the address its AddressId names, is captured. A row added or removed between
''' snapshots logs every column with a null old or new value.
''' </summary>
Public Class b_Joint
    Public Property JointId As Integer?
    Public Property AccountId As Integer?
    Public Property AddressId As Integer?
End Class

''' <summary>
''' Filled by pr_b_logModification with one row per changed column. TableName and ColumnName come
''' from the snapshot key without its rowid, so changes to two rows of one table are told apart only
''' by their values.
''' </summary>
Public Class b_ModificationLog
    Public Property ModificationLogId As Integer?
    Public Property AccountId As Integer?
    Public Property TableName As String
    Public Property ColumnName As String
    ''' <summary>
    ''' Null when the row was added or the column was null before. NewValue is null when the row was
    ''' removed or the column became null.
    ''' </summary>
    Public Property OldValue As String
    Public Property NewValue As String
    ''' <summary>
    ''' Written as 0 for every logged change; PassedBy is not set by the logging code.
    ''' </summary>
    Public Property AcceptRejectFlag As Boolean?
    Public Property EnteredBy As Integer?
    Public Property PassedBy As Integer?
    Public Property TransactionDate As Date?
End Class

''' <summary>
''' Captured by AccountId, together with the address its AddressId names.
''' </summary>
Public Class b_Nominee
    Public Property NomineeId As Integer?
    Public Property AccountId As Integer?
    Public Property AddressId As Integer?
End Class

Public Class b_SpecialInstruction
    Public Property SpecialInstructionId As Integer?
    Public Property AccountId As Integer?
    Public Property InstructionNumber As Integer?
    Public Property InstructionDescription As String
End Class

''' <summary>
''' Captured by AccountId, so every column of each row, not just these properties, is compared,
''' because the snapshot selects all columns.
''' </summary>
Public Class c_CCAddLimit
    Public Property CcAddLimitId As Integer?
    Public Property AccountId As Integer?
    Public Property AddExtentionLimitFlag As String
    Public Property PassedBy As Integer?
End Class

Public Class c_CCRenewalHistory
    Public Property AccountId As Integer?
End Class

Public Class c_DisbursementSchedule
    Public Property DisbursementScheduleId As Integer?
    Public Property AccountId As Integer?
End Class

''' <summary>
''' Tied to the account through LoanAccountId, so liens are captured under the loan account. A lien
''' naming an account only as DepositAccountId is not captured for that account.
''' </summary>
Public Class c_FdLienInfo
    Public Property FdLienInfoId As Integer?
    Public Property LoanAccountId As Integer?
    Public Property DepositAccountId As Integer?
    Public Property LienAmount As Decimal?
    Public Property IsActive As Boolean?
End Class

Public Class c_GoldDetails
    Public Property GoldDetailsId As Integer?
    Public Property AccountId As Integer?
End Class

''' <summary>
''' Both AddressId and OccupationAddressId are followed, so both address rows are captured with the
''' guarantor.
''' </summary>
Public Class c_Guarantor
    Public Property GuarantorId As Integer?
    Public Property AccountId As Integer?
    Public Property AddressId As Integer?
    Public Property OccupationAddressId As Integer?
End Class

''' <summary>
''' Its AddressId is followed, so the insurance address row is captured too.
''' </summary>
Public Class c_Insurance
    Public Property InsuranceId As Integer?
    Public Property AccountId As Integer?
    Public Property AddressId As Integer?
End Class

''' <summary>
''' Captured by AccountId; every column selected from its rows becomes a snapshot key, whether or
''' not it appears here.
''' </summary>
Public Class c_Loan
    Public Property LoanId As Integer?
    Public Property AccountId As Integer?
    Public Property LoanSchemeId As Integer?
    Public Property ApplicationDate As Date?
    Public Property ApprovalDate As Date?
    Public Property LoanPeriod As Integer?
    Public Property ExpiryDate As Date?
    Public Property LoanAmount As Decimal?
    Public Property DisbursementAmount As Decimal?
    Public Property InstallmentAmount As Decimal?
    Public Property InterestInstallmentAmount As Decimal?
    Public Property InstallmentAppliedFrequency As Integer?
    Public Property InterestCalculationMethod As Integer?
    Public Property FirstPrincipleDueDate As Date?
    Public Property CreatedBy As Integer?
    Public Property CreatedOn As Date?
    Public Property LastModifiedBy As Integer?
    Public Property LastModifiedOn As Date?
End Class

''' <summary>
''' Its AddressId is followed, so the employer's address row is captured too.
''' </summary>
Public Class c_LoanEmployerDetail
    Public Property LoanEmployerDetailId As Integer?
    Public Property AccountId As Integer?
    Public Property AddressId As Integer?
    Public Property EmployerName As String
End Class

Public Class c_LoanInterestHistory
    Public Property AccountId As Integer?
    Public Property FromDate As Date?
    Public Property ToDate As Date?
    Public Property InterestRate As Decimal?
    Public Property PenalInterestRateAfterExpiry As Decimal?
End Class

Public Class c_LoanNscDetail
    Public Property LoanNscDetailId As Integer?
    Public Property AccountId As Integer?
End Class

Public Class c_OtherSecurity
    Public Property OtherSecurityDetailsId As Integer?
    Public Property AccountId As Integer?
End Class

''' <summary>
''' Not among the account records, so schedule changes are outside the modification log.
''' </summary>
Public Class c_RepaymentSchedule
    Public Property RepaymentScheduleId As Integer?
    Public Property AccountId As Integer?
    Public Property CurrentInstallmentNumber As Integer?
    Public Property TotalInstallments As Integer?
    Public Property ExpectedDate As Date?
    Public Property EMI As Decimal?
    Public Property ExpectedBalance As Decimal?
    Public Property ExpectedInterestAmount As Decimal?
    Public Property InterestRate As Decimal?
    Public Property CreatedBy As Integer?
    Public Property CreatedOn As Date?
End Class

Public Class c_StockDetails
    Public Property StockDetailsId As Integer?
    Public Property AccountId As Integer?
End Class

Public Class c_Subsidy
    Public Property SubsidyId As Integer?
    Public Property AccountId As Integer?
End Class

''' <summary>
''' Its first property is AccountId; snapshot rows of this table are told apart by the table's
''' rowid, not by any property.
''' </summary>
Public Class d_Fd
    Public Property AccountId As Integer?
    Public Property DepositSchemeId As Integer?
    Public Property DepositDate As Date?
    Public Property DepositPeriod As Integer?
    Public Property DepositAmount As Decimal?
    Public Property InterestRate As Decimal?
    Public Property MaturityDate As Date?
    Public Property MaturityAmount As Decimal?
    Public Property MaturityIntimation As Boolean?
    Public Property LienNotation As Boolean?
    Public Property TDSAmount As Decimal?
End Class

Public Class d_Rd
    Public Property AccountId As Integer?
    Public Property SchemeCodeId As Integer?
    Public Property DepositPeriod As Integer?
    Public Property InstallmentAmount As Decimal?
    Public Property InstallmentFreeqency As Integer?
    Public Property InterestRate As Decimal?
    Public Property MaturityDate As Date?
    Public Property MaturityAmount As Decimal?
End Class

''' <summary>
''' AccountHeadId here is the head within which account numbers are counted.
''' </summary>
Public Class g_AccountHead
    Public Property AccountHeadId As Integer?
    Public Property AccountHeadCode As String
    Public Property AccountTypeCode As Integer?
End Class

Public Class g_BankVariables
    Public Property Name As String
    Public Property Value As String
End Class

Public Class g_OrgElement
    Public Property OrgElementId As Integer?
    Public Property Code As String
End Class

Public Class g_Title
    Public Property TitleId As Integer?
    Public Property ShortName As String
End Class

Public Class p_SchemeDetails
    Public Property SchemeId As Integer?
    Public Property InterestCompoundingFrequencyId As Integer?
End Class

Public Class x_ChequeBook
    Public Property ChequeBookId As Integer?
    Public Property AccountId As Integer?
    Public Property PassedBy As Integer?
End Class

''' <summary>
''' Not among the account records, so posted transactions do not pass through the modification log.
''' </summary>
Public Class x_Transaction
    Public Property TransactionId As Integer?
    Public Property BatchNumber As Integer?
    Public Property OrgElementId As Integer?
    Public Property AccountHeadId As Integer?
    Public Property AccountId As Integer?
    Public Property TokenNumber As Integer?
    Public Property TransactionDate As Date?
    Public Property TransactionType As Integer?
    Public Property ModeOfTransactionCode As Integer?
    Public Property TransactionDescriptionId As Integer?
    Public Property Remarks As String
    Public Property EnteredBy As Integer?
    Public Property PassFlag As Integer?
    Public Property PassedBy As Integer?
    Public Property ChequeNumber As Integer?
    Public Property ChequeDate As Date?
    Public Property ChequePaidTo As String
    Public Property TransactionAmount As Decimal?
    Public Property Source As Integer?
    Public Property SlipNumber As String
    Public Property InstrumentTypeId As Integer?
    Public Property InstrumentId As Integer?
    Public Property OtherReceivableId As Integer?
    Public Property AgentClientId As Integer?
End Class

Public Class x_TransactionAnyWhere
    Public Property TransactionAnyWhereId As Integer?
    Public Property OrgElementId As Integer?
    Public Property AccountHeadId As Integer?
    Public Property AccountId As Integer?
    Public Property TransactionDate As Date?
    Public Property TransactionType As Integer?
    Public Property TransactionDescriptionId As Integer?
    Public Property Remarks As String
    Public Property InstrumentTypeId As Integer?
    Public Property InstrumentNo As Integer?
    Public Property InstrumentDate As Date?
    Public Property TransactionAmount As Decimal?
    Public Property TokenNo As Integer?
    Public Property PassFlag As Integer?
    Public Property PassedBy As Integer?
End Class

Public Class x_TransactionDescription
    Public Property TransactionDescriptionId As Integer?
    Public Property Description As String
    Public Property AccountTypeCode As Integer?
    Public Property DebitCredit As Integer?

    ''' <summary>
    ''' Leaves every property Nothing, for use with object initializers.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets only the id and description; AccountTypeCode and DebitCredit stay Nothing.
    ''' </summary>
    Public Sub New(ByVal transactionDescriptionId As Integer, ByVal description As String)
        Me.TransactionDescriptionId = transactionDescriptionId
        Me.Description = description
    End Sub
End Class
