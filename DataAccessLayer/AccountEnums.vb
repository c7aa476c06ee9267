''' <summary>
''' Groups three numbered codes under one enum: Entered 1, Modified 2 and Passed 3.
''' </summary>
Public Class AccountEnums
    Public Enum AccountSuccessCode
        Entered = 1
        Modified = 2
        Passed = 3
    End Enum
End Class
