' Adds an address to an insurance record, and can copy an existing record's base-type properties
' onto a new wrapper.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class InsuranceWrapper
    Inherits c_Insurance
    
    Property Address As New b_Address

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal insurance As c_Insurance)
        Me.New()
        Dim properties As PropertyInfo() = GetType(c_Insurance).GetProperties()
        For Each prop As PropertyInfo In properties
            ' The source must not be Nothing, since GetValue throws on a null target.
            prop.SetValue(Me, prop.GetValue(insurance, Nothing), Nothing)
        Next
    End Sub
End Class
