Imports System.Data.Common
Imports System.IO
Imports Pelravia.Bank.RetailBanking
Imports Pelravia.Practices.EnterpriseLibrary.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test class inherits this: every test starts on fresh databases made from Schema.sql, with
''' an org element, account heads, a title and the account status codes.
''' </summary>
Public MustInherit Class TestDatabase
    ''' <summary>
    ''' Clerk and Officer are two distinct users, since passing needs a user other than the one who
    ''' entered the transaction. The head constants match the ids the constructor inserts.
    ''' </summary>
    Protected Const Clerk As Integer = 7
    Protected Const Officer As Integer = 8
    Protected Const SavingHead As Integer = 1
    Protected Const LoanHead As Integer = 2
    Protected Const CashCreditHead As Integer = 3

    ''' <summary>
    ''' xUnit makes a new test class instance per test, and this base constructor runs before the
    ''' derived one's body. So every test starts from empty Branch and OtherBranch databases with
    ''' org element 1 (code 0012), three heads, one title and the status codes 8 Open, 9 Close and
    ''' 13 Lien Marked.
    ''' </summary>
    Protected Sub New()
        For Each name As String In {"Branch", "OtherBranch"}
            Create(name)
        Next
        g_OrgElementDalc.Insert(New g_OrgElement With {.OrgElementId = 1, .Code = "0012"})
        g_AccountHeadDalc.Insert(New g_AccountHead With {.AccountHeadId = SavingHead, .AccountHeadCode = "SB ", .AccountTypeCode = 78})
        g_AccountHeadDalc.Insert(New g_AccountHead With {.AccountHeadId = LoanHead, .AccountHeadCode = "TL", .AccountTypeCode = 81})
        g_AccountHeadDalc.Insert(New g_AccountHead With {.AccountHeadId = CashCreditHead, .AccountHeadCode = "CC", .AccountTypeCode = 82})
        g_TitleDalc.Insert(New g_Title With {.TitleId = 1, .ShortName = "Mr"})
        For Each status As Object() In {New Object() {8, "Open"}, New Object() {9, "Close"}, New Object() {13, "Lien Marked"}}
            b_CodeDalc.Insert(New b_Code With {.CodeId = status(0), .MainCode = "AS", .Description = status(1)})
        Next
    End Sub

    Protected Shared Sub Create(ByVal connectionStringName As String)
        ' The file name comes from the lower-cased connection name, in the working directory. Its
        ' -wal and -shm side files are deleted too, so no earlier state survives.
        Dim file As String = connectionStringName.ToLower() & ".db"
        For Each suffix As String In {"", "-wal", "-shm"}
            IO.File.Delete(file & suffix)
        Next
        Using connection As DbConnection = New Database(connectionStringName).CreateConnection()
            connection.Open()
            Using command As DbCommand = connection.CreateCommand()
                ' The schema script is read from the test output folder and sent as a single
                ' command.
                command.CommandText = IO.File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql"))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Runs work in a transaction on the branch database, then rolls it back.</summary>
    Protected Shared Sub RolledBack(ByVal work As Action(Of DbTransaction))
        ' If work throws, disposing the uncommitted transaction rolls it back as well, so nothing
        ' it wrote stays.
        Using connection As DbConnection = New Database("Branch").CreateConnection()
            connection.Open()
            Using tx As DbTransaction = connection.BeginTransaction()
                work(tx)
                tx.Rollback()
            End Using
        End Using
    End Sub

    Protected Shared Function Address(ByVal line As String) As b_Address
        Return New b_Address With {.AddressLine1 = line}
    End Function

    ''' <summary>How many rows of the table belong to the account.</summary>
    Protected Shared Function Rows(ByVal table As String, ByVal accountId As Integer) As Long
        ' Counts the account's rows in the named table on the Branch database. The table name is
        ' formatted into the SQL text, and the scalar count is converted to Long.
        Return New Database("Branch").ExecuteScalar(CommandType.Text, String.Format("select count(*) from {0} where AccountId = {1}", table, accountId))
    End Function

    ''' <summary>A general account of a new client, open (status 8), entered by the clerk.</summary>
    Protected Shared Function NewGeneralAccount(Optional ByVal name As String = "Asha") As GeneralAccount
        Return Fill(New GeneralAccount, name)
    End Function

    ''' <summary>Client and details of a new account under the head, open (status 8), entered by the clerk.</summary>
    Protected Shared Function Fill(Of TAccount As BaseAccount)(ByVal account As TAccount, Optional ByVal name As String = "Asha", Optional ByVal head As Integer = SavingHead) As TAccount
        ' The PAN is built from the name, so accounts filled with different names differ in both
        ' name and PAN. Callers still add loan or other type details before opening.
        With account
            .Client.TitleId = 1
            .Client.Name1 = name
            .Client.Name3 = "Rao"
            .Client.Pan = "PAN" & name
            .Client.Address.AddressLine1 = "1 Main Road"
            .AccountDetails.AccountHeadId = head
            .AccountDetails.OrgElementId = 1
            .AccountDetails.AccountOpenDate = #1/2/2026#
            .AccountDetails.AccountStatusCode = 8
            .AccountDetails.CategoryCode = 1
            .AccountDetails.Balance = 0
            .AccountDetails.EnteredBy = Clerk
            .AccountDetails.LastModifiedBy = Clerk
            .AccountDetails.LastModifiedOn = #2/5/2026#
        End With
        Return account
    End Function
End Class
