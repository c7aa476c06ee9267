' Extends the standard account with nominees and an optional society mapping, where each nominee
' is stored as a nominee row linked to its own address row. The parameterless open, modify and
' delete overloads create a connection and transaction and hand them to the transaction overloads.
' Those run the base-class work first and then write nominee, address and mapping rows in the same
' transaction, so a failure anywhere rolls all of it back. GetAccountDetails fills Nominees from
' the database. The modify path brackets its writes between LogOldValues and LogModifications,
' which share one log id.
Imports Pelravia.Bank.Model
Imports System.Collections.Generic
Imports System.Data.Common
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports Pelravia.Bank.DataAccessLayer


''' <summary>
''' Derives from <see cref="StandardAccount"></see> class.
''' extends the functionality of StandardAccount by providing features such as nominee.
''' </summary>
Partial Public Class SavingAccount
    Inherits StandardAccount

#Region " Properties "

#Region " Nominees "

    ''' <summary>
    ''' Gets or sets the nominees list
    ''' </summary>
    Public Property Nominees() As List(Of NomineeWrapper)
        Get
            Return _nominees
        End Get
        Set(ByVal value As List(Of NomineeWrapper))
            _nominees = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The list starts empty, so the nominee loops run zero times for an account without nominees.
    ''' </summary>
    Private _nominees As New List(Of NomineeWrapper)
#End Region

#Region " Methods "


