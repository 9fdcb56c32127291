''' <summary>
''' Declares inpout32.dll's Inp32 and Out32 as Input and Output for port addresses.
''' </summary>
Public Class ParallelPort
    Declare Function Input Lib "inpout32.dll" Alias "Inp32" (ByVal adress As Integer) As Integer
    Declare Sub Output Lib "inpout32.dll" Alias "Out32" (ByVal adress As Integer, ByVal val As Integer)
End Class
