Imports Pelravia.Bank.Model
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Practices.EnterpriseLibrary.Data
Imports System.Data.Common

''' <summary>
''' One client with up to three addresses, main, guardian and occupation. Each address is a separate
''' address row referenced by id from the client row.
''' </summary>
Public Class Client

#Region "Properties"
    Private _client As ClientWrapper
    ''' <summary>
    ''' Gets or sets an ClientWrapper object.
    ''' </summary>
    Public Property Client() As ClientWrapper
        Get
            Return _client
        End Get
        Set(ByVal value As ClientWrapper)
            _client = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Retrieves a client object corresponding to the clientId passed.
    ''' </summary>
    ''' <param name="clientId">Integer</param>
    ''' <remarks>
    ''' The address object in the first place is retrieved and then it is parsed to the retrieved client object of type clientWrapper.
    ''' </remarks>

    Public Sub GetClientDetails(ByVal clientId As Int32)
        Try
            ' A main address is required: CType throws if AddressId is Nothing. Guardian and
            ' occupation addresses are loaded only when their ids are set.
            _client = New ClientWrapper(b_ClientDalc.RetrieveByKey(clientId))
            _client.Address = b_AddressDalc.RetrieveByKey(CType(_client.AddressId, Integer))
            If _client.GuardianAddressId Is Nothing = False Then
                _client.GuardianAddress = b_AddressDalc.RetrieveByKey(CType(_client.GuardianAddressId, Integer))
            End If
            If _client.OccupationAddressId Is Nothing = False Then
                _client.OccupationAddress = b_AddressDalc.RetrieveByKey(CType(_client.OccupationAddressId, Integer))
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Modifies the client and client address details in the database.
    ''' The operation is performed in a transcational scope. 
    ''' </summary>
    ''' <remarks>
    '''  Commits the transcation if sucessful other rollbacks the transcation. 
    '''  Calls Insert method of AddressDalc if the guardian address or occupation address input is not null.
    '''  Finally sets the database connection and transcation object to nothing.
    ''' </remarks>

    Public Sub UpdateClient()
        ' Expects GuardianAddress and OccupationAddress to be non-null, because AddressLine1 is
        ' read from them.
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Dim id As Int32
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                b_AddressDalc.Update(_client.Address, transaction)
                If _client.GuardianAddressId Is Nothing = False Then
                    b_AddressDalc.Update(_client.GuardianAddress, transaction)
                ElseIf String.IsNullOrEmpty(_client.GuardianAddress.AddressLine1) = False Then

                    ' Id is reused for every insert and is read straight after each one.
                    b_AddressDalc.Insert(_client.GuardianAddress, transaction, id)
                    _client.GuardianAddressId = id
                End If
                If _client.OccupationAddress.AddressId Is Nothing = False Then
                    b_AddressDalc.Update(_client.OccupationAddress, transaction)
                ElseIf String.IsNullOrEmpty(_client.OccupationAddress.AddressLine1) = False Then

                    b_AddressDalc.Insert(_client.OccupationAddress, transaction, id)
                    _client.OccupationAddressId = id
                End If
                ' Updated last so the client row picks up any address ids assigned above.
                b_ClientDalc.Update(_client, transaction)
                transaction.Commit()
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                transaction = Nothing
                connection.Close()
                db = Nothing
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Adds a new client object in the database for a corresponding address.
    ''' The operation is performed in a transcational scope. 
    ''' </summary>
    ''' <param name="clientId">ByRef Integer</param>
    ''' <remarks>
    '''  Commits the transcation if sucessful other rollbacks the transcation. 
    '''  Calls Insert method of AddressDalc if the guardian address or occupation address input is not null.
    '''  Finally sets the database connection and transcation object to nothing.
    ''' </remarks>

    Public Sub SaveClient(ByRef clientId As Integer)
        Dim db As New Database(ConfigManager.ConnectionStringName)
        Dim id As Int32
        Using connection As DbConnection = db.CreateConnection
            connection.Open()
            Dim transaction As DbTransaction = connection.BeginTransaction
            Try
                ' Addresses are inserted before the client so their ids can be stored on the
                ' client row.
                b_AddressDalc.Insert(_client.Address, transaction, id)
                _client.AddressId = id
                ' A blank AddressLine1 means no guardian address row. GuardianAddressId then keeps
                ' its current value.
                If String.IsNullOrEmpty(_client.GuardianAddress.AddressLine1) = False Then
                    b_AddressDalc.Insert(_client.GuardianAddress, transaction, id)
                    _client.GuardianAddressId = id
                End If
                If String.IsNullOrEmpty(_client.OccupationAddress.AddressLine1) = False Then
                    b_AddressDalc.Insert(_client.OccupationAddress, transaction, id)
                    _client.OccupationAddressId = id
                End If
                ' Receives the new client id through the ByRef argument.
                b_ClientDalc.Insert(_client, transaction, clientId)
                transaction.Commit()
            Catch ex As Exception
                transaction.Rollback()
                Throw ex
            Finally
                transaction = Nothing
                connection.Close()
                db = Nothing
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Deletes a client Wrapper object and the corresponding client address from database if there is no account corresponding to that client.
    ''' The operation is performed in a transcational scope. 
    ''' </summary>
    ''' <remarks>
    '''  Commits the transcation if sucessful other rollbacks the transcation. 
    '''  Calls Delete method of AddressDalc if the guardian address or occupation address input is not null.
    '''  Finally sets the database connection and transcation object to nothing.
    ''' </remarks>

    Public Sub DeleteClient()
        Dim db As Database
        Try
            ' Checked outside the transaction. Any account that references the client blocks the
            ' delete. ClientId.Value throws if the client was never saved.
            If b_AccountDalc.Retrieve(String.Format("ClientId={0}", _client.ClientId.Value)).Count <= 0 Then
                db = New Database(ConfigManager.ConnectionStringName)
                Using connection As DbConnection = db.CreateConnection
                    connection.Open()
                    Dim transaction As DbTransaction = connection.BeginTransaction
                    Try
                        ' The client row goes before the address rows it references.
                        b_ClientDalc.Delete(_client, transaction)

                        b_AddressDalc.Delete(String.Format("AddressId={0}", _client.AddressId.Value), transaction)
                        If _client.GuardianAddressId Is Nothing = False Then
                            b_AddressDalc.Delete(String.Format("AddressId={0}", _client.GuardianAddressId.Value), transaction)
                        End If
                        If _client.OccupationAddressId Is Nothing = False Then
                            b_AddressDalc.Delete(String.Format("AddressId={0}", _client.OccupationAddressId.Value), transaction)
                        End If
                        transaction.Commit()
                    Catch ex As Exception
                        transaction.Rollback()
                        Throw ex
                    Finally
                        transaction = Nothing
                        connection.Close()
                        db = Nothing
                    End Try
                End Using
            Else
                Throw New ApplicationException("Cannot delete, Account(s) Exists.")
            End If
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub
#End Region

    Public Sub New()
        ' Starts with an empty wrapper so Client is never Nothing after construction.
        Client = New ClientWrapper
    End Sub