#Region " Add / Modify Account "


    ''' <summary>
    ''' Modifies existing account
    ''' </summary>
    Public Overloads Function ModifyAccount() As Boolean

        ' The connection and transaction exist only for this call. Every write in the transaction
        ' overload uses trans, and the Finally closes the connection whether the transaction
        ' committed or rolled back.
        Dim db As Database = New Database(ConfigManager.ConnectionStringName)

        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim trans As DbTransaction = connection.BeginTransaction()
            Try

                ModifyAccount(trans)

                trans.Commit()
            Catch ex As Exception
                trans.Rollback()
                Throw ex
            Finally
                connection.Close()
                db = Nothing
                trans = Nothing
            End Try
        End Using


    End Function

    ''' <summary>
    ''' Modifies existing account
    ''' </summary>
    Public Overloads Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean

        MyBase.ApplyBussinessLogic()
        ApplyBussinessLogic()

        MyBase.ModifyAccount(transaction)

        ' logId starts empty and is passed by reference to LogOldValues, so any id set there is
        ' the one handed to LogModifications at the end.
        Dim logId As Guid? = Nothing
        LogOldValues(logId, transaction)

        Dim cnt As Integer


        For cnt = 0 To Nominees.Count - 1

            ' A nominee with an id is already stored, so its address and nominee rows are updated
            ' in place. One without an id was added since loading and is inserted. For example,
            ' two loaded nominees plus one new one give two updates and one insert.
            If Nominees(cnt).NomineeId.HasValue Then

                b_AddressDalc.Update(Nominees(cnt).Address, transaction)
                b_NomineeDalc.Update(Nominees(cnt), transaction)

            Else
                Dim nominee = Nominees(cnt)
                Dim addressId As Integer

                ' The address row is inserted first, and the addressId given to Insert is then
                ' stored on the nominee together with the account id, linking the two rows.
                b_AddressDalc.Insert(nominee.Address, transaction, addressId)

                nominee.AddressId = addressId
                nominee.AccountId = AccountDetails.AccountId
                b_NomineeDalc.Insert(nominee, transaction)
            End If

        Next

        ' The society mapping is written only when it has a registration number. ModifyAccount
        ' updates it, while OpenNewAccount inserts it.
        If Not String.IsNullOrEmpty(AccountDetails.AccountSocietyMapping.RegistrationNo) Then
            b_AccountSocietyMappingDalc.Update(AccountDetails.AccountSocietyMapping, transaction)
        End If

        LogModifications(logId, transaction)

    End Function


    ''' <summary>
    ''' Opens new account. calls Open new account method of base class.
    ''' </summary>
    Public Overloads Function OpenNewAccount() As Boolean
        Dim db As Database = New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim trans As DbTransaction = connection.BeginTransaction()
            Try

                OpenNewAccount(trans)

                trans.Commit()
            Catch ex As Exception
                trans.Rollback()
                Throw ex
            Finally
                connection.Close()
                db = Nothing
                trans = Nothing
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Opens new account. calls Open new account method of base class.
    ''' </summary>
    Public Overloads Function OpenNewAccount(ByVal transaction As DbTransaction) As Boolean

        Try

            MyBase.ApplyBussinessLogic()
            ApplyBussinessLogic()

            MyBase.OpenNewAccount(transaction)

            Dim addressId As Integer
            ' This runs after the base open, so AccountDetails.AccountId is read only once the
            ' base account has been written in this transaction.
            For Each nominee In Nominees

                b_AddressDalc.Insert(nominee.Address, transaction, addressId)

                nominee.AddressId = addressId
                nominee.AccountId = AccountDetails.AccountId
                b_NomineeDalc.Insert(nominee, transaction)
            Next

            If Not String.IsNullOrEmpty(AccountDetails.AccountSocietyMapping.RegistrationNo) Then
                b_AccountSocietyMappingDalc.Insert(AccountDetails.AccountSocietyMapping, transaction)
            End If

        Catch ex As Exception
            Throw ex
        Finally


        End Try

    End Function


    ''' <summary>
    ''' Performs the business logic. i.e. validations etc.
    ''' </summary>
    Public Overloads Sub ApplyBussinessLogic()
        MyBase.ApplyBussinessLogic()

    End Sub

    Public Overloads Sub GetAccountDetails(ByVal accountId As Integer)

        MyBase.GetAccountDetails(accountId)
        ' The integer id is formatted into a text filter, so accountId 42 gives accountId = 42.
        ' Each nominee found is wrapped and given its address by key.
        Dim nomineeList As List(Of b_Nominee) = b_NomineeDalc.Retrieve(String.Format("accountId = {0}", accountId))
        Dim wrapper As NomineeWrapper

        For Each nominee In nomineeList

            wrapper = New NomineeWrapper(nominee)
            wrapper.Address = b_AddressDalc.RetrieveByKey(nominee.AddressId)
            ' Wrappers are appended without clearing the list, so calling this twice on one object
            ' lists each nominee twice.
            Me.Nominees.Add(wrapper)

            wrapper = Nothing

        Next
    End Sub


#End Region

#Region " Delete Account "

    Public Overloads Function DeleteAccount(ByVal accountId As Integer) As Boolean

        Dim db As Database = New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim trans As DbTransaction = connection.BeginTransaction()
            Try

                DeleteAccount(accountId, trans)

                trans.Commit()
            Catch ex As Exception
                trans.Rollback()
                Throw ex
            Finally
                connection.Close()
                trans = Nothing
                db = Nothing
            End Try
        End Using
    End Function

    Public Overloads Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Try

            ' The transactions check is called without the transaction parameter. An account that
            ' has transactions reaches the Else branch and throws, and the parameterless overload
            ' then rolls back.
            If Not RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then


                CheckAccountPassedOrModified(accountId)


                ' Nominee rows are deleted before the base delete and in the same transaction, so
                ' a failure in the base delete undoes them too.
                b_NomineeDalc.Delete(String.Format("AccountId={0}", accountId), transaction)

                MyBase.DeleteAccount(accountId, transaction)

            Else
                Throw New Exception("Account can not be deleted")
            End If

        Catch ex As Exception
            Throw ex

        End Try

    End Function

    Public Shared Sub DeleteNominee(ByVal nomineeId As Integer)
        Try

            b_NomineeDalc.Delete(String.Format("NomineeId={0}", nomineeId))

        Catch ex As Exception
            Throw ex

        End Try
    End Sub

#End Region

#End Region

#Region " Log methods "

    Protected Overloads Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)
        Try
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)
        Catch ex As Exception

            Throw ex
        End Try
    End Sub

    Protected Overloads Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try

            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)
        Catch ex As Exception
            Throw ex

        End Try
    End Sub

    Private Overloads Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean

        ' A second SavingAccount is loaded for the same id. Its nominees supply the stored old
        ' values, while _nominees on this object supplies the new ones.
        Dim SavingAccountObj As New SavingAccount

        Try
            SavingAccountObj.GetAccountDetails(AccountDetails.AccountId)

            For i = 0 To _nominees.Count - 1

                types.Add(GetType(b_Nominee))

                ' Old values are paired with new ones by index. With three nominees in memory and
                ' two stored, the third has no old value, and the out-of-range error is swallowed
                ' so it is still logged as new. The lists are references, so the caller sees every
                ' entry added here.
                Try
                    oldValueObjects.Add(SavingAccountObj.Nominees.Item(i))
                Catch ex As ArgumentOutOfRangeException
                    'do nothing
                End Try

                newValueObjects.Add(_nominees.Item(i))


            Next

            MyBase.LogModifications(types, oldValueObjects, newValueObjects)

        Catch ex As Exception
            Throw ex
        Finally

            SavingAccountObj = Nothing

        End Try

    End Function

#End Region


#Region "Constructors"
    Sub New()
    End Sub
    Sub New(ByVal accountId As Integer)
        AccountDetails.AccountId = accountId
    End Sub

    Public Shared Function IsChequeBookIssued(ByVal accountId As Integer, ByRef chequeBookId As Integer) As Boolean

        ' accountId is concatenated with the extra condition before formatting, so 42 becomes
        ' accountId = 42 and Passedby is not null. chequeBookId is left unchanged when nothing
        ' matches.
        Dim chequeBook As List(Of x_ChequeBook) = x_ChequeBookDalc.Retrieve(String.Format("accountId = {0}", accountId & " and Passedby is not null"))
        If chequeBook.Count = 0 Then
            Return False
        Else
            chequeBookId = chequeBook(0).ChequeBookId
            Return True
        End If

    End Function

    Public Shared Function IsChequeBookIssued(ByVal accountId As Integer, ByRef chequeBookId As Integer, ByVal connectionString As String) As Boolean
        ' In Visual Basic, Nothing compares equal to an empty string, so both fall back to the
        ' configured connection string name.
        If connectionString = "" Then
            connectionString = ConfigManager.ConnectionStringName
        End If
        Try
            Dim chequeBook As List(Of x_ChequeBook) = x_ChequeBookDalc.Retrieve(String.Format("accountId = {0}", accountId & " and Passedby is not null"), connectionString)
            If chequeBook.Count = 0 Then
                Return False
            Else
                chequeBookId = chequeBook(0).ChequeBookId
                Return True
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region
End Class
