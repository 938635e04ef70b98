''' <summary>
''' Plain data holder for one debit-note line. Quantities, prices and tax amounts are kept as
''' String, so this class never parses, rounds or range-checks them. Whoever fills or reads it must
''' agree on the number format.
''' </summary>
Public Class NotaDebitoItem
    ''' <summary>
    ''' An item that was never filled carries 0 in both ids, because Int32 fields start at 0.
    ''' </summary>
    Private _IdNotaDebitoDetalle As Int32
    ''' <summary>
    ''' Like the detail id, this one is never checked here, so a line can carry a parent id of 0 or
    ''' one that matches no stored note.
    ''' </summary>
    Private _IdNotaDebito As Int32
    ''' <summary>
    ''' The item order is a String, so sorting by it is text order: "10" sorts before "2".
    ''' </summary>
    Private _NumOrdenItem As String
    ''' <summary>
    ''' Codes are kept exactly as given, with no trimming or case change, so " kg" and "KG" stay two
    ''' distinct values.
    ''' </summary>
    Private _CodUnidadMedida As String
    ''' <summary>
    ''' Nothing and empty strings are stored and returned unchanged, so a missing amount is not
    ''' turned into zero here.
    ''' </summary>
    Private _Cantidad As String
    Private _CodProducto As String
    ''' <summary>
    ''' No length limit is applied at this layer, so any cut to fit a column or a document field has
    ''' to happen wherever the value is written out.
    ''' </summary>
    Private _Descripcion As String
    Private _TipoPrecio As String
    ''' <summary>
    ''' ValorUnitario and PrecioUnitario are separate fields. Setting one to "100" leaves the other
    ''' untouched, and it stays Nothing if it was never assigned.
    ''' </summary>
    Private _ValorUnitario As String
    Private _PrecioUnitario As String
    Private _TipoAfectacion As String
    ''' <summary>
    ''' The IGV fields below and the ISC fields after them form two parallel groups that the class
    ''' never cross-checks. A tax code can be set with no name, value or total beside it.
    ''' </summary>
    Private _CodTributoIgv As String
    Private _CodTributoInternacionalIgv As String
    Private _NomTributoIgv As String
    Private _ValorIgv As String
    Private _TotalIgv As String
    Private _CodTributoIsc As String
    Private _CodTributoInternacionalIsc As String
    Private _NomTributoIsc As String
    ''' <summary>
    ''' Stored like every other field here, with no check that it fits the ISC code above it.
    ''' </summary>
    Private _TipoSistemaIsc As String
    Private _ValorIsc As String
    Private _TotalIsc As String
    ''' <summary>
    ''' Totals are set independently. Changing Cantidad or a unit price does not recompute
    ''' TotalValor, TotalPrecio or the tax totals.
    ''' </summary>
    Private _TotalValor As String
    Private _TotalPrecio As String
    ''' <summary>
    ''' Kept apart from the unit prices, so filling it changes neither ValorUnitario nor
    ''' PrecioUnitario.
    ''' </summary>
    Private _PrecioReferencialProducto As String

    ''' <summary>
    ''' The setter takes any Int32, negatives included, and nothing in this class gives 0 a special
    ''' meaning.
    ''' </summary>
    Public Property IdNotaDebitoDetalle() As Int32
        Get
            Return Me._IdNotaDebitoDetalle
        End Get
        Set(ByVal value As Int32)
            Me._IdNotaDebitoDetalle = value
        End Set
    End Property

    Public Property IdNotaDebito() As Int32
        Get
            Return Me._IdNotaDebito
        End Get
        Set(ByVal value As Int32)
            Me._IdNotaDebito = value
        End Set
    End Property

    ''' <summary>
    ''' Leading zeros survive, so "01" and "1" are different values to any code that compares them
    ''' as text.
    ''' </summary>
    Public Property NumOrdenItem() As String
        Get
            Return Me._NumOrdenItem
        End Get
        Set(ByVal value As String)
            Me._NumOrdenItem = value
        End Set
    End Property

    Public Property CodUnidadMedida() As String
        Get
            Return Me._CodUnidadMedida
        End Get
        Set(ByVal value As String)
            Me._CodUnidadMedida = value
        End Set
    End Property

    Public Property Cantidad() As String
        Get
            ' The getter hands back the stored string itself. .NET strings are immutable, so a
            ' caller cannot change the field through the returned value.
            Return Me._Cantidad
        End Get
        Set(ByVal value As String)
            ' No parsing happens on set, so "abc" or "1,5" is accepted as is. Any conversion error
            ' would surface only in code that later turns it into a number.
            Me._Cantidad = value
        End Set
    End Property

    Public Property CodProducto() As String
        Get
            Return Me._CodProducto
        End Get
        Set(ByVal value As String)
            Me._CodProducto = value
        End Set
    End Property

    Public Property Descripcion() As String
        Get
            Return Me._Descripcion
        End Get
        Set(ByVal value As String)
            Me._Descripcion = value
        End Set
    End Property

    Public Property TipoPrecio() As String
        Get
            Return Me._TipoPrecio
        End Get
        Set(ByVal value As String)
            Me._TipoPrecio = value
        End Set
    End Property

    Public Property ValorUnitario() As String
        Get
            Return Me._ValorUnitario
        End Get
        Set(ByVal value As String)
            Me._ValorUnitario = value
        End Set
    End Property

    Public Property PrecioUnitario() As String
        Get
            Return Me._PrecioUnitario
        End Get
        Set(ByVal value As String)
            Me._PrecioUnitario = value
        End Set
    End Property

    Public Property TipoAfectacion() As String
        Get
            Return Me._TipoAfectacion
        End Get
        Set(ByVal value As String)
            ' Stored verbatim, so a padded value such as " X " keeps its spaces and will not equal
            ' "X" in a plain string comparison.
            Me._TipoAfectacion = value
        End Set
    End Property

    Public Property CodTributoIgv() As String
        Get
            Return Me._CodTributoIgv
        End Get
        Set(ByVal value As String)
            Me._CodTributoIgv = value
        End Set
    End Property

    Public Property CodTributoInternacionalIgv() As String
        Get
            Return Me._CodTributoInternacionalIgv
        End Get
        Set(ByVal value As String)
            Me._CodTributoInternacionalIgv = value
        End Set
    End Property

    Public Property NomTributoIgv() As String
        Get
            Return Me._NomTributoIgv
        End Get
        Set(ByVal value As String)
            Me._NomTributoIgv = value
        End Set
    End Property

    Public Property ValorIgv() As String
        Get
            Return Me._ValorIgv
        End Get
        Set(ByVal value As String)
            Me._ValorIgv = value
        End Set
    End Property

    Public Property TotalIgv() As String
        Get
            Return Me._TotalIgv
        End Get
        Set(ByVal value As String)
            ' Assigning TotalIgv does not touch ValorIgv, so when one changes the other must be
            ' set separately if they are meant to agree.
            Me._TotalIgv = value
        End Set
    End Property

    Public Property CodTributoIsc() As String
        Get
            Return Me._CodTributoIsc
        End Get
        Set(ByVal value As String)
            Me._CodTributoIsc = value
        End Set
    End Property

    Public Property CodTributoInternacionalIsc() As String
        Get
            Return Me._CodTributoInternacionalIsc
        End Get
        Set(ByVal value As String)
            Me._CodTributoInternacionalIsc = value
        End Set
    End Property

    Public Property NomTributoIsc() As String
        Get
            Return Me._NomTributoIsc
        End Get
        Set(ByVal value As String)
            Me._NomTributoIsc = value
        End Set
    End Property

    Public Property TipoSistemaIsc() As String
        Get
            Return Me._TipoSistemaIsc
        End Get
        Set(ByVal value As String)
            Me._TipoSistemaIsc = value
        End Set
    End Property

    Public Property ValorIsc() As String
        Get
            Return Me._ValorIsc
        End Get
        Set(ByVal value As String)
            Me._ValorIsc = value
        End Set
    End Property

    Public Property TotalIsc() As String
        Get
            Return Me._TotalIsc
        End Get
        Set(ByVal value As String)
            Me._TotalIsc = value
        End Set
    End Property

    Public Property TotalValor() As String
        Get
            Return Me._TotalValor
        End Get
        Set(ByVal value As String)
            ' Setting this does not update TotalPrecio, and neither setter reads Cantidad or the
            ' unit prices.
            Me._TotalValor = value
        End Set
    End Property

    Public Property TotalPrecio() As String
        Get
            Return Me._TotalPrecio
        End Get
        Set(ByVal value As String)
            Me._TotalPrecio = value
        End Set
    End Property

    Public Property PrecioReferencialProducto() As String
        Get
            Return Me._PrecioReferencialProducto
        End Get
        Set(ByVal value As String)
            ' Like every setter in this class, it only assigns the value with no side effects.
            ' Setters can therefore run in any order, and calling one again simply overwrites the
            ' earlier value.
            Me._PrecioReferencialProducto = value
        End Set
    End Property

End Class
