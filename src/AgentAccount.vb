Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Data.Common


''' <summary>
''' A saving account extended with one agent record and its guarantors. Each public write opens one
''' transaction that covers the saving account, agent and guarantor rows, so a failure in any of
''' them rolls back all.
''' </summary>
Public NotInheritable Class AgentAccount
    Inherits SavingAccount

#Region "Properties"

    ''' <summary>
    ''' Starts as an empty agent and an empty guarantor list, so opening an account with no
    ''' guarantors inserts only the agent row.
    ''' </summary>
    Private _agent As New b_Agent
    Private _agentGuarantorList As New List(Of AgentGuarantorWrapper)

    ''' <summary>
    ''' Gets or sets a b_Agent object.
    ''' </summary>
    Public Property Agent() As b_Agent
        Get
            Return _agent
        End Get
        Set(ByVal value As b_Agent)
            _agent = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets an List of AgentGuarantorWrapper object.
    ''' </summary>
    Public Property AgentGuarantorList() As List(Of AgentGuarantorWrapper)
        Get
            Return _agentGuarantorList
        End Get
        Set(ByVal value As List(Of AgentGuarantorWrapper))
            _agentGuarantorList = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Delete an AgentGuarantor having AgentGuarantorId passed
    ''' </summary>
    ''' <param name="guarantorId">Integer</param>

    Public Shared Sub DeleteGuarantor(ByVal guarantorId As Integer)
        Try
            ' No transaction is passed here, so this delete does not join the transaction of a
            ' ModifyAccount or DeleteAccount call. Removing a wrapper from AgentGuarantorList
            ' deletes nothing; only this method deletes a guarantor.
            b_AgentGuarantorDalc.Delete(String.Format("AgentGuarantorId={0}", guarantorId))

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Modifies the saving account details and agent account details in the database.
    ''' The operation is performed in a transcational scope. 
    ''' </summary>
    ''' <returns>True on successful else returns False</returns>
    '''  <remarks>
    '''   Commits the transcation if sucessful other rollbacks the transcation. 
    '''   Finally sets the database connection and transcation object to nothing.
    '''   If its a new guarantor insert else update the details of agent guarantor.
    ''' </remarks>

    Public Function ModifyAccount() As Boolean

        Dim db As New Database(ConfigManager.ConnectionStringName)

        ' Any exception from the overload rolls back every write made under this transaction and
        ' is then rethrown to the caller.
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            ' Called Overloaded Method to Perform Business within an Active Transaction
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                ModifyAccount(transaction)
                transaction.Commit()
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
    ''' Modifies the saving account details and agent account details in the database.
    ''' </summary>
    ''' <param name="transaction">DbTransaction object to under which all database updates and inserts are performed.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This overload is meant to be used protected to this class or at Data tier.</remarks>

    Public Function ModifyAccount(ByVal transaction As DbTransaction) As Boolean

        Try
            ' Validation runs before anything is read or written, so a failed check leaves the
            ' database untouched.
            ApplyBussinessLogic()
            ' Must run before any update below: it reloads the saved account from the database to
            ' serve as the old values, and after the updates that copy would match the new ones.
            LogModifications(New ArrayList, New ArrayList, New ArrayList)
            MyBase.ModifyAccount(transaction)
            'Update Agent Account details
            b_AgentDalc.Update(_agent, transaction)
            Dim i As Integer
            ' A guarantor with an AgentGuarantorId already exists and is updated together with its
            ' address. One without an id is new: its address is inserted first to get an
            ' AddressId, then the guarantor row is inserted and linked to the agent.
            For i = 0 To _agentGuarantorList.Count - 1
                Dim guarantor As b_AgentGuarantor = _agentGuarantorList.Item(i)
                If guarantor.AgentGuarantorId.HasValue Then
                    b_AgentGuarantorDalc.Update(guarantor, transaction)
                    b_AddressDalc.Update(_agentGuarantorList.Item(i).Address, transaction)
                Else
                    'Add Agent Guarantor
                    Dim newGuarantor As AgentGuarantorWrapper = _agentGuarantorList.Item(i)
                    Dim id As Int32
                    ' Receives the new address id through the ByRef argument. The guarantor insert
                    ' below needs it.
                    b_AddressDalc.Insert(newGuarantor.Address, transaction, id)
                    newGuarantor.AddressId = id
                    newGuarantor.AgentId = _agent.AgentId
                    b_AgentGuarantorDalc.Insert(newGuarantor, transaction)
                End If
            Next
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
    '''  Commits the transcation if sucessful other rollbacks the transcation. 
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
            ' Calls the saving account checks directly and again through ApplyBussinessLogic,
            ' which only delegates to them.
            MyBase.ApplyBussinessLogic()
            ApplyBussinessLogic()
            ' Must come first: the agent row takes its AccountId from AccountDetails right after
            ' this call.
            MyBase.OpenNewAccount(transaction)

            _agent.AccountId = AccountDetails.AccountId
            Dim Id As Int32
            ' Receives the new AgentId through Id. Every guarantor inserted below is linked to
            ' that AgentId.
            b_AgentDalc.Insert(_agent, transaction, Id)
            Agent.AgentId = Id

            For Each guarantor As AgentGuarantorWrapper In _agentGuarantorList
                ' Id is reused for each new address id. AgentId was already stored on the agent
                ' before the loop, so reusing the variable loses nothing.
                b_AddressDalc.Insert(guarantor.Address, transaction, Id)
                guarantor.AddressId = Id
                guarantor.AgentId = _agent.AgentId
                b_AgentGuarantorDalc.Insert(guarantor, transaction)
            Next
        Catch Ex As Exception
            Throw Ex
        End Try
    End Function

    ''' <summary>
    ''' Applies the business validations of the saving account.
    ''' </summary>

    Private Sub ApplyBussinessLogic()
        ' Agent accounts add no checks beyond those of the saving account.
        MyBase.ApplyBussinessLogic()
    End Sub

    ''' <summary>
    ''' Fills the AgentAccount bussiness object with requisite values against an account Id passed.
    ''' </summary>
    ''' <param name="accountId">Integer</param>
    ''' <remarks>
    ''' In FD several other objects are filled that include Account,Client,JointDetails,Nominee and SpecialInstructions.
    ''' </remarks>

    Public Sub GetAccountDetails(ByVal accountId As Int32)
        MyBase.GetAccountDetails(accountId)
        Dim listOfAgents As List(Of Pelravia.Bank.Model.b_Agent)
        listOfAgents = b_AgentDalc.Retrieve(String.Format("accountId = {0}", accountId))
        ' Item(0) throws ArgumentOutOfRangeException when the account has no agent row. Only the
        ' first agent row is used.
        _agent = listOfAgents.Item(0)
        If _agent.AgentId IsNot Nothing Then
            Dim listOfAgentGuarantors As List(Of b_AgentGuarantor) = b_AgentGuarantorDalc.Retrieve(String.Format("agentId = {0}", _agent.AgentId))
            Dim wrapper As AgentGuarantorWrapper
            ' Guarantors are appended to the current list without clearing it, so load into a
            ' fresh instance. Each address is fetched by AddressId, and CType throws if that id is
            ' Nothing.
            For Each guarantor As b_AgentGuarantor In listOfAgentGuarantors
                wrapper = New AgentGuarantorWrapper(guarantor)
                wrapper.Address = b_AddressDalc.RetrieveByKey(CType(guarantor.AddressId, Integer))
                _agentGuarantorList.Add(wrapper)
                wrapper = Nothing
            Next
        End If
    End Sub

    ''' <summary>
    ''' This method loops through List(AgentGuarantorWrapper) object, detects the object type and calls the relevant add/update/delete storeprocedure.
    ''' </summary>
    ''' <param name="types">ArrayList object to store detected object type and called to LogModifications.</param>
    ''' <param name="oldValueObjects">ArrayList object to store the old modified object of FD.</param>
    ''' <param name="newValueObjects">ArrayList object to store the new modified object of FD.</param>
    ''' <returns>Boolean</returns>

    Private Function LogModifications(ByVal types As ArrayList, ByVal oldValueObjects As ArrayList, ByVal newValueObjects As ArrayList) As Boolean
        ' A second instance, loaded from the database, supplies the saved values. The three lists
        ' run in parallel: one index in types, oldValueObjects and newValueObjects describes the
        ' same object.
        Dim savedAccount As New AgentAccount
        Try
            savedAccount.GetAccountDetails(CInt(Me.AccountDetails.AccountId))
            types.Add(GetType(b_Agent))
            oldValueObjects.Add(savedAccount._agent)
            newValueObjects.Add(Me._agent)
            MyBase.LogModifications(types, oldValueObjects, newValueObjects)

        Catch ex As Exception
            Throw ex

        Finally
            savedAccount = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes an AgentAccount with accountId passsed
    ''' </summary>
    ''' <param name="accountId">Integer</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' For deleting an account, database entries corresponding to that account from the tables d_AgentAccount, 
    ''' d_AccountClientRelation and d_JointDetails are deleted.
    ''' </remarks>

    Public Function DeleteAccount(ByVal accountId As Integer) As Boolean
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            ' Called Overloaded Method to Perform Business within an Active Transaction
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                DeleteAccount(accountId, transaction)
                transaction.Commit()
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

    ''' <summary>
    ''' Deletes the account with accountId passsed
    ''' </summary>
    ''' <param name="accountId">Integer</param>
    ''' <param name="transaction">DbTransaction object under which all database updates and inserts are performed.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This overload is meant to be used protected to this class or at Data tier.</remarks>

    Public Function DeleteAccount(ByVal accountId As Integer, ByVal transaction As DbTransaction) As Boolean
        Dim id As Integer
        Try
            ' An account with any transactions is refused and nothing is deleted.
            If Not Pelravia.Bank.RetailBanking.Transaction.IsAccountHavingTransactions(accountId) Then
                CheckAccountPassedOrModified(accountId)

                ' Reads the agent id outside the transaction. Item(0) throws when no agent row
                ' exists, and CInt throws when AgentId is Nothing.
                id = CInt(b_AgentDalc.Retrieve(String.Format("AccountId={0}", accountId))(0).AgentId)
                ' Child rows go first: guarantors, then the agent, then the saving account rows
                ' through the base class.
                b_AgentGuarantorDalc.Delete(String.Format("AgentId={0}", id), transaction)

                b_AgentDalc.Delete(String.Format("AccountId={0}", accountId), transaction)
                MyBase.DeleteAccount(accountId, transaction)
            Else
                Throw New Exception("Account can not be deleted")
            End If
        Catch Ex As Exception
            Throw Ex
        End Try
    End Function

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Lets an existing saving account be handled as an agent account. The agent and guarantor list
    ''' keep their empty defaults from New().
    ''' </summary>
    Public Sub New(ByVal savingAccount As SavingAccount)
        Me.New()
        Me.AccountDetails = savingAccount.AccountDetails
        Client = savingAccount.Client
        JointDetails = savingAccount.JointDetails
        Nominees = savingAccount.Nominees
        SpecialInstructions = savingAccount.SpecialInstructions

    End Sub

End Class