#Region "Shared Functions"

    Public Shared Function GetCustomerName(ByVal clientId As Integer) As String
        Dim customer As New b_Client
        Try
            customer = b_ClientDalc.RetrieveByKey(clientId)
            ' TitleId is required: CType throws if it is Nothing.
            Dim title As String = g_TitleDalc.RetrieveByKey(CType(customer.TitleId, Integer)).ShortName
            If String.IsNullOrEmpty(customer.Title) = True Then
                ' Parts are joined with single spaces, so an empty middle part leaves a double
                ' space: "Mr", "A", "", "B" gives "Mr A  B".
                Return String.Format("{0} {1} {2} {3}", title, customer.Name1, customer.Name2, customer.Name3)
            Else
                ' A non-empty Title replaces the three name parts.
                Return String.Format("{0} {1}", title, customer.Title)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            customer = Nothing
        End Try
    End Function


    Public Shared Function GetCustomerAddress(ByVal clientId As Integer) As String
        Dim address As New Pelravia.Bank.Model.b_Address
        Try
            address = b_AddressDalc.RetrieveByKey(CType(b_ClientDalc.RetrieveByKey(clientId).AddressId, Integer))
            ' Null lines format as empty, so missing lines leave extra spaces between the others.
            Return String.Format("{0} {1} {2} {3}", address.AddressLine1, address.AddressLine2, address.AddressLine3, address.AddressLine4)
        Catch ex As Exception
            Throw ex
        Finally
            address = Nothing
        End Try
    End Function

    Public Shared Function GetCustomerIdByPanNo(ByVal pan As String) As System.Nullable(Of System.Int32)
        Dim listofCustomers As New List(Of b_Client)
        Try
            ' Quotes are doubled to keep the value inside the filter, so AB'C becomes 'AB''C'. A
            ' null pan becomes an empty string, which searches for Pan = ''.
            listofCustomers = b_ClientDalc.Retrieve(String.Format("Pan = '{0}'", If(pan, String.Empty).Replace("'", "''")))
            ' Only the first match is used. No match returns Nothing.
            If listofCustomers.Count > 0 Then
                Return listofCustomers(0).ClientId
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            listofCustomers = Nothing
        End Try
    End Function
#End Region

#Region "Code specific to Tatkal"


    ''' <summary>
    ''' A match throws ApplicationException with the pan and customer id in its message instead of
    ''' returning. False is the only value ever returned.
    ''' </summary>
    Public Shared Function isCustomerExists(ByVal pan As String) As Boolean
        Dim customerId As System.Nullable(Of System.Int32)
        Try
            customerId = GetCustomerIdByPanNo(pan)
            If customerId.HasValue Then
                isCustomerExists = True
                Throw New ApplicationException(String.Format("Customer already exists with Pan No.: '{0}' Customer ID: '{1}'.", pan, customerId))
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region
End Class
