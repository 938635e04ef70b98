' Carries a send result and joins its message and error list into one status string.
Imports System.Collections.Generic

Public Class ResultEnvioGRE
    Public Property numTicket As String
    Public Property fecRecepcion As DateTime
    Public Property cod As String
    Public Property msg As String
    Public Property errors As List(Of TipoErrorEnvioGRE)

    ''' <summary>
    ''' Returns "" when errors is Nothing, even if msg is set; otherwise msg then " - cod: msg" per
    ''' error, so msg "X" with error cod "1", msg "Y" gives "X - 1: Y", and an empty list gives msg
    ''' alone.
    ''' </summary>
    Public Function GetErrorStatus()
        Dim errorsString As String = String.Empty
        If errors Is Nothing Then
            Return ""
        Else
            For Each err As TipoErrorEnvioGRE In errors
                errorsString &= String.Format(" - {0}: {1}", err.cod, err.msg)
            Next
            Return String.Format("{0}{1}", msg, errorsString)
        End If
    End Function
End Class
