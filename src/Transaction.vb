' Wraps the bank's transaction stored procedures and data-access classes behind Shared methods for
' saving, passing, deleting and looking up transactions. Every save overload funnels into
' SaveGenericTransaction and every delete overload into Delete, so each of those procedure calls
' and its error handling sits in one place. Procedure failures come back as an error message or an
' error number and are raised as ApplicationException. Most methods accept a DbTransaction so the
' caller can group several calls into one unit of work. PassAnyWhereTransaction instead opens its
' own transactions on two branch databases, with ours nested inside theirs. AccountWrapper
' separately extends b_Account with a society mapping and can copy its base properties from an
' existing account by reflection.
Imports Pelravia.Bank.Common.Utilities
Imports Pelravia.Bank.Model
Imports System.Data
Imports System.Data.Common
Imports Pelravia.Bank.Common
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Collections.Generic
Imports System.Text


''' <summary>
''' The class keeps no state: every member is Shared, and each call leaves its effects to a stored
''' procedure or a data-access class, inside the caller's DbTransaction where one is given.
''' </summary>
Public Class Transaction

#Region " Public Methods "

    ''' <summary>
    ''' Posts a whole batch by saving a placeholder transaction that carries only the batch's org
    ''' element, date, officer and source, with doPass set to True; no account, contra leg or bank
    ''' data is sent.
    ''' </summary>
    Public Shared Sub PostBatchTransaction(ByVal batchNumber As Nullable(Of Integer), ByVal orgElementId As Nullable(Of Integer), ByVal transactionDate As Nullable(Of DateTime), ByVal passingOfficer As Nullable(Of Integer), ByVal source As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction)

        Try
            Dim dummy As New x_Transaction
            With dummy
                .OrgElementId = orgElementId
                .TransactionDate = transactionDate
                ' A zero amount is set because SaveGenericTransaction reads
                ' TransactionAmount.Value, which fails on an empty Nullable.
                .TransactionAmount = 0
                .EnteredBy = passingOfficer
                .Source = source
            End With

            ' Any new transaction numbers the procedure reports are not kept; the batch number and
            ' the pass request carry the work.
            SaveGenericTransaction(batchNumber, dummy, Nothing, Nothing, Nothing, Nothing, Nothing, True, Nothing, Nothing, Nothing, Nothing, Nothing, transaction)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Saves one unpassed transaction for the given bank and branch. The result is the number the
    ''' procedure reports back, or else the TransactionId already held by value.
    ''' </summary>
    Public Shared Function SaveTransaction(ByVal value As Model.x_Transaction, ByVal bankId As Integer?, ByVal branchId As Integer?, ByVal transaction As System.Data.Common.DbTransaction) As Nullable(Of Integer)

        Dim newTransactionId As Nullable(Of Integer)
        Try
            SaveGenericTransaction(Nothing, value, Nothing, Nothing, Nothing, Nothing, Nothing, False, newTransactionId, Nothing, bankId, branchId, Nothing, transaction)

            ' Example: if the procedure reports 1052, the result is 1052; if it reports nothing
            ' and value.TransactionId is 77, the result is 77.
            If newTransactionId.HasValue = True Then
                Return newTransactionId
            End If

            If value Is Nothing Then
                Return Nothing
            Else
                Return value.TransactionId
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same as the bank and branch overload, but sends no bank or branch, so the procedure works
    ''' from its own inputs alone.
    ''' </summary>
    Public Shared Function SaveTransaction(ByVal value As Model.x_Transaction, ByVal transaction As System.Data.Common.DbTransaction) As Nullable(Of Integer)

        Dim newTransactionId As Nullable(Of Integer)
        Try
            SaveGenericTransaction(Nothing, value, Nothing, Nothing, Nothing, Nothing, Nothing, False, newTransactionId, Nothing, Nothing, Nothing, Nothing, transaction)

            If newTransactionId.HasValue = True Then
                Return newTransactionId
            End If

            If value Is Nothing Then
                Return Nothing
            Else
                Return value.TransactionId
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Quick entry path that calls pr_x_transactionQuick directly, not SaveGenericTransaction. The
    ''' caller reads the new transaction number, ledger id, instrument type and error text through
    ''' the ByRef arguments.
    ''' </summary>
    Public Shared Sub SaveTransaction(ByVal transaction As System.Data.Common.DbTransaction, ByRef return_value As System.Nullable(Of Integer), ByVal account As System.String, ByVal instrumentno As System.Nullable(Of Integer), ByVal instrumentdate As System.Nullable(Of Date), ByVal amount As System.Nullable(Of Decimal), ByVal transactionDescriptionId As System.Nullable(Of Integer), ByVal slipnumber As System.String, ByVal remarks As System.String, ByVal enteredby As System.Nullable(Of Integer), ByRef out_newtransactionno As System.Nullable(Of Integer), ByVal doCashierTransaction As System.Nullable(Of Boolean), ByVal denominationXml As System.String, ByVal doPassTransaction As System.Nullable(Of Boolean), ByRef out_newLedgerid As System.Nullable(Of Integer), ByVal macAddress As System.String, ByRef instumentTypeid As System.Nullable(Of Integer), ByRef [error] As System.String, ByVal debug As System.Nullable(Of Boolean), ByVal connectionStringName As System.String)
        Try
            Dim errorNumber As Integer
            Dim dataSet As DataSet = SqlStoredProcedureExecutor.pr_x_transactionQuick(transaction, errorNumber, account, instrumentno, instrumentdate, amount, transactionDescriptionId, slipnumber, remarks, enteredby, out_newtransactionno, doCashierTransaction, denominationXml, doPassTransaction, out_newLedgerid, macAddress, instumentTypeid, [error], debug, connectionStringName)

            ' Error text reported by the procedure is checked first, so when both text and a
            ' number are set, the text becomes the exception message.
            If String.IsNullOrEmpty([error]) = False Then
                Throw New ApplicationException([error])
            End If

            ' Unlike the other wrappers in this class, which throw only when errorNumber > 0, any
            ' non-zero number raises here, negative values included.
            If errorNumber <> 0 Then
                Throw New ApplicationException(errorNumber)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Passes a transaction entered at another branch. Their branch's effects are run first, inside
    ''' a transaction on that branch's database. Ours then run inside a second transaction on our
    ''' database. Their transaction stays open while ours runs and is committed only after ours
    ''' commits, so a failure in either procedure rolls back both.
    ''' </summary>
    Public Shared Function PassAnyWhereTransaction(ByVal transactionAnyWhereId As Integer, ByVal orgElementId As Integer, ByVal userId As Integer, ByVal ourBranchRemarks As String, ByVal theirBranchRemarks As String, ByVal hoConnectionStringName As String) As Nullable(Of Integer)
        'Get the transaction any where object
        'get the other branch conectionstring
        'execute sp with their branch connection string on the other branch
        'on success execute sp with our branch connection string on this branch to pass our transaction in our transaction table

        Dim error_message As String = String.Empty
        Dim errorNumber As Integer
        Dim applicationConfigs As List(Of b_ApplicationConfig)
        Dim whereClause As String
        Dim otherBranchConnectionString As String
        ' Our side always uses the application's configured connection string name. The other
        ' branch's name comes from head-office configuration.
        Dim ourBranchConnectionString As String = ConfigManager.ConnectionStringName

        Dim transactionAnyWhere As Model.x_TransactionAnyWhere = DataAccessLayer.x_TransactionAnyWhereDalc.RetrieveByKey(transactionAnyWhereId)

        ' The where clause picks the configuration row for the org element stored on the any-where
        ' record, that is, the branch where the entry was made.
        whereClause = String.Format("orgElementID = {0}", transactionAnyWhere.OrgElementId)
        ' This lookup runs against the head-office connection named by the caller, not against
        ' either branch.
        applicationConfigs = DataAccessLayer.b_ApplicationConfigDalc.Retrieve(whereClause, hoConnectionStringName)

        ' Exactly one configuration row must match; zero rows and several rows both raise the same
        ' error.
        If applicationConfigs.Count <> 1 Then
            Throw New ApplicationException("Other branch connection string name not found.")
        Else
            otherBranchConnectionString = applicationConfigs(0).ConnectionStringName
        End If

        Dim otherBranchDatabase As New Database(otherBranchConnectionString)
        Dim ourBranchDatabase As New Database(ourBranchConnectionString)

        Using connection As DbConnection = otherBranchDatabase.CreateConnection
            ' Declared before the Try so the Catch can roll back only when BeginTransaction has
            ' already returned a transaction.
            Dim transaction As DbTransaction = Nothing
            Try

                connection.Open()
                transaction = connection.BeginTransaction()

                'Call SP to pass the other branches part of the transaction
                SqlStoredProcedureExecutor.pr_x_transactionAnyWhereTheirBranchEffects(transaction, errorNumber, transactionAnyWhere.AccountHeadId, transactionAnyWhere.AccountId, transactionAnyWhere.TransactionDate, transactionAnyWhere.TransactionType, transactionAnyWhere.TransactionDescriptionId, transactionAnyWhere.Remarks, transactionAnyWhere.InstrumentTypeId, transactionAnyWhere.InstrumentNo, transactionAnyWhere.InstrumentDate, transactionAnyWhere.TransactionAmount, transactionAnyWhere.TokenNo, userId, orgElementId, theirBranchRemarks, Nothing, error_message, False, otherBranchConnectionString)

                'Throw exception on sp errors
                If String.IsNullOrEmpty(error_message) = False Then
                    Throw New ApplicationException(error_message)
                End If

                ' A positive error number fails the step the same way an error message does; zero
                ' and negative numbers let it continue.
                If errorNumber > 0 Then
                    Throw New ApplicationException(errorNumber)
                End If

                'Now call the sp to pass the transaction in our branch
                Using ourBranchConnection As DbConnection = ourBranchDatabase.CreateConnection
                    ' A separate connection and transaction are used because our branch is a
                    ' different database from the other branch.
                    Dim ourBranchTransaction As DbTransaction = Nothing
                    Try

                        ourBranchConnection.Open()
                        ourBranchTransaction = ourBranchConnection.BeginTransaction()

                        'Call SP to save
                        SqlStoredProcedureExecutor.pr_x_transactionAnyWhereOurBranchEffects(ourBranchTransaction, errorNumber, transactionAnyWhere.TransactionAnyWhereId, orgElementId, userId, ourBranchRemarks, Nothing, error_message, False, ourBranchConnectionString)

                        'Throw exception on sp errors
                        If String.IsNullOrEmpty(error_message) = False Then
                            Throw New ApplicationException(error_message)
                        End If

                        If errorNumber > 0 Then
                            Throw New ApplicationException(errorNumber)
                        End If

                        ' Ours commits first; only after that does control reach the commit of
                        ' their branch.
                        ourBranchTransaction.Commit()

                    Catch ex As Exception
                        ' After rolling back our side, the exception is rethrown into the outer
                        ' Catch, which rolls back the other branch too.
                        If ourBranchTransaction IsNot Nothing Then ourBranchTransaction.Rollback()

                        Throw ex

                    Finally
                        ourBranchConnection.Close()
                        ourBranchDatabase = Nothing
                        ourBranchTransaction = Nothing

                    End Try
                End Using

                ' This point is reached only when both procedures reported no error and our branch
                ' has committed.
                transaction.Commit()

            Catch ex As Exception
                ' Any failure, including one rethrown from our branch, undoes the other branch's
                ' effects before it propagates.
                If transaction IsNot Nothing Then transaction.Rollback()

                Throw ex
            Finally
                connection.Close()
                otherBranchDatabase = Nothing
                transaction = Nothing
            End Try

        End Using

    End Function

    ''' <summary>
    ''' Short transfer overload: saves the entry unpassed with no bank or branch and fills
    ''' newContraTransactionNo with the contra leg's number.
    ''' </summary>
    Public Shared Function SaveTransaferTransaction(ByVal value As Model.x_Transaction, ByVal contraAccountHeadId As Nullable(Of Integer), ByVal contraAccountId As Nullable(Of Integer), ByVal contraTransactionType As Nullable(Of Integer), ByVal contraTransactionDescriptionId As Nullable(Of Integer), ByVal contraRemarks As String, ByRef newContraTransactionNo As Nullable(Of Integer), ByVal contraOtherReceivableIdTrf As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction) As Nullable(Of Integer)
        Try
            Dim result As Nullable(Of Integer)

            result = SaveTransaferTransaction(value, contraAccountHeadId, contraAccountId, contraTransactionType, contraTransactionDescriptionId, contraRemarks, False, newContraTransactionNo, Nothing, Nothing, contraOtherReceivableIdTrf, transaction)
            ' The long overload already falls back to value.TransactionId, so result is empty only
            ' when both the reported number and value.TransactionId are empty.
            If result.HasValue = True Then

                Return result
            End If

            If value Is Nothing Then
                Return Nothing
            Else
                Return value.TransactionId
            End If

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Saves a transfer in one procedure call: the primary entry comes from value and the contra
    ''' entry from the contra arguments. The contra number comes back through
    ''' newContraTransactionNo, and the primary number is the return value.
    ''' </summary>
    Public Shared Function SaveTransaferTransaction(ByVal value As Model.x_Transaction, ByVal contraAccountHeadId As Nullable(Of Integer), ByVal contraAccountId As Nullable(Of Integer), ByVal contraTransactionType As Nullable(Of Integer), ByVal contraTransactionDescriptionId As Nullable(Of Integer), ByVal contraRemarks As String, ByVal doPass As Boolean, ByRef newContraTransactionNo As Nullable(Of Integer), ByVal bank As Nullable(Of Integer), ByVal branch As Nullable(Of Integer), ByVal contraOtherReceivableIdTrf As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction) As Nullable(Of Integer)
        Try
            Dim newTransactionNo As Nullable(Of Integer)

            ' No batch number is sent. doPass, bank and branch are forwarded as given.
            SaveGenericTransaction(Nothing, value, contraAccountHeadId, contraAccountId, contraTransactionType, contraTransactionDescriptionId, contraRemarks, doPass, newTransactionNo, newContraTransactionNo, Nothing, Nothing, contraOtherReceivableIdTrf, transaction)
            If newTransactionNo.HasValue = True Then

                Return newTransactionNo
            End If

            If value Is Nothing Then
                Return Nothing
            Else
                Return value.TransactionId
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function




    ''' <summary>
    ''' The single save path. It always sends the pass flag as UnPass and leaves passing to doPass.
    ''' New primary and contra numbers come back through the ByRef arguments. Procedure-reported
    ''' failures are raised as ApplicationException.
    ''' </summary>
    Private Shared Sub SaveGenericTransaction(ByVal batchNumber As Nullable(Of Integer), ByVal value As Model.x_Transaction, ByVal contraAccountHeadId As Nullable(Of Integer), ByVal contraAccountId As Nullable(Of Integer), ByVal contraTransactionType As Nullable(Of Integer), ByVal contraTransactionDescriptionId As Nullable(Of Integer), ByVal contraRemarks As String, ByVal doPass As Boolean, ByRef newTransactionNumber As Nullable(Of Integer), ByRef newContraTransactionNumber As Nullable(Of Integer), ByVal bankId As Nullable(Of Integer), ByVal branchId As Nullable(Of Integer), ByVal contraOtherReceivableIdTrf As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction)
        ' Starts empty so that a procedure reporting no message passes the check below.
        Dim error_message As String = String.Empty
        Dim errorNumber As Integer
        Try
            ' value must not be Nothing, and TransactionAmount must hold a value; otherwise the
            ' call fails before the procedure runs. The in-transaction flag is True exactly when
            ' the caller supplied a DbTransaction.
            Dim dataSet As DataSet = SqlStoredProcedureExecutor.pr_x_transaction(transaction, errorNumber, batchNumber, value.TransactionId, value.OrgElementId, value.AccountHeadId, value.AccountId, value.TokenNumber, value.TransactionDate, value.TransactionType, value.ModeOfTransactionCode, value.TransactionDescriptionId, value.Remarks, value.EnteredBy, value.ChequeNumber, value.ChequeDate, value.ChequePaidTo, value.TransactionAmount.Value, value.Source, Enumerations.ePassFlag.UnPass, contraAccountHeadId, contraAccountId, contraTransactionType, contraTransactionDescriptionId, contraRemarks, value.SlipNumber, False, True, doPass, newTransactionNumber, newContraTransactionNumber, transaction IsNot Nothing, bankId, branchId, value.InstrumentTypeId, value.InstrumentId, value.OtherReceivableId, contraOtherReceivableIdTrf, value.AgentClientId, Nothing, Nothing, error_message, True)

            'Throw exception on sp errors
            If String.IsNullOrEmpty(error_message) = False Then
                ' The message is checked before the number, so when both are set the message wins.
                Throw New ApplicationException(error_message)
            End If

            ' Only positive numbers count as failures; zero and negative values are treated as
            ' success.
            If errorNumber > 0 Then
                Throw New ApplicationException(errorNumber)
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Sub


    ''' <summary>
    ''' Deletes one transaction by number, outside any caller transaction.
    ''' </summary>
    Public Shared Sub DeleteTransaction(ByVal transactionNumber As Nullable(Of Integer), ByVal userName As Nullable(Of Integer))
        Delete(Nothing, transactionNumber, userName, Nothing)
    End Sub

    ''' <summary>
    ''' Same as the overload above, but runs inside the caller's DbTransaction.
    ''' </summary>
    Public Shared Sub DeleteTransaction(ByVal transactionNumber As Nullable(Of Integer), ByVal userName As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction)
        Delete(Nothing, transactionNumber, userName, transaction)
    End Sub

    ''' <summary>
    ''' Deletes by batch: the transaction number is left empty so the procedure works from the batch
    ''' number alone.
    ''' </summary>
    Public Shared Sub DeleteBatchTransaction(ByVal bacthNumber As Nullable(Of Integer), ByVal userName As Nullable(Of Integer))
        Delete(bacthNumber, Nothing, userName, Nothing)
    End Sub

    Public Shared Sub DeleteBatchTransaction(ByVal bacthNumber As Nullable(Of Integer), ByVal userName As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction)
        Delete(bacthNumber, Nothing, userName, transaction)
    End Sub


    ''' <summary>
    ''' Deletes a transaction, optionally checking the deleting user's level. With
    ''' doValidateUserCheck False, the deletion is unconditional and returns True. Every deletion
    ''' here runs outside any caller transaction.
    ''' </summary>
    Public Shared Function DeleteTransaction(ByVal doValidateUserCheck As Boolean, ByVal userLevelId As Integer, ByVal orgElementId As Integer, ByVal transactionNumber As Integer, ByVal userName As Integer) As Boolean
        Dim transactionControls As New List(Of g_BankVariables)
        Dim whereClause As New StringBuilder()
        Dim users As New List(Of a_User)
        Try
            If doValidateUserCheck Then
                ' A missing TRANSACTION_DELETE_MODE row, or a value of "0", deletes without the
                ' user-level check. True means the transaction was deleted.
                transactionControls = DataAccessLayer.g_BankVariablesDalc.Retrieve("Name = 'TRANSACTION_DELETE_MODE'")

                If transactionControls.Count = 0 OrElse transactionControls(0).Value.Equals("0") Then
                    Delete(Nothing, transactionNumber, userName, Nothing)
                    Return True
                Else
                    ' On entry, userLevelId is a b_Code key. It is replaced by that code's
                    ' SubCode, parsed as an integer, and this number is the level compared in the
                    ' query below.
                    userLevelId = Integer.Parse(DataAccessLayer.b_CodeDalc.RetrieveByKey(userLevelId).SubCode)
                    With whereClause

                        ' Selects active users (Status = 1) of the same org element whose level
                        ' code has a non-zero SubCode below the caller's. Example: a caller at
                        ' SubCode 3 matches users at SubCodes 1 and 2, but not those at 0, 3 or
                        ' above.
                        .Append("UserId in ")
                        .Append("(Select UserId from a_User where Level in ")
                        .AppendFormat("(Select codeId from b_Code where SubCode < {0} and subcode <> 0)", userLevelId)
                        .AppendFormat(" And Status = 1 and OrgElementId = {0})", orgElementId)

                    End With

                    users = DataAccessLayer.a_UserDalc.Retrieve(whereClause.ToString())

                    ' When no lower-level user exists, the method returns False without deleting.
                    If users.Count = 0 Then
                        Return False
                    Else

                        ' The entry's creator is read by key so it can be matched against the
                        ' lower-level users found above.
                        Dim enteredBy As Nullable(Of Integer) = DataAccessLayer.x_TransactionDalc.RetrieveByKey(transactionNumber).EnteredBy

                        ' Only an entry of one of those lower-level users is deleted. False means
                        ' the user's own entry, or one of an equal or higher level, was left in
                        ' place.
                        If enteredBy.ToString().Equals(userName.ToString()) OrElse Not users.Exists(Function(user) user.UserId.Equals(enteredBy)) Then
                            Return False
                        Else
                            ' Reached only when the entry was made by someone other than userName
                            ' who is in the lower-level list.
                            Delete(Nothing, transactionNumber, userName, Nothing)
                            Return True
                        End If
                    End If

                End If
            Else
                ' With validation off, the deletion mode and user levels are never read.
                Delete(Nothing, transactionNumber, userName, Nothing)
                Return True
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' The single delete path. Callers set either batchNumber or transactionNumber and leave the
    ''' other empty. doDeleteFromLinked is passed without a value, and the final debug flag is
    ''' False.
    ''' </summary>
    Private Shared Sub Delete(ByVal batchNumber As Nullable(Of Integer), ByVal transactionNumber As Nullable(Of Integer), ByVal userName As Nullable(Of Integer), ByVal transaction As System.Data.Common.DbTransaction)

        Dim error_message As String = String.Empty
        Dim errorNumber As Integer
        Try
            Dim doDeleteFromLinked As Nullable(Of Boolean)
            SqlStoredProcedureExecutor.pr_x_deleteTransaction(transaction, errorNumber, batchNumber, transactionNumber, userName, doDeleteFromLinked, error_message, False)

            'Throw exception on sp errors
            If String.IsNullOrEmpty(error_message) = False Then
                Throw New ApplicationException(error_message)
            End If

            If errorNumber > 0 Then
                Throw New ApplicationException(errorNumber)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Passes one transaction as passingOfficer inside the caller's DbTransaction. The same rule as
    ''' elsewhere applies: error text, then a positive error number, raise ApplicationException.
    ''' </summary>
    Public Shared Sub PassTransaction(ByVal transactionNumber As Integer, ByVal passingOfficer As Integer, ByVal transaction As System.Data.Common.DbTransaction)

        ' Create the parameters to the stored procedure
        Dim error_message As String = String.Empty
        Dim out_another_login As String = String.Empty
        Try

            Dim errorNumber As Integer

            ' Execute the stored procedure.
            SqlStoredProcedureExecutor.pr_x_passTransaction(transaction, errorNumber, transactionNumber, passingOfficer, False, False, out_another_login, Nothing, Nothing, error_message, False)

            'Throw exception on sp errors
            If String.IsNullOrEmpty(error_message) = False Then
                Throw New ApplicationException(error_message)
            End If

            If errorNumber > 0 Then
                Throw New ApplicationException(errorNumber)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            error_message = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the transaction by primary key through the data-access class; no stored procedure runs
    ''' and no pass state is checked.
    ''' </summary>
    Public Shared Function GetTransaction(ByVal transactionNumber As Integer) As x_Transaction
        Try
            Return DataAccessLayer.x_TransactionDalc.RetrieveByKey(transactionNumber)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Sums the amounts of unpassed (passflag 0) transactions of one type on one account. isnull
    ''' turns an empty sum into 0. Example: unpassed credits of 500 and 250 give 750, and an account
    ''' with none gives 0. An empty connectionString falls back to the configured name.
    ''' </summary>
    Public Shared Function GetUnPassedTransactionAmount(ByVal accountId As Integer, ByVal transactionType As Enumerations.eTransactionType, Optional ByVal connectionString As String = "") As Decimal
        Dim sqlCommand As New StringBuilder

        If connectionString = "" Then
            connectionString = ConfigManager.ConnectionStringName
        End If

        sqlCommand.Append(" select isnull( sum(a.transactionamount),0) unpassedcr ")
        sqlCommand.Append(" from x_transaction a ")
        sqlCommand.AppendFormat(" where a.transactiontype =  {0} ", Integer.Parse(transactionType))
        sqlCommand.Append(" and a.passflag = 0  ")
        sqlCommand.AppendFormat(" and a.accountid = {0} ", accountId)

        Dim db As Database = New Database(connectionString)

        Try
            ' ExecuteScalar returns the single summed value, which is converted to Decimal for the
            ' caller.
            Return CType(db.ExecuteScalar(CommandType.Text, sqlCommand.ToString()), Decimal)
        Catch ex As Exception
            Throw ex
        Finally
            sqlCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns every description for the account type, whether debit or credit.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As Enumerations.eAccountTypeCode) As List(Of x_TransactionDescription)
        Return Transaction.GetTransactionDescriptions(accountTypeCode, Nothing)
    End Function

    ''' <summary>
    ''' When transactionType is given, the result is limited to descriptions with that debitCredit
    ''' value; otherwise only accountTypeCode filters.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As Enumerations.eAccountTypeCode, ByVal transactionType As Nullable(Of Enumerations.eTransactionType)) As List(Of x_TransactionDescription)

        Dim whereClause As New StringBuilder()

        whereClause.AppendFormat("accountTypeCode = {0}", Integer.Parse(accountTypeCode))

        If transactionType.HasValue Then
            whereClause.AppendFormat(" and debitCredit = {0}", Integer.Parse(transactionType))
        End If


        Try
            Return DataAccessLayer.x_TransactionDescriptionDalc.Retrieve(whereClause.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' When transactionType is given, a description matches if its debitCredit equals either of the
    ''' two values. Example: values 1 and 3 produce debitCredit in (1,3). transactionTypeDebitCredit
    ''' is read only inside that branch.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As Enumerations.eAccountTypeCode, ByVal transactionType As Nullable(Of Enumerations.eTransactionType), ByVal transactionTypeDebitCredit As Nullable(Of Enumerations.eTransactionType)) As List(Of x_TransactionDescription)

        Dim whereClause As New StringBuilder()

        whereClause.AppendFormat("accountTypeCode = {0}", Integer.Parse(accountTypeCode))

        If transactionType.HasValue Then
            whereClause.AppendFormat(" and debitCredit in ({0},{1})", Integer.Parse(transactionType), Integer.Parse(transactionTypeDebitCredit))
        End If


        Try
            Return DataAccessLayer.x_TransactionDescriptionDalc.Retrieve(whereClause.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Adds an optional TransactionDescriptionId filter, applied independently of the debitCredit
    ''' filter.
    ''' </summary>
    Public Shared Function GetTransactionDescriptions(ByVal accountTypeCode As Enumerations.eAccountTypeCode, ByVal transactionType As Nullable(Of Enumerations.eTransactionType), ByVal transactionTypeDebitCredit As Nullable(Of Enumerations.eTransactionType), ByVal transactionDescription As Nullable(Of Enumerations.eTransactionDescription)) As List(Of x_TransactionDescription)

        Dim whereClause As New StringBuilder()

        whereClause.AppendFormat("accountTypeCode = {0}", Integer.Parse(accountTypeCode))

        If transactionType.HasValue Then


            whereClause.AppendFormat(" and debitCredit in ({0},{1})", Integer.Parse(transactionType), Integer.Parse(transactionTypeDebitCredit))
        End If

        If transactionDescription.HasValue Then
            whereClause.AppendFormat(" and TransactionDescriptionId  = {0}", Integer.Parse(transactionDescription))
        End If


        Try
            Return DataAccessLayer.x_TransactionDescriptionDalc.Retrieve(whereClause.ToString())
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' True when the account has any transaction row, passed or not; the whole matching list is
    ''' fetched and only its count is used.
    ''' </summary>
    Public Shared Function IsAccountHavingTransactions(ByVal accountId As Integer) As Boolean
        Try
            Dim transactions As List(Of x_Transaction) = DataAccessLayer.x_TransactionDalc.Retrieve(String.Format("AccountId={0}", accountId))
            If transactions.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

End Class

''' <summary>
''' Extends b_Account with an AccountSocietyMapping that the base type does not carry.
''' </summary>
Public Class AccountWrapper
    Inherits Pelravia.Bank.Model.b_Account

    ''' <summary>
    ''' Creates an empty mapping so the property is not Nothing after construction unless a caller
    ''' later sets it.
    ''' </summary>
    Public Sub New()

        Me._accountSocietyMapping = New b_AccountSocietyMapping

    End Sub

    ''' <summary>
    ''' Calls Me.New() first so the mapping exists, then copies each property declared on b_Account
    ''' from account onto this instance. AccountSocietyMapping is not among them, because
    ''' GetProperties is read from the base type.
    ''' </summary>
    Public Sub New(ByVal account As b_Account)
        Me.New()

        'MEMBER COPY
        Dim props() As System.Reflection.PropertyInfo = GetType(b_Account).GetProperties()

        For Each pi As Reflection.PropertyInfo In props
            pi.SetValue(Me, pi.GetValue(account, Nothing), Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Backing field for AccountSocietyMapping; filled by the default constructor and replaced only
    ''' through the property setter.
    ''' </summary>
    Private _accountSocietyMapping As b_AccountSocietyMapping

    Public Property AccountSocietyMapping() As b_AccountSocietyMapping
        Get
            Return Me._accountSocietyMapping
        End Get
        Set(ByVal value As b_AccountSocietyMapping)
            Me._accountSocietyMapping = value
        End Set
    End Property


End Class
