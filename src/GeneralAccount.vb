' Wraps account opening, modification and deletion in a database transaction and leaves the
' persistence itself to BaseAccount. Each operation has two overloads. The parameterless one
' builds a Database from ConfigManager.ConnectionStringName, opens a connection and starts a
' transaction. It then calls the transaction overload, commits on success, and on any exception
' rolls back and rethrows. Callers that already own a transaction can call the transaction
' overloads directly, so several steps share one commit.
Imports Pelravia.Bank.Model
Imports System.Data.Common
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports Pelravia.Bank.DataAccessLayer

''' <summary>
''' Derives from BaseAccount class. 
''' It caontains features such as Add, modify , delete account. 
''' However the account is not passed yet.
''' </summary>
Public Class GeneralAccount
    Inherits BaseAccount

#Region " Add / Modify Account "

    ''' <summary>
    ''' Modifies existing account
    ''' </summary>
    Public Overloads Function ModifyAccount() As Boolean

        ' This method owns the connection: the Finally closes it, and the Using block disposes it
        ' even when the rethrown exception leaves the method.
        Dim db As Database = New Database(ConfigManager.ConnectionStringName)

        Using connection As DbConnection = db.CreateConnection()
            connection.Open()
            Dim trans As DbTransaction = connection.BeginTransaction()
            Try

                ' Any exception from the base modify lands in the Catch, including one from the
                ' business logic, so nothing written in this transaction is kept.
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

        ' This class's ApplyBussinessLogic only forwards to the base, so the base logic runs twice
        ' before the base modify writes. Commit or rollback is left to whoever owns the
        ' transaction.
        MyBase.ApplyBussinessLogic()
        ApplyBussinessLogic()
        MyBase.ModifyAccount(transaction)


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

            ' Unlike ModifyAccount, the base logic runs only once here, through the forwarding
            ' ApplyBussinessLogic, before the base open writes within the given transaction.
            ApplyBussinessLogic()
            MyBase.OpenNewAccount(transaction)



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

            ' The three-argument DeleteAccount is the base overload. This overload adds no check
            ' of its own before it and leaves commit to the caller.
            DeleteAccount(accountId, transaction, False)

        Catch ex As Exception
            Throw ex

        End Try

    End Function


#End Region

#Region " Log methods "

    Protected Overloads Sub LogOldValues(ByRef guid As Guid?, ByVal transaction As DbTransaction)

        Try

            ' guid is passed by reference, so any value the call assigns to it reaches this
            ' method's caller, which can then hand it to LogModifications.
            SqlStoredProcedureExecutor.pr_b_LogOldValues(transaction, 0, AccountDetails.AccountId, guid, False)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Protected Overloads Sub LogModifications(ByVal guid As Guid, ByVal transaction As DbTransaction)
        Try

            ' LastModifiedBy and LastModifiedOn are read from AccountDetails at call time, so
            ' their current values are what gets logged under the given guid.
            SqlStoredProcedureExecutor.pr_b_logModification(transaction, 0, AccountDetails.AccountId, guid, AccountDetails.LastModifiedBy, AccountDetails.LastModifiedOn, False)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Overloads Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        Try

            ' Forwards to the four-argument overload with False and adds no entries to the lists
            ' itself.
            LogModifications(types, oldValueObjects, newValueObjects, False)


        Catch ex As Exception
            Throw ex
        End Try

    End Function


#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' The base parameterless constructor runs implicitly first, and then only the id is set. The
    ''' details stay unloaded until GetAccountDetails is called.
    ''' </summary>
    Public Sub New(ByVal accountId As Integer)
        AccountDetails.AccountId = accountId
    End Sub

#End Region

End Class ' end of class
