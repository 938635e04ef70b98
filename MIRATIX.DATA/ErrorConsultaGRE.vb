''' <summary>
''' Holds one error as a number and a description, both strings.
''' </summary>
Public Class ErrorConsultaGRE
    Public Property numError As String
    Public Property desError As String
End Class
