Imports System.Data
Imports System.Data.Common
Imports System.Globalization
Imports System.Reflection
Imports Pelravia.Bank.Model
Imports Pelravia.Practices.EnterpriseLibrary.Data

''' <summary>
''' Data access for one table, named after its Model class. The class's first property is the key.
''' Criteria are SQL text after WHERE, as the callers give them. Insert and Update write only the
''' properties that are not Nothing. Without a transaction a call uses its own connection.
''' </summary>
Public Class Dalc(Of T As New)
    ''' <summary>
    ''' Reflected once for each closed type T and shared by all its calls. Insert, Update and
    ''' ToDataTable all walk this one array, and Key is whichever entry GetProperties returns first.
    ''' </summary>
    Private Shared ReadOnly Properties As PropertyInfo() = GetType(T).GetProperties()
    Private Shared ReadOnly Key As PropertyInfo = Properties(0)
    ''' <summary>
    ''' The table name is the bare class name, with no schema, and is pasted straight into every
    ''' statement built below.
    ''' </summary>
    Private Shared ReadOnly Table As String = GetType(T).Name

    Public Shared Function Retrieve(ByVal criteria As String, Optional ByVal connectionStringName As String = Nothing) As List(Of T)
        Return Retrieve(criteria, connectionStringName, New Object() {})
    End Function

    ''' <summary>Criteria with @p0, @p1… taken from values.</summary>
    Friend Shared Function Retrieve(ByVal criteria As String, ByVal connectionStringName As String, ByVal values As Object()) As List(Of T)
        ' No transaction is passed, so every read runs on a connection of its own and never inside
        ' a caller's transaction.
        Return Run(String.Format("select * from {0} where {1}", Table, criteria), Nothing,
            Function(command)
                SqlStoredProcedureExecutor.AddValues(command, values)
                Dim result As New List(Of T)
                Using reader As DbDataReader = command.ExecuteReader()
                    ' Each result column is matched to the property of the same name, ignoring
                    ' case, once per reader. A column with no such property maps to Nothing and is
                    ' skipped on every row.
                    Dim columns As PropertyInfo() = Enumerable.Range(0, reader.FieldCount).Select(Function(i) GetType(T).GetProperty(reader.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)).ToArray()
                    While reader.Read()
                        Dim item As New T
                        For i As Integer = 0 To columns.Length - 1
                            ' A DBNull cell leaves the property as New T made it.
                            If columns(i) IsNot Nothing AndAlso Not reader.IsDBNull(i) Then
                                ' ToPropertyType bridges type gaps between the provider and the
                                ' model; for example, a Long 5 read into an Integer? property is
                                ' set as Integer 5.
                                columns(i).SetValue(item, ToPropertyType(reader.GetValue(i), columns(i).PropertyType))
                            End If
                        Next
                        result.Add(item)
                    End While
                End Using
                Return result
            End Function, connectionStringName)
    End Function

    ''' <summary>Nothing when no row has the key.</summary>
    Public Shared Function RetrieveByKey(ByVal id As Object) As T
        ' The key is forced through CInt, so id must convert to Integer; for example, the string
        ' "7" becomes 7. If several rows matched, only the first is returned.
        Dim list As List(Of T) = Retrieve(Key.Name & " = @p0", Nothing, {CInt(id)})
        Return If(list.Count > 0, list(0), Nothing)
    End Function

    Public Shared Sub Insert(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing, Optional ByRef newId As Integer = 0)
        ' A property left Nothing is left out of the statement, the key included, so the database
        ' supplies that column itself.
        Dim columns As List(Of PropertyInfo) = Properties.Where(Function(p) p.GetValue(value) IsNot Nothing).ToList()
        Dim sql As String = String.Format("insert into {0} ({1}) values ({2}); select SCOPE_IDENTITY()", Table,
                                          String.Join(", ", columns.Select(Function(p) p.Name)),
                                          String.Join(", ", columns.Select(Function(p) "@" & p.Name)))
        ' When every property is Nothing the column lists would be empty, which is not valid SQL,
        ' so the default values form is used instead.
        If columns.Count = 0 Then sql = String.Format("insert into {0} default values; select SCOPE_IDENTITY()", Table)
        ' The value of SCOPE_IDENTITY comes back as a numeric scalar. CInt narrows it and hands it
        ' to the caller through newId.
        newId = CInt(Run(sql, transaction,
            Function(command)
                AddParameters(command, value, columns)
                Return command.ExecuteScalar()
            End Function))
    End Sub

    ''' <summary>By key.</summary>
    Public Shared Sub Update(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing)
        ' The criteria names @Key, so the key property is passed on to be bound as a parameter,
        ' though it never appears in the SET list.
        Update(value, String.Format("{0} = @{0}", Key.Name), transaction, Key)
    End Sub

    Public Shared Sub Update(ByVal value As T, ByVal criteria As String, Optional ByVal transaction As DbTransaction = Nothing)
        Update(value, criteria, transaction, Nothing)
    End Sub

    Private Shared Sub Update(ByVal value As T, ByVal criteria As String, ByVal transaction As DbTransaction, ByVal keyParameter As PropertyInfo)
        ' The key is never set, and a property left Nothing is never written, so Update cannot
        ' clear a column to null.
        Dim columns As List(Of PropertyInfo) = Properties.Where(Function(p) p IsNot Key AndAlso p.GetValue(value) IsNot Nothing).ToList()
        ' With nothing to set, no statement runs at all, and a row that does not exist goes
        ' unnoticed.
        If columns.Count = 0 Then Return
        Dim sql As String = String.Format("update {0} set {1} where {2}", Table,
                                          String.Join(", ", columns.Select(Function(p) String.Format("{0} = @{0}", p.Name))), criteria)
        ' The key is added after the SET text is built, so it is bound only as a parameter. In the
        ' criteria overload nothing is added, so that criteria can use @Name only for a property
        ' that is being set.
        If keyParameter IsNot Nothing Then columns.Add(keyParameter)
        Run(sql, transaction,
            Function(command)
                AddParameters(command, value, columns)
                ' The affected row count goes back through Run and is dropped, so matching no row
                ' raises no error.
                Return command.ExecuteNonQuery()
            End Function)
    End Sub

    Public Shared Sub Delete(ByVal criteria As String, Optional ByVal transaction As DbTransaction = Nothing)
        ' No parameters are bound, so the criteria must be complete SQL text.
        Run(String.Format("delete from {0} where {1}", Table, criteria), transaction, Function(command) command.ExecuteNonQuery())
    End Sub

    ''' <summary>By key.</summary>
    Public Shared Sub Delete(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing)
        Run(String.Format("delete from {0} where {1} = @{1}", Table, Key.Name), transaction,
            Function(command)
                ' Only the key is bound; every other property of value is ignored.
                AddParameters(command, value, {Key})
                Return command.ExecuteNonQuery()
            End Function)
    End Sub

    ''' <summary>A column per property, named as the property.</summary>
    Public Shared Function ToDataTable(ByVal list As List(Of T)) As DataTable
        Dim table As New DataTable(GetType(T).Name)
        For Each prop As PropertyInfo In Properties
            ' DataColumn does not accept Nullable types, so an Integer? property becomes an
            ' Integer column, and Nothing values are stored as DBNull below.
            table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        For Each item As T In list
            table.Rows.Add(Properties.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
        Next
        Return table
    End Function

    ''' <summary>
    ''' Runs work on a command for sql, in the transaction, or else on a connection of its own (the
    ''' named one, else the default) that is closed afterwards whether work succeeds or not.
    ''' </summary>
    Private Shared Function Run(Of TResult)(ByVal sql As String, ByVal transaction As DbTransaction, ByVal work As Func(Of DbCommand, TResult), Optional ByVal connectionStringName As String = Nothing) As TResult
        Dim own As DbConnection = Nothing
        If transaction Is Nothing Then
            ' Without a name, the connection string named by ConfigManager.ConnectionStringName is
            ' used.
            own = New Database(If(connectionStringName, ConfigManager.ConnectionStringName)).CreateConnection()
            own.Open()
        End If
        Try
            ' The command goes on the connection opened here, or else on the transaction's
            ' connection, which is left open for whoever owns that transaction.
            Using command As DbCommand = If(own, transaction.Connection).CreateCommand()
                command.Transaction = transaction
                command.CommandText = sql
                ' work runs inside the Using, so any reader it opens is finished before the
                ' command and connection are disposed.
                Return work(command)
            End Using
        Finally
            ' Only a connection opened here is disposed, and an exception thrown by work still
            ' reaches the caller afterwards.
            If own IsNot Nothing Then own.Dispose()
        End Try
    End Function

    Private Shared Sub AddParameters(ByVal command As DbCommand, ByVal value As T, ByVal columns As IEnumerable(Of PropertyInfo))
        For Each prop As PropertyInfo In columns
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = "@" & prop.Name
            ' Nothing is sent as DBNull.Value, the ADO.NET form of SQL null.
            parameter.Value = If(prop.GetValue(value), DBNull.Value)
            command.Parameters.Add(parameter)
        Next
    End Sub

    Friend Shared Function ToPropertyType(ByVal value As Object, ByVal type As Type) As Object
        ' Convert.ChangeType cannot target Nullable(Of T), so the underlying type is used; for
        ' example, Integer for Integer?.
        Dim target As Type = If(Nullable.GetUnderlyingType(type), type)
        If target Is GetType(Date) AndAlso TypeOf value Is String Then
            ' A Date held as text is parsed with the invariant culture, so reading it does not
            ' depend on regional settings.
            Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
        End If
        Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
    End Function
End Class
