''' <summary>
''' Lists two call origins, with fixed values zero and one.
''' </summary>
Public Enum InvocationCall
    CalledFromSaxt = 0
    CalledFromVisio = 1
End Enum
