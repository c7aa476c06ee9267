' Stand-in for SQL Server: the Enterprise Library ConfigManager, naming the default connection
' string from the program's configuration file (appSettings key ConnectionStringName).
Imports System.Configuration

Public Class ConfigManager
    Public Shared ReadOnly Property ConnectionStringName() As String
        Get
            Return ConfigurationManager.AppSettings("ConnectionStringName")
        End Get
    End Property
End Class
