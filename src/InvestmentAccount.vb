' Handles investment accounts as a saving account carrying one deposit detail record of the same
' model type as fixed deposits, but with lighter validation. Public operations without a
' transaction wrap the overload that takes one, committing on success and rolling back and
' rethrowing on failure. Opening links the record to the new account id and clears its scheme
' before inserting. Loading takes the first stored row that has not been marked for maturity
' intimation. Modification writes the record between two log calls that share one key.
Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Linq
Imports System.Data.Common
Imports System.Collections.Generic

Public NotInheritable Class InvestmentAccount
    Inherits SavingAccount
    ''' <summary>
    ''' Deposit detail, created empty by the constructor. Validation here reads its fields without
    ''' first testing the record itself for Nothing.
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
        ' Creates the connection and transaction that the overload runs in. A failure anywhere
        ' rolls back base and deposit writes alike before the exception is rethrown.
        Dim objdatabase As Database = New Database(ConfigManager.ConnectionStringName)
        Using conn As DbConnection = objdatabase.CreateConnection()
            conn.Open()
            Dim objtrans As DbTransaction = conn.BeginTransaction
            Try
                ModifyAccount(objtrans)
                objtrans.Commit()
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

    Public Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean
        Try
            ' Validation comes before any write, and the base account changes share this
            ' transaction with the deposit update.
            ApplyBussinessLogic()
            MyBase.ModifyAccount(transaction)
            Dim guid As Guid?
            ' Logging old values by reference before the update fills guid, which the modification
            ' log after the update reuses. An empty guid at that point fails the conversion to
            ' Guid and rolls everything back.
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
            ' The base checks run here and again inside the private check, all before the base
            ' account is written.
            MyBase.ApplyBussinessLogic()
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)
            _fd.AccountId = AccountDetails.AccountId
            ' The inserted row never carries a deposit scheme, whatever the caller set, and
            ' validation does not require one.
            _fd.DepositSchemeId = Nothing
            d_FdDalc.Insert(_fd, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Requires only amount, period, interest rate and maturity amount; dates and scheme may be
    ''' empty. The first missing one, in this order, ends the call with its message.
    ''' </summary>
    Private Sub ApplyBussinessLogic()
        MyBase.ApplyBussinessLogic()
        If Not _fd.DepositAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Amount"))
        End If
        If Not _fd.DepositPeriod.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Period"))
        End If
        If Not _fd.InterestRate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Interest Rate"))
        End If
        If Not _fd.MaturityAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Maturity Amount"))
        End If

    End Sub
#End Region

#Region " Retrieve Data  "

    Public Overloads Sub GetAccountDetails(ByVal accountId As Integer)
        MyBase.GetAccountDetails(accountId)
        ' Same filter as for fixed deposits: for account 7 it is accountId = 7 and
        ' isnull(MaturityIntimation,0)=0. If nothing matches, the previous record stays.
        Dim objFds As List(Of d_Fd) = d_FdDalc.Retrieve(String.Format("accountId = {0} and isnull(MaturityIntimation,0)=0", accountId))
        If objFds.Count > 0 Then
            _fd = objFds(0)
        End If
    End Sub

#End Region

#Region " Delete Account "
    ''' <summary>
    ''' Deletes the Investment account, from Fd and base class tables.
    ''' </summary>
    Public Function DeleteAccount(ByVal accountId As Integer) As Boolean
        Dim objdatabase As Database = New Database(ConfigManager.ConnectionStringName)
        Using conn As DbConnection = objdatabase.CreateConnection()
            conn.Open()
            Dim objtrans As DbTransaction = conn.BeginTransaction
            Try
                DeleteAccount(accountId, objtrans)
                objtrans.Commit()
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

    ''' <summary>
    ''' Deletes the Investment account, from Deposit and base class tables.
    ''' </summary>
    ''' <param name="accountId">AccountId to be deleted.</param>
    ''' <param name="transaction">DbTransaction in which operation is being performed.</param>
    Public Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Try
            ' Accounts with transactions are refused. Otherwise the deposit rows are deleted
            ' before the base rows, inside the caller's transaction.
            If RetailBanking.Transaction.IsAccountHavingTransactions(accountId) = False Then
                CheckAccountPassedOrModified(accountId)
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

#Region " Log"

    Protected Shadows Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Shadows Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try
            ' Shadows the base version. It sends the shared guid plus
            ' AccountDetails.LastModifiedBy and LastModifiedOn, so those should be set before
            ' ModifyAccount.
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Shadows Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        ' A freshly loaded instance supplies the stored record as the old value, paired position
        ' by position with the current one in the lists.
        Dim oldFdAccount As New InvestmentAccount()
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

    Public Sub New()
        MyBase.New()
        _fd = New Pelravia.Bank.Model.d_Fd()
    End Sub

    Public Sub New(ByVal savingAccount As SavingAccount)
        MyClass.New()
        ' Only account details and client are assigned from the source; joint details, nominees
        ' and special instructions keep this instance's defaults.
        Me.AccountDetails = savingAccount.AccountDetails
        Me.Client = savingAccount.Client

    End Sub

End Class
