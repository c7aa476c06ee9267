Imports System.Data.Common
Imports System.IO
Imports Pelravia.Bank.DataAccessLayer
Imports Pelravia.Bank.Model
Imports Pelravia.Bank.RetailBanking
Imports Pelravia.Practices.EnterpriseLibrary.Data

''' <summary>
''' Makes a fresh database from Schema.sql, saves a client, opens a general account for it, passes
''' the account and prints it back.
''' </summary>
Module Program
    Sub Main()
        ' File.Delete does nothing when the file is absent, so a first run also works.
        File.Delete("example.db")
        Using connection As DbConnection = New Database(ConfigManager.ConnectionStringName).CreateConnection()
            connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                ' The whole schema script, read from the program's base directory, is sent as one
                ' command text.
                command.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql"))
                command.ExecuteNonQuery()
            End Using
        End Using
        ' Reference rows whose id 1 is the one used below as TitleId, AccountHeadId and
        ' OrgElementId.
        g_OrgElementDalc.Insert(New g_OrgElement With {.OrgElementId = 1, .Code = "0012"})
        g_AccountHeadDalc.Insert(New g_AccountHead With {.AccountHeadId = 1, .AccountHeadCode = "SB", .AccountTypeCode = 78})
        g_TitleDalc.Insert(New g_Title With {.TitleId = 1, .ShortName = "Mrs"})

        Dim client As New Client
        client.Client.TitleId = 1
        client.Client.Name1 = "Meera"
        client.Client.Name3 = "Nair"
        client.Client.Address.AddressLine1 = "7 Temple Road"
        client.Client.Address.AddressLine2 = "Kochi"
        Dim clientId As Integer
        ' clientId comes back ByRef and ties the account, the printed name and the printed address
        ' to this client.
        client.SaveClient(clientId)

        Dim account As New GeneralAccount
        account.Client = client.Client
        account.AccountDetails.ClientId = clientId
        account.AccountDetails.AccountHeadId = 1
        account.AccountDetails.OrgElementId = 1
        account.AccountDetails.AccountOpenDate = Date.Today
        account.AccountDetails.AccountStatusCode = 8
        account.AccountDetails.EnteredBy = 1
        ' AccountId is read from AccountDetails after this call and used to load the account
        ' again.
        account.OpenNewAccount()

        ' A fresh object loads the account from the database by id, so passing works on the stored
        ' values rather than on the object built above.
        Dim passing As New GeneralAccount
        passing.GetAccountDetails(account.AccountDetails.AccountId)
        passing.PassAccount(2)

        ' Loaded once more after passing, so the PassedBy printed below is the stored value.
        Dim passed As New GeneralAccount
        passed.GetAccountDetails(account.AccountDetails.AccountId)
        Console.WriteLine("Account {0} of {1}, {2}: passed by {3}",
                          passed.AccountDetails.AccountNumberForDisplay, Client.GetCustomerName(clientId),
                          Client.GetCustomerAddress(clientId).Trim(), passed.AccountDetails.PassedBy)
    End Sub
End Module
