Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports Pelravia.Practices.EnterpriseLibrary.Data

''' <summary>
''' The database's stored procedures, with the signatures their callers use: return value and
''' outputs ByRef, the caller's transaction first where one is given. Without a transaction a
''' procedure runs in one of its own. An error comes back through the error-message output.
''' </summary>
Partial Public Class SqlStoredProcedureExecutor

#Region " Accounts "

    ''' <summary>
    ''' Gives the next account number for a head and org element: the highest existing AccountNumber
    ''' plus one. A Nothing orgElementId and a null OrgElementId column are both taken as 0, so they
    ''' share one sequence. With numbers 1 to 4 under head 1 and org element 2 the result is 5. With
    ''' no matching rows, isnull turns the empty max into 0 and the result is 1. It runs in a
    ''' transaction of its own and always reports 0.
    ''' </summary>
    Public Shared Sub pr_b_GetMaxAccountNumber(ByRef returnValue As Integer, ByVal accountHeadId As Integer?, ByVal orgElementId As Integer?, ByRef accountNumber As Integer)
        ' A Nothing accountHeadId is bound as DBNull, and an equality test against null matches no
        ' row, so that case also yields 1.
        accountNumber = CInt(Scalar(Nothing, "select isnull(max(AccountNumber), 0) + 1 from b_Account where AccountHeadId = @p0 and isnull(OrgElementId, 0) = @p1", accountHeadId, If(orgElementId, 0)))
        returnValue = 0
    End Sub

    ''' <summary>Keeps the current values of every record of the account under a new log id.</summary>
    Public Shared Sub pr_b_LogOldValues(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountId As Integer?, ByRef logId As Guid?, Optional ByVal debug As Boolean? = False)
        ' The id is made before the work runs, but logId is assigned only after InTransaction
        ' returns, so an exception leaves the caller's logId as it was.
        Dim id As Guid = Guid.NewGuid()
        InTransaction(transaction, Nothing,
            Sub(tx)
                ' Every captured column is stored as its own b_OldValues row under this log id,
                ' including null ones, which AddValues binds as DBNull.
                For Each kept As KeyValuePair(Of String, String) In CurrentValues(tx, accountId)
                    ' The key has the form "table.rowid.column". Splitting on the dot gives
                    ' exactly three parts as long as no table or column name holds a dot.
                    Dim names As String() = kept.Key.Split("."c)
                    ' Runs on tx, so all inserts join one transaction and, when none was given,
                    ' commit together or not at all.
                    Scalar(tx, "insert into b_OldValues (LogId, AccountId, TableName, RowKey, ColumnName, OldValue) values (@p0, @p1, @p2, @p3, @p4, @p5)", id.ToString(), accountId, names(0), names(1), names(2), kept.Value)
                Next
            End Sub)
        logId = id
        returnValue = 0
    End Sub

    ''' <summary>
    ''' Logs each kept value that now differs, then drops what was kept. A row added logs its values
    ''' with an empty old value, a row removed its old values with an empty new one.
    ''' </summary>
    Public Shared Sub pr_b_logModification(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal accountId As Integer?, ByVal logId As Guid?, ByVal enteredBy As Integer?, ByVal transactionDate As Date?, Optional ByVal debug As Boolean? = False)
        ' Pairs with pr_b_LogOldValues: the logId it returned selects the values kept before the
        ' change. Both sides turn the Guid into text with ToString, so the stored and queried text
        ' match.
        InTransaction(transaction, Nothing,
            Sub(tx)
                ' Taken on the same transaction, so when the caller passes the one that made the
                ' changes, the uncommitted edits are seen.
                Dim current As Dictionary(Of String, String) = CurrentValues(tx, accountId)
                Dim kept As New Dictionary(Of String, String)
                For Each row As DataRow In Table(tx, "select TableName, RowKey, ColumnName, OldValue from b_OldValues where LogId = @p0", logId.ToString()).Rows
                    ' Rebuilds the kept keys in CurrentValues' own "table.rowid.column" form and
                    ' maps DBNull to Nothing, so an unchanged null compares equal to the current
                    ' Nothing.
                    kept(String.Join(".", row("TableName"), row("RowKey"), row("ColumnName"))) = If(IsDBNull(row("OldValue")), Nothing, CStr(row("OldValue")))
                Next
                ' The union covers rows present on only one side. A b_Nominee row added with rowid
                ' 3 gives keys such as b_Nominee.3.NomineeId that exist only in current, so their
                ' old value stays Nothing. A removed row is the reverse.
                For Each key As String In kept.Keys.Union(current.Keys)
                    Dim oldValue As String = Nothing
                    Dim newValue As String = Nothing
                    kept.TryGetValue(key, oldValue)
                    current.TryGetValue(key, newValue)
                    ' String.Equals compares the text ordinally and treats two Nothing values as
                    ' equal, so a column that stayed null is not logged, while "100.00" becoming
                    ' "150.00" is.
                    If Not String.Equals(oldValue, newValue) Then
                        Dim names As String() = key.Split("."c)
                        ' Only the table and column parts of the key are stored; the rowid is
                        ' dropped. AcceptRejectFlag is written as 0 for every entry.
                        Scalar(tx, "insert into b_ModificationLog (AccountId, TableName, ColumnName, OldValue, NewValue, AcceptRejectFlag, EnteredBy, TransactionDate) values (@p0, @p1, @p2, @p3, @p4, 0, @p5, @p6)",
                               accountId, names(0), names(2), oldValue, newValue, enteredBy, transactionDate)
                    End If
                Next
                ' Removes the kept values, so a log id serves once. Calling again with the same id
                ' finds nothing kept and logs every current value as newly added.
                Scalar(tx, "delete from b_OldValues where LogId = @p0", logId.ToString())
            End Sub)
        returnValue = 0
    End Sub

    ''' <summary>The account's records: each table with what ties its rows to the account (@p0).</summary>
    Private Shared ReadOnly AccountRecords As String()() = {
        New String() {"b_Account", "AccountId = @p0"}, New String() {"b_Client", "ClientId = (select ClientId from b_Account where AccountId = @p0)"},
        New String() {"b_Joint", "AccountId = @p0"}, New String() {"b_Nominee", "AccountId = @p0"}, New String() {"b_SpecialInstruction", "AccountId = @p0"},
        New String() {"b_AccountSocietyMapping", "AccountId = @p0"}, New String() {"b_Agent", "AccountId = @p0"}, New String() {"d_Fd", "AccountId = @p0"},
        New String() {"d_Rd", "AccountId = @p0"}, New String() {"c_Loan", "AccountId = @p0"}, New String() {"c_Guarantor", "AccountId = @p0"},
        New String() {"c_Insurance", "AccountId = @p0"}, New String() {"c_LoanEmployerDetail", "AccountId = @p0"}, New String() {"c_GoldDetails", "AccountId = @p0"},
        New String() {"c_StockDetails", "AccountId = @p0"}, New String() {"c_OtherSecurity", "AccountId = @p0"}, New String() {"c_LoanNscDetail", "AccountId = @p0"},
        New String() {"c_Subsidy", "AccountId = @p0"}, New String() {"c_DisbursementSchedule", "AccountId = @p0"}, New String() {"c_CCAddLimit", "AccountId = @p0"},
        New String() {"c_CCRenewalHistory", "AccountId = @p0"}, New String() {"c_LoanInterestHistory", "AccountId = @p0"}, New String() {"c_FdLienInfo", "LoanAccountId = @p0"}}

    ''' <summary>
    ''' "table.row.column" to value text for the account's records and the b_Address rows that they
    ''' name; a row is known by its table's key, its rowid.
    ''' </summary>
    Private Shared Function CurrentValues(ByVal transaction As DbTransaction, ByVal accountId As Integer?) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)
        ' Runs one query per entry of AccountRecords, in its order. The table name and condition
        ' are formatted into the text, while accountId is bound as @p0. rowid is selected first as
        ' RowKey so it sits at ordinal 0, where the loop below skips it as a column and uses it as
        ' the row id.
        Dim records As List(Of KeyValuePair(Of String, DataTable)) = AccountRecords.Select(Function(r) New KeyValuePair(Of String, DataTable)(r(0), Table(transaction, String.Format("select rowid as RowKey, * from {0} where {1}", r(0), r(1)), accountId))).ToList()
        Dim addressIds As New List(Of Object)
        For Each record As KeyValuePair(Of String, DataTable) In records
            ' Address ids are gathered from these three column names in whichever captured tables
            ' have them; null ids are left out.
            For Each column As String In {"AddressId", "GuardianAddressId", "OccupationAddressId"}
                If record.Value.Columns.Contains(column) Then addressIds.AddRange(record.Value.Rows.Cast(Of DataRow)().Select(Function(row) row(column)).Where(Function(a) Not IsDBNull(a)))
            Next
        Next
        ' Distinct reads an address named by several records, such as a client and a nominee
        ' sharing one, only once. Each address becomes its own b_Address entry, added after the
        ' account's tables.
        For Each addressId As Object In addressIds.Distinct().ToList()
            records.Add(New KeyValuePair(Of String, DataTable)("b_Address", Table(transaction, "select rowid as RowKey, * from b_Address where AddressId = @p0", addressId)))
        Next
        For Each record As KeyValuePair(Of String, DataTable) In records
            For Each row As DataRow In record.Value.Rows
                For Each column As DataColumn In record.Value.Columns
                    ' Ordinal 0 is RowKey, which is already part of the key.
                    If column.Ordinal = 0 Then Continue For
                    Dim value As Object = row(column)
                    ' For example, the b_Account row with rowid 12 gives the key
                    ' b_Account.12.Balance. Text uses the invariant culture, so both snapshots
                    ' render an unchanged value identically whatever the thread culture.
                    values(String.Join(".", record.Key, row(0), column.ColumnName)) = If(IsDBNull(value), Nothing, Convert.ToString(value, CultureInfo.InvariantCulture))
                Next
            Next
        Next
        Return values
    End Function

    ''' <summary>
    ''' This overload passes Nothing as the transaction, so the lock work runs and commits in a
    ''' transaction of its own.
    ''' </summary>
    Public Shared Sub pr_b_LockUnlockAccount(ByRef returnValue As Integer, ByVal lock As Boolean?, ByVal accountId As Integer?, ByVal userId As Integer?, ByVal orgElementId As Integer?, ByVal operationDescription As String, ByRef message As String)
        pr_b_LockUnlockAccount(Nothing, returnValue, lock, accountId, userId, orgElementId, operationDescription, message)
    End Sub

    ''' <summary>
    ''' Lock records who, which org element and which operation holds the account, and refuses a
    ''' lock held by another user. Unlock removes the account's lock.
    ''' </summary>
    Public Shared Sub pr_b_LockUnlockAccount(ByVal transaction As DbTransaction, ByRef returnValue As Integer, ByVal lock As Boolean?, ByVal accountId As Integer?, ByVal userId As Integer?, ByVal orgElementId As Integer?, ByVal operationDescription As String, ByRef message As String)
        ' The refusal is held in a local and copied to message only after InTransaction returns,
        ' so an exception leaves message untouched.
        Dim refusal As String = Nothing
        InTransaction(transaction, Nothing,
            Sub(tx)
                ' A Nothing lock counts as False here, so it takes the unlock branch.
                If lock Then
                    Dim held As DataTable = Table(tx, "select UserId, OperationDescription from b_AccountLockDetails where AccountId = @p0", accountId)
                    ' Only the first lock row is looked at. When the same user already holds the
                    ' lock nothing is written, so the stored OrgElementId and OperationDescription
                    ' stay as first recorded.
                    If held.Rows.Count > 0 Then
                        ' A Nothing userId never equals the stored id, so it is refused just like
                        ' another user.
                        If Not Object.Equals(CInt(held.Rows(0)("UserId")), userId) Then refusal = LockMessage(held.Rows(0))
                        Return
                    End If
                    Scalar(tx, "insert into b_AccountLockDetails (AccountId, UserId, OrgElementId, OperationDescription) values (@p0, @p1, @p2, @p3)", accountId, userId, orgElementId, operationDescription)
                Else
                    ' Unlock deletes the account's lock rows whoever holds them.
                    Scalar(tx, "delete from b_AccountLockDetails where AccountId = @p0", accountId)
                End If
            End Sub)
        ' Nothing when the lock was granted, kept or released; the lock text when it was refused.
        message = refusal
        returnValue = 0
    End Sub

    Public Shared Sub pr_b_IsAccountLocked(ByRef returnValue As Integer, ByVal accountId As Integer?, ByVal orgElementId As Integer?, ByRef locked As Boolean, ByRef message As String, ByRef errorMessage As String)
        ' Runs the query in a transaction of its own; only the first row describes the holder.
        Dim held As DataTable = Table(Nothing, "select UserId, OperationDescription from b_AccountLockDetails where AccountId = @p0", accountId)
        locked = held.Rows.Count > 0
        ' If() evaluates only the chosen branch, so Rows(0) is not touched when no lock exists.
        message = If(locked, LockMessage(held.Rows(0)), String.Empty)
        returnValue = 0
    End Sub

    Private Shared Function LockMessage(ByVal held As DataRow) As String
        ' For example, holder 5 locking for Withdrawal reads: Account is locked by user 5 for
        ' Withdrawal.
        Return String.Format("Account is locked by user {0} for {1}.", held("UserId"), held("OperationDescription"))
    End Function

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Runs work in the caller's transaction, or in a new one on the named (else the default)
    ''' database that commits when work ends without an exception.
    ''' </summary>
    Private Shared Sub InTransaction(ByVal transaction As DbTransaction, ByVal connectionStringName As String, ByVal work As Action(Of DbTransaction))
        ' Work on the caller's transaction is neither committed nor rolled back here; that stays
        ' with the caller.
        If transaction IsNot Nothing Then
            work(transaction)
            Return
        End If
        ' Every caller in this class passes Nothing for the name, so the configured default
        ' connection string is used.
        Using connection As DbConnection = New Database(If(connectionStringName, ConfigManager.ConnectionStringName)).CreateConnection()
            connection.Open()
            Using own As DbTransaction = connection.BeginTransaction()
                work(own)
                ' Reached only when work returns normally. If it throws, the Using block disposes
                ' the uncommitted transaction, which rolls it back, and the connection is closed.
                own.Commit()
            End Using
        End Using
    End Sub

    Private Shared Function CreateCommand(ByVal transaction As DbTransaction, ByVal sql As String, ByVal values As Object()) As DbCommand
        ' The command is created on the transaction's own connection and enlisted in that
        ' transaction, which a provider needs for commands on a connection with an open
        ' transaction.
        Dim command As DbCommand = transaction.Connection.CreateCommand()
        command.Transaction = transaction
        command.CommandText = sql
        AddValues(command, values)
        Return command
    End Function

    ''' <summary>Gives the command @p0, @p1… from values.</summary>
    Friend Shared Sub AddValues(ByVal command As DbCommand, ByVal values As Object())
        ' Names follow array positions: values {5, Nothing} give @p0 = 5 and @p1 = DBNull. An
        ' empty array adds no parameters.
        For i As Integer = 0 To values.Length - 1
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = "@p" & i
            parameter.Value = If(values(i), DBNull.Value)
            command.Parameters.Add(parameter)
        Next
    End Sub

    ''' <summary>Runs sql with @p0, @p1… taken from values and returns the first column of the first row.</summary>
    Private Shared Function Scalar(ByVal transaction As DbTransaction, ByVal sql As String, ByVal ParamArray values As Object()) As Object
        Dim result As Object = Nothing
        ' With Nothing, each call opens its own connection and transaction; with a transaction, it
        ' joins that one.
        InTransaction(transaction, Nothing,
            Sub(tx)
                Using command As DbCommand = CreateCommand(tx, sql, values)
                    ' For insert and delete statements, the callers in this class ignore the
                    ' result.
                    result = command.ExecuteScalar()
                End Using
            End Sub)
        Return result
    End Function

    Private Shared Function Table(ByVal transaction As DbTransaction, ByVal sql As String, ByVal ParamArray values As Object()) As DataTable
        Dim result As New DataTable
        InTransaction(transaction, Nothing,
            Sub(tx)
                Using command As DbCommand = CreateCommand(tx, sql, values)
                    Using reader As DbDataReader = command.ExecuteReader()
                        ' Load reads the whole result before the reader and connection are
                        ' disposed, so the returned table stays usable afterward.
                        result.Load(reader)
                    End Using
                End Using
            End Sub)
        Return result
    End Function

#End Region

End Class
