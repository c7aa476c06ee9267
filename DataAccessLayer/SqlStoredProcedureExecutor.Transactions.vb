Imports System.Data
Imports System.Data.Common
Imports Pelravia.Bank.Model

Partial Public Class SqlStoredProcedureExecutor

    ''' <summary>
    ''' With a batch number and no account, passes every unpassed transaction of the batch, the
    ''' placeholder's EnteredBy being the passing officer. With a transactionId, updates that unpassed
    ''' transaction and gives no new number. Otherwise saves the transaction, and the contra entry
    ''' when a contra account is given, in one batch numbered after the first entry; doPass passes
    ''' what it saves.
    ''' </summary>
    Public Shared Function pr_x_transaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal batchNumber As Integer?, ByVal transactionId As Integer?, ByVal orgElementId As Integer?, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal tokenNumber As Integer?, ByVal transactionDate As Date?, ByVal transactionType As Integer?, ByVal modeOfTransactionCode As Integer?, ByVal transactionDescriptionId As Integer?, ByVal remarks As String, ByVal enteredBy As Integer?, ByVal chequeNumber As Integer?, ByVal chequeDate As Date?, ByVal chequePaidTo As String, ByVal transactionAmount As Decimal?, ByVal source As Integer?, ByVal passFlag As Integer?, ByVal contraAccountHeadId As Integer?, ByVal contraAccountId As Integer?, ByVal contraTransactionType As Integer?, ByVal contraTransactionDescriptionId As Integer?, ByVal contraRemarks As String, ByVal slipNumber As String, ByVal doCashierTransaction As Boolean?, ByVal doCheckBalance As Boolean?, ByVal doPass As Boolean?, ByRef newTransactionNumber As Integer?, ByRef newContraTransactionNumber As Integer?, ByVal isInTransaction As Boolean?, ByVal bankId As Integer?, ByVal branchId As Integer?, ByVal instrumentTypeId As Integer?, ByVal instrumentId As Integer?, ByVal otherReceivableId As Integer?, ByVal contraOtherReceivableId As Integer?, ByVal agentClientId As Integer?, ByVal denominationXml As String, ByVal macAddress As String, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False) As DataSet
        ' The outputs go through locals because VB does not allow ByRef parameters inside a
        ' lambda; they are copied out after InTransaction.
        Dim refusal As String = Nothing
        Dim newId, contraId As Integer?
        returnValue = 0
        InTransaction(transaction, Nothing,
            Sub(tx)
                ' In this mode enteredBy is recorded as the passing officer of every row found.
                If batchNumber.HasValue AndAlso Not accountId.HasValue Then
                    For Each row As DataRow In Table(tx, "select TransactionId from x_Transaction where BatchNumber = @p0 and PassFlag = 0", batchNumber).Rows
                        Pass(tx, CInt(row("TransactionId")), enteredBy)
                    Next
                    ' Returning here leaves both new numbers Nothing.
                    Return
                End If
                ' The contra account is checked only when one is given. The first missing account
                ' stops the call before anything is written.
                For Each id As Integer? In If(contraAccountId.HasValue, {accountId, contraAccountId}, {accountId})
                    If Not AccountExists(tx, id) Then
                        refusal = String.Format("Account {0} does not exist.", id)
                        Return
                    End If
                Next
                ' PassFlag defaults to 0. Dalc skips properties that are Nothing, so an argument
                ' left Nothing takes the column default on insert, or keeps the stored value on
                ' update.
                Dim entry As New x_Transaction With {.BatchNumber = batchNumber, .OrgElementId = orgElementId, .AccountHeadId = accountHeadId, .AccountId = accountId,
                    .TokenNumber = tokenNumber, .TransactionDate = transactionDate, .TransactionType = transactionType, .ModeOfTransactionCode = modeOfTransactionCode,
                    .TransactionDescriptionId = transactionDescriptionId, .Remarks = remarks, .EnteredBy = enteredBy, .PassFlag = If(passFlag, 0), .ChequeNumber = chequeNumber,
                    .ChequeDate = chequeDate, .ChequePaidTo = chequePaidTo, .TransactionAmount = transactionAmount, .Source = source, .SlipNumber = slipNumber,
                    .InstrumentTypeId = instrumentTypeId, .InstrumentId = instrumentId, .OtherReceivableId = otherReceivableId, .AgentClientId = agentClientId}
                If transactionId.HasValue Then
                    ' Only an unpassed row may be edited; otherwise FindUnpassed fills refusal.
                    If FindUnpassed(tx, transactionId, refusal) Is Nothing Then Return
                    ' The key set here is what Update by key matches on. The contra arguments play
                    ' no part in this mode.
                    entry.TransactionId = transactionId
                    x_TransactionDalc.Update(entry, tx)
                    If doPass Then Pass(tx, transactionId.Value, enteredBy)
                    Return
                End If
                ' When batchNumber is Nothing, Save writes the new id into entry.BatchNumber, and
                ' because entry is reused below, the contra entry inherits that same batch.
                ' TransactionId stays Nothing, so each Insert lets the database assign the key.
                newId = Save(tx, entry)
                If contraAccountId.HasValue Then
                    ' Only the head, account, type, description, remarks and receivable change;
                    ' the amount, date, token, cheque and all the rest are shared by both entries.
                    entry.AccountHeadId = contraAccountHeadId
                    entry.AccountId = contraAccountId
                    entry.TransactionType = contraTransactionType
                    entry.TransactionDescriptionId = contraTransactionDescriptionId
                    entry.Remarks = contraRemarks
                    entry.OtherReceivableId = contraOtherReceivableId
                    contraId = Save(tx, entry)
                End If
                ' Both entries are saved before either is passed, and a doPass of Nothing counts
                ' as False.
                If doPass Then
                    For Each id As Integer? In {newId, contraId}
                        If id.HasValue Then Pass(tx, id.Value, enteredBy)
                    Next
                End If
            End Sub)
        errorMessage = refusal
        newTransactionNumber = newId
        newContraTransactionNumber = contraId
        ' No data set is returned; results come back only through the ByRef arguments.
        Return Nothing
    End Function

    ''' <summary>
    ''' Saves a transaction today on the account with this display number; the direction is the
    ''' DebitCredit of its x_TransactionDescription row.
    ''' </summary>
    Public Shared Function pr_x_transactionQuick(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal account As String, ByVal instrumentNo As Integer?, ByVal instrumentDate As Date?, ByVal amount As Decimal?, ByVal transactionDescriptionId As Integer?, ByVal slipNumber As String, ByVal remarks As String, ByVal enteredBy As Integer?, ByRef newTransactionNumber As Integer?, ByVal doCashierTransaction As Boolean?, ByVal denominationXml As String, ByVal doPass As Boolean?, ByRef newLedgerId As Integer?, ByVal macAddress As String, ByRef instrumentTypeId As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String) As DataSet
        Dim refusal As String = Nothing
        Dim newId As Integer?
        ' Copied to a local because the lambda below cannot use the ByRef parameter; it is not
        ' written back.
        Dim instrumentType As Integer? = instrumentTypeId
        returnValue = 0
        InTransaction(transaction, connectionStringName,
            Sub(tx)
                ' If several accounts share the display number, the first row returned is used.
                Dim accounts As DataTable = Table(tx, "select AccountId, AccountHeadId, OrgElementId from b_Account where AccountNumberForDisplay = @p0", account)
                ' Both lookups run before either is checked. A missing description row gives
                ' Nothing and a null DebitCredit gives DBNull, and both are refused.
                Dim direction As Object = Scalar(tx, "select DebitCredit from x_TransactionDescription where TransactionDescriptionId = @p0", transactionDescriptionId)
                If accounts.Rows.Count = 0 Then
                    refusal = String.Format("Account {0} does not exist.", account)
                ElseIf direction Is Nothing OrElse IsDBNull(direction) Then
                    refusal = String.Format("Transaction description {0} does not exist.", transactionDescriptionId)
                Else
                    Dim found As DataRow = accounts.Rows(0)
                    ' DebitCredit becomes the TransactionType as it is, so, as Pass reads it, 1
                    ' debits and any other value credits. instrumentNo fills both InstrumentId and
                    ' ChequeNumber, and the date is always today.
                    newId = Save(tx, New x_Transaction With {.OrgElementId = DbValue(Of Integer)(found("OrgElementId")), .AccountHeadId = DbValue(Of Integer)(found("AccountHeadId")),
                        .AccountId = CInt(found("AccountId")), .TransactionDate = Date.Today, .TransactionType = CInt(direction), .TransactionDescriptionId = transactionDescriptionId,
                        .Remarks = remarks, .EnteredBy = enteredBy, .PassFlag = 0, .TransactionAmount = amount, .SlipNumber = slipNumber,
                        .InstrumentTypeId = instrumentType, .InstrumentId = instrumentNo, .ChequeNumber = instrumentNo, .ChequeDate = instrumentDate})
                    If doPass Then Pass(tx, newId.Value, enteredBy)
                End If
            End Sub)
        errorMessage = refusal
        newTransactionNumber = newId
        Return Nothing
    End Function

    ''' <summary>Refuses an unknown or passed transaction, and the officer who entered it.</summary>
    Public Shared Sub pr_x_passTransaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal transactionNumber As Integer?, ByVal passingOfficer As Integer?, ByVal doCashierTransaction As Boolean?, ByVal isAnotherLogin As Boolean?, ByRef anotherLogin As String, ByVal anotherLoginUserId As Integer?, ByVal macAddress As String, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False)
        Dim refusal As String = Nothing
        returnValue = 0
        InTransaction(transaction, Nothing,
            Sub(tx)
                Dim found As DataRow = FindUnpassed(tx, transactionNumber, refusal)
                If found Is Nothing Then Return
                ' The officer who entered a transaction may not pass it. Both sides are Integer?,
                ' so when EnteredBy is null and passingOfficer is Nothing they count as equal, and
                ' the pass is refused too.
                If Object.Equals(DbValue(Of Integer)(found("EnteredBy")), passingOfficer) Then
                    refusal = "Same user can not pass transaction."
                Else
                    Pass(tx, transactionNumber.Value, passingOfficer)
                End If
            End Sub)
        errorMessage = refusal
    End Sub

    ''' <summary>
    ''' Deletes an unpassed transaction with the rest of its own batch, so a transfer goes whole by
    ''' either entry, or every unpassed transaction of a batch. A passed transaction is refused.
    ''' </summary>
    Public Shared Sub pr_x_deleteTransaction(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal batchNumber As Integer?, ByVal transactionNumber As Integer?, ByVal userId As Integer?, ByVal doDeleteFromLinked As Boolean?, ByRef errorMessage As String, Optional ByVal debug As Boolean? = False)
        Dim refusal As String = Nothing
        returnValue = 0
        InTransaction(transaction, Nothing,
            Sub(tx)
                If transactionNumber.HasValue Then
                    Dim found As DataRow = FindUnpassed(tx, transactionNumber, refusal)
                    ' Deletes the row together with the unpassed rest of its batch, so deleting
                    ' either entry of a transfer removes both. Passed rows of the batch stay,
                    ' because of PassFlag = 0.
                    If found IsNot Nothing Then Scalar(tx, "delete from x_Transaction where PassFlag = 0 and (TransactionId = @p0 or BatchNumber = @p1)", transactionNumber, found("BatchNumber"))
                Else
                    ' This mode refuses nothing: a batch with no unpassed rows simply deletes
                    ' nothing.
                    Scalar(tx, "delete from x_Transaction where PassFlag = 0 and BatchNumber = @p0", batchNumber)
                End If
            End Sub)
        errorMessage = refusal
    End Sub

    ''' <summary>Posts and passes, on the account's own branch database, a transaction entered at another branch.</summary>
    Public Shared Sub pr_x_transactionAnyWhereTheirBranchEffects(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountHeadId As Integer?, ByVal accountId As Integer?, ByVal transactionDate As Date?, ByVal transactionType As Integer?, ByVal transactionDescriptionId As Integer?, ByVal remarks As String, ByVal instrumentTypeId As Integer?, ByVal instrumentNo As Integer?, ByVal instrumentDate As Date?, ByVal transactionAmount As Decimal?, ByVal tokenNo As Integer?, ByVal userId As Integer?, ByVal orgElementId As Integer?, ByVal theirBranchRemarks As String, ByRef newTransactionNumber As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String)
        Dim refusal As String = Nothing
        Dim newId As Integer?
        returnValue = 0
        InTransaction(transaction, connectionStringName,
            Sub(tx)
                If Not AccountExists(tx, accountId) Then
                    refusal = String.Format("Account {0} does not exist.", accountId)
                    Return
                End If
                ' theirBranchRemarks, when given, replaces remarks.
                newId = Save(tx, New x_Transaction With {.OrgElementId = orgElementId, .AccountHeadId = accountHeadId, .AccountId = accountId, .TokenNumber = tokenNo,
                    .TransactionDate = transactionDate, .TransactionType = transactionType, .TransactionDescriptionId = transactionDescriptionId,
                    .Remarks = If(theirBranchRemarks, remarks), .EnteredBy = userId, .PassFlag = 0, .TransactionAmount = transactionAmount,
                    .InstrumentTypeId = instrumentTypeId, .InstrumentId = instrumentNo, .ChequeNumber = instrumentNo, .ChequeDate = instrumentDate})
                ' Passed at once by userId, the same officer who entered it.
                Pass(tx, newId.Value, userId)
            End Sub)
        errorMessage = refusal
        newTransactionNumber = newId
    End Sub

    ''' <summary>Marks our branch's x_TransactionAnyWhere row passed; a passed one is refused.</summary>
    Public Shared Sub pr_x_transactionAnyWhereOurBranchEffects(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal transactionAnyWhereId As Integer?, ByVal orgElementId As Integer?, ByVal userId As Integer?, ByVal ourBranchRemarks As String, ByRef newTransactionNumber As Integer?, ByRef errorMessage As String, ByVal debug As Boolean?, ByVal connectionStringName As String)
        Dim refusal As String = Nothing
        returnValue = 0
        InTransaction(transaction, connectionStringName,
            Sub(tx)
                ' The PassFlag test and the update are one statement, so a passed row is never
                ' touched, and a null PassFlag counts as unpassed. The count of changed rows tells
                ' which case happened.
                If CInt(Scalar(tx, "update x_TransactionAnyWhere set PassFlag = 1, PassedBy = @p1 where TransactionAnyWhereId = @p0 and isnull(PassFlag, 0) = 0; select changes()", transactionAnyWhereId, userId)) = 0 Then
                    ' Zero changed rows covers both an unknown id and a row already passed, hence
                    ' one message for both.
                    refusal = String.Format("Transaction {0} is already passed or does not exist.", transactionAnyWhereId)
                End If
            End Sub)
        errorMessage = refusal
    End Sub

    Private Shared Function AccountExists(ByVal transaction As DbTransaction, ByVal accountId As Integer?) As Boolean
        ' Any positive count is true, however many rows match.
        Return CInt(Scalar(transaction, "select count(*) from b_Account where AccountId = @p0", accountId)) > 0
    End Function

    ''' <summary>The unpassed transaction's row; Nothing, with the refusal, when it is unknown or passed.</summary>
    Private Shared Function FindUnpassed(ByVal transaction As DbTransaction, ByVal transactionId As Integer?, ByRef refusal As String) As DataRow
        Dim found As DataTable = Table(transaction, "select PassFlag, EnteredBy, BatchNumber from x_Transaction where TransactionId = @p0", transactionId)
        If found.Rows.Count = 0 Then
            refusal = String.Format("Transaction {0} does not exist.", transactionId)
        ElseIf CInt(found.Rows(0)("PassFlag")) = 1 Then
            refusal = String.Format("Transaction {0} is already passed.", transactionId)
        Else
            ' The returned row carries EnteredBy and BatchNumber for the pass and delete checks.
            Return found.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>Inserts the entry; a batch number not given is the entry's own number.</summary>
    Private Shared Function Save(ByVal transaction As DbTransaction, ByVal entry As x_Transaction) As Integer
        Dim id As Integer
        ' Insert reports the new identity through its ByRef newId argument.
        x_TransactionDalc.Insert(entry, transaction, id)
        If Not entry.BatchNumber.HasValue Then
            ' Set on the object as well as on the row, so a caller that reuses entry, as
            ' pr_x_transaction does for the contra entry, keeps the same batch.
            entry.BatchNumber = id
            Scalar(transaction, "update x_Transaction set BatchNumber = @p0 where TransactionId = @p0", id)
        End If
        Return id
    End Function

    ''' <summary>Sets PassFlag 1 and PassedBy, and moves the account's balance: credit +, debit −.</summary>
    Private Shared Sub Pass(ByVal transaction As DbTransaction, ByVal transactionId As Integer, ByVal officer As Integer?)
        ' Rows(0) needs the transaction to exist. Pass does not look at PassFlag itself, so each
        ' caller hands it only unpassed ids: a fresh Save, FindUnpassed, or the batch query's
        ' PassFlag = 0. Passing a row twice would move the balance twice.
        Dim entry As DataRow = Table(transaction, "select AccountId, TransactionType, TransactionAmount from x_Transaction where TransactionId = @p0", transactionId).Rows(0)
        Scalar(transaction, "update x_Transaction set PassFlag = 1, PassedBy = @p1 where TransactionId = @p0", transactionId, officer)
        ' Type 1 subtracts and any other type adds: a debit of 500 moves Balance by −500, and a
        ' credit of 500 by +500.
        Dim amount As Decimal = CDec(entry("TransactionAmount")) * If(CInt(entry("TransactionType")) = 1, -1, 1)
        ' A null Balance starts from 0.
        Scalar(transaction, "update b_Account set Balance = isnull(Balance, 0) + @p1 where AccountId = @p0", entry("AccountId"), amount)
    End Sub

    Private Shared Function DbValue(Of TValue As Structure)(ByVal value As Object) As TValue?
        ' DBNull becomes Nothing, so a null column reads as an empty Integer? or Date? instead of
        ' failing to convert.
        If IsDBNull(value) Then Return Nothing
        ' Other values are converted, so a Long 7 from the provider reads as Integer 7.
        Return CType(Convert.ChangeType(value, GetType(TValue)), TValue)
    End Function

End Class
