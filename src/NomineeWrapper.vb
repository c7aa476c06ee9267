' Adds an address to a nominee record; the second constructor fills the inherited fields from an
' existing nominee through reflection.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class NomineeWrapper
    Inherits b_Nominee
    
    Property Address As New b_Address

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal nominee As b_Nominee)
        ' Chaining to the parameterless constructor creates Address before the copy.
        Me.New()
        Dim properties As PropertyInfo() = GetType(b_Nominee).GetProperties()
        For Each prop As PropertyInfo In properties
            prop.SetValue(Me, prop.GetValue(nominee, Nothing), Nothing)
        Next
    End Sub
End Class
