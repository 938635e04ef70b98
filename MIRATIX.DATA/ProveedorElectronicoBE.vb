''' <summary>
''' Holds a provider id and name plus two independent flags, IsFE and IsGRE.
''' </summary>
Public Class ProveedorElectronicoBE
    Public Property IdProveedor As Integer
    Public Property DesProveedor As String
    Public Property IsFE As Boolean
    Public Property IsGRE As Boolean
End Class
