' Adds an address to a loan employer detail record, with a constructor that copies an existing
' detail's public properties by reflection.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class LoanEmployerWrapper
    Inherits c_LoanEmployerDetail

    Property Address As New b_Address
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal loanEmployer As c_LoanEmployerDetail)
        Me.New()
        Dim properties As PropertyInfo() = GetType(c_LoanEmployerDetail).GetProperties()
        For Each prop As PropertyInfo In properties
            ' Passing Nothing as the index assumes no base property is indexed.
            prop.SetValue(Me, prop.GetValue(loanEmployer, Nothing), Nothing)
        Next
    End Sub
End Class
