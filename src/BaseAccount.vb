' Manages the life of a bank account record: loading it with its client, addresses and special
' instructions, opening, modifying, passing (approving) and deleting it, and locking or closing
' it. Instance methods work on the state held in Client, AccountDetails and SpecialInstructions,
' which GetAccountDetails fills or a caller sets before OpenNewAccount or ModifyAccount. Every
' write except CloseAccount runs inside a caller's DbTransaction, and only PassAccount opens and
' commits its own. Each account moves through SuccessFlag states: OpenNewAccount sets Entered,
' ModifyAccount sets Modified unless still Entered, and passing sets Passed. Field-level changes
' are written to b_ModificationLog and later marked accepted when the account is passed.
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Bank.Model
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Text
Imports Pelravia.Bank.DataAccessLayer.AccountEnums
Imports System.Data.Common
Imports System.Reflection

''' <summary>
''' Business layer over the b_* data access classes; the shared members need no loaded instance and
''' query by account id.
''' </summary>
Public Class BaseAccount
    ''' <summary>
    ''' Client record of the account plus its three addresses (main, guardian, occupation), filled
    ''' by GetAccountDetails or by the caller.
    ''' </summary>
    Private _client As ClientWrapper
    ''' <summary>
    ''' Account row being worked on; its AccountId, SuccessFlag and LastModifiedBy/On drive the
    ''' logging and passing methods.
    ''' </summary>
    Private _accountDetails As AccountWrapper
    ''' <summary>
    ''' Set to an empty list by New, so the For Each loops in ModifyAccount and OpenNewAccount run
    ''' zero times, not fail, when there are no instructions.
    ''' </summary>
    Private _specialInstructions As List(Of b_SpecialInstruction)

    Property Client() As ClientWrapper
        Get
            Return _client
        End Get
        Set(ByVal value As ClientWrapper)
            _client = value
        End Set
    End Property
    Property AccountDetails() As AccountWrapper
        Get
            Return _accountDetails
        End Get
        Set(ByVal value As AccountWrapper)
            _accountDetails = value
        End Set
    End Property

    Property SpecialInstructions() As List(Of b_SpecialInstruction)
        Get
            Return _specialInstructions
        End Get
        Set(ByVal value As List(Of b_SpecialInstruction))
            _specialInstructions = value
        End Set
    End Property

    ''' <summary>
    ''' guid is ByRef so the stored procedure call can fill it; ModifyAccount then hands the same
    ''' value to LogModifications, tying the old-value snapshot to the later modification record.
    ''' </summary>
    Protected Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            ' Runs inside the caller's transaction, so the snapshot rolls back with the rest if a
            ' later step fails.
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try
            ' Records who changed the account and when, taken from AccountDetails; callers must
            ' set LastModifiedBy and LastModifiedOn before calling.
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, _accountDetails.AccountId, guid, _accountDetails.LastModifiedBy, _accountDetails.LastModifiedOn)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Compares objects through reflection. types(i), oldValueObjects(i) and newValueObjects(i)
    ''' must refer to the same entry. Each changed property adds one b_ModificationLog row, and
    ''' only when the reloaded account is Passed.
    ''' </summary>
    Protected Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList, Optional ByVal fdLienFlag As Boolean = False, Optional ByVal transaction As DbTransaction = Nothing) As Boolean
        ' The account is reloaded from the database rather than read from AccountDetails, so
        ' logging depends on its stored SuccessFlag, not on the in-memory one.
        Dim standardAccnt As New StandardAccount
        standardAccnt.GetAccountDetails(_accountDetails.AccountId)

        If standardAccnt.AccountDetails.SuccessFlag = AccountSuccessCode.Passed Then
            ' types is an ArrayList of Object, so GetProperties is a late-bound call; each entry
            ' must really be a Type or this throws.
            For i As Integer = 0 To types.Count - 1
                Dim properties As PropertyInfo() = types(i).GetProperties()
                ' One log object per type is reused: each changed property overwrites its fields
                ' and inserts it again, giving one row per changed property.
                Dim log As New b_ModificationLog
                For Each p As PropertyInfo In properties      'OLD VALUES

                    Dim oldvalue, newvalue As Object
                    ' Only reading the old value is guarded: a Nothing old object gives
                    ' TargetException and a short old list gives ArgumentOutOfRangeException, and
                    ' both count as an empty old value.
                    Try
                        If p.GetValue(oldValueObjects(i), Nothing) IsNot Nothing Then
                            oldvalue = p.GetValue(oldValueObjects(i), Nothing)
                        Else
                            oldvalue = String.Empty
                        End If
                    Catch ex As TargetException
                        oldvalue = String.Empty
                    Catch ex As ArgumentOutOfRangeException
                        oldvalue = String.Empty
                    Catch ex As Exception
                        Throw ex
                    End Try
                    ' Reading the new value has no such guard, so a Nothing or missing new object
                    ' throws out of the method.
                    If p.GetValue(newValueObjects(i), Nothing) IsNot Nothing Then
                        newvalue = p.GetValue(newValueObjects(i), Nothing)
                        ' Int32.MinValue counts as unset and compares as empty: old empty with new
                        ' MinValue logs nothing, while old 5 with new MinValue logs 5 to an empty
                        ' string.
                        If Object.Equals(newvalue, Int32.MinValue) Then
                            newvalue = String.Empty
                        End If
                    Else
                        newvalue = String.Empty
                    End If
                    ' Values are compared as trimmed strings, so 5 against " 5" logs nothing,
                    ' while Nothing against 0 logs a change from empty to 0.
                    If Not String.Equals(oldvalue.ToString.Trim, newvalue.ToString.Trim) Then
                        log.OldValue = oldvalue.ToString
                        log.NewValue = newvalue.ToString
                        ' Rows carry this instance's AccountId and modifier even when the compared
                        ' objects are other accounts, as with the lien deposits in PassAccount.
                        log.AccountId = _accountDetails.AccountId
                        log.TableName = types(i).Name
                        log.ColumnName = p.Name
                        ' Rows start unaccepted; PassUpdatedAccount later marks them accepted or
                        ' leaves them rejected.
                        log.AcceptRejectFlag = False
                        log.EnteredBy = _accountDetails.LastModifiedBy
                        log.TransactionDate = _accountDetails.LastModifiedOn
                        b_ModificationLogDalc.Insert(log, transaction)
                    End If
                Next
            Next
        End If
        standardAccnt = Nothing
        types = Nothing
        oldValueObjects = Nothing
        newValueObjects = Nothing


    End Function

    Public Function GetUnPassedAccounts(ByVal accountHeadId As Integer) As List(Of b_Account)
        ' The filter is SQL text built by String.Format, so accountHeadId goes into the query as
        ' its number; accounts in either the Entered or Modified state are returned.
        Return b_AccountDalc.Retrieve(String.Format("AccountHeadID ={0} and SuccessFlag in ({1},{2})", _
                                     accountHeadId, Integer.Parse(AccountSuccessCode.Entered), _
                                     Integer.Parse(AccountSuccessCode.Modified)))

    End Function

    ''' <summary>
    ''' Owns its connection and transaction. Everything commits together, or it rolls back and
    ''' rethrows. An Entered account goes to PassNewAccount; any other goes to
    ''' PassUpdatedAccount.
    ''' </summary>
    Public Sub PassAccount(ByVal passedBy As Integer, Optional ByVal acceptChanges As Boolean = True, Optional ByVal fdLienInfoList As List(Of c_FdLienInfo) = Nothing)
        ' Builds a Database from the configured connection string name and opens the one
        ' connection that every nested call here shares through transaction.
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction

            Try
                ' Without lien information the method goes straight to the pass step.
                If fdLienInfoList IsNot Nothing Then    'We have fd lien information
                    Dim oldDepositAccounts As New List(Of b_Account)
                    Dim newDepositAccounts As New List(Of b_Account)
                    Dim oldValueObjects As New ArrayList
                    Dim newValueObjects As New ArrayList
                    Dim types As New ArrayList
                    For i As Integer = 0 To fdLienInfoList.Count - 1
                        ' Reads each deposit's current row before any update, outside the
                        ' transaction, as the old side of the comparison.
                        oldDepositAccounts.Add(b_AccountDalc.RetrieveByKey(fdLienInfoList(i).DepositAccountId))
                        Dim fdLienInfo As c_FdLienInfo = fdLienInfoList(i)
                        Dim deposit As New b_Account

                        ' Only lien entries that have an FdLienInfoId lock their deposit
                        ' account for debit, the status
                        ' IsAccountStatusOpenForAccountModification reports with a lien note.
                        If fdLienInfo.FdLienInfoId IsNot Nothing Then
                            deposit.AccountId = fdLienInfo.DepositAccountId
                            deposit.AccountStatusCode = Enumerations.eAccountStatus.Lock_for_debit
                            b_AccountDalc.Update(deposit, transaction)
                        End If
                        ' Added even when no update was made, so index i in types, oldValueObjects
                        ' and newValueObjects always points at the same deposit.
                        newDepositAccounts.Add(deposit)
                        'Logging changes
                        types.Add(GetType(b_Account))
                        oldValueObjects.Add(oldDepositAccounts(i))
                        newValueObjects.Add(newDepositAccounts(i))
                    Next

                    ' Passed the open transaction so these log rows commit or roll back together
                    ' with the deposit updates and the pass.
                    LogModifications(types, oldValueObjects, newValueObjects, True, transaction)
                End If
                ' Branches on the in-memory SuccessFlag, so AccountDetails must already be loaded,
                ' for example by GetAccountDetails.
                If AccountDetails.SuccessFlag = AccountSuccessCode.Entered Then
                    PassNewAccount(passedBy, transaction)
                Else
                    PassUpdatedAccount(passedBy, acceptChanges, transaction)
                End If
                transaction.Commit()
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                ' The connection is closed here in every case, before the Using block disposes it.
                connection.Close()
                transaction = Nothing
                db = Nothing
            End Try
        End Using

    End Sub

    Public Function PassNewAccount(ByVal passedBy As Integer, ByVal transaction As DbTransaction) As Boolean
        Try
            ' Only the flag and PassedBy are set in memory; the Update then writes the whole
            ' AccountDetails row within the caller's transaction.
            AccountDetails.SuccessFlag = CInt(AccountEnums.AccountSuccessCode.Passed)
            AccountDetails.PassedBy = passedBy

            b_AccountDalc.Update(AccountDetails, transaction)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function PassUpdatedAccount(ByVal passedBy As Integer, ByVal acceptChanges As Boolean, ByVal transaction As DbTransaction) As Boolean
        ' When accepting, the account becomes Passed and every log row for it with no PassedBy
        ' (Nothing or 0) is marked accepted by passedBy.
        If acceptChanges Then
            AccountDetails.SuccessFlag = CInt(AccountEnums.AccountSuccessCode.Passed)
            AccountDetails.PassedBy = passedBy

            b_AccountDalc.Update(AccountDetails, transaction)

            ' Filter is SQL text; isnull(PassedBy,0)=0 catches rows whose PassedBy is either NULL
            ' or 0.
            Dim list As List(Of b_ModificationLog) = b_ModificationLogDalc.Retrieve(String.Format("accountId = {0} and isnull(PassedBy,0)=0", AccountDetails.AccountId))
            For i As Integer = 0 To list.Count - 1
                list(i).AcceptRejectFlag = True
                list(i).PassedBy = passedBy
                b_ModificationLogDalc.Update(list(i), transaction)
            Next
        Else
            ' When rejecting, the account row is not updated, so its SuccessFlag keeps its current
            ' value.
            Dim list As List(Of b_ModificationLog) = b_ModificationLogDalc.Retrieve(String.Format("accountId = {0} and AcceptRejectFlag = 0", AccountDetails.AccountId))
            Dim query As New StringBuilder
            For Each item As b_ModificationLog In list
                query.AppendFormat("update {0} set {1} = {2} where {3}", item.TableName, item.ColumnName, IIf(item.OldValue = String.Empty, "Null", item.OldValue), IIf(item.TableName.ToLower.Trim.Equals("b_client"), "Null", item.OldValue))
            Next

            ' Each unaccepted row stays rejected and has PassedBy cleared, so a later accepting
            ' pass still selects it through the isnull(PassedBy,0)=0 filter.
            For Each item As b_ModificationLog In list
                item.AcceptRejectFlag = False
                item.PassedBy = Nothing
                b_ModificationLogDalc.Update(item, transaction)
            Next
        End If
    End Function

    Public Sub GetAccountDetails(ByVal accountId As Integer)
        Try
            ' Loads in dependency order: account first for ClientId, then client for its address
            ' ids, then the addresses.
            AccountDetails = New AccountWrapper(b_AccountDalc.RetrieveByKey(accountId))
            Client = New ClientWrapper(b_ClientDalc.RetrieveByKey(AccountDetails.ClientId))
            Client.Address = b_AddressDalc.RetrieveByKey(Client.AddressId)
            ' Guardian and occupation addresses load only when their ids are set; otherwise they
            ' stay as the ClientWrapper built them.
            If Client.GuardianAddressId IsNot Nothing Then
                Client.GuardianAddress = b_AddressDalc.RetrieveByKey(Client.GuardianAddressId)
            End If
            If Client.OccupationAddressId IsNot Nothing Then
                Client.OccupationAddress = b_AddressDalc.RetrieveByKey(Client.OccupationAddressId)
            End If
            ' Replaces the list entirely, so any instructions added before this call are
            ' discarded.
            SpecialInstructions = b_SpecialInstructionDalc.Retrieve(String.Format("accountId = {0}", accountId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean
        Dim guid As Guid?
        Try
            ' Validation runs first, so a missing head, name or address line throws before
            ' anything is written.
            ApplyBussinessLogic()
            AccountDetails.Balance = Nothing

            ' The return value is ignored; the call itself throws unless the account status is
            ' Open, and that exception is what stops the modification.
            IsAccountStatusOpenForAccountModification(AccountDetails.AccountId)

            ' Called before any Update so the snapshot holds the values as they were at the start
            ' of this transaction.
            LogOldValues(guid, transaction)
            ' addressId is shared by both address inserts; each Insert sets it before it is read.
            Dim addressId As Integer

            ' The main address is always updated, never inserted; it must already have an
            ' AddressId.
            b_AddressDalc.Update(Client.Address, transaction)

            ' Guardian uses the client's GuardianAddressId to choose update or insert, and inserts
            ' only when AddressLine1 is filled; an empty new guardian address is skipped.
            If Client.GuardianAddressId IsNot Nothing Then
                b_AddressDalc.Update(Client.GuardianAddress, transaction)
            Else
                If Not String.IsNullOrEmpty(Client.GuardianAddress.AddressLine1) Then
                    b_AddressDalc.Insert(Client.GuardianAddress, transaction, addressId)
                    Client.GuardianAddressId = addressId
                End If
            End If

            ' The occupation choice reads the address object's own AddressId rather than the
            ' client's OccupationAddressId.
            If Client.OccupationAddress.AddressId IsNot Nothing Then
                b_AddressDalc.Update(Client.OccupationAddress, transaction)
            ElseIf Not String.IsNullOrEmpty(Client.OccupationAddress.AddressLine1) Then
                b_AddressDalc.Insert(Client.OccupationAddress, transaction, addressId)
                Client.OccupationAddressId = addressId
            End If

            ' The client update comes after the inserts so it stores any new GuardianAddressId or
            ' OccupationAddressId.
            b_ClientDalc.Update(Client, transaction)

            ' An account still Entered stays Entered. Any other becomes Modified.
            If AccountDetails.SuccessFlag = AccountSuccessCode.Entered Then
                AccountDetails.SuccessFlag = AccountSuccessCode.Entered
            Else
                AccountDetails.SuccessFlag = AccountSuccessCode.Modified
            End If

            b_AccountDalc.Update(AccountDetails, transaction)

            ' Instructions with an id are updated; new ones are inserted only when they have a
            ' description, so blank rows added by a form are dropped.
            For Each spInst As b_SpecialInstruction In SpecialInstructions
                If spInst.SpecialInstructionId IsNot Nothing Then
                    b_SpecialInstructionDalc.Update(spInst, transaction)
                Else
                    If Not String.IsNullOrEmpty(spInst.InstructionDescription) Then
                        spInst.AccountId = AccountDetails.AccountId
                        ' The number comes from GetInstructionNumberByAccount, which queries
                        ' through its own Database object, not through this transaction.
                        spInst.InstructionNumber = GetInstructionNumberByAccount(AccountDetails.AccountId)
                        b_SpecialInstructionDalc.Insert(spInst, transaction)
                    End If
                End If

            Next

            ' The society mapping is written only when a RegistrationNo is present.
            If Not String.IsNullOrEmpty(AccountDetails.AccountSocietyMapping.RegistrationNo) Then
                b_AccountSocietyMappingDalc.Update(AccountDetails.AccountSocietyMapping, transaction)
            End If

            ' Runs last, after every update, with the guid from LogOldValues.
            LogModifications(guid, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function OpenNewAccount(ByVal transaction As DbTransaction) As Boolean
        Try
            ApplyBussinessLogic()

            ' A caller-supplied number is checked for duplicates within its account head only;
            ' without one the number is generated below.
            If AccountDetails.AccountNumber IsNot Nothing Then
                If IsAccountNumberExists(AccountDetails.AccountHeadId, AccountDetails.AccountNumber) Then
                    Throw New Exception(String.Format("Account Number '{0}' already exists.", AccountDetails.AccountNumber))
                End If
            End If
            ' No ClientId means a new client: addresses are inserted first so their new ids can be
            ' set on the client before it is inserted.
            If AccountDetails.ClientId Is Nothing Then
                ' id is reused by each Insert as its output; every Insert sets it before the
                ' following line reads it.
                Dim id As Integer

                b_AddressDalc.Insert(Client.Address, transaction, id)
                Client.AddressId = id
                If Not String.IsNullOrEmpty(Client.GuardianAddress.AddressLine1) Then
                    b_AddressDalc.Insert(Client.GuardianAddress, transaction, id)
                    Client.GuardianAddressId = id
                End If
                If Not String.IsNullOrEmpty(Client.OccupationAddress.AddressLine1) Then
                    b_AddressDalc.Insert(Client.OccupationAddress, transaction, id)
                    Client.OccupationAddressId = id
                End If
                b_ClientDalc.Insert(Client, transaction, id)
                AccountDetails.ClientId = id

            Else
                ' For an existing client, the stored address ids are copied onto the address
                ' objects so each Update targets the right row.
                Client.Address.AddressId = Client.AddressId
                b_AddressDalc.Update(Client.Address, transaction)
                If Client.GuardianAddressId IsNot Nothing Then
                    Client.GuardianAddress.AddressId = Client.GuardianAddressId
                    b_AddressDalc.Update(Client.GuardianAddress, transaction)
                Else
                    Dim id As Integer
                    If Not String.IsNullOrEmpty(Client.GuardianAddress.AddressLine1) Then
                        b_AddressDalc.Insert(Client.GuardianAddress, transaction, id)
                        Client.GuardianAddressId = id
                    End If
                End If
                If Client.OccupationAddressId IsNot Nothing Then
                    Client.OccupationAddress.AddressId = Client.OccupationAddressId
                    b_AddressDalc.Update(Client.OccupationAddress, transaction)
                Else
                    Dim id As Integer

                    If Not String.IsNullOrEmpty(Client.OccupationAddress.AddressLine1) Then
                        b_AddressDalc.Insert(Client.OccupationAddress, transaction, id)
                        Client.OccupationAddressId = id
                    End If
                End If

                Client.ClientId = AccountDetails.ClientId
                b_ClientDalc.Update(Client, transaction)
            End If

            If AccountDetails.AccountNumber Is Nothing Then
                ' Generated from the head and org element only when the caller gave no number.
                AccountDetails.AccountNumber = GetMaxAccountNumber(_accountDetails.AccountHeadId, _accountDetails.OrgElementId)
            End If

            If String.IsNullOrEmpty(AccountDetails.AccountNumberForDisplay) Then
                ' Kept if the caller set one; otherwise built by GetAccountNumberForDisplay from
                ' the final AccountNumber.
                AccountDetails.AccountNumberForDisplay = GetAccountNumberForDisplay(AccountDetails.OrgElementId, AccountDetails.AccountHeadId, AccountDetails.AccountNumber)
            End If
            ' Entered marks the account as new, so a later PassAccount takes the PassNewAccount
            ' path.
            AccountDetails.SuccessFlag = AccountEnums.AccountSuccessCode.Entered

            Dim accountId As Integer
            ' accountId is filled by the Insert and must be copied to AccountDetails before the
            ' instruction and interest rows use it.
            b_AccountDalc.Insert(AccountDetails, transaction, accountId)
            AccountDetails.AccountId = accountId
            ' Unlike ModifyAccount, every instruction here is inserted, including ones with an
            ' empty description.
            For Each spInst As b_SpecialInstruction In SpecialInstructions
                spInst.AccountId = AccountDetails.AccountId
                spInst.InstructionNumber = GetInstructionNumberByAccount(AccountDetails.AccountId)

                b_SpecialInstructionDalc.Insert(spInst, transaction)
            Next

            If Not String.IsNullOrEmpty(AccountDetails.AccountSocietyMapping.RegistrationNo) Then
                b_AccountSocietyMappingDalc.Insert(AccountDetails.AccountSocietyMapping, transaction)
            End If

            ' An interest row is created only when none exists for the account, starting from zero
            ' amounts with ToDate set to the open date.
            Dim interest As List(Of b_Interest) = b_InterestDalc.Retrieve(String.Format("accountId = {0}", AccountDetails.AccountId))
            If interest.Count = 0 Then
                Dim newInterest As New b_Interest
                newInterest.AccountId = AccountDetails.AccountId
                newInterest.InterestReceivablePayable = 0
                newInterest.InterestReceivedPaid = 0
                newInterest.ToDate = AccountDetails.AccountOpenDate
                newInterest.OpeningBalance = 0
                newInterest.OpeningInterest = 0
                newInterest.CurrentInterest = 0
                b_InterestDalc.Insert(newInterest, transaction)
                newInterest = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction, Optional ByVal ignorePassedAccountCheck As Boolean = False) As Boolean
        Try
            ' Any account with transactions is refused outright, whatever ignorePassedAccountCheck
            ' says.
            If Not RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then
                ' ignorePassedAccountCheck True skips the status check, allowing Passed or
                ' Modified accounts to be deleted.
                If Not ignorePassedAccountCheck Then
                    CheckAccountPassedOrModified(accountId)
                End If
                ' Every table filtered by AccountId is cleared before the b_Account row itself,
                ' which is deleted last.
                b_InterestDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                b_AccountSocietyMappingDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                b_SpecialInstructionDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                b_ModificationLogDalc.Delete(String.Format("AccountId = {0}", accountId), transaction)
                b_AccountLockDetailsDalc.Delete(String.Format("AccountId = {0}", accountId), transaction)
                b_AccountDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Sub ApplyBussinessLogic()
        ' Checks run in order and the first failure throws, so only one missing field is reported
        ' per call.
        If AccountDetails.AccountHeadId Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "AccountHead ID"))
        End If
        ' Either Title or Name1 is enough; it throws only when both are empty.
        If String.IsNullOrEmpty(Client.Title) AndAlso String.IsNullOrEmpty(Client.Name1) Then
            Throw New Exception(String.Format("{0} is required.", "First Name"))
        End If

        If String.IsNullOrEmpty(Client.Address.AddressLine1) Then
            Throw New Exception(String.Format("{0} is required.", "Address1"))
        End If
    End Sub

    ''' <summary>
    ''' Gives every instance non-Nothing wrappers and list, so validation and the loops can run
    ''' before any load.
    ''' </summary>
    Public Sub New()
        AccountDetails = New AccountWrapper
        Client = New ClientWrapper
        _specialInstructions = New List(Of b_SpecialInstruction)
    End Sub

