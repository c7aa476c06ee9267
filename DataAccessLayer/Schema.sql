-- Schema of the retail banking database: one table per Model class, the view the loan code reads.
-- The first column of each table is its key; an INTEGER PRIMARY KEY numbers itself on insert.
-- Amounts and rates are REAL, so every value keeps its fraction whatever the other rows hold;
-- b_Code.SubCode is NUMERIC, so a numeric code compares as a number and 'SI' stays text.
CREATE TABLE a_User (
    UserId INTEGER PRIMARY KEY,
    Level INT,
    Status INT,
    OrgElementId INT
);
CREATE TABLE b_Account (
    AccountId INTEGER PRIMARY KEY,
    AccountHeadId INT,
    AccountNumber INT,
    AccountNumberForDisplay NVARCHAR(200),
    AccountOpenDate DATETIME,
    AccountStatusCode INT,
    Balance REAL,
    CategoryCode INT,
    ClientId INT,
    EnteredBy INT,
    LastModifiedBy INT,
    LastModifiedOn DATETIME,
    OrgElementId INT,
    PassedBy INT,
    SuccessFlag INT
);
CREATE TABLE b_AccountLockDetails (
    AccountId INT,
    UserId INT,
    OrgElementId INT,
    OperationDescription NVARCHAR(200)
);
CREATE TABLE b_AccountSocietyMapping (
    AccountId INT,
    RegistrationNo NVARCHAR(200)
);
CREATE TABLE b_Address (
    AddressId INTEGER PRIMARY KEY,
    AddressLine1 NVARCHAR(200),
    AddressLine2 NVARCHAR(200),
    AddressLine3 NVARCHAR(200),
    AddressLine4 NVARCHAR(200)
);
CREATE TABLE b_Agent (
    AgentId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE b_AgentGuarantor (
    AgentGuarantorId INTEGER PRIMARY KEY,
    AgentId INT,
    AddressId INT
);
CREATE TABLE b_ApplicationConfig (
    OrgElementId INT,
    ConnectionStringName NVARCHAR(200)
);
CREATE TABLE b_Client (
    ClientId INTEGER PRIMARY KEY,
    TitleId INT,
    Title NVARCHAR(200),
    Name1 NVARCHAR(200),
    Name2 NVARCHAR(200),
    Name3 NVARCHAR(200),
    Pan NVARCHAR(200),
    AddressId INT,
    GuardianAddressId INT,
    OccupationAddressId INT
);
CREATE TABLE b_Code (
    CodeId INTEGER PRIMARY KEY,
    MainCode NVARCHAR(200),
    SubCode NUMERIC,
    Description NVARCHAR(200),
    Param1 NVARCHAR(200)
);
CREATE TABLE b_Interest (
    AccountId INT,
    ToDate DATETIME,
    OpeningBalance REAL,
    OpeningInterest REAL,
    CurrentInterest REAL,
    InterestReceivablePayable REAL,
    InterestReceivedPaid REAL
);
CREATE TABLE b_Joint (
    JointId INTEGER PRIMARY KEY,
    AccountId INT,
    AddressId INT
);
CREATE TABLE b_ModificationLog (
    ModificationLogId INTEGER PRIMARY KEY,
    AccountId INT,
    TableName NVARCHAR(200),
    ColumnName NVARCHAR(200),
    OldValue NVARCHAR(200),
    NewValue NVARCHAR(200),
    AcceptRejectFlag BIT,
    EnteredBy INT,
    PassedBy INT,
    TransactionDate DATETIME
);
CREATE TABLE b_Nominee (
    NomineeId INTEGER PRIMARY KEY,
    AccountId INT,
    AddressId INT
);
CREATE TABLE b_SpecialInstruction (
    SpecialInstructionId INTEGER PRIMARY KEY,
    AccountId INT,
    InstructionNumber INT,
    InstructionDescription NVARCHAR(200)
);
CREATE TABLE c_CCAddLimit (
    CcAddLimitId INTEGER PRIMARY KEY,
    AccountId INT,
    AddExtentionLimitFlag NVARCHAR(200),
    PassedBy INT
);
CREATE TABLE c_CCRenewalHistory (
    AccountId INT
);
CREATE TABLE c_DisbursementSchedule (
    DisbursementScheduleId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE c_FdLienInfo (
    FdLienInfoId INTEGER PRIMARY KEY,
    LoanAccountId INT,
    DepositAccountId INT,
    LienAmount REAL,
    IsActive BIT
);
CREATE TABLE c_GoldDetails (
    GoldDetailsId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE c_Guarantor (
    GuarantorId INTEGER PRIMARY KEY,
    AccountId INT,
    AddressId INT,
    OccupationAddressId INT
);
CREATE TABLE c_Insurance (
    InsuranceId INTEGER PRIMARY KEY,
    AccountId INT,
    AddressId INT
);
CREATE TABLE c_Loan (
    LoanId INTEGER PRIMARY KEY,
    AccountId INT,
    LoanSchemeId INT,
    ApplicationDate DATETIME,
    ApprovalDate DATETIME,
    LoanPeriod INT,
    ExpiryDate DATETIME,
    LoanAmount REAL,
    DisbursementAmount REAL,
    InstallmentAmount REAL,
    InterestInstallmentAmount REAL,
    InstallmentAppliedFrequency INT,
    InterestCalculationMethod INT,
    FirstPrincipleDueDate DATETIME,
    CreatedBy INT,
    CreatedOn DATETIME,
    LastModifiedBy INT,
    LastModifiedOn DATETIME
);
CREATE TABLE c_LoanEmployerDetail (
    LoanEmployerDetailId INTEGER PRIMARY KEY,
    AccountId INT,
    AddressId INT,
    EmployerName NVARCHAR(200)
);
CREATE TABLE c_LoanInterestHistory (
    AccountId INT,
    FromDate DATETIME,
    ToDate DATETIME,
    InterestRate REAL,
    PenalInterestRateAfterExpiry REAL
);
CREATE TABLE c_LoanNscDetail (
    LoanNscDetailId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE c_OtherSecurity (
    OtherSecurityDetailsId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE c_RepaymentSchedule (
    RepaymentScheduleId INTEGER PRIMARY KEY,
    AccountId INT,
    CurrentInstallmentNumber INT,
    TotalInstallments INT,
    ExpectedDate DATETIME,
    EMI REAL,
    ExpectedBalance REAL,
    ExpectedInterestAmount REAL,
    InterestRate REAL,
    CreatedBy INT,
    CreatedOn DATETIME
);
CREATE TABLE c_StockDetails (
    StockDetailsId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE c_Subsidy (
    SubsidyId INTEGER PRIMARY KEY,
    AccountId INT
);
CREATE TABLE d_Fd (
    AccountId INT,
    DepositSchemeId INT,
    DepositDate DATETIME,
    DepositPeriod INT,
    DepositAmount REAL,
    InterestRate REAL,
    MaturityDate DATETIME,
    MaturityAmount REAL,
    MaturityIntimation BIT,
    LienNotation BIT,
    TDSAmount REAL
);
CREATE TABLE d_Rd (
    AccountId INT,
    SchemeCodeId INT,
    DepositPeriod INT,
    InstallmentAmount REAL,
    InstallmentFreeqency INT,
    InterestRate REAL,
    MaturityDate DATETIME,
    MaturityAmount REAL
);
CREATE TABLE g_AccountHead (
    AccountHeadId INTEGER PRIMARY KEY,
    AccountHeadCode NVARCHAR(200),
    AccountTypeCode INT
);
CREATE TABLE g_BankVariables (
    Name NVARCHAR(200),
    Value NVARCHAR(200)
);
CREATE TABLE g_OrgElement (
    OrgElementId INTEGER PRIMARY KEY,
    Code NVARCHAR(200)
);
CREATE TABLE g_Title (
    TitleId INTEGER PRIMARY KEY,
    ShortName NVARCHAR(200)
);
CREATE TABLE p_SchemeDetails (
    SchemeId INTEGER PRIMARY KEY,
    InterestCompoundingFrequencyId INT
);
CREATE TABLE x_ChequeBook (
    ChequeBookId INTEGER PRIMARY KEY,
    AccountId INT,
    PassedBy INT
);
CREATE TABLE x_Transaction (
    TransactionId INTEGER PRIMARY KEY,
    BatchNumber INT,
    OrgElementId INT,
    AccountHeadId INT,
    AccountId INT,
    TokenNumber INT,
    TransactionDate DATETIME,
    TransactionType INT,
    ModeOfTransactionCode INT,
    TransactionDescriptionId INT,
    Remarks NVARCHAR(200),
    EnteredBy INT,
    PassFlag INT,
    PassedBy INT,
    ChequeNumber INT,
    ChequeDate DATETIME,
    ChequePaidTo NVARCHAR(200),
    TransactionAmount REAL,
    Source INT,
    SlipNumber NVARCHAR(200),
    InstrumentTypeId INT,
    InstrumentId INT,
    OtherReceivableId INT,
    AgentClientId INT
);
CREATE TABLE x_TransactionAnyWhere (
    TransactionAnyWhereId INTEGER PRIMARY KEY,
    OrgElementId INT,
    AccountHeadId INT,
    AccountId INT,
    TransactionDate DATETIME,
    TransactionType INT,
    TransactionDescriptionId INT,
    Remarks NVARCHAR(200),
    InstrumentTypeId INT,
    InstrumentNo INT,
    InstrumentDate DATETIME,
    TransactionAmount REAL,
    TokenNo INT,
    PassFlag INT,
    PassedBy INT
);
CREATE TABLE x_TransactionDescription (
    TransactionDescriptionId INTEGER PRIMARY KEY,
    Description NVARCHAR(200),
    AccountTypeCode INT,
    DebitCredit INT
);
-- Values kept by pr_b_LogOldValues until pr_b_logModification compares them.
CREATE TABLE b_OldValues (
    LogId NVARCHAR(36),
    AccountId INT,
    TableName NVARCHAR(200),
    RowKey INT,
    ColumnName NVARCHAR(200),
    OldValue NVARCHAR(200)
);
CREATE VIEW vw_DepositDetails AS
    SELECT AccountId, DepositAmount, InterestRate FROM d_Fd;
