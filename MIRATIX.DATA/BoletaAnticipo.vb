''' <summary>
''' Holds six values as plain get/set properties, each stored in a private field and returned
''' unchanged, with no checks or derived values.
''' </summary>
Public Class BoletaAnticipo
    ''' <summary>
    ''' Integer identifiers start at 0 when never set, so an unassigned one cannot be told apart
    ''' from an explicit 0.
    ''' </summary>
    Private _IDAnticipo As Integer
    Private _IDComprobante As Integer
    ''' <summary>
    ''' String fields start as Nothing until assigned, so readers must handle a missing value.
    ''' </summary>
    Private _Referencia As String
    Private _TipoComprobante As String
    ''' <summary>
    ''' Decimal keeps the amount exact and starts at 0.
    ''' </summary>
    Private _Importe As Decimal
    Private _NumDocumento As String

    Public Property IDAnticipo As Integer
        Get
            Return _IDAnticipo
        End Get
        Set(value As Integer)
            _IDAnticipo = value
        End Set
    End Property
    Public Property IDComprobante As Integer
        Get
            Return _IDComprobante
        End Get
        Set(value As Integer)
            _IDComprobante = value
        End Set
    End Property
    Public Property Referencia() As String
        Get
            Return _Referencia
        End Get
        Set(value As String)
            _Referencia = value
        End Set
    End Property
    Public Property TipoComprobante As String
        Get
            Return _TipoComprobante
        End Get
        Set(value As String)
            _TipoComprobante = value
        End Set
    End Property
    Public Property Importe As Decimal
        Get
            Return _Importe
        End Get
        Set(value As Decimal)
            ' Any sign or size is accepted, since the setter does no checks.
            _Importe = value
        End Set
    End Property
    Public Property NumDocumento() As String
        Get
            Return _NumDocumento
        End Get
        Set(value As String)
            ' Stored exactly as given, including Nothing or empty text.
            _NumDocumento = value
        End Set
    End Property

End Class
