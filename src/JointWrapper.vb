' Adds an address to a b_Joint record, and can copy an existing record's public properties in
' through reflection.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class JointWrapper
    Inherits b_Joint
    
    Property Address As New b_Address

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal joint As b_Joint)
        Me.New()
        ' b_Joint has no Address, so the copy leaves it empty.
        Dim properties As PropertyInfo() = GetType(b_Joint).GetProperties()
        For Each prop As PropertyInfo In properties
            prop.SetValue(Me, prop.GetValue(joint, Nothing), Nothing)
        Next
    End Sub
End Class
