' StandardAccount extends the base account with a list of joint holders, each wrapped with its
' address, and writes them together with the base account inside one database transaction. The
' parameterless ModifyAccount and OpenNewAccount open a connection, begin a transaction, delegate
' to the overload that takes it, and then commit or roll back. Each transactional overload
' validates through ApplyBussinessLogic first, calls the base implementation, and then inserts or
' updates address and joint rows. GetAccountDetails fills JointDetails from storage, and
' modification logging compares a freshly loaded copy against the in-memory list.
Imports System.Data.Common
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Bank.Model
Imports System.Transactions
Imports System.IO
Imports Pelravia.Bank.Utility
Imports System.Data.SqlClient

Public Class StandardAccount
    Inherits BaseAccount

#Region " Properties "

    ''' <summary>
    ''' Starts as an empty list, so Count is 0 until joints are loaded or assigned.
    ''' </summary>
    Private _jointDetails As New List(Of JointWrapper)

    Public Property JointDetails() As List(Of JointWrapper)
        Get
            Return _jointDetails
        End Get
        Set(ByVal value As List(Of JointWrapper))
            _jointDetails = value
        End Set
    End Property

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' guid is passed ByRef, so any value the executor assigns is visible to the caller, which
    ''' passes that same variable to LogModifications afterward.
    ''' </summary>
    Protected Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception

            ' write in log file
            Throw ex

        End Try
    End Sub

#End Region

#Region " Modifications Logging "

    ''' <summary>
    ''' Records who made the change and when, taken from AccountDetails.
    ''' </summary>
    Protected Overloads Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)

        Try
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0 _
                                                     , AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception

            ' write in log file
            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Fills three parallel lists, one entry per current joint: the b_Joint type, the stored joint
    ''' at the same index, and the in-memory joint.
    ''' </summary>
    Protected Overloads Function LogModifications(ByVal types As ArrayList, _
                ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        Dim account As New StandardAccount
        Try
            Dim counter As Integer
            ' Loading into a separate instance gives the stored values rather than the unsaved
            ' edits held by this instance.
            account.GetAccountDetails(AccountDetails.AccountId)
            For counter = 0 To JointDetails.Count - 1
                types.Add(GetType(b_Joint))
                ' A newly added joint has no stored counterpart, so the index fails and is
                ' skipped; with 2 stored and 3 current joints, types and newValueObjects get 3
                ' entries but oldValueObjects only 2.
                Try
                    oldValueObjects.Add(account.JointDetails(counter))
                Catch ex As ArgumentOutOfRangeException
                End Try
                newValueObjects.Add(_jointDetails(counter))
            Next
            LogModifications(types, oldValueObjects, newValueObjects, False)
        Catch ex As Exception

            Throw ex
        Finally
            account = Nothing
        End Try
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Joints are appended to the existing list, so a second call on the same instance yields each
    ''' joint twice.
    ''' </summary>
    Public Overloads Sub GetAccountDetails(ByVal accountId As Integer)

        Dim jointDalcList As List(Of b_Joint)
        Dim jointDetailWrapper As JointWrapper

        Try
            MyBase.GetAccountDetails(accountId)
            jointDalcList = b_JointDalc.Retrieve(String.Format("accountId = {0}", accountId))

            For Each joint As b_Joint In jointDalcList
                jointDetailWrapper = New JointWrapper(joint)
                ' The address is fetched only when the joint references one.
                If joint.AddressId.HasValue Then
                    jointDetailWrapper.Address = b_AddressDalc.RetrieveByKey(joint.AddressId)
                End If
                JointDetails.Add(jointDetailWrapper)
                jointDetailWrapper = Nothing
            Next

        Catch ex As Exception

            Throw ex

        End Try

    End Sub
    Public Overloads Function ModifyAccount() As Boolean

        Dim database As New Pelravia.Practices.EnterpriseLibrary.Data.Database(Pelravia.Practices.EnterpriseLibrary.Data.ConfigManager.ConnectionStringName)
        Using connection As DbConnection = database.CreateConnection()

            connection.Open()
            ' The base writes and joint writes below share this single transaction.
            Dim transaction As DbTransaction = connection.BeginTransaction()

            Try

                ModifyAccount(transaction)
                transaction.Commit()

            Catch exp As Exception

                ' Rolling back undoes the base account changes and any joint or address rows
                ' written before the failure.
                transaction.Rollback()
                Throw exp

            Finally

                connection.Close()
                database = Nothing
                transaction = Nothing

            End Try
        End Using

    End Function

    Public Overloads Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean

        ' Validation runs before any write, so a missing required field throws while the
        ' transaction is still unchanged.
        ApplyBussinessLogic()
        MyBase.ModifyAccount(transaction)

        'Log the records before modifications
        Dim guid As Guid?
        LogOldValues(guid, transaction)

        For counter As Integer = 0 To JointDetails.Count - 1

            Dim existingJoint As b_Joint = JointDetails(counter)
            ' A JointId marks a stored joint, whose address and joint rows are updated in place;
            ' otherwise the joint is new.
            If existingJoint.JointId IsNot Nothing Then
                b_AddressDalc.Update(JointDetails(counter).Address, transaction)
                b_JointDalc.Update(existingJoint, transaction)
            Else
                Dim newJoint As JointWrapper = JointDetails(counter)
                Dim addressId As Integer
                ' The address is inserted first because the joint row needs the address id it
                ' produces.
                b_AddressDalc.Insert(newJoint.Address, transaction, addressId)
                newJoint.AddressId = addressId

                newJoint.AccountId = AccountDetails.AccountId
                b_JointDalc.Insert(newJoint, transaction)
            End If
        Next
        LogModifications(guid, transaction)

    End Function


    Public Overloads Function OpenNewAccount() As Boolean

        'implement transaction
        Dim database As New Pelravia.Practices.EnterpriseLibrary.Data.Database(Pelravia.Practices.EnterpriseLibrary.Data.ConfigManager.ConnectionStringName)
        Using connection As DbConnection = database.CreateConnection()
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction()

            Try
                OpenNewAccount(transaction)
                transaction.Commit()
            Catch exp As Exception
                transaction.Rollback()
                Throw exp
            Finally
                connection.Close()
                database = Nothing
                transaction = Nothing
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Every joint is treated as new here, so each gets its own address row and joint row.
    ''' </summary>
    Public Overloads Function OpenNewAccount(ByVal transaction As DbTransaction) As Boolean

        Dim addressId As Integer
        Try
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)

            For Each jointDetail As JointWrapper In JointDetails
                'Save joint address
                b_AddressDalc.Insert(jointDetail.Address, transaction, addressId)
                jointDetail.AddressId = addressId
                ' AccountId is read only after MyBase.OpenNewAccount has run.
                jointDetail.AccountId = AccountDetails.AccountId
                b_JointDalc.Insert(jointDetail, transaction)
            Next

        Catch ex As Exception

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Deletion is refused with an exception when the account has any transactions.
    ''' </summary>
    Public Overloads Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Try
            If Not RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then
                'check account closed, opened or modified today or not??
                CheckAccountPassedOrModified(accountId)
                ' Joint rows are removed before the account itself, inside the caller's
                ' transaction.
                b_JointDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                DeleteAccount(accountId, transaction, False)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch ex As Exception

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Shared and without a transaction, so the joint row is deleted at once, independent of any
    ''' account save.
    ''' </summary>
    Public Shared Sub DeleteJoint(ByVal jointId As Integer)
        Try
            b_JointDalc.Delete(String.Format("JointId={0}", jointId))
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region " Validations "

    ''' <summary>
    ''' Checks run in order and only the first missing item is reported.
    ''' </summary>
    Public Sub ApplyBussinessLogic()

        If AccountDetails.AccountHeadId Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "Chart Of Account"))
        End If

        If AccountDetails.CategoryCode Is Nothing Then
            Throw New Exception(String.Format("{0} is required.", "Category"))
        End If

        ' A name is required only when both Title and Name1 are empty; either one alone satisfies
        ' it.
        If String.IsNullOrEmpty(Client.Title) AndAlso String.IsNullOrEmpty(Client.Name1) Then
            Throw New Exception(String.Format("{0} is required.", "Name1"))
        End If

        If String.IsNullOrEmpty(Client.Address.AddressLine1) Then
            Throw New Exception(String.Format("{0} is required.", "Address1"))
        End If

        ' CategoryCode is known to be non-null here because of the earlier check, so .Value does
        ' not fail.
        If AccountDetails.CategoryCode.Value = Enumerations.eCategoryCode.Joint AndAlso _jointDetails.Count <= 0 Then
            Throw New Exception(String.Format("{0} is required.", "Joint Account Detail"))
        End If

    End Sub


#End Region

#Region " Constructor & Destructor "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Only the id is set; no details or joints are loaded until GetAccountDetails is called.
    ''' </summary>
    Public Sub New(ByVal accountId As Integer)
        AccountDetails.AccountId = accountId
    End Sub

#End Region

End Class