#Region " shared functions "

    ''' <summary>
    ''' Sets status Close, the value IsAccountClosed tests for. Runs outside any transaction.
    ''' </summary>
    Public Shared Sub CloseAccount(ByVal accountId As Integer)
        ' Only AccountId and status are set on the new object; the Update then runs without a
        ' transaction.
        Dim account As New b_Account
        Try
            account.AccountId = accountId
            account.AccountStatusCode = Enumerations.eAccountStatus.Close
            b_AccountDalc.Update(account)
        Catch ex As Exception
            Throw ex
        Finally
            account = Nothing
        End Try
    End Sub

    Public Shared Function IsAccountClosed(ByVal accountId As Integer) As Boolean
        Dim account As b_Account = b_AccountDalc.RetrieveByKey(accountId)
        ' Reads .Value on the status, so an account with no status code throws rather than
        ' returning False.
        Return account.AccountStatusCode.Value = Enumerations.eAccountStatus.Close
    End Function

    Public Shared Function GetInstructionNumberByAccount(ByVal accountId As Integer) As Integer
        Dim strQuery As New StringBuilder
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Try
            ' Next number is the highest existing plus one: with instructions 1 to 3 it returns 4,
            ' and with none IsNull gives 0 so it returns 1.
            strQuery.AppendFormat("Select IsNull(Max(InstructionNumber),0) + 1 'MaxInstructionNumber' from b_SpecialInstruction where AccountId={0}", accountId)
            ' Runs on its own Database object, outside any caller transaction.
            Return db.ExecuteScalar(Data.CommandType.Text, strQuery.ToString)
        Catch ex As Exception
            Throw ex
        Finally
            strQuery = Nothing
            db = Nothing
        End Try
    End Function

    Public Shared Sub CheckSameUserPassingAccount(ByVal accountId As Integer, ByVal userId As Integer)
        ' Compares the stored EnteredBy with the passing user, so whoever entered the account
        ' cannot pass it.
        Dim userMakingEntry As Integer = b_AccountDalc.RetrieveByKey(accountId).EnteredBy
        If userMakingEntry = userId Then
            Throw New Exception("Same user can not pass account")
        End If
    End Sub


    Public Shared Sub CheckAccountModified(ByVal accountId As Integer)
        ' Throws only for Modified; Entered, Passed and other states pass the check.
        Dim status As Integer = b_AccountDalc.RetrieveByKey(accountId).SuccessFlag
        If status = AccountEnums.AccountSuccessCode.Modified Then
            Throw New Exception("Account already modified, first pass it")
        End If
    End Sub

    Friend Sub CheckAccountPassedOrModified(ByVal accountId As Integer)
        Dim status As Integer = b_AccountDalc.RetrieveByKey(accountId).SuccessFlag
        ' Only an account in a state other than Passed or Modified, such as Entered, gets through
        ' to deletion.
        If status = AccountEnums.AccountSuccessCode.Passed Then
            Throw New Exception("Account can not be deleted, it is passed")
        End If
        If status = AccountEnums.AccountSuccessCode.Modified Then
            Throw New Exception("Account can not be deleted, it is modified")
        End If
    End Sub

    Private Function GetAccountNumberForDisplay(ByVal orgElementId As Integer, ByVal accountHeadId As Integer, ByVal accountNumber As Integer) As String
        Dim orgElementCode As String
        ' orgElementId 0 uses the literal "XXXX" instead of looking up an org element code.
        If orgElementId = 0 Then
            orgElementCode = "XXXX"
        Else
            orgElementCode = g_OrgElementDalc.RetrieveByKey(orgElementId).Code
        End If
        Dim accountHeadCode = g_AccountHeadDalc.RetrieveByKey(accountHeadId).AccountHeadCode
        ' Example: org code "XXXX", head code " SB " trimmed to "SB" and number 42 padded to
        ' "000042" give "XXXXSB000042".
        Return orgElementCode + accountHeadCode.Trim() + accountNumber.ToString().PadLeft(6, "0")
    End Function

    ''' <summary>
    ''' Returns True only for status Open. Any other status throws an ApplicationException naming
    ''' the status description, so callers never see False.
    ''' </summary>
    Public Shared Function IsAccountStatusOpenForAccountModification(ByVal accountId As Integer) As Boolean
        Dim account As b_Account
        Dim strError As New StringBuilder
        Dim lienInfoList As New List(Of c_FdLienInfo)
        Try
            account = b_AccountDalc.RetrieveByKey(accountId)
            If account.AccountStatusCode.Value <> Enumerations.eAccountStatus.Open Then
                'Throw error
                IsAccountStatusOpenForAccountModification = False
                ' Takes the first matching AccountStatus code row; if none matches, indexing (0)
                ' throws instead of this message.
                strError.AppendFormat(" Cannot modify, Account Status is '{0}'", Code.Retrieve(Code.eCode.AccountStatus, _
                                                                                    String.Format("CodeId={0}", account.AccountStatusCode.Value))(0).Description)
                ' For status Lock_for_debit, adds the display number of the first lien's loan
                ' account to the message.
                If account.AccountStatusCode.Value = Enumerations.eAccountStatus.Lock_for_debit Then
                    ' Only the first lien for the deposit is named in the message, even when
                    ' several exist.
                    lienInfoList = c_FdLienInfoDalc.Retrieve(String.Format("DepositAccountId={0}", account.AccountId.Value))
                    If lienInfoList.Count > 0 Then
                        Dim loanAccountNumber As String = b_AccountDalc.RetrieveByKey(lienInfoList(0).LoanAccountId.Value).AccountNumberForDisplay
                        strError.AppendFormat(" (Lien noted - Loan A/c No. '{0}')", loanAccountNumber)
                    End If
                End If
                Throw New ApplicationException(strError.ToString())
            Else
                IsAccountStatusOpenForAccountModification = True
                Exit Function
            End If
        Catch ex As Exception
            Throw ex
        Finally
            account = Nothing
            strError = Nothing
            lienInfoList = Nothing
        End Try
    End Function

#End Region

#Region " Templocked "

    Public Shared Sub UnlockAccount(ByVal accountId As Integer?, ByVal userId As Integer, ByVal orgElementId As Integer)
        Try
            Dim message As String = String.Empty
            'check appropriate error message
            Dim returnValue As Integer
            ' The lock flag False means unlock, with an empty operation description; a non-empty
            ' message from the procedure is thrown first.
            SqlStoredProcedureExecutor.pr_b_LockUnlockAccount(returnValue, False, accountId, userId, orgElementId, String.Empty, message)
            If Not String.IsNullOrEmpty(message) Then
                Throw New ApplicationException(message)
            End If
            If returnValue = 0 Then
                'no Error
            Else
                ' A nonzero return code with no message becomes an ApplicationException whose text
                ' is that number.
                Throw New ApplicationException(returnValue)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Public Shared Sub UnlockAccount(ByVal accountId As Integer?, ByVal userId As Integer, ByVal orgElementId As Integer, ByVal transaction As DbTransaction)
        Try
            Dim message As String = String.Empty
            Dim returnValue As Integer
            ' Same as the overload above but runs in the caller's transaction, so the unlock
            ' commits or rolls back with it.
            SqlStoredProcedureExecutor.pr_b_LockUnlockAccount(transaction, returnValue, False, accountId, userId, orgElementId, String.Empty, message)
            If Not String.IsNullOrEmpty(message) Then
                Throw New ApplicationException(message)
            End If
            If returnValue = 0 Then
                'no Error
            Else
                Throw New ApplicationException(returnValue)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' message is passed ByRef to the procedure and returned to the caller. errorMessage
    ''' carries errors and is thrown when set.
    ''' </summary>
    Public Shared Function isAccountLocked(ByVal accountId As Integer, ByVal orgElementId As Integer, ByRef message As String) As Boolean
        Try
            Dim errorMessage As String = String.Empty
            Dim locked As Boolean
            Dim returnValue As Integer
            ' The procedure's return code is not checked here; only errorMessage can make this
            ' throw, and locked is the result.
            SqlStoredProcedureExecutor.pr_b_IsAccountLocked(returnValue, accountId, orgElementId, locked, message, errorMessage)
            If Not String.IsNullOrEmpty(errorMessage) Then
                Throw New ApplicationException(errorMessage)
            End If
            Return locked

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Sub LockAccount(ByVal accountId As Integer, ByVal userId As Integer, ByVal orgElementId As Integer, ByVal operationDescription As String)
        Try
            Dim message As String = String.Empty
            Dim returnValue As Integer
            ' The lock flag True means lock; operationDescription is passed on to the procedure
            ' with the lock.
            SqlStoredProcedureExecutor.pr_b_LockUnlockAccount(returnValue, True, accountId, userId, orgElementId, operationDescription, message)

            If Not String.IsNullOrEmpty(message) Then
                Throw New ApplicationException(message)
            End If
            If returnValue = 0 Then
                'no Error
            Else
                ' A nonzero return code with no message is thrown as its number, as in
                ' UnlockAccount.
                Throw New ApplicationException(returnValue)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

    Public Shared Function GetMaxAccountNumber(ByVal accountHeadId As Integer, ByVal orgElementId As Integer) As Integer
        Try
            Dim accountNumber As Integer
            ' accountNumber is filled by the procedure as an output from the head and org element;
            ' the call runs outside any transaction.
            SqlStoredProcedureExecutor.pr_b_GetMaxAccountNumber(0, accountHeadId, orgElementId, accountNumber)
            Return accountNumber
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Private Function IsAccountNumberExists(ByVal accountHeadId As Integer, ByVal accountNumber As Integer) As Boolean
        Try
            ' Uniqueness is checked per account head, so the same number under a different head
            ' does not count as existing.
            If b_AccountDalc.Retrieve(String.Format("AccountHeadId = {0} and AccountNumber = {1}", accountHeadId, accountNumber)).Count > 0 Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
