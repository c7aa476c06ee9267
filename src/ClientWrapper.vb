' Adds home, guardian and occupation addresses to a client record; the second constructor copies
' an existing client's fields into the wrapper.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class ClientWrapper
    Inherits b_Client
    Property Address As New b_Address
    Property GuardianAddress As New b_Address
    Property OccupationAddress As New b_Address
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal client As b_Client)
        ' Chaining to the parameterless constructor creates all three addresses first.
        Me.New()
        Dim properties As PropertyInfo() = GetType(b_Client).GetProperties()
        For Each prop As PropertyInfo In properties
            prop.SetValue(Me, prop.GetValue(client, Nothing), Nothing)
        Next
    End Sub
End Class
