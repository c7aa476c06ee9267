' Handles fixed-deposit accounts as a saving account plus one deposit detail record, built on the
' base account's open, modify, load and delete steps. Each public operation without a transaction
' opens a connection, starts a transaction and runs the overload that takes one. It then commits
' or rolls back, so the base rows and the deposit row succeed or fail together. The record in _fd
' is the shared state: it is checked before writes, linked to the account id on opening, and
' replaced by the stored row on loading.
Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Linq
Imports System.Data.Common
Imports System.Collections.Generic

Public NotInheritable Class FdAccount
    Inherits SavingAccount

    ''' <summary>
    ''' Deposit detail for this account. The constructor starts it as an empty record and
    ''' GetAccountDetails may replace it with the stored row. Callers can swap it through Fd, even
    ''' with Nothing, which validation then rejects.
    ''' </summary>
    Private _fd As Pelravia.Bank.Model.d_Fd


    Public Property Fd() As Pelravia.Bank.Model.d_Fd
        Get
            Return _fd
        End Get
        Set(value As Pelravia.Bank.Model.d_Fd)
            _fd = value
        End Set
    End Property

#Region " Modification "


    Public Function ModifyAccount() As Boolean
        ' Owns its own connection and transaction, so True comes back only after a commit. Any
        ' failure rolls back every write made under it and is rethrown. Callers already inside a
        ' transaction should use the overload so the work joins their commit.
        Dim objdatabase As Database = New Database(ConfigManager.ConnectionStringName)
        Using conn As DbConnection = objdatabase.CreateConnection()
            conn.Open()
            Dim objtrans As DbTransaction = conn.BeginTransaction
            Try
                ModifyAccount(objtrans)
                objtrans.Commit()
                Return True
            Catch ex As Exception
                objtrans.Rollback()
                Throw ex
            Finally
                conn.Close()
                objdatabase = Nothing
                objtrans = Nothing
            End Try
        End Using
    End Function

    Public Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean
        Try
            ApplyBussinessLogic()
            MyBase.ModifyAccount(transaction)
            Dim guid As Guid?
            ' guid starts empty and is passed by reference, so whatever the old-value log sets
            ' becomes the key for the later modification log. Logging before the update lets that
            ' call see the row as it was; guid must hold a value by then, because converting an
            ' empty Guid? to Guid throws.
            LogOldValues(guid, transaction)
            d_FdDalc.Update(_fd, transaction)
            LogModifications(guid, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " Account Opening "

    Public Function OpenNewAccount() As Boolean
        Dim objdatabase As Database = New Database(ConfigManager.ConnectionStringName)
        Using conn As DbConnection = objdatabase.CreateConnection()
            conn.Open()
            Dim objtrans As DbTransaction = conn.BeginTransaction
            Try
                OpenNewAccount(objtrans)
                objtrans.Commit()
                Return True
            Catch ex As Exception
                objtrans.Rollback()
                Throw ex
            Finally
                conn.Close()
                objdatabase = Nothing
                objtrans = Nothing
            End Try
        End Using

    End Function


    Public Function OpenNewAccount(ByVal transaction As DbTransaction) As Boolean
        Try
            ' Base checks and this class's checks both run before the base account is opened, so a
            ' missing deposit field stops the account row from being written at all.
            MyBase.ApplyBussinessLogic()
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)
            ' Read after the base open step so the deposit row carries whatever id that step
            ' leaves in AccountDetails.
            _fd.AccountId = AccountDetails.AccountId
            d_FdDalc.Insert(_fd, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Stops at the first missing field in the order below. For example, a record with scheme and
    ''' date but no period fails with "Deposit Period is required."
    ''' </summary>
    Private Sub ApplyBussinessLogic()
        MyBase.ApplyBussinessLogic()
        If _fd Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "FD Detail"))
        End If
        If Not _fd.DepositSchemeId.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Scheme"))
        End If
        If Not _fd.DepositDate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Effective Date"))
        End If
        If Not _fd.DepositPeriod.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Period"))
        End If
        If Not _fd.DepositAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Amount"))
        End If
        If Not _fd.InterestRate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Interest Rate"))
        End If
        If Not _fd.MaturityDate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Maturity Date"))
        End If
        If Not _fd.MaturityAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Maturity Amount"))
        End If
    End Sub
#End Region

#Region " Retrive Data "
    Public Overloads Sub GetAccountDetails(ByVal accountId As Integer)
        MyBase.GetAccountDetails(accountId)
        ' Keeps only rows whose MaturityIntimation is null or zero. For account 42 the filter
        ' reads accountId = 42 and isnull(MaturityIntimation,0)=0, and the first row is taken.
        ' With no match, _fd keeps its earlier value.
        Dim objFds As List(Of d_Fd) = d_FdDalc.Retrieve(String.Format("accountId = {0} and isnull(MaturityIntimation,0)=0", accountId))
        If objFds.Count > 0 Then
            _fd = objFds(0)
        End If
    End Sub
#End Region

#Region " Log "

    ''' <summary>
    ''' Shadows hides the base member of the same name, so calls from this class bind here. The
    ''' account id and guid go to the old-value stored procedure inside the caller's transaction.
    ''' </summary>
    Protected Shadows Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Shadows Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Private Shadows Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        ' Loads a separate instance from storage as the prior state, so it shows stored values
        ' only before new ones are written. The type and both records are added at matching
        ' positions for the base logger.
        Dim oldFdAccount As New FdAccount()
        Try
            oldFdAccount.GetAccountDetails(AccountDetails.AccountId)
            types.Add(GetType(d_Fd))
            oldValueObjects.Add(oldFdAccount._fd)
            newValueObjects.Add(_fd)
            MyBase.LogModifications(types, oldValueObjects, newValueObjects)
        Catch ex As Exception
            Throw ex
        Finally
            oldFdAccount = Nothing
        End Try
    End Function

#End Region

#Region " Delete Account "

    Public Function DeleteAccount(ByVal accountId As Integer) As Boolean
        Dim objdatabase As Database = New Database(ConfigManager.ConnectionStringName)
        Using conn As DbConnection = objdatabase.CreateConnection()
            conn.Open()
            Dim objtrans As DbTransaction = conn.BeginTransaction
            Try
                DeleteAccount(accountId, objtrans)
                objtrans.Commit()
                Return True
            Catch ex As Exception
                objtrans.Rollback()
                Throw ex
            Finally
                conn.Close()
                objtrans = Nothing
                objdatabase = Nothing
            End Try
        End Using

    End Function

    Public Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Try
            ' Refuses deletion with an exception once the account has transactions; this check is
            ' given only the id.
            If RetailBanking.Transaction.IsAccountHavingTransactions(accountId) = False Then
                CheckAccountPassedOrModified(accountId)
                ' The deposit row goes before the base delete, in the same transaction, so no
                ' deposit row outlives its account.
                d_FdDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                MyBase.DeleteAccount(accountId, transaction)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

    Public Sub New()
        MyBase.New()
        _fd = New Pelravia.Bank.Model.d_Fd()
    End Sub

    Public Sub New(ByVal savingAccount As SavingAccount)
        MyClass.New()
        ' The parameterless constructor runs first for the empty deposit record; then the saving
        ' account's parts are assigned to this instance.
        Me.AccountDetails = savingAccount.AccountDetails
        Me.Client = savingAccount.Client
        Me.JointDetails = savingAccount.JointDetails
        Me.Nominees = savingAccount.Nominees
        Me.SpecialInstructions = savingAccount.SpecialInstructions
    End Sub

End Class
