' Builds, packages and tracks electronic debit notes held in SQL Server through stored procedures.
' CreateFileXMLV21 loads a note with GetByID, writes a UBL 2.1 DebitNote XML file, stores its path
' and passes the file to signing; ZipXML then packs that file beside itself. When a response zip
' arrives, SaveConstanciaRecepcionZIP writes it, extracts it with UnZipXML, stores the extracted
' path and has SaveConstanciaRecepcionXML set the accepted or rejected state from the response
' code. The remaining methods record signature values, exceptions, cloud uploads and web
' publication. Each database method opens its own connection and closes it in Finally, while the
' NotaDebitoBE and EmisorBE fields are shared and are overwritten by every method that loads them.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports MIRATIX.FRAMEWORK

Public Class NotaDebitoDAO


    ''' <summary>
    ''' Default record id, used by GetByID when it is called with 0 or with no argument.
    ''' </summary>
    Private _IDNotaDebito As Integer
    ''' <summary>
    ''' Holds the note last loaded by CreateFileXMLV21, ZipXML, SaveConstanciaRecepcionZIP or
    ''' SaveConstanciaRecepcionXML. Each of those calls replaces it, so two calls running at once on
    ''' one instance overwrite each other's record.
    ''' </summary>
    Private NotaDebitoBE As NotaDebitoBE
    Private SistemaDAO As SistemaDAO
    Private EmisorDAO As EmisorDAO
    ''' <summary>
    ''' Replaced with emitter row 1 by CreateFileXMLV21 and ZipXML. CreateFileXMLV21 reads it
    ''' throughout the XML and also passes it on to the tax totals and to signing.
    ''' </summary>
    Private EmisorBE As EmisorBE
    ''' <summary>
    ''' Writes the document-level tax totals into the writer that CreateFileXMLV21 hands it.
    ''' </summary>
    Private DocXML As DocumentoXML

    Public Property IDNotaDebito() As Integer
        Get
            Return _IDNotaDebito
        End Get
        Set(ByVal value As Integer)
            _IDNotaDebito = value
        End Set
    End Property

    ''' <summary>
    ''' Creates the collaborators once per instance. The methods that read the two entity objects
    ''' replace them before reading them.
    ''' </summary>
    Public Sub New()
        NotaDebitoBE = New NotaDebitoBE
        SistemaDAO = New SistemaDAO
        EmisorDAO = New EmisorDAO
        EmisorBE = New EmisorBE
        DocXML = New DocumentoXML
    End Sub

    ''' <summary>
    ''' Create Xml File
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito</param>
    ''' <remarks>UBL 2.1</remarks>
    Public Sub CreateFileXMLV21(ByVal IdNotaDebito As Integer)
        ' The steps run in a fixed order: write the XML, rewrite its declaration, store the
        ' path as PendienteEnvio, then sign. If signing fails, the row already points at the
        ' unsigned file as pending. Double.Parse and Decimal.Parse below take no
        ' culture, so they follow es-PE. This culture stays set on the calling thread after
        ' the method returns.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-PE")
        ' The emitter is always looked up as row 1, so every note is written with that emitter's
        ' RUC, name and address.
        EmisorBE = EmisorDAO.GetByID(1)
        ' Loads the header and its lines in one call. From here on the XML is built only from
        ' these in-memory values, not from the database.
        NotaDebitoBE = GetByID(IdNotaDebito)
        ' The folder is joined to the file name by plain concatenation, so the returned folder
        ' must end with a separator. The file is named RUC-type-correlative: an emitter
        ' 12345678901, type code T and correlative F001-00000123 give
        ' 12345678901-T-F001-00000123.xml.
        Dim RutaCarpetaXML As String = SistemaDAO.GetRutaCarpetaSUNAT(EmisorBE, NotaDebitoBE.FecEmisionNotaDebito)
        Dim VarNombreArchivo As String = String.Empty
        Dim VarExtensionArchivo As String = ".xml"
        VarNombreArchivo = EmisorBE.NumeroRUC
        VarNombreArchivo = VarNombreArchivo & "-" & NotaDebitoBE.CodTipoDocumentoSunat & "-" & NotaDebitoBE.NumCorrelativo
        Dim RutaArchivoComprobanteXML As String = RutaCarpetaXML & VarNombreArchivo & VarExtensionArchivo
        ' The writer creates the file, replacing any file of the same name, and encodes its text
        ' as ISO-8859-1.
        Using writer As New XmlTextWriter(RutaArchivoComprobanteXML, Encoding.GetEncoding("ISO-8859-1"))
        With writer
            ' False writes standalone="no" into the declaration. The declaration also carries the
            ' encoding name in lowercase, which is uppercased once the file is closed.
            .WriteStartDocument(False)
            ' An indentation of 0 puts each element on its own line with no leading spaces.
            .Formatting = Formatting.Indented
            .Indentation = 0
            ' Prefixes are part of the literal element names and are bound only by the xmlns
            ' attributes written on this root. The default namespace is the DebitNote one, so an
            ' unprefixed element would fall into it.
            .WriteStartElement("DebitNote")
            .WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
            .WriteAttributeString("xmlns:udt", "urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")
            .WriteAttributeString("xmlns:sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
            .WriteAttributeString("xmlns:qdt", "urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
            .WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
            .WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
            .WriteAttributeString("xmlns:ccts", "urn:un:unece:uncefact:documentation:2")
            .WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            .WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            .WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DebitNote-2")
            ' The extension block is written empty, and nothing in this method fills
            ' ExtensionContent. Signing runs later on the finished file.
            .WriteStartElement("ext:UBLExtensions")
            .WriteStartElement("ext:UBLExtension")
            .WriteStartElement("ext:ExtensionContent")
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteElementString("cbc:UBLVersionID", NotaDebitoBE.VersionUbl)
            .WriteElementString("cbc:CustomizationID", NotaDebitoBE.VersionDoc)
            .WriteElementString("cbc:ID", NotaDebitoBE.NumCorrelativo)
            ' Date and time are written as the strings stored in the record, with no formatting
            ' here, so they must already be in their final form.
            .WriteElementString("cbc:IssueDate", NotaDebitoBE.FecEmisionNotaDebito)
            .WriteElementString("cbc:IssueTime", NotaDebitoBE.HoraEmisionNotaDebito)
            ' The legend code goes into languageLocaleID and its text goes into the element body.
            .WriteStartElement("cbc:Note")
            .WriteAttributeString("languageLocaleID", NotaDebitoBE.CodLeyendaNotaDebito)
            .WriteString(NotaDebitoBE.DesLeyendaNotaDebito)
            .WriteEndElement()
            .WriteStartElement("cbc:DocumentCurrencyCode")
            .WriteAttributeString("listID", "ISO 4217 Alpha")
            .WriteAttributeString("listName", "Currency")
            .WriteAttributeString("listAgencyName", "United Nations Economic Commission for Europe")
            .WriteString(NotaDebitoBE.CodMonedaNotaDebito)
            .WriteEndElement()
            ' ReferenceID and the BillingReference ID both carry NroComprobanteReferencia, so the
            ' referenced document is named twice. The description goes in CDATA, so markup
            ' characters in it need no escaping.
            .WriteStartElement("cac:DiscrepancyResponse")
            .WriteElementString("cbc:ReferenceID", NotaDebitoBE.NroComprobanteReferencia)
            .WriteElementString("cbc:ResponseCode", NotaDebitoBE.CodTipoNotaDebito)
            .WriteStartElement("cbc:Description")
            .WriteCData(NotaDebitoBE.DesTipoNotaDebito)
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:BillingReference")
            .WriteStartElement("cac:InvoiceDocumentReference")
            .WriteElementString("cbc:ID", NotaDebitoBE.NroComprobanteReferencia)
            .WriteElementString("cbc:DocumentTypeCode", NotaDebitoBE.CodTipoComprobanteReferencia)
            .WriteEndElement()
            .WriteEndElement()
            ' Optional references are written only when their number is non-empty. In Visual Basic
            ' a Nothing string also equals "", so a missing value is skipped as well.
            If NotaDebitoBE.SerieNroGuiaReferencia <> "" Then
                .WriteStartElement("cac:DespatchDocumentReference")
                .WriteElementString("cbc:ID", NotaDebitoBE.SerieNroGuiaReferencia)
                .WriteElementString("cbc:DocumentTypeCode", NotaDebitoBE.CodGuiaReferencia)
                .WriteEndElement()
            End If
            If NotaDebitoBE.SerieNroDocumentoAdicional <> "" Then
                .WriteStartElement("cac:AdditionalDocumentReference")
                .WriteElementString("cbc:ID", NotaDebitoBE.SerieNroDocumentoAdicional)
                .WriteElementString("cbc:DocumentTypeCode", NotaDebitoBE.CodTipoDocumentoAdicional)
                .WriteEndElement()
            End If
            ' The signature ID and URI are fixed literals, not values from the record, and the
            ' signatory is the emitter.
            .WriteStartElement("cac:Signature")
            .WriteElementString("cbc:ID", "IDSignSP")
            .WriteStartElement("cac:SignatoryParty")
            .WriteStartElement("cac:PartyIdentification")
            .WriteElementString("cbc:ID", EmisorBE.NumeroRUC)
            .WriteEndElement()
            .WriteStartElement("cac:PartyName")
            .WriteStartElement("cbc:Name")
            .WriteCData(EmisorBE.RazonSocial)
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:DigitalSignatureAttachment")
            .WriteStartElement("cac:ExternalReference")
            .WriteElementString("cbc:URI", "#SignatureSP")
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()

            ' The supplier block repeats the emitter RUC in three places and its business name, in
            ' CDATA, in three. Every WriteEndElement below is unnamed, so the number of closes
            ' must match the opens exactly.
            .WriteStartElement("cac:AccountingSupplierParty")
            .WriteStartElement("cac:Party")
            .WriteStartElement("cac:PartyIdentification")
            .WriteStartElement("cbc:ID")
            .WriteAttributeString("schemeID", "6")
            .WriteAttributeString("schemeName", "Documento de Identidad")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteString(EmisorBE.NumeroRUC)
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyName")
            .WriteStartElement("cbc:Name")
            .WriteCData(EmisorBE.RazonSocial)
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyTaxScheme")
            .WriteStartElement("cbc:RegistrationName")
            .WriteCData(EmisorBE.RazonSocial)
            .WriteEndElement()
            .WriteStartElement("cbc:CompanyID")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeName", "SUNAT:Identificador de Documento de Identidad")
            .WriteAttributeString("schemeID", "6")
            .WriteString(EmisorBE.NumeroRUC)
            .WriteEndElement()
            .WriteStartElement("cac:RegistrationAddress")
            .WriteElementString("cbc:AddressTypeCode", "0001")
            .WriteEndElement()
            .WriteStartElement("cac:TaxScheme")
            .WriteStartElement("cbc:ID")
            .WriteAttributeString("schemeID", "6")
            .WriteAttributeString("schemeName", "SUNAT:Identificador de Documento de Identidad")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteString(EmisorBE.NumeroRUC)
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyLegalEntity")
            .WriteStartElement("cbc:RegistrationName")
            .WriteCData(EmisorBE.RazonSocial)
            .WriteEndElement()
            .WriteStartElement("cac:RegistrationAddress")
            .WriteStartElement("cbc:ID")
            .WriteAttributeString("schemeName", "Ubigeos")
            .WriteAttributeString("schemeAgencyName", "PE:INEI")
            .WriteString(EmisorBE.CodigoUbigeo)
            .WriteEndElement()
            .WriteStartElement("cbc:AddressTypeCode")
            .WriteAttributeString("listName", "Establecimientos anexos")
            .WriteAttributeString("listAgencyName", "PE:SUNAT")
            .WriteString("0000")
            .WriteEndElement()
            .WriteElementString("cbc:CityName", EmisorBE.NombreDepartamento)
            .WriteElementString("cbc:CountrySubentity", EmisorBE.NombreProvincia)
            .WriteElementString("cbc:District", EmisorBE.NombreDistrito)
            .WriteStartElement("cac:AddressLine")
            .WriteElementString("cbc:Line", EmisorBE.NombreDireccion)
            .WriteEndElement()
            .WriteStartElement("cac:Country")
            .WriteStartElement("cbc:IdentificationCode")
            .WriteAttributeString("listID", "ISO 3166-1")
            .WriteAttributeString("listName", "Country")
            .WriteAttributeString("listAgencyName", "United Nations Economic Commission for Europe")
            .WriteString("PE")
            .WriteEndElement()
            .WriteEndElement()

            ' These four unnamed closes end RegistrationAddress, PartyLegalEntity, Party and
            ' AccountingSupplierParty, in that order.
            .WriteEndElement()

            .WriteEndElement()

            .WriteEndElement()
            .WriteEndElement()

            .WriteStartElement("cac:AccountingCustomerParty")
            .WriteStartElement("cac:Party")
            .WriteStartElement("cac:PartyIdentification")
            .WriteStartElement("cbc:ID")
            ' Only here is a code of "-" replaced by "0"; the CompanyID below writes the code
            ' unchanged. IIf evaluates both branches and returns Object, which is converted to
            ' String for the attribute.
            .WriteAttributeString("schemeID", IIf(NotaDebitoBE.CodTipoDocIdentidadAdquiriente = "-", "0", NotaDebitoBE.CodTipoDocIdentidadAdquiriente))
            .WriteAttributeString("schemeName", "Documento de Identidad")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteString(NotaDebitoBE.NumDocIdentidadAdquiriente)
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyName")
            .WriteStartElement("cbc:Name")
            .WriteCData(NotaDebitoBE.RazonSocialAdquiriente)
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyTaxScheme")
            .WriteStartElement("cbc:RegistrationName")
            .WriteCData(NotaDebitoBE.RazonSocialAdquiriente)
            .WriteEndElement()
            .WriteStartElement("cbc:CompanyID")
            .WriteAttributeString("schemeID", NotaDebitoBE.CodTipoDocIdentidadAdquiriente)
            .WriteAttributeString("schemeName", "SUNAT:Identificador de Documento de Identidad")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteString(NotaDebitoBE.NumDocIdentidadAdquiriente)
            .WriteEndElement()
            .WriteStartElement("cac:TaxScheme")
            .WriteStartElement("cbc:ID")
            .WriteAttributeString("schemeID", "6")
            .WriteAttributeString("schemeName", "SUNAT:Identificador de Documento de Identidad")
            .WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            .WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            .WriteString(EmisorBE.NumeroRUC)
            .WriteEndElement()
            .WriteEndElement()
            .WriteEndElement()
            .WriteStartElement("cac:PartyLegalEntity")
            .WriteStartElement("cbc:RegistrationName")
            .WriteCData(NotaDebitoBE.RazonSocialAdquiriente)
            .WriteEndElement()
            .WriteStartElement("cac:RegistrationAddress")
            ' This ID gets attributes but no text, so it is written as an empty element.
            .WriteStartElement("cbc:ID")
            .WriteAttributeString("schemeName", "Ubigeos")
            .WriteAttributeString("schemeAgencyName", "PE:INEI")
            .WriteEndElement()
            .WriteStartElement("cac:AddressLine")
            .WriteElementString("cbc:Line", NotaDebitoBE.DireccionAdquiriente)
            .WriteEndElement()
            .WriteStartElement("cac:Country")
            .WriteStartElement("cbc:IdentificationCode")
            .WriteAttributeString("listID", "ISO 3166-1")
            .WriteAttributeString("listAgencyName", "United Nations Economic Commission for Europe")
            .WriteAttributeString("listName", "Country")
            .WriteString("PE")
            .WriteEndElement()
            .WriteEndElement()

            ' These unnamed closes end RegistrationAddress, PartyLegalEntity, Party and
            ' AccountingCustomerParty.
            .WriteEndElement()

            .WriteEndElement()

            .WriteEndElement()
            .WriteEndElement()

            ' This writes through the same writer, so its output lands exactly here, between
            ' the customer party and RequestedMonetaryTotal. UBL schemas fix element order, so
            ' moving this call changes whether the document is valid.
            DocXML.CreateTaxTotalNotaDebito(writer, EmisorBE, NotaDebitoBE)

            ' Differences are computed in Double and rounded to two places, and Math.Round with no
            ' mode rounds halves to even. Single values are parsed as Decimal. Every amount is
            ' printed with InvariantCulture and "0.00", so the output has a dot and two decimals
            ' whatever the thread culture.
            .WriteStartElement("cac:RequestedMonetaryTotal")
            .WriteStartElement("cbc:LineExtensionAmount")
            .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
            ' LineExtensionAmount is taxed sales minus discounts: 100.00 and 5.00 give "95.00".
            .WriteString(Math.Round(Double.Parse(NotaDebitoBE.TotalVentasGravadas) - Double.Parse(NotaDebitoBE.TotalDescuentos), 2).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            .WriteEndElement()
            .WriteStartElement("cbc:TaxInclusiveAmount")
            .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
            ' TaxInclusiveAmount is the note total minus other charges: 118.00 and 3.00 give
            ' "115.00". PayableAmount below keeps the full total, so the two differ by exactly the
            ' other charges.
            .WriteString(Math.Round(Double.Parse(NotaDebitoBE.ImporteTotalNotaDebito) - Double.Parse(NotaDebitoBE.TotalOtrosCargos), 2).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            .WriteEndElement()
            .WriteStartElement("cbc:AllowanceTotalAmount")
            .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
            ' An empty or non-numeric string makes Decimal.Parse throw FormatException. The method
            ' then exits before SaveRutaArchivoXML runs, so the database record is not updated.
            .WriteString(Decimal.Parse(NotaDebitoBE.TotalDescuentos).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            .WriteEndElement()
            .WriteStartElement("cbc:ChargeTotalAmount")
            .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
            .WriteString(Decimal.Parse(NotaDebitoBE.TotalOtrosCargos).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            .WriteEndElement()
            .WriteStartElement("cbc:PayableAmount")
            .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
            .WriteString(Decimal.Parse(NotaDebitoBE.ImporteTotalNotaDebito).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
            .WriteEndElement()
            .WriteEndElement()
            ' Lines are numbered 1, 2, 3 and so on in the order of Detalle, whatever each item's
            ' NumOrdenItem is. GetByID assigns Detalle only when the header query returned rows.
            Dim IdDebitLine As Integer = 0
            For Each Item As NotaDebitoItem In NotaDebitoBE.Detalle
                .WriteStartElement("cac:DebitNoteLine")
                IdDebitLine = IdDebitLine + 1
                .WriteElementString("cbc:ID", IdDebitLine)
                .WriteStartElement("cbc:DebitedQuantity")
                .WriteAttributeString("unitCode", Item.CodUnidadMedida)
                .WriteAttributeString("unitCodeListID", "UN/ECE rec 20")
                .WriteAttributeString("unitCodeListAgencyName", "United Nations Economic Commission for Europe")
                ' Like the amounts, the quantity has two decimals and no group separator, so
                ' 1234.5 is written "1234.50".
                .WriteString(Decimal.Parse(Item.Cantidad).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteStartElement("cbc:LineExtensionAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                .WriteString(Decimal.Parse(Item.TotalValor).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteStartElement("cac:PricingReference")
                .WriteStartElement("cac:AlternativeConditionPrice")
                .WriteStartElement("cbc:PriceAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                .WriteString(Decimal.Parse(Item.PrecioUnitario).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteStartElement("cbc:PriceTypeCode")
                .WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo16")
                .WriteAttributeString("listName", "Tipo de Precio")
                .WriteAttributeString("listAgencyName", "PE:SUNAT")
                .WriteString(Item.TipoPrecio)
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteStartElement("cac:TaxTotal")
                .WriteStartElement("cbc:TaxAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                ' Line tax is IGV plus ISC: 18.00 and 2.50 give "20.50". That sum is written both
                ' as the line TaxTotal amount and as its single TaxSubtotal amount, whose taxable
                ' base is TotalValor.
                Dim TotalImpuestos As Decimal
                TotalImpuestos = Decimal.Add(Decimal.Parse(Item.TotalIgv), Decimal.Parse(Item.TotalIsc))
                .WriteString(TotalImpuestos.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteStartElement("cac:TaxSubtotal")
                .WriteStartElement("cbc:TaxableAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                .WriteString(Decimal.Parse(Item.TotalValor).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteStartElement("cbc:TaxAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                .WriteString(TotalImpuestos.ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                ' The category code is the fixed "S" for every line. The percent is the header's
                ' stored string, written unformatted, and the exemption reason is the item's
                ' affectation code.
                .WriteStartElement("cac:TaxCategory")
                .WriteStartElement("cbc:ID")
                .WriteAttributeString("schemeID", "UN/ECE 5305")
                .WriteAttributeString("schemeName", "Codigo de tributos")
                .WriteAttributeString("schemeAgencyName", "United Nations Economic Commission for Europe")
                .WriteString("S")
                .WriteEndElement()
                .WriteElementString("cbc:Percent", NotaDebitoBE.PorcIgvNotaDebito)
                .WriteStartElement("cbc:TaxExemptionReasonCode")
                .WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo07")
                .WriteAttributeString("listName", "Afectacion del IGV")
                .WriteAttributeString("listAgencyName", "PE:SUNAT")
                .WriteString(Item.TipoAfectacion)
                .WriteEndElement()
                .WriteStartElement("cac:TaxScheme")
                .WriteStartElement("cbc:ID")
                .WriteAttributeString("schemeAgencyID", "United Nations Economic Commission for Europe")
                .WriteAttributeString("schemeID", "UN/ECE 5153")
                .WriteAttributeString("schemeName", "Codigo de tributos")
                .WriteString(Item.CodTributoIgv)
                .WriteEndElement()
                .WriteElementString("cbc:Name", Item.NomTributoIgv)
                .WriteElementString("cbc:TaxTypeCode", Item.CodTributoInternacionalIgv)
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()
                .WriteEndElement()

                .WriteStartElement("cac:Item")
                .WriteStartElement("cbc:Description")
                .WriteCData(Item.Descripcion)
                .WriteEndElement()
                .WriteStartElement("cac:SellersItemIdentification")
                .WriteElementString("cbc:ID", Item.CodProducto)
                .WriteEndElement()
                .WriteEndElement()

                ' The line Price uses ValorUnitario, while PricingReference above uses
                ' PrecioUnitario with the item's price type, so the two amounts can differ.
                .WriteStartElement("cac:Price")
                .WriteStartElement("cbc:PriceAmount")
                .WriteAttributeString("currencyID", NotaDebitoBE.CodMonedaNotaDebito)
                .WriteString(Decimal.Parse(Item.ValorUnitario).ToString("0.00", System.Globalization.CultureInfo.InvariantCulture))
                .WriteEndElement()
                .WriteEndElement()
                ' Closes DebitNoteLine. Earlier closes end AlternativeConditionPrice and then
                ' PricingReference, and TaxScheme, TaxCategory, TaxSubtotal and then TaxTotal.
                .WriteEndElement()
            Next
            ' WriteEndDocument closes any element still open, and Close flushes the file to disk
            ' so the rereading below sees all of its content.
            .WriteEndDocument()
            .Close()
            .Dispose()
        End With
        End Using

        ' The file is read and rewritten in the same encoding to uppercase the encoding name the
        ' writer put in the declaration. Replace acts on the whole text, so the same lowercase
        ' string inside any value is changed too.
        Dim archivoXML As String = File.ReadAllText(RutaCarpetaXML & VarNombreArchivo & VarExtensionArchivo, Encoding.GetEncoding("ISO-8859-1"))
        archivoXML = archivoXML.Replace("iso-8859-1", "ISO-8859-1")
        File.WriteAllText(RutaCarpetaXML & VarNombreArchivo & VarExtensionArchivo, archivoXML, Encoding.GetEncoding("ISO-8859-1"))

        ' The full file path, not just the folder, is stored, and the state is reset to
        ' PendienteEnvio before signing.
        SaveRutaArchivoXML(IdNotaDebito, RutaCarpetaXML & VarNombreArchivo & VarExtensionArchivo)

        ' Signing receives the emitter, the path of the file just rewritten and the fixed code
        ' "08".
        Dim FirmaXMLDAO As New FirmaXMLDAO
        FirmaXMLDAO.Create(EmisorBE, RutaCarpetaXML & VarNombreArchivo & VarExtensionArchivo, "08")
    End Sub

    ''' <summary>
    ''' Zip XML File
    ''' </summary>
    ''' <param name="IDNotaDebito">ID del Nota de Debito</param>
    Public Function ZipXML(ByVal IDNotaDebito As Integer) As String
        ' Packs the note's XML into a zip beside it with the same base name: ...\a.xml becomes
        ' ...\a.zip, replaced if it already exists, with one entry named a.xml that holds the
        ' file's bytes. The path comes from the stored record, so CreateFileXMLV21 must have saved
        ' it first. Returns the zip path.
        Dim ArchivoZip As String
        ' Reloads emitter row 1 into the shared field.
        EmisorBE = EmisorDAO.GetByID(1)

        NotaDebitoBE = GetByID(IDNotaDebito)
        ArchivoZip = Path.ChangeExtension(NotaDebitoBE.RutaComprobanteXML, "zip")
        Using fs = New FileStream(ArchivoZip, FileMode.Create)
            Using archive = New ZipArchive(fs, ZipArchiveMode.Create)
                Dim entry = archive.CreateEntry(Path.GetFileName(NotaDebitoBE.RutaComprobanteXML))
                ' The entry stream is closed before the archive is disposed. The archive writes
                ' its directory when the outer Using ends.
                Dim writer = New BinaryWriter(entry.Open())
                writer.Write(My.Computer.FileSystem.ReadAllBytes(NotaDebitoBE.RutaComprobanteXML))
                writer.Flush()
                writer.Close()
            End Using
        End Using

        Return ArchivoZip
    End Function

    ''' <summary>
    ''' Descomprimir XML File
    ''' </summary>
    ''' <param name="NombreArchivo">Ruta del Archivo ZIP</param>
    Public Function UnZipXML(ByVal NombreArchivo As String) As Boolean
        ' Extracts every entry whose name ends in .xml, in any letter case, into the folder that
        ' holds the zip, overwriting files of the same name. Other entries are ignored. Returns
        ' True when at least one file was extracted, and False for a zip with no usable .xml
        ' entry.
        Dim unzip As Boolean = False
        Dim CarpetaDestino As String = Path.GetDirectoryName(NombreArchivo)
        ' A bare file name has an empty directory, so extraction then falls back to the current
        ' directory.
        Dim CarpetaBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(CarpetaDestino), ".", CarpetaDestino))
        ' The trailing separator keeps the prefix check exact. Against base C:\cpe\, an entry that
        ' resolves to C:\cpe2\x.xml fails the check; against C:\cpe it would pass.
        If Not CarpetaBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            CarpetaBase = CarpetaBase & Path.DirectorySeparatorChar
        End If
        Using archive As ZipArchive = ZipFile.OpenRead(NombreArchivo)
            For Each entry As ZipArchiveEntry In archive.Entries
                If entry.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    ' Combine followed by GetFullPath resolves ".." parts, so an entry named
                    ' ..\x.xml lands outside the base and the check below skips it. ExtractToFile
                    ' creates no folders, so an entry inside a subfolder that does not exist
                    ' throws.
                    Dim RutaDestino As String = Path.GetFullPath(Path.Combine(CarpetaBase, entry.FullName))
                    If Not RutaDestino.StartsWith(CarpetaBase, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    entry.ExtractToFile(RutaDestino, True)
                    unzip = True
                End If
            Next
        End Using
        Return unzip
    End Function

    ''' <summary>
    ''' Obtener Nota de Debito Electronica
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito</param>
    Public Function GetByID(Optional ByVal IdNotaDebito As Integer = 0) As NotaDebitoBE
        ' Reads one note through a procedure that returns two result sets: the header, then its
        ' lines. If there is no row, it returns a fresh NotaDebitoBE with nothing read into it. If
        ' there are several header rows, each overwrites the previous one, so the last row wins.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim sqlCmd As New SqlCommand
        Dim sqlReader As SqlDataReader = Nothing
        Dim BE As New NotaDebitoBE
        Dim Lista As New List(Of NotaDebitoItem)

        ' 0 means the IDNotaDebito property is used, so GetByID() with no argument loads the note
        ' set there.
        If IdNotaDebito = 0 Then
            IdNotaDebito = Me.IDNotaDebito
        End If

        sqlCmd.Connection = cn
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "miratix_nota_debito_get_id"
        sqlCmd.Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito

        Try
            cn.Open()
            sqlReader = sqlCmd.ExecuteReader

            If sqlReader.HasRows Then
                Do While sqlReader.Read
                    ' Most amounts and codes are kept as strings here and are parsed only when
                    ' CreateFileXMLV21 writes them.
                    BE.IdNotaDebito = sqlReader.ReadNullAsNumeric("IdNotaDebito")
                    BE.FecEmisionNotaDebito = sqlReader.ReadNullAsEmptyString("FecEmisionNotaDebito")
                    BE.HoraEmisionNotaDebito = sqlReader.ReadNullAsEmptyString("HoraEmisionNotaDebito")
                    BE.CodTipoDocumentoSunat = sqlReader.ReadNullAsEmptyString("CodTipoDocumentoSunat")
                    BE.NumCorrelativo = sqlReader.ReadNullAsEmptyString("NumCorrelativo")
                    BE.CodMonedaNotaDebito = sqlReader.ReadNullAsEmptyString("CodMonedaNotaDebito")
                    BE.CodTipoNotaDebito = sqlReader.ReadNullAsEmptyString("CodTipoNotaDebito")
                    BE.DesTipoNotaDebito = sqlReader.ReadNullAsEmptyString("DesTipoNotaDebito")
                    BE.DesMotivoNotaDebito = sqlReader.ReadNullAsEmptyString("DesMotivoNotaDebito")
                    BE.CodTipoComprobanteReferencia = sqlReader.ReadNullAsEmptyString("CodTipoComprobanteReferencia")
                    BE.NroComprobanteReferencia = sqlReader.ReadNullAsEmptyString("NroComprobanteReferencia")
                    BE.CodGuiaReferencia = sqlReader.ReadNullAsEmptyString("CodGuiaReferencia")
                    BE.SerieNroGuiaReferencia = sqlReader.ReadNullAsEmptyString("SerieNroGuiaReferencia")
                    BE.CodTipoDocumentoAdicional = sqlReader.ReadNullAsEmptyString("CodTipoDocumentoAdicional")
                    BE.SerieNroDocumentoAdicional = sqlReader.ReadNullAsEmptyString("SerieNroDocumentoAdicional")
                    BE.CodTipoDocIdentidadAdquiriente = sqlReader.ReadNullAsEmptyString("CodTipoDocIdentidadAdquiriente")
                    BE.NumDocIdentidadAdquiriente = sqlReader.ReadNullAsEmptyString("NumDocIdentidadAdquiriente")
                    BE.RazonSocialAdquiriente = sqlReader.ReadNullAsEmptyString("RazonSocialAdquiriente")
                    BE.EmailAdquiriente = sqlReader.ReadNullAsEmptyString("EmailAdquiriente")
                    BE.DireccionAdquiriente = sqlReader.ReadNullAsEmptyString("DireccionAdquiriente")
                    BE.CodVentasGravadas = sqlReader.ReadNullAsEmptyString("CodVentasGravadas")
                    BE.TotalVentasGravadas = sqlReader.ReadNullAsEmptyString("TotalVentasGravadas")
                    BE.CodVentasInafectas = sqlReader.ReadNullAsEmptyString("CodVentasInafectas")
                    BE.TotalVentasInafectas = sqlReader.ReadNullAsEmptyString("TotalVentasInafectas")
                    BE.CodVentasExoneradas = sqlReader.ReadNullAsEmptyString("CodVentasExoneradas")
                    BE.TotalVentasExoneradas = sqlReader.ReadNullAsEmptyString("TotalVentasExoneradas")
                    BE.TotalIgvNotaDebito = sqlReader.ReadNullAsEmptyString("TotalIgvNotaDebito")
                    BE.CodTributoIgv = sqlReader.ReadNullAsEmptyString("CodTributoIgv")
                    BE.CodTributoInternacionalIgv = sqlReader.ReadNullAsEmptyString("CodTributoInternacionalIgv")
                    BE.NomTributoIgv = sqlReader.ReadNullAsEmptyString("NomTributoIgv")
                    BE.TotalIsc = sqlReader.ReadNullAsEmptyString("TotalIsc")
                    BE.CodTributoIsc = sqlReader.ReadNullAsEmptyString("CodTributoIsc")
                    BE.CodTributoInternacionalIsc = sqlReader.ReadNullAsEmptyString("CodTributoInternacionalIsc")
                    BE.NomTributoIsc = sqlReader.ReadNullAsEmptyString("NomTributoIsc")
                    BE.TotalOtrosTributos = sqlReader.ReadNullAsEmptyString("TotalOtrosTributos")
                    BE.CodOtrosTributos = sqlReader.ReadNullAsEmptyString("CodOtrosTributos")
                    BE.CodInternacionalOtrosTributos = sqlReader.ReadNullAsEmptyString("CodInternacionalOtrosTributos")
                    BE.NomOtrosTributos = sqlReader.ReadNullAsEmptyString("NomOtrosTributos")
                    BE.TotalOtrosCargos = sqlReader.ReadNullAsEmptyString("TotalOtrosCargos")
                    BE.CodTotalDescuentos = sqlReader.ReadNullAsEmptyString("CodTotalDescuentos")
                    BE.TotalDescuentos = sqlReader.ReadNullAsEmptyString("TotalDescuentos")
                    BE.ImporteTotalNotaDebito = sqlReader.ReadNullAsEmptyString("ImporteTotalNotaDebito")
                    BE.PorcIgvNotaDebito = sqlReader.ReadNullAsEmptyString("PorcIgvNotaDebito")
                    BE.CodLeyendaNotaDebito = sqlReader.ReadNullAsEmptyString("CodLeyendaNotaDebito")
                    BE.DesLeyendaNotaDebito = sqlReader.ReadNullAsEmptyString("DesLeyendaNotaDebito")
                    BE.VersionUbl = sqlReader.ReadNullAsEmptyString("VersionUbl")
                    BE.VersionDoc = sqlReader.ReadNullAsEmptyString("VersionDoc")
                    BE.CodigoRespuesta = sqlReader.ReadNullAsEmptyString("CodigoRespuesta")
                    BE.Observacion = sqlReader.ReadNullAsEmptyString("Observacion")
                    BE.Estado = sqlReader.ReadNullAsNumeric("Estado")
                    BE.EstadoNotaDebito = sqlReader.ReadNullAsNumeric("EstadoNotaDebito")
                    BE.EstadoWeb = sqlReader.ReadNullAsNumeric("EstadoWeb")
                    BE.ValorFirma = sqlReader.ReadNullAsEmptyString("DigestValue")
                    BE.RutaComprobanteXML = sqlReader.ReadNullAsEmptyString("ArchivoXml")
                    BE.RutaRespuestaSunatXML = sqlReader.ReadNullAsEmptyString("RutaRespuestaSunatXml")
                    BE.Maquina = sqlReader.ReadNullAsEmptyString("Maquina")
                    BE.IdUsuario = sqlReader.ReadNullAsNumeric("IdUsuario")
                    With BE
                        .FechaHoraSistemaExterno = sqlReader.ReadNullAsEmptyDate("FechaHoraSistemaExterno")
                        .FechaHoraSunat = sqlReader.ReadNullAsEmptyDate("FechaHoraSunat")
                        .FechaHoraWeb = sqlReader.ReadNullAsEmptyDate("FechaHoraWeb")
                        .FechaRegistro = sqlReader.ReadNullAsEmptyDate("FechaRegistro")
                        ' The zip and pdf paths are derived from the stored XML path by swapping
                        ' its extension. RutaRespuestaSunatZIP gets the same value as
                        ' RutaComprobanteZIP.
                        .RutaComprobanteZIP = Path.ChangeExtension(sqlReader.ReadNullAsEmptyString("ArchivoXml"), "zip")
                        .RutaComprobantePDF = Path.ChangeExtension(sqlReader.ReadNullAsEmptyString("ArchivoXml"), "pdf")
                        .RutaRespuestaSunatZIP = Path.ChangeExtension(sqlReader.ReadNullAsEmptyString("ArchivoXml"), "zip")
                        ' Serie and number are cut by position, skipping the character at index 4:
                        ' "F001-00000123" gives serie "F001" and number 123. A correlative shorter
                        ' than 13 characters makes Substring throw, and non-digits in the last
                        ' eight make Convert.ToInt32 throw.
                        .SerieComprobante = sqlReader.ReadNullAsEmptyString("NumCorrelativo").Substring(0, 4)
                        .NumeroComprobante = Convert.ToInt32(sqlReader.ReadNullAsEmptyString("NumCorrelativo").Substring(5, 8))
                        .CodTipoTributo_C05 = sqlReader.ReadNullAsEmptyString("CodTipoTributo_C05")
                    End With
                Loop

                ' Moves to the line result set. Lines are added in the order the procedure returns
                ' them, and Detalle is set even when there are none.
                sqlReader.NextResult()
                If sqlReader.HasRows Then
                    Do While sqlReader.Read
                        Dim det As New NotaDebitoItem
                        det.IdNotaDebitoDetalle = sqlReader.ReadNullAsNumeric("IdNotaDebitoDetalle")
                        det.IdNotaDebito = sqlReader.ReadNullAsNumeric("IdNotaDebito")
                        det.NumOrdenItem = sqlReader.ReadNullAsEmptyString("NumOrdenItem")
                        det.CodUnidadMedida = sqlReader.ReadNullAsEmptyString("CodUnidadMedida")
                        det.Cantidad = sqlReader.ReadNullAsEmptyString("Cantidad")
                        det.CodProducto = sqlReader.ReadNullAsEmptyString("CodProducto")
                        det.Descripcion = sqlReader.ReadNullAsEmptyString("Descripcion")
                        det.TipoPrecio = sqlReader.ReadNullAsEmptyString("TipoPrecio")
                        det.ValorUnitario = sqlReader.ReadNullAsEmptyString("ValorUnitario")
                        det.PrecioUnitario = sqlReader.ReadNullAsEmptyString("PrecioUnitario")
                        det.TipoAfectacion = sqlReader.ReadNullAsEmptyString("TipoAfectacion")
                        det.CodTributoIgv = sqlReader.ReadNullAsEmptyString("CodTributoIgv")
                        det.CodTributoInternacionalIgv = sqlReader.ReadNullAsEmptyString("CodTributoInternacionalIgv")
                        det.NomTributoIgv = sqlReader.ReadNullAsEmptyString("NomTributoIgv")
                        det.ValorIgv = sqlReader.ReadNullAsEmptyString("ValorIgv")
                        det.TotalIgv = sqlReader.ReadNullAsEmptyString("TotalIgv")
                        det.CodTributoIsc = sqlReader.ReadNullAsEmptyString("CodTributoIsc")
                        det.CodTributoInternacionalIsc = sqlReader.ReadNullAsEmptyString("CodTributoInternacionalIsc")
                        det.NomTributoIsc = sqlReader.ReadNullAsEmptyString("NomTributoIsc")
                        det.TipoSistemaIsc = sqlReader.ReadNullAsEmptyString("TipoSistemaIsc")
                        det.ValorIsc = sqlReader.ReadNullAsEmptyString("ValorIsc")
                        det.TotalIsc = sqlReader.ReadNullAsEmptyString("TotalIsc")
                        det.TotalValor = sqlReader.ReadNullAsEmptyString("TotalValor")
                        det.TotalPrecio = sqlReader.ReadNullAsEmptyString("TotalPrecio")
                        det.PrecioReferencialProducto = sqlReader.ReadNullAsEmptyString("PrecioReferencialProducto")
                        Lista.Add(det)
                    Loop
                End If
                BE.Detalle = Lista
            End If

        Catch ex As Exception
            ' The new Exception keeps only the message, so callers lose the original type, such as
            ' SqlException, and its stack.
            Throw New Exception(ex.Message)
        Finally
            ' The connection is closed here whether or not the read succeeded.
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return BE
    End Function

    ''' <summary>
    ''' Obtener Nota de Debito Electronica
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito</param>
    Public Function GetByIDXML(ByVal IdNotaDebito As Integer) As String
        ' Returns the note as XML produced by the procedure and read through ExecuteXmlReader. The
        ' first Read positions the reader on the first node, and Load consumes it from there. A
        ' version declaration with no encoding is put in front of the InnerXml text.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim sqlCmd As New SqlCommand
        Dim sqlReaderXml As XmlReader = Nothing
        Dim xmlDoc As New XmlDocument
        Dim resultado As String = String.Empty

        sqlCmd.Connection = cn
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "miratix_nota_debito_get_id_xml"
        sqlCmd.Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito

        Try
            cn.Open()
            sqlReaderXml = sqlCmd.ExecuteXmlReader()
            sqlReaderXml.Read()
            xmlDoc.Load(sqlReaderXml)
            resultado = xmlDoc.InnerXml
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return "<?xml version=""1.0""?>" & resultado
    End Function

    ''' <summary>
    ''' Lista de Nota de Debito Electronica
    ''' </summary>
    Public Function GetByAll(ByVal FechaInicial As Date, ByVal FechaFinal As Date) As DataTable

        ' Returns the rows the procedure gives for the range, loaded into a DataTable. Both bounds
        ' are sent as SQL date, so any time of day on the arguments is dropped; the procedure
        ' decides whether the last day is included.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim sqlCmd As New SqlCommand
        Dim sqlReader As SqlDataReader = Nothing
        Dim dt As New DataTable
        sqlCmd.Connection = cn
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "miratix_nota_debito_get_all"
        With sqlCmd
            .Parameters.Add("@FechaInicial", SqlDbType.Date).Value = FechaInicial
            .Parameters.Add("@FechaFinal", SqlDbType.Date).Value = FechaFinal
        End With
        Try
            cn.Open()
            sqlReader = sqlCmd.ExecuteReader
            dt.Load(sqlReader)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Actualizar Ruta XML
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito Electronica</param>
    Public Function SaveRutaArchivoXML(ByVal IdNotaDebito As Integer, ByVal RutaCarpetaXML As String) As Boolean
        ' Stores the XML path passed in and resets the SUNAT state to PendienteEnvio;
        ' CreateFileXMLV21 passes the full file path here. True means at least one row was
        ' affected. If the procedure sets NOCOUNT ON, ExecuteNonQuery returns -1 and this returns
        ' False.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        Dim success As Boolean = False
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_upd_ruta"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito
            ' A VarChar parameter of size 500 sends at most 500 characters, so a longer path is
            ' cut off rather than rejected.
            .Parameters.Add("@RutaArchivoXml", SqlDbType.VarChar, 500).Value = RutaCarpetaXML
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.PendienteEnvio
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Ruta CDR XML
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito Electronica</param>
    Public Function SaveRutaArchivoCdrXML(ByVal IdNotaDebito As Integer, ByVal RutaCarpetaCdrXML As String) As Boolean
        ' Stores the path of the extracted response XML and moves the state to EnProceso. The
        ' accepted or rejected state is written afterwards by SaveConstanciaRecepcionXML. The
        ' result follows the same row-count rule as SaveRutaArchivoXML.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        Dim success As Boolean = False
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_upd_ruta_cdr"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito
            .Parameters.Add("@RutaArchivoCdrXml", SqlDbType.VarChar, 500).Value = RutaCarpetaCdrXML
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.EnProceso
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Valor Firma
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito Electronica</param>
    Public Function SaveValorFirma(ByVal IdNotaDebito As Integer, ByVal ValorFirma As String) As Boolean
        ' Stores the signature value passed in through its own procedure. The value is sent as
        ' VarChar of up to 500 characters, and anything longer is cut at that size.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        Dim success As Boolean = False
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_upd_firma"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito
            .Parameters.Add("@ValorFirma", SqlDbType.VarChar, 500).Value = ValorFirma
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Constancia de Recepcion en formato ZIP
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito Electronica</param>
    Public Function SaveConstanciaRecepcionZIP(ByVal IdNotaDebito As Integer, ByVal ContenidoArchivoZIP As Byte()) As Boolean
        ' Handles a response zip in a fixed order: write the bytes next to the note's XML, extract
        ' them, store the extracted path, then parse it to set the final state. Each step needs
        ' the file or database value left by the step before it. Any failure stops the remaining
        ' steps and is rethrown with a Spanish prefix and the original message.
        Dim success As Boolean = False
        Dim FileZIP As String = String.Empty
        Try
            NotaDebitoBE = GetByID(IdNotaDebito)

            'Escribo el archivo ZIP
            FileZIP = Path.GetFileNameWithoutExtension(NotaDebitoBE.RutaComprobanteXML)
            FileZIP = "R-" & Path.ChangeExtension(FileZIP, ".zip")
            FileZIP = Path.GetDirectoryName(NotaDebitoBE.RutaComprobanteXML) & "\" & FileZIP
            ' The bytes overwrite any file of that name. The response path stored next is this zip
            ' path with .xml, so it names a real file only when the zip holds an entry of that
            ' name.
            File.WriteAllBytes(FileZIP, ContenidoArchivoZIP)

            'Descomprimir ZIP
            UnZipXML(FileZIP)

            'Actualizar Base de Datos
            SaveRutaArchivoCdrXML(IdNotaDebito, Path.ChangeExtension(FileZIP, ".xml"))

            'Actualizar Base de Datos
            SaveConstanciaRecepcionXML(IdNotaDebito)

            ' True is reached only if every step ran without throwing. The Boolean results of the
            ' inner calls do not affect it.
            success = True
        Catch ex As Exception
            Throw New Exception("No se guardo el archivo de respuesta de la SUNAT. " & ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Constancia de Recepcion en formato XML
    ''' </summary>
    ''' <param name="IdNotaDebito">ID del Nota de Debito Electronica</param>
    Public Function SaveConstanciaRecepcionXML(ByVal IdNotaDebito As Integer) As Boolean
        ' Reads the response XML whose path GetByID returns as RutaRespuestaSunatXML. It picks out
        ' the response code, reference and description, then stores the code and description with
        ' an accepted or rejected state.
        Dim success As Boolean = False

        Dim currentField As String = String.Empty
        Dim codigoRespuesta As String = String.Empty
        Dim id_Referencia As String = String.Empty
        Dim observacion As String = String.Empty
        NotaDebitoBE = GetByID(IdNotaDebito)

        Using reader As New XmlTextReader(NotaDebitoBE.RutaRespuestaSunatXML)
            ' A DOCTYPE in the response is skipped rather than processed.
            reader.DtdProcessing = DtdProcessing.Ignore

            Do While reader.Read
                currentField = reader.Name
                Select Case reader.NodeType
                    Case XmlNodeType.Element
                        ' Matching uses the prefixed name, so these elements are found only when
                        ' the response uses the cbc prefix. The extra Read moves onto the text
                        ' child and takes its value; an element with no text leaves the reader on
                        ' its end tag with an empty value. If a name occurs more than once, the
                        ' last occurrence wins.
                        If reader.Name = "cbc:ResponseCode" Then
                            reader.Read()
                            codigoRespuesta = reader.Value
                        End If
                        If reader.Name = "cbc:ReferenceID" Then
                            reader.Read()
                            id_Referencia = reader.Value
                        End If
                        If reader.Name = "cbc:Description" Then
                            reader.Read()
                            observacion = reader.Value
                        End If
                        ' Walking the attributes only moves the reader within the current element,
                        ' and no attribute value is kept.
                        If (reader.HasAttributes) Then
                            Do While reader.MoveToNextAttribute
                            Loop
                        End If
                    Case XmlNodeType.Text
                    Case XmlNodeType.EndElement
                End Select
            Loop
        End Using

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_upd_estado"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito
            .Parameters.Add("@CodigoRespuesta", SqlDbType.VarChar, 4).Value = codigoRespuesta
            ' Only a code of exactly "0" counts as accepted. Any other code is stored as rejected,
            ' including an empty one when no ResponseCode element was found.
            .Parameters.Add("@Estado", SqlDbType.Int).Value = If(codigoRespuesta = "0", eEstadoSunat.Aceptado, eEstadoSunat.Rechazado)
            ' The parameter sizes limit the code to 4 characters and the description to 400, and
            ' longer values are cut off.
            .Parameters.Add("@Observacion", SqlDbType.VarChar, 400).Value = observacion
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Estado del Proceso de Envio a la SUNAT
    ''' </summary>
    ''' <param name="BE">Objeto de Tipo Excepcion</param>
    Public Function SaveExcepcion(ByVal BE As ExcepcionBE) As Boolean
        ' Records a failure in the send process for the note in BE.IDComprobante, with its state,
        ' code, description and time. CodigoExcepcion is first passed through Tools.Num, and the
        ' result is written back into the caller's BE object, so the caller also sees the changed
        ' code.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        Dim success As Boolean = False
        BE.CodigoExcepcion = Tools.Num(BE.CodigoExcepcion)
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_upd_excepcion"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = BE.IDComprobante
            .Parameters.Add("@IdEstado", SqlDbType.Int).Value = BE.IDEstado
            .Parameters.Add("@CodigoExcepcion", SqlDbType.VarChar, 4).Value = BE.CodigoExcepcion
            .Parameters.Add("@Descripcion", SqlDbType.VarChar, 4000).Value = BE.Descripcion
            .Parameters.Add("@FechaHora", SqlDbType.DateTime).Value = BE.FechaHora
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Uploads the note's XML and PDF to storage under "r" plus the emitter RUC, such as
    ''' r12345678901. With AndAlso, the PDF is sent only after the XML upload returns True, and the
    ''' result is True only when both uploads do. The PDF is looked for beside the XML, with a .pdf
    ''' extension.
    ''' </summary>
    Public Function SaveCloudArchivos(ByVal EmisorBe As EmisorBE, ByVal IDComprobante As Integer) As Boolean
        Dim success As Boolean = False
        Dim BE As New NotaDebitoBE
        BE = GetByID(IDComprobante)
        'Guardar archivos
        If ToolsAzure.SaveStorageFiles(EmisorBe.ConexionStorageCloud, "r" & EmisorBe.NumeroRUC, BE.RutaComprobanteXML) AndAlso ToolsAzure.SaveStorageFiles(EmisorBe.ConexionStorageCloud, "r" & EmisorBe.NumeroRUC, BE.RutaComprobantePDF) Then
            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' Registers the published note in the web database, with file paths of the form
    ''' /r&lt;RUC&gt;/&lt;name&gt; that match the container used by SaveCloudArchivos. The TLS 1.2
    ''' setting goes through ServicePointManager, so it applies to the whole process and stays in
    ''' force for later connections.
    ''' </summary>
    Public Function SaveCloud(ByVal EmisorBE As EmisorBE, ByVal IDComprobante As Integer) As Boolean
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantesWeb())
        Dim sqlCmd As New SqlCommand
        Dim success As Boolean = False
        Dim pathFile As String = String.Empty
        Dim BE As New NotaDebitoBE
        BE = GetByID(IDComprobante)
        pathFile = "/r" & EmisorBE.NumeroRUC & "/"
        sqlCmd.Connection = cn
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandText = "miratix_comprobante_web_ins"
        With sqlCmd.Parameters
            .Add("@IDComprobanteWeb", SqlDbType.Int).Direction = ParameterDirection.Output
            .Add("@IDComprobante", SqlDbType.Int).Value = BE.IdNotaDebito
            .Add("@Tipo", SqlDbType.Char, 2).Value = BE.CodTipoDocumentoSunat
            .Add("@NumeroRUC", SqlDbType.VarChar, 15).Value = EmisorBE.NumeroRUC
            .Add("@NumeroCorrelativo", SqlDbType.VarChar, 20).Value = BE.NumCorrelativo
            .Add("@FechaEmision", SqlDbType.VarChar, 10).Value = BE.FecEmisionNotaDebito
            ' The total is passed as a string into a Decimal parameter. The conversion happens
            ' when the command runs, and a value that cannot be converted makes ExecuteNonQuery
            ' throw.
            .Add("@Importe", SqlDbType.Decimal).Value = BE.ImporteTotalNotaDebito
            .Add("@RutaArchivoPDF", SqlDbType.VarChar, 500).Value = pathFile & Path.GetFileName(BE.RutaComprobantePDF)
            .Add("@RutaArchivoXML", SqlDbType.VarChar, 500).Value = pathFile & Path.GetFileName(BE.RutaComprobanteXML)
            ' The registration time is this machine's local clock at the moment of the call.
            .Add("@FechaRegistro", SqlDbType.DateTime).Value = DateTime.Now
            .Add("@CodLocal", SqlDbType.VarChar, 10).Value = EmisorBE.CodigoLocal
        End With
        Try
            cn.Open()
            If sqlCmd.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception : Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Actualizar Estado de Publicado en el Sitio Web
    ''' </summary>
    Public Function SaveEstadoWeb(ByVal IdNotaDebito As Integer, ByVal IdEstadoWeb As eEstadoWeb, ByVal FechaWeb As Date) As Boolean
        ' Records the publication state and its time for the note. The enum is sent as its integer
        ' value, and True means the procedure reported an affected row.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cms As New SqlCommand
        Dim success As Boolean = False
        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_nota_debito_estado_web"
        With cms
            .Parameters.Add("@IdNotaDebito", SqlDbType.Int).Value = IdNotaDebito
            .Parameters.Add("@IdEstadoWeb", SqlDbType.Int).Value = IdEstadoWeb
            .Parameters.Add("@FechaHoraWeb", SqlDbType.DateTime).Value = FechaWeb
        End With
        Try
            cn.Open()
            If cms.ExecuteNonQuery() > 0 Then success = True
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try
        Return success
    End Function

End Class
