''' <summary>
''' Holds a status reply; New presets error to an anonymous object with empty numError and desError
''' strings.
''' </summary>
Public Class StatusGRE
    Public Property codRespuesta As String
    Public Property arcCdr As Byte()
    Public Property indCdrGenerado As String
    Public Property [error] As Object

    Public Sub New()
        [error] = New With {.numError = String.Empty, .desError = String.Empty}
    End Sub
End Class
