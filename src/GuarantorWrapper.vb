' Adds an address and an occupation address to a guarantor record, and fills the inherited fields
' from an existing guarantor by reflection.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class GuarantorWrapper
    Inherits c_Guarantor

    Property Address As New b_Address
    Property OccupationAddress As New b_Address
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal guarantor As c_Guarantor)
        Me.New()
        Dim properties As PropertyInfo() = GetType(c_Guarantor).GetProperties()
        For Each prop As PropertyInfo In properties
            ' Every public property of c_Guarantor must be writable, or SetValue throws.
            prop.SetValue(Me, prop.GetValue(guarantor, Nothing), Nothing)
        Next
    End Sub
End Class
