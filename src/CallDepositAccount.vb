Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

''' <summary>
''' A saving account extended with one d_Fd row that holds the deposit amount, period and interest
''' rate.
''' </summary>
Public NotInheritable Class CallDepositAccount
    Inherits SavingAccount

#Region "Properties"

    ''' <summary>
    ''' Never Nothing after New(). GetAccountDetails replaces it only when a matching row is found.
    ''' </summary>
    Private _fd As d_Fd

    ''' <summary>
    ''' Gets or sets an d_Fd object.
    ''' </summary>
    Public Property Fd() As d_Fd
        Get
            Return _fd
        End Get
        Set(ByVal value As d_Fd)
            _fd = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Modifies the saving account details and FD account details in the database.
    ''' The operation is performed in a transactional scope. 
    ''' </summary>
    ''' <returns>True on successful else returns False</returns>
    ''' <remarks>
    '''  Commits the transaction if successful other rollbacks the transaction. 
    '''  Finally sets the database connection and transaction object to nothing.
    ''' </remarks>

    Public Function ModifyAccount() As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)

        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            'Called Overloaded Method to Perform Business within an Active Transaction
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                ModifyAccount(transaction)
                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                connection.Close()
                db = Nothing
                transaction = Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Modifies the saving account details and FD account details in the database.
    ''' </summary>
    ''' <param name="transaction">DbTransaction object to under which all database updates and inserts are performed.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This overload is meant to be used protected to this class or at Data tier.</remarks>

    Public Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean

        Try
            ApplyBussinessLogic()
            MyBase.ModifyAccount(transaction)
            'Update FD account details 
            Dim logId As System.Nullable(Of Guid)
            ' logId is filled through the ByRef argument and passed to LogModifications below, so
            ' the two log calls share one id. Only the d_Fd update sits between them. CType throws
            ' InvalidOperationException if logId comes back empty.
            LogOldValues(logId, transaction)
            d_FdDalc.Update(_fd, transaction)
            LogModifications(CType(logId, Guid), transaction)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Opens a new account in the database.
    ''' The operation is performed in a transaction scope. 
    ''' </summary>
    ''' <returns>True on successful else returns False</returns>
    ''' <remarks>
    '''  Commits the transaction if successful other rollbacks the transaction. 
    '''  Finally sets the database connection and transcation object to nothing.
    ''' </remarks>

    Public Function OpenNewAccount() As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            ' Called Overloaded Method to Perform Business within an Active Transaction
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                OpenNewAccount(transaction)
                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                connection.Close()
                db = Nothing
                transaction = Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Opens a new account in the database.
    ''' </summary>
    ''' <param name="transaction">DbTransaction object to under which all database updates and inserts are performed.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This overload is meant to be used protected to this class or at Data tier.</remarks>

    Public Function OpenNewAccount(ByVal transaction As DbTransaction) As Boolean

        Try
            MyBase.ApplyBussinessLogic()
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)

            ' The d_Fd row takes its AccountId from AccountDetails after the base account has been
            ' written.
            _fd.AccountId = AccountDetails.AccountId
            d_FdDalc.Insert(_fd, transaction)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' appplyBussinessLogic() method performs the necessary business validation logic to be applied before the account is modified or openeded.
    ''' </summary>
    ''' <remarks>
    ''' Validations performed on the account details in this method check that the deposit amount, deposit period
    ''' and interest rate are given.
    ''' </remarks>

    Private Sub ApplyBussinessLogic()
        ' Checks only that each value is present. A zero or negative amount, period or rate
        ' passes. Throws NullReferenceException if Fd was set to Nothing.
        MyBase.ApplyBussinessLogic()

        If Fd.DepositAmount Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Amount"))
        End If

        If Fd.DepositPeriod Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "Deposit Period"))
        End If

        If Fd.InterestRate Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "Interest Rate"))
        End If

    End Sub

    ''' <summary>
    ''' Fills the CallDepositAccount bussiness object with requisite values against an account Id passed.
    ''' </summary>
    ''' <param name="accountId">Integer</param>
    ''' <remarks>
    ''' In Callposit several other objects are filled that include Account,Client,JointDetails,Nominee and SpecialInstructions.
    ''' </remarks>

    Public Sub GetAccountDetails(ByVal accountId As Int32)
        MyBase.GetAccountDetails(accountId)
        Dim listOfFds As List(Of d_Fd)
        ' A row whose MaturityIntimation is NULL counts as 0, so only rows not flagged for
        ' maturity match. Of several matches the first is taken. With no match, _fd keeps its
        ' current value.
        listOfFds = d_FdDalc.Retrieve(String.Format("accountId = {0} and isnull(MaturityIntimation,0)=0", accountId))
        If listOfFds.Count > 0 Then
            _fd = listOfFds.Item(0)
        End If
    End Sub
