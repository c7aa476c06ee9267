Imports Pelravia.Bank.RetailBanking

''' <summary>
''' Covers the b_Code lookups kept per category, the transaction-description enum helpers, and the
''' Client life cycle of save, load, update, delete and lookup by PAN.
''' </summary>
Public Class CodeAndClientTests
    Inherits TestDatabase

    <Fact>
    Public Sub CodesAreKeptUnderTheirCategory()
        ' Param1 holds the text "True" or "False", and isMessers reads it for the code id. An id
        ' with no code, such as 99, gives False rather than an error.
        Dim messers As New b_Code With {.CodeId = 22, .Description = "Messers", .Param1 = "True"}
        Code.Insert(Code.eCode.AccountCategory, messers)
        Code.Insert(Code.eCode.AccountCategory, New b_Code With {.CodeId = 1, .Description = "Individual", .Param1 = "False"})
        Assert.Equal(2, Code.Retrieve(Code.eCode.AccountCategory).Count)
        Assert.True(Code.isMessers(22))
        Assert.False(Code.isMessers(1))
        Assert.False(Code.isMessers(99))

        messers.Description = "M/s"
        Code.Update(Code.eCode.AccountCategory, messers)
        Assert.Equal("M/s", Code.Retrieve(Code.eCode.AccountCategory, "CodeId=22")(0).Description)
        ' Update and Delete both take the category, so a change is scoped to the codes under that
        ' category.
        Code.Delete(Code.eCode.AccountCategory, messers)
        Assert.Empty(Code.Retrieve(Code.eCode.AccountCategory, "CodeId=22"))
        ' The status codes of the same ids under another category stay.
        Assert.Equal(3, Code.Retrieve(Code.eCode.AccountStatus).Count)
    End Sub

    <Fact>
    Public Sub TransactionDescriptionsComeFromTheEnumNames()
        Dim debits = Enumerations.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit, Enumerations.eTransactionType.Debit)
        ' The expected text keeps a trailing space after the words of the enum member
        ' Cheque_Withdrawal_78_1, and its id casts back to that member.
        Assert.Equal("Cheque Withdrawal ", debits(0).Description)
        Assert.Equal(Enumerations.eTransactionDescription.Cheque_Withdrawal_78_1, CType(debits(0).TransactionDescriptionId, Enumerations.eTransactionDescription))
        Assert.All(debits, Sub(d) Assert.Equal(Enumerations.eTransactionType.Debit, Enumerations.GetTransactionType(d.TransactionDescriptionId)))
        ' The overload without a transaction type returns all 14 descriptions for the saving
        ' deposit type, not just the debits.
        Assert.Equal(14, Enumerations.GetTransactionDescriptions(Enumerations.eAccountTypeCode.Saving_Deposit).Count)
        Assert.Equal(Enumerations.eTransactionType.CreditDebit, Enumerations.GetTransactionType(Enumerations.eTransactionDescription.Other_Receivable_81_2))
        ' The daily deposit's periodic interest debit is a debit.
        Assert.Equal(Enumerations.eTransactionType.Debit, Enumerations.GetTransactionType(1104))
    End Sub

    ''' <summary>
    ''' Saves a client with a main address and a guardian address but no occupation address. The new
    ''' id comes back through the ByRef argument, since the function returns the Client object
    ''' instead.
    ''' </summary>
    Private Shared Function SaveClient(ByRef clientId As Integer) As Client
        Dim client As New Client
        With client.Client
            .TitleId = 1
            .Name1 = "Ravi"
            .Name3 = "Kumar"
            .Pan = "ABCDE1234F"
            .Address.AddressLine1 = "12 Hill Street"
            .Address.AddressLine2 = "Pune"
            .GuardianAddress.AddressLine1 = "3 Lake View"
        End With
        client.SaveClient(clientId)
        Return client
    End Function

    <Fact>
    Public Sub SavedClientLoadsWithItsAddresses()
        Dim clientId As Integer
        SaveClient(clientId)
        Dim loaded As New Client
        loaded.GetClientDetails(clientId)
        Assert.Equal("Ravi", loaded.Client.Name1)
        Assert.Equal("12 Hill Street", loaded.Client.Address.AddressLine1)
        Assert.Equal("3 Lake View", loaded.Client.GuardianAddress.AddressLine1)
        ' No occupation address was given, so none is linked.
        Assert.Null(loaded.Client.OccupationAddressId)
    End Sub

    <Fact>
    Public Sub UpdateClientChangesNameAndAddsOccupationAddress()
        Dim clientId As Integer
        SaveClient(clientId)
        Dim client As New Client
        client.GetClientDetails(clientId)
        client.Client.Name2 = "S"
        client.Client.Address.AddressLine1 = "14 Hill Street"
        ' UpdateClient must both change the existing main address and store an occupation address
        ' that the loaded client did not have.
        client.Client.OccupationAddress.AddressLine1 = "Tech Park"
        client.UpdateClient()

        Dim loaded As New Client
        loaded.GetClientDetails(clientId)
        Assert.Equal("S", loaded.Client.Name2)
        Assert.Equal("14 Hill Street", loaded.Client.Address.AddressLine1)
        Assert.Equal("Tech Park", loaded.Client.OccupationAddress.AddressLine1)
    End Sub

    <Fact>
    Public Sub DeleteClientIsRefusedWhileAnAccountUsesTheClient()
        Dim account As GeneralAccount = NewGeneralAccount()
        account.OpenNewAccount()
        Dim withAccount As New Client
        withAccount.GetClientDetails(account.AccountDetails.ClientId)
        ' Deletion is refused with an ApplicationException while an account uses the client.
        Dim refused = Assert.Throws(Of ApplicationException)(Sub() withAccount.DeleteClient())
        Assert.Equal("Cannot delete, Account(s) Exists.", refused.Message)

        Dim clientId As Integer
        Dim client As Client = SaveClient(clientId)
        ' The id is set on the client before DeleteClient, which removes the guardian address row
        ' along with the client.
        client.Client.ClientId = clientId
        client.DeleteClient()
        Assert.Null(b_ClientDalc.RetrieveByKey(clientId))
        Assert.Null(b_AddressDalc.RetrieveByKey(client.Client.GuardianAddressId))
    End Sub

    <Fact>
    Public Sub CustomerNameAndAddressAreJoinedParts()
        Dim clientId As Integer
        SaveClient(clientId)
        ' Parts are joined with single spaces, so the empty middle name leaves two spaces between
        ' "Ravi" and "Kumar". The address joins two filled lines and two empty parts, which leaves
        ' two trailing spaces.
        Assert.Equal("Mr Ravi  Kumar", Client.GetCustomerName(clientId))
        Assert.Equal("12 Hill Street Pune  ", Client.GetCustomerAddress(clientId))
    End Sub

    <Fact>
    Public Sub CustomerIsFoundByPan()
        Dim clientId As Integer
        SaveClient(clientId)
        Assert.Equal(clientId, Client.GetCustomerIdByPanNo("ABCDE1234F"))
        ' A PAN that matches nobody gives Nothing, and a PAN containing a quote must give Nothing
        ' too rather than fail.
        Assert.Null(Client.GetCustomerIdByPanNo("O'BRIEN"))
        Assert.False(Client.isCustomerExists("ZZZZZ0000Z"))
        ' isCustomerExists returns False for an unknown PAN but throws for a known one, putting
        ' the existing client id in the message.
        Dim exists = Assert.Throws(Of ApplicationException)(Function() Client.isCustomerExists("ABCDE1234F"))
        Assert.Contains(clientId.ToString(), exists.Message)
    End Sub
End Class
