Imports System.Data
Imports System.Data.Common

Partial Public Class SqlStoredProcedureExecutor

    Public Shared Function pr_x_transaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal batchNumber As Integer?, ByVal transactionId As Integer?, ByVal orgElementId As Integer?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal tokenNumber As Integer?, ByVal transactionDate As Date?, ByVal transactionType As Integer?, ByVal modeOfTransactionCode As Integer?, ByVal transactionDescriptionId As Integer?, ByVal remarks As String, ByVal enteredBy As Integer?, ByVal chequeNumber As Integer?, ByVal chequeDate As Date?, ByVal chequePaidTo As String, ByVal transactionAmount As Decimal?, ByVal source As Integer?, ByVal passFlag As Integer?, ByVal contraAccountHeadId As Integer?, ByVal contraAccountId As Integer?, ByVal contraTransactionType As Integer?, ByVal contraTransactionDescriptionId As Integer?, ByVal contraRemarks As String, ByVal slipNumber As String, ByVal doCashierTransaction As Boolean?, ByVal doCheckBalance As Boolean?, ByVal doPass As Boolean?, ByRef newTransactionNumber As Integer?, ByRef newContraTransactionNumber As Integer?, ByVal isInTransaction As Boolean?, ByVal bankId As Integer?, ByVal branchId As Integer?, ByVal instrumentTypeId As Integer?, ByVal instrumentId As Integer?, ByVal otherReceivableId As Integer?, ByVal contraOtherReceivableId As Integer?, ByVal agentClientId As Integer?, ByVal denominationXml As String, ByVal macAddress As String, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        errorMessage = "pr_x_transaction is not available."
        Return Nothing
    End Function

    Public Shared Function pr_x_transactionQuick(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal account As String, ByVal instrumentNo As Integer?, ByVal instrumentDate As Date?, ByVal amount As Decimal?, ByVal transactionDescriptionId As Integer?, ByVal slipNumber As String, ByVal remarks As String, ByVal enteredBy As Integer?, ByRef newTransactionNumber As Integer?, ByVal doCashierTransaction As Boolean?, ByVal denominationXml As String, ByVal doPass As Boolean?, ByRef newLedgerId As Integer?, ByVal macAddress As String, ByRef instrumentTypeId As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String) As DataSet
        errorMessage = "pr_x_transactionQuick is not available."
        Return Nothing
    End Function

    Public Shared Sub pr_x_passTransaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal transactionNumber As Integer?, ByVal passingOfficer As Integer?, ByVal doCashierTransaction As Boolean?, ByVal isAnotherLogin As Boolean?, ByRef anotherLogin As String, ByVal anotherLoginUserId As Integer?, ByVal macAddress As String, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False)
        errorMessage = "pr_x_passTransaction is not available."
    End Sub

    Public Shared Sub pr_x_deleteTransaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal batchNumber As Integer?, ByVal transactionNumber As Integer?, ByVal userId As Integer?, ByVal doDeleteFromLinked As Boolean?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False)
        errorMessage = "pr_x_deleteTransaction is not available."
    End Sub

    Public Shared Sub pr_x_transactionAnyWhereTheirBranchEffects(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal transactionDate As Date?, ByVal transactionType As Integer?, ByVal transactionDescriptionId As Integer?, ByVal remarks As String, ByVal instrumentTypeId As Integer?, ByVal instrumentNo As Integer?, ByVal instrumentDate As Date?, ByVal transactionAmount As Decimal?, ByVal tokenNo As Integer?, ByVal userId As Integer?, ByVal orgElementId As Integer?, ByVal theirBranchRemarks As String, ByRef newTransactionNumber As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String)
        errorMessage = "pr_x_transactionAnyWhereTheirBranchEffects is not available."
    End Sub

    Public Shared Sub pr_x_transactionAnyWhereOurBranchEffects(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal transactionAnyWhereId As Integer?, ByVal orgElementId As Integer?, ByVal userId As Integer?, ByVal ourBranchRemarks As String, ByRef newTransactionNumber As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String)
        errorMessage = "pr_x_transactionAnyWhereOurBranchEffects is not available."
    End Sub

End Class
