''' <summary>
''' Definitions shared by the GDocument files: the ADO parameter constants that the stored-procedure
''' calls use.
''' </summary>
Module mDefinitions
    Public Const adInteger As Integer = 3
    Public Const adParamInput As Integer = 1
    Public Const adParamOutput As Integer = 2
End Module
