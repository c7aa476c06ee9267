' Handles recurring-deposit accounts as a saving account plus one recurring-deposit record. The
' methods follow the same layering: transaction-owning wrappers delegate to overloads that take
' the caller's transaction. Each overload runs validation first, then the base account step, then
' the recurring record's insert, update or delete, so a failure in any step undoes the rest. The
' record in _rd is validated before writes, linked to the account id on opening, and replaced by
' the first stored row on loading. Modification brackets the record update with old-value and
' modification log calls that share one key.
Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Linq
Imports System.Data.Common
Imports System.Collections.Generic


Public NotInheritable Class RdAccount
    Inherits SavingAccount

    ''' <summary>
    ''' Recurring-deposit detail, created empty by the constructor and replaced by GetAccountDetails
    ''' when a stored row exists. It can be set to Nothing through Rd, which validation rejects.
    ''' </summary>
    Private _rd As Pelravia.Bank.Model.d_Rd


    Public Property Rd() As Pelravia.Bank.Model.d_Rd
        Get
            Return _rd
        End Get
        Set(ByVal value As Pelravia.Bank.Model.d_Rd)
            _rd = value
        End Set
    End Property

#Region " Modification "


    Public Function ModifyAccount() As Boolean
        ' Opens its own connection and transaction. True comes back only after the commit
        ' succeeds; any exception triggers a rollback and is rethrown.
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
            ' Validation precedes the base modify, so an incomplete recurring record leaves the
            ' base account unchanged.
            ApplyBussinessLogic()
            MyBase.ModifyAccount(transaction)
            Dim guid As Guid?
            ' guid is filled by reference before the record is updated and must hold a value when
            ' LogModifications runs. Otherwise the Guid? to Guid conversion throws and the
            ' transaction rolls back.
            LogOldValues(guid, transaction)
            d_RdDalc.Update(_rd, transaction)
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
            ' Only the private check is called here, and it runs the base check itself before the
            ' recurring fields.
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)
            ' Copied from AccountDetails after the base open step, so the recurring row links to
            ' the id that step leaves there.
            _rd.AccountId = AccountDetails.AccountId
            d_RdDalc.Insert(_rd, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region "Delete Account "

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
            If RetailBanking.Transaction.IsAccountHavingTransactions(accountId) = False Then
                CheckAccountPassedOrModified(accountId)
                ' Recurring rows are removed before the base delete, in the same transaction.
                ' Accounts that already have transactions throw instead.
                d_RdDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                MyBase.DeleteAccount(accountId, transaction)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


#End Region

#Region " Business Logic "


    ''' <summary>
    ''' Fails on a null record first, then on the first missing field below in order. The message
    ''' names the field, for example "Installment Frequency is required."
    ''' </summary>
    Private Function ApplyBussinessLogic() As Boolean
        MyBase.ApplyBussinessLogic()
        If _rd Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "RD Detail"))
        End If
        If Not _rd.SchemeCodeId.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Scheme"))
        End If

        If Not _rd.DepositPeriod.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Period"))
        End If
        If Not _rd.InstallmentAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Installment Amount"))
        End If
        If Not _rd.InstallmentFreeqency.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Installment Frequency"))
        End If
        If Not _rd.InterestRate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Interest Rate"))
        End If
        If Not _rd.MaturityDate.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Maturity Date"))
        End If

        If Not _rd.MaturityAmount.HasValue() Then
            Throw New Exception(String.Format("{0} is required.", "Maturity Amount"))
        End If

    End Function

#End Region

#Region " Retrive Data "
    Public Overloads Sub GetAccountDetails(ByVal accountId As Integer)
        MyBase.GetAccountDetails(accountId)
        ' Unlike the deposit classes, this filter is the account id alone, such as accountId = 42,
        ' and the first row wins. With none, _rd is left as it was.
        Dim objRds As List(Of d_Rd) = d_RdDalc.Retrieve(String.Format("accountId = {0}", accountId))
        If objRds.Count > 0 Then
            _rd = objRds(0)
        End If
    End Sub

#End Region

#Region " Log "

    ''' <summary>
    ''' Shadows the base member, so calls from this class bind here. It runs the old-value procedure
    ''' in the caller's transaction and may set guid by reference.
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
        ' A separately loaded instance provides the stored record as the prior value, so this must
        ' run before the update is written to compare meaningfully.
        Dim oldRdAccount As New RdAccount()
        Try
            oldRdAccount.GetAccountDetails(AccountDetails.AccountId)
            types.Add(GetType(d_Rd))
            oldValueObjects.Add(oldRdAccount._rd)
            newValueObjects.Add(_rd)
            MyBase.LogModifications(types, oldValueObjects, newValueObjects)
        Catch ex As Exception
            Throw ex
        Finally
            oldRdAccount = Nothing
        End Try
    End Function

#End Region

    Public Sub New()
        MyBase.New()
        _rd = New Pelravia.Bank.Model.d_Rd()
    End Sub

    Public Sub New(ByVal savingAccount As SavingAccount)
        ' The parameterless constructor creates the empty recurring record; then all five
        ' saving-account parts are assigned from the source.
        MyClass.New()
        Me.AccountDetails = savingAccount.AccountDetails
        Me.Client = savingAccount.Client
        Me.JointDetails = savingAccount.JointDetails
        Me.Nominees = savingAccount.Nominees
        Me.SpecialInstructions = savingAccount.SpecialInstructions
    End Sub

End Class
