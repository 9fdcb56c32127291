''' <summary>
''' Stands in for the program's hidden string table. The real texts are not part of this library, so
''' each member holds its own name in their place.
''' </summary>
Public Class StringTable
    Public Const Text90 As String = "Text90"
    Public Const Text92 As String = "Text92"
    Public Const Text94 As String = "Text94"
    Public Const Text96 As String = "Text96"
    Public Const Text98 As String = "Text98"
    Public Const Text100 As String = "Text100"
    Public Const Text102 As String = "Text102"
    Public Const Text104 As String = "Text104"
    Public Const Text106 As String = "Text106"
    Public Const Text108 As String = "Text108"
    Public Const Text110 As String = "Text110"
    Public Const Text112 As String = "Text112"
    Public Const Text114 As String = "Text114"
    Public Const Text116 As String = "Text116"
End Class
