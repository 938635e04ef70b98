''' <summary>
''' Holds one emitter as EmisorDAO.GetByID reads it: RUC, name, local code, an address with its
''' ubigeo and three area names, a storage connection, and the certificate file and password that
''' FirmaXMLDAO.Create loads to sign.
''' </summary>
Public Class EmisorBE
    Public Property IdEmisor As Integer
    Public Property NumeroRUC As String
    Public Property RazonSocial As String
    Public Property TokenId As String
    Public Property CodigoLocal As String
    Public Property CodigoUbigeo As String
    Public Property NombreDepartamento As String
    Public Property NombreProvincia As String
    Public Property NombreDistrito As String
    Public Property NombreDireccion As String
    Public Property ConexionStorageCloud As String
    ''' <summary>
    ''' PKCS#12 file and password of the emitter's signing certificate.
    ''' </summary>
    Public Property RutaCertificado As String
    Public Property ClaveCertificado As String
End Class
