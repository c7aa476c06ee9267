' Adds an address to an agent-guarantor record, and can build one from an existing record by
' copying its properties through reflection.
Imports System.Reflection
Imports Pelravia.Bank.Model

Public Class AgentGuarantorWrapper
    Inherits b_AgentGuarantor

    Property Address As New b_Address

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal agentGuarantor As b_AgentGuarantor)
        Me.New()
        ' Only base-type properties are read, so Address keeps its fresh empty instance after the
        ' copy.
        Dim properties As PropertyInfo() = GetType(b_AgentGuarantor).GetProperties()
        For Each prop As PropertyInfo In properties
            prop.SetValue(Me, prop.GetValue(agentGuarantor, Nothing), Nothing)
        Next
    End Sub
End Class
