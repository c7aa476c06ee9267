Imports System.Data
Imports System.Data.Common

Partial Public Class SqlStoredProcedureExecutor

    Public Shared Function pr_c_LoanRepayment(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal emiCalculationMethod As Integer?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal expiryDate As Date?, ByVal installmentFrequency As Short?, ByVal interestCompoundingFrequency As Short?, ByVal firstInstallmentDate As Date?, ByVal amount As Decimal?, ByVal installmentAmount As Decimal?, ByVal interestRate As Decimal?, ByVal sanctionedDate As Date?, ByVal periodInMonths As Decimal?, ByVal userId As Integer?, ByVal saveEMIChart As Boolean?, ByVal effectiveDate As Date?, ByRef emi As Decimal?, ByRef principalInstallment As Decimal?, ByRef interestInstallment As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_c_LoanRepayment is not available."
        Return Nothing
    End Function

    Public Shared Function pr_c_LoanInterestCalculation(ByRef returnValue As Integer, ByVal startDate As Date?, ByVal endDate As Date?, ByVal accountHeadId As Integer?, ByVal receivablePrinciple As Integer?, ByVal userId As Integer?, ByVal accountId As Integer?, ByVal interestFlag As Boolean?, ByVal calculateInterestUnposted As Boolean?, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_c_LoanInterestCalculation is not available."
        Return Nothing
    End Function

    Public Shared Function pr_c_CCIntProductCalculationWithLimit(ByRef returnValue As Integer, ByVal startDate As Date?, ByVal endDate As Date?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal calculateUnpostedInterest As Boolean?, ByVal interestFlag As Boolean?, ByVal userId As Integer?, ByRef interestRate As Decimal?, ByRef interestAmount As Decimal?, ByRef penalInterestAmount As Decimal?, ByRef totalInterestAmount As Decimal?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_c_CCIntProductCalculationWithLimit is not available."
        Return Nothing
    End Function

    Public Shared Function pr_c_LoanInterestPosting(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountHeadId As Integer?, ByVal orgElementId As Integer?, ByVal fromDate As Date?, ByVal toDate As Date?, ByVal passOfficer As Integer?, ByVal isInTransaction As Boolean?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_c_LoanInterestPosting is not available."
        Return Nothing
    End Function

    Public Shared Function pr_c_UpdateRepayment(ByRef returnValue As Integer, ByVal repaymentScheduleId As Integer?, ByVal amount As Decimal?, ByVal userId As Integer?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_c_UpdateRepayment is not available."
        Return Nothing
    End Function

End Class
