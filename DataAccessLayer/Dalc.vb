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
    Private Shared ReadOnly Properties As PropertyInfo() = GetType(T).GetProperties()
    Private Shared ReadOnly Key As PropertyInfo = Properties(0)
    Private Shared ReadOnly Table As String = GetType(T).Name

    Public Shared Function Retrieve(ByVal criteria As String, Optional ByVal connectionStringName As String = Nothing) As List(Of T)
        Dim result As New List(Of T)
        Using command As DbCommand = CreateCommand(String.Format("select * from {0} where {1}", Table, criteria), Nothing, If(connectionStringName, ConfigManager.ConnectionStringName))
            Using reader As DbDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim item As New T
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim prop As PropertyInfo = GetType(T).GetProperty(reader.GetName(i), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                        If prop IsNot Nothing AndAlso Not reader.IsDBNull(i) Then
                            prop.SetValue(item, ToPropertyType(reader.GetValue(i), prop.PropertyType))
                        End If
                    Next
                    result.Add(item)
                End While
            End Using
            Close(command, Nothing)
        End Using
        Return result
    End Function

    ''' <summary>Nothing when no row has the key.</summary>
    Public Shared Function RetrieveByKey(ByVal id As Object) As T
        Dim list As List(Of T) = Retrieve(String.Format("{0} = {1}", Key.Name, CInt(id)))
        Return If(list.Count > 0, list(0), Nothing)
    End Function

    Public Shared Sub Insert(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing, Optional ByRef newId As Integer = 0)
        Dim columns As List(Of PropertyInfo) = Properties.Where(Function(p) p.GetValue(value) IsNot Nothing).ToList()
        Dim sql As String = String.Format("insert into {0} ({1}) values ({2}); select SCOPE_IDENTITY()", Table,
                                          String.Join(", ", columns.Select(Function(p) p.Name)),
                                          String.Join(", ", columns.Select(Function(p) "@" & p.Name)))
        If columns.Count = 0 Then sql = String.Format("insert into {0} default values; select SCOPE_IDENTITY()", Table)
        Using command As DbCommand = CreateCommand(sql, transaction)
            AddParameters(command, value, columns)
            newId = CInt(command.ExecuteScalar())
            Close(command, transaction)
        End Using
    End Sub

    ''' <summary>By key.</summary>
    Public Shared Sub Update(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing)
        Update(value, String.Format("{0} = @{0}", Key.Name), transaction, Key)
    End Sub

    Public Shared Sub Update(ByVal value As T, ByVal criteria As String, Optional ByVal transaction As DbTransaction = Nothing)
        Update(value, criteria, transaction, Nothing)
    End Sub

    Private Shared Sub Update(ByVal value As T, ByVal criteria As String, ByVal transaction As DbTransaction, ByVal keyParameter As PropertyInfo)
        Dim columns As List(Of PropertyInfo) = Properties.Where(Function(p) p IsNot Key AndAlso p.GetValue(value) IsNot Nothing).ToList()
        If columns.Count = 0 Then Return
        Dim sql As String = String.Format("update {0} set {1} where {2}", Table,
                                          String.Join(", ", columns.Select(Function(p) String.Format("{0} = @{0}", p.Name))), criteria)
        If keyParameter IsNot Nothing Then columns.Add(keyParameter)
        Using command As DbCommand = CreateCommand(sql, transaction)
            AddParameters(command, value, columns)
            command.ExecuteNonQuery()
            Close(command, transaction)
        End Using
    End Sub

    Public Shared Sub Delete(ByVal criteria As String, Optional ByVal transaction As DbTransaction = Nothing)
        Using command As DbCommand = CreateCommand(String.Format("delete from {0} where {1}", Table, criteria), transaction)
            command.ExecuteNonQuery()
            Close(command, transaction)
        End Using
    End Sub

    ''' <summary>By key.</summary>
    Public Shared Sub Delete(ByVal value As T, Optional ByVal transaction As DbTransaction = Nothing)
        Using command As DbCommand = CreateCommand(String.Format("delete from {0} where {1} = @{1}", Table, Key.Name), transaction)
            AddParameters(command, value, {Key})
            command.ExecuteNonQuery()
            Close(command, transaction)
        End Using
    End Sub

    ''' <summary>A column per property, named as the property.</summary>
    Public Shared Function ToDataTable(ByVal list As List(Of T)) As DataTable
        Dim table As New DataTable(GetType(T).Name)
        For Each prop As PropertyInfo In Properties
            table.Columns.Add(prop.Name, If(Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType))
        Next
        For Each item As T In list
            table.Rows.Add(Properties.Select(Function(p) If(p.GetValue(item), DBNull.Value)).ToArray())
        Next
        Return table
    End Function

    Private Shared Function CreateCommand(ByVal sql As String, ByVal transaction As DbTransaction, Optional ByVal connectionStringName As String = Nothing) As DbCommand
        Dim connection As DbConnection
        If transaction IsNot Nothing Then
            connection = transaction.Connection
        Else
            connection = New Database(If(connectionStringName, ConfigManager.ConnectionStringName)).CreateConnection()
            connection.Open()
        End If
        Dim command As DbCommand = connection.CreateCommand()
        command.Transaction = transaction
        command.CommandText = sql
        Return command
    End Function

    ''' <summary>Closes the connection that CreateCommand opened for a call without a transaction.</summary>
    Private Shared Sub Close(ByVal command As DbCommand, ByVal transaction As DbTransaction)
        If transaction Is Nothing Then command.Connection.Dispose()
    End Sub

    Private Shared Sub AddParameters(ByVal command As DbCommand, ByVal value As T, ByVal columns As IEnumerable(Of PropertyInfo))
        For Each prop As PropertyInfo In columns
            Dim parameter As DbParameter = command.CreateParameter()
            parameter.ParameterName = "@" & prop.Name
            parameter.Value = If(prop.GetValue(value), DBNull.Value)
            command.Parameters.Add(parameter)
        Next
    End Sub

    Friend Shared Function ToPropertyType(ByVal value As Object, ByVal type As Type) As Object
        Dim target As Type = If(Nullable.GetUnderlyingType(type), type)
        If target Is GetType(Date) AndAlso TypeOf value Is String Then
            Return Date.Parse(CStr(value), CultureInfo.InvariantCulture)
        End If
        Return Convert.ChangeType(value, target, CultureInfo.InvariantCulture)
    End Function
End Class