#Region "Logging Modification"
    ''' <summary>
    ''' This Method Creates log of the Account Detail before modifications 
    ''' </summary>
    Protected Sub LogOldValues(ByRef guid As System.Nullable(Of Guid), ByVal transaction As DbTransaction)
        Try
            ' Runs inside the caller's transaction, so a rollback also discards this log entry.
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' This Method Creates log of the Modifications 
    ''' </summary>
    Protected Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub


    ''' <summary>
    ''' This Method  Loops through object collection , detects the object type and calls Add/Update/Delete  method on that object type
    ''' </summary>
    Private Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        ' Pairs the saved and current d_Fd at the same index of each list before the base class
        ' adds its own entries.
        Dim savedAccount As New CallDepositAccount
        Try
            savedAccount.GetAccountDetails(CInt(Me.AccountDetails.AccountId))
            types.Add(GetType(d_Fd))
            oldValueObjects.Add(savedAccount._fd)
            newValueObjects.Add(Me._fd)
            MyBase.LogModifications(types, oldValueObjects, newValueObjects)
        Catch ex As Exception
            Throw ex
        Finally
            savedAccount = Nothing
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Deletes the account with accountId passsed
    ''' </summary>
    ''' <param name="accountId">Integer</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' For deleting an account, database entries corresponding to that account from the tables d_Fd, 
    ''' d_AccountClientRelation, d_passbookEntry and d_JointDetails are deleted.
    ''' </remarks>

    Public Function DeleteAccount(ByVal accountId As Int32) As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            ' Called Overloaded Method to Perform Business within an Active Transaction
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                DeleteAccount(accountId, transaction)
                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                connection.Close()
                transaction = Nothing
                db = Nothing
            End Try
        End Using
    End Function

    '' DeleteAccount 
    ' <summary>
    '  This DeleteAccount method is used just to delete Account because it is in Transaction   
    ' </summary>
    Public Function DeleteAccount(ByVal accountId As Int32, ByVal transaction As DbTransaction) As Boolean
        Try
            ' An account with any transactions is refused. The d_Fd row is deleted before the base
            ' account rows.
            If Not Pelravia.Bank.RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then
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

    ''' <summary>
    ''' This is Sub New for initializing CallDeposit 
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _fd = New d_Fd
        ' These defaults make a new deposit match the GetAccountDetails filter, because
        ' MaturityIntimation = False passes isnull(MaturityIntimation,0)=0.
        With _fd
            .LienNotation = False
            .TDSAmount = 0
            .MaturityIntimation = False
        End With
    End Sub


    ''' <summary>
    ''' This Constructor creates a new CallDepositAccount object based on a SavingAccount bussiness Object
    ''' </summary>
    Public Sub New(ByVal savingAccount As SavingAccount)
        ' Runs New() first so the d_Fd defaults are in place before the saving account parts are
        ' taken over.
        Me.New()
        Me.AccountDetails = savingAccount.AccountDetails
        Client = savingAccount.Client
        JointDetails = savingAccount.JointDetails
        Nominees = savingAccount.Nominees
        SpecialInstructions = savingAccount.SpecialInstructions

    End Sub

End Class
