' Turns a retention voucher into a UBL-style Retention XML document in the SUNAT namespaces,
' either from a ready RetentionHeader or mapped from a RetencionBE, and can write it to disk as
' ISO-8859-1. CreateXML is the file-level entry point: it checks its arguments, calls MapToHeader
' (which builds both parties and one RetentionDocumentLine per item), then BuildXml, then saves
' the result. BuildXml runs Validate first, so a bad header throws before any element is built. It
' then appends blocks in a fixed order through the private Build* helpers, which share the
' namespace objects it creates. No state is kept between calls; every value comes from the header
' passed in.
Imports System.Xml.Linq
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports MIRATIX.FRAMEWORK

''' <summary>
''' The class has no fields, so one instance can build any number of documents one after another.
''' </summary>
Public Class SunatRetentionXmlBuilder

    ''' <summary>
    ''' Data for one party, either the agent or the receiver. ValidateParty requires Ruc and
    ''' RazonSocial. The six address fields are optional, and PostalAddress is emitted only if at
    ''' least one of them is non-blank.
    ''' </summary>
    Public Class Party
        Public Property Ruc As String
        Public Property RazonSocial As String
        Public Property NombreComercial As String

        Public Property Ubigeo As String
        Public Property Direccion As String
        Public Property Urbanizacion As String
        Public Property Provincia As String
        Public Property Departamento As String
        Public Property Distrito As String
        ''' <summary>
        ''' Defaults to PE. BuildPostalAddress also falls back to PE when this is blank, so the
        ''' Country code is never empty.
        ''' </summary>
        Public Property PaisCodigo As String = "PE"
    End Class

    Public Class ExchangeRateInfo
        Public Property SourceCurrencyCode As String
        ''' <summary>
        ''' BuildRetentionDocumentReference also writes PEN when this is blank, so clearing the
        ''' default has no effect on the output.
        ''' </summary>
        Public Property TargetCurrencyCode As String = "PEN"
        Public Property CalculationRate As Decimal
        Public Property [Date] As Date
    End Class

    ''' <summary>
    ''' One related document together with its payment and retention figures. Each instance becomes
    ''' one sac:SUNATRetentionDocumentReference. PaymentCurrency and DocumentTypeCode are used as
    ''' XAttribute values, so Nothing in either makes XAttribute throw ArgumentNullException while
    ''' the XML is being built.
    ''' </summary>
    Public Class RetentionDocumentLine

        ' === Documento relacionado ===
        Public Property DocumentTypeCode As String
        Public Property DocumentId As String
        Public Property DocumentIssueDate As Date
        Public Property DocumentTotalAmount As Decimal
        Public Property DocumentCurrency As String

        ' === Pago ===
        Public Property PaymentDate As Date
        Public Property PaymentId As String
        Public Property PaymentAmount As Decimal
        Public Property PaymentCurrency As String

        ' === Retención (SUNAT*) ===
        Public Property RetentionAmountPen As Decimal
        Public Property RetentionDate As Date
        Public Property NetTotalPaidPen As Decimal
        ''' <summary>
        ''' Required whenever DocumentCurrency is anything other than PEN, compared
        ''' case-insensitively, and that includes a Nothing currency. Otherwise
        ''' BuildRetentionDocumentReference throws InvalidOperationException.
        ''' </summary>
        Public Property ExchangeRate As ExchangeRateInfo

    End Class

    ''' <summary>
    ''' The whole input for BuildXml. Validate requires SerieNumero, both parties, at least one
    ''' related document, and both totals strictly above zero.
    ''' </summary>
    Public Class RetentionHeader
        Public Property SerieNumero As String
        Public Property IssueDate As Date
        Public Property Agent As Party
        Public Property Receiver As Party
        Public Property RetentionSystemCode As String = "01"
        Public Property RetentionPercent As Decimal = 3D
        Public Property Note As String
        Public Property TotalRetainedPen As Decimal
        Public Property TotalPaidPen As Decimal

        ''' <summary>
        ''' Starts as an empty list so callers and MapToHeader can Add to it at once. Leaving it
        ''' empty still fails Validate.
        ''' </summary>
        Public Property RelatedDocuments As New List(Of RetentionDocumentLine)()

        ' Firma (DS) embebida en ext:ExtensionContent (INCRUSTA tu XML completo si lo pasas en Raw)
        Public Property SignatureXmlRaw As String
        ''' <summary>
        ''' Used as the Id of the placeholder ds:Signature and as the #fragment in cac:Signature's
        ''' URI. When SignatureXmlRaw is supplied, the URI resolves only if that fragment carries
        ''' this same Id.
        ''' </summary>
        Public Property SignatureId As String = "signatureKG"
        Public Property SignatureCacId As String = "IDSignKG"
    End Class

    ' =========================
    ' API PRINCIPAL
    ' =========================
    Public Function BuildXml(header As RetentionHeader) As XDocument
        ' Runs before anything is built, so invalid input throws ArgumentException or
        ' ArgumentNullException and no partial document is returned.
        Validate(header)

        Dim nsRet As XNamespace = XNamespace.Get("urn:sunat:names:specification:ubl:peru:schema:xsd:Retention-1")
        Dim nsCac As XNamespace = XNamespace.Get("urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        Dim nsCbc As XNamespace = XNamespace.Get("urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Dim nsExt As XNamespace = XNamespace.Get("urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        Dim nsSac As XNamespace = XNamespace.Get("urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
        Dim nsDs As XNamespace = XNamespace.Get("http://www.w3.org/2000/09/xmldsig#")
        Dim nsXsi As XNamespace = XNamespace.Get("http://www.w3.org/2001/XMLSchema-instance")
        Dim nsCcts As XNamespace = XNamespace.Get("urn:un:unece:uncefact:documentation:2")
        Dim nsQdt As XNamespace = XNamespace.Get("urn:oasis:names:specification:ubl:schema:xsd:QualifiedDatatypes-2")
        Dim nsUdt As XNamespace = XNamespace.Get("urn:un:unece:uncefact:data:specification:UnqualifiedDataTypesSchemaModule:2")

        ' Raíz
        Dim root As New XElement(nsRet + "Retention",
            New XAttribute(XNamespace.Xmlns + "cac", nsCac),
            New XAttribute(XNamespace.Xmlns + "cbc", nsCbc),
            New XAttribute(XNamespace.Xmlns + "ccts", nsCcts),
            New XAttribute(XNamespace.Xmlns + "ds", nsDs),
            New XAttribute(XNamespace.Xmlns + "ext", nsExt),
            New XAttribute(XNamespace.Xmlns + "qdt", nsQdt),
            New XAttribute(XNamespace.Xmlns + "sac", nsSac),
            New XAttribute(XNamespace.Xmlns + "udt", nsUdt),
            New XAttribute(XNamespace.Xmlns + "xsi", nsXsi)
        )

        ' 1) Bloque de firma del emisor
        root.Add(BuildUblExtensions(nsExt, nsDs, header))

        ' 2) Cabecera
        root.Add(New XElement(nsCbc + "UBLVersionID", "2.0"))
        ' Children appear in the order of the Add calls, so moving a call moves that element in
        ' the output.
        root.Add(New XElement(nsCbc + "CustomizationID", "1.0"))
        root.Add(BuildCacSignature(nsCac, nsCbc, header))

        ' SerieNumero is written exactly as given; only its presence is checked.
        root.Add(New XElement(nsCbc + "ID", header.SerieNumero))
        root.Add(New XElement(nsCbc + "IssueDate", header.IssueDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)))

        ' 3) Parties
        root.Add(BuildPartyAgent(nsCac, nsCbc, header.Agent))
        root.Add(BuildPartyReceiver(nsCac, nsCbc, header.Receiver))

        ' 4) SUNAT (cabecera retención)
        root.Add(New XElement(nsSac + "SUNATRetentionSystemCode", header.RetentionSystemCode))
        ' FormatDecimal writes two decimals, so the default of 3 is written as 3.00.
        root.Add(New XElement(nsSac + "SUNATRetentionPercent", FormatDecimal(header.RetentionPercent)))
        ' A blank or whitespace-only Note leaves out cbc:Note entirely.
        If Not String.IsNullOrWhiteSpace(header.Note) Then
            root.Add(New XElement(nsCbc + "Note", header.Note))
        End If

        ' Totales PEN
        root.Add(New XElement(nsCbc + "TotalInvoiceAmount", New XAttribute("currencyID", "PEN"), FormatDecimal(header.TotalRetainedPen)))
        ' Both header totals are written as given in PEN; this method does not compare them with
        ' the per-line amounts.
        root.Add(New XElement(nsSac + "SUNATTotalPaid", New XAttribute("currencyID", "PEN"), FormatDecimal(header.TotalPaidPen)))

        ' 5) Documentos relacionados
        For Each line In header.RelatedDocuments
            ' Each line can throw if it is missing a required exchange rate or currency, so an
            ' exception can come from here even after Validate has passed.
            root.Add(BuildRetentionDocumentReference(nsSac, nsCbc, nsCac, line))
        Next

        ' Declares ISO-8859-1 with standalone no. CreateXML's writer settings use the same
        ' encoding, so the declaration and the bytes agree.
        Return New XDocument(New XDeclaration("1.0", "ISO-8859-1", "no"), root)
    End Function

    ' =========================
    ' BLOQUES
    ' =========================
    Private Function BuildUblExtensions(nsExt As XNamespace, nsDs As XNamespace, header As RetentionHeader) As XElement
        ' Holds either the caller's own signature XML or an empty ds:Signature placeholder
        ' carrying SignatureId.
        Dim content As New XElement(nsExt + "ExtensionContent")
        If Not String.IsNullOrWhiteSpace(header.SignatureXmlRaw) Then
            ' XElement.Parse throws XmlException on malformed input, and that aborts BuildXml.
            Dim frag As XElement = XElement.Parse(header.SignatureXmlRaw)
            content.Add(frag)
        Else
            content.Add(New XElement(nsDs + "Signature", New XAttribute("Id", header.SignatureId)))
        End If

        Return New XElement(nsExt + "UBLExtensions", New XElement(nsExt + "UBLExtension", content))
    End Function

    ''' <summary>
    ''' Points at the extension signature through "#" plus SignatureId. The signatory name prefers
    ''' NombreComercial and falls back to RazonSocial when the commercial name is blank.
    ''' </summary>
    Private Function BuildCacSignature(nsCac As XNamespace, nsCbc As XNamespace, header As RetentionHeader) As XElement
        Return New XElement(nsCac + "Signature",
            New XElement(nsCbc + "ID", header.SignatureCacId),
            New XElement(nsCac + "SignatoryParty",
                New XElement(nsCac + "PartyIdentification", New XElement(nsCbc + "ID", header.Agent.Ruc)),
                New XElement(nsCac + "PartyName", New XElement(nsCbc + "Name", New XCData(NullSafe(header.Agent.NombreComercial, header.Agent.RazonSocial))))
            ),
            New XElement(nsCac + "DigitalSignatureAttachment",
                New XElement(nsCac + "ExternalReference", New XElement(nsCbc + "URI", "#" & header.SignatureId))
            )
        )
    End Function

    ''' <summary>
    ''' BuildPartyAgent and BuildPartyReceiver differ only in the wrapper element name; both take
    ''' their children from BuildPartyCommon.
    ''' </summary>
    Private Function BuildPartyAgent(nsCac As XNamespace, nsCbc As XNamespace, p As Party) As XElement
        Return New XElement(nsCac + "AgentParty",
            BuildPartyCommon(nsCac, nsCbc, p)
        )
    End Function

    Private Function BuildPartyReceiver(nsCac As XNamespace, nsCbc As XNamespace, p As Party) As XElement
        Return New XElement(nsCac + "ReceiverParty",
            BuildPartyCommon(nsCac, nsCbc, p)
        )
    End Function

    ''' <summary>
    ''' Returns the party's children in a fixed order: identification, optional trade name, optional
    ''' address, legal name. XElement flattens the list into the wrapper.
    ''' </summary>
    Private Function BuildPartyCommon(nsCac As XNamespace, nsCbc As XNamespace, p As Party) As IEnumerable(Of XElement)
        Dim items As New List(Of XElement)
        items.Add(New XElement(nsCac + "PartyIdentification",
                     New XElement(nsCbc + "ID", New XAttribute("schemeID", "6"), p.Ruc)))

        ' A blank trade name leaves out cac:PartyName here, unlike cac:Signature, which falls back
        ' to the legal name.
        If Not String.IsNullOrWhiteSpace(p.NombreComercial) Then
            items.Add(New XElement(nsCac + "PartyName",
                        New XElement(nsCbc + "Name", New XCData(p.NombreComercial))))
        End If

        If HasAddress(p) Then
            items.Add(BuildPostalAddress(nsCac, nsCbc, p))
        End If

        ' RazonSocial is never blank here, because ValidateParty has already rejected blank
        ' values. XCData therefore always receives a value.
        items.Add(New XElement(nsCac + "PartyLegalEntity",
                     New XElement(nsCbc + "RegistrationName", New XCData(p.RazonSocial))))

        Return items
    End Function

    Private Function BuildPostalAddress(nsCac As XNamespace, nsCbc As XNamespace, p As Party) As XElement
        ' PaisCodigo alone never triggers an address. If only the country is set, HasAddress is
        ' false and no Country element is written.
        Dim country As New XElement(nsCac + "Country",
                      New XElement(nsCbc + "IdentificationCode", NullSafe(p.PaisCodigo, "PE")))

        Dim addr As New XElement(nsCac + "PostalAddress")
        If Not String.IsNullOrWhiteSpace(p.Ubigeo) Then addr.Add(New XElement(nsCbc + "ID", p.Ubigeo))
        If Not String.IsNullOrWhiteSpace(p.Direccion) Then addr.Add(New XElement(nsCbc + "StreetName", p.Direccion))
        If Not String.IsNullOrWhiteSpace(p.Urbanizacion) Then addr.Add(New XElement(nsCbc + "CitySubdivisionName", p.Urbanizacion))
        If Not String.IsNullOrWhiteSpace(p.Provincia) Then addr.Add(New XElement(nsCbc + "CityName", p.Provincia))
        If Not String.IsNullOrWhiteSpace(p.Departamento) Then addr.Add(New XElement(nsCbc + "CountrySubentity", p.Departamento))
        If Not String.IsNullOrWhiteSpace(p.Distrito) Then addr.Add(New XElement(nsCbc + "District", p.Distrito))

        ' Country is appended last, after whichever of the six optional elements were present.
        addr.Add(country)
        Return addr
    End Function

    ''' <summary>
    ''' Builds the cbc document fields first, then cac:Payment, then sac:SUNATRetentionInformation.
    ''' An ExchangeRate, when needed, goes inside the last of these.
    ''' </summary>
    Private Function BuildRetentionDocumentReference(nsSac As XNamespace,
                                                       nsCbc As XNamespace,
                                                       nsCac As XNamespace,
                                                       d As RetentionDocumentLine) As XElement

        ' ===== cac:Payment (ID, PaidAmount, PaidDate ÚNICAMENTE) =====
        Dim payment As New XElement(nsCac + "Payment",
        New XElement(nsCbc + "ID", d.PaymentId),
        New XElement(nsCbc + "PaidAmount",
                     New XAttribute("currencyID", d.PaymentCurrency),
                     FormatDecimal(d.PaymentAmount)),
        New XElement(nsCbc + "PaidDate", d.PaymentDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
    )

        ' ===== sac:SUNATRetentionInformation (Amount/Date/Net) =====
        Dim sunatInfo As New XElement(nsSac + "SUNATRetentionInformation",
        New XElement(nsSac + "SUNATRetentionAmount",
                     New XAttribute("currencyID", "PEN"),
                     FormatDecimal(d.RetentionAmountPen)),
        New XElement(nsSac + "SUNATRetentionDate", d.RetentionDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
        New XElement(nsSac + "SUNATNetTotalPaid",
                     New XAttribute("currencyID", "PEN"),
                     FormatDecimal(d.NetTotalPaidPen))
    )

        ' The ID carries DocumentTypeCode as its schemeID attribute. TotalInvoiceAmount uses the
        ' document's own currency, while the retention amounts inside sunatInfo are always tagged
        ' PEN.
        Dim el As New XElement(nsSac + "SUNATRetentionDocumentReference",
        New XElement(nsCbc + "ID", New XAttribute("schemeID", d.DocumentTypeCode), d.DocumentId),
        New XElement(nsCbc + "IssueDate", d.DocumentIssueDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
        New XElement(nsCbc + "TotalInvoiceAmount", New XAttribute("currencyID", d.DocumentCurrency), FormatDecimal(d.DocumentTotalAmount)),
        payment,
        sunatInfo
    )

        ' ExchangeRate dentro de sac:SUNATRetentionInformation (moneda distinta de PEN)
        If Not String.Equals(d.DocumentCurrency, "PEN", StringComparison.OrdinalIgnoreCase) Then
            ' With currency USD and ExchangeRate Nothing, the method throws. With currency "pen"
            ' no rate is needed, because the comparison ignores case.
            If d.ExchangeRate Is Nothing Then
                Throw New InvalidOperationException("ExchangeRate es obligatorio cuando la moneda del documento relacionado es diferente de PEN.")
            End If

            ' CalculationRate goes through FormatDecimal, so a rate of 3.7525 is written as 3.75.
            Dim exchangeRate As New XElement(nsCac + "ExchangeRate",
                 New XElement(nsCbc + "SourceCurrencyCode", d.ExchangeRate.SourceCurrencyCode),
                 New XElement(nsCbc + "TargetCurrencyCode", NullSafe(d.ExchangeRate.TargetCurrencyCode, "PEN")),
                 New XElement(nsCbc + "CalculationRate", FormatDecimal(d.ExchangeRate.CalculationRate)),
                 New XElement(nsCbc + "Date", d.ExchangeRate.Date.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture))
            )
            ' Looks up the sunatInfo child by name and appends to it, so ExchangeRate follows
            ' SUNATNetTotalPaid.
            el.Element(nsSac + "SUNATRetentionInformation").Add(exchangeRate)
        End If

        Return el
    End Function

    ''' <summary>
    ''' Checks only header-level rules. Per-line requirements surface later, in
    ''' BuildRetentionDocumentReference.
    ''' </summary>
    Private Sub Validate(h As RetentionHeader)
        If h Is Nothing Then Throw New ArgumentNullException(NameOf(h))
        If String.IsNullOrWhiteSpace(h.SerieNumero) Then Throw New ArgumentException("cbc:ID (Serie-Número) es obligatorio.")
        If h.Agent Is Nothing Then Throw New ArgumentException("AgentParty (Emisor) es obligatorio.")
        If h.Receiver Is Nothing Then Throw New ArgumentException("ReceiverParty (Proveedor) es obligatorio.")
        ValidateParty(h.Agent, "Emisor")
        ValidateParty(h.Receiver, "Proveedor")
        ' A Nothing list and an empty list fail alike. This is also what rejects a RetencionBE
        ' whose Items is Nothing.
        If h.RelatedDocuments Is Nothing OrElse h.RelatedDocuments.Count = 0 Then Throw New ArgumentException("Debe existir al menos un SUNATRetentionDocumentReference (documento relacionado).")
        ' Zero fails as well: 0.00 is rejected, and 0.01 passes.
        If h.TotalRetainedPen <= 0D Then Throw New ArgumentException("TotalInvoiceAmount (Total retenido PEN) debe ser > 0.")
        If h.TotalPaidPen <= 0D Then Throw New ArgumentException("SUNATTotalPaid (Total pagado PEN) debe ser > 0.")
    End Sub

    Private Sub ValidateParty(p As Party, name As String)
        If String.IsNullOrWhiteSpace(p.Ruc) Then Throw New ArgumentException($"{name}: RUC es obligatorio.")
        ' The length check counts characters. A whitespace-only value has already failed the check
        ' above.
        If p.Ruc.Length <> 11 Then Throw New ArgumentException($"{name}: RUC debe tener 11 dígitos.")
        If String.IsNullOrWhiteSpace(p.RazonSocial) Then Throw New ArgumentException($"{name}: Razón Social es obligatoria.")
    End Sub

    ''' <summary>
    ''' True as soon as any one of the six address fields has non-blank text; PaisCodigo is
    ''' deliberately not part of the test.
    ''' </summary>
    Private Function HasAddress(p As Party) As Boolean
        Return Not String.IsNullOrWhiteSpace(p.Ubigeo) _
            OrElse Not String.IsNullOrWhiteSpace(p.Direccion) _
            OrElse Not String.IsNullOrWhiteSpace(p.Urbanizacion) _
            OrElse Not String.IsNullOrWhiteSpace(p.Provincia) _
            OrElse Not String.IsNullOrWhiteSpace(p.Departamento) _
            OrElse Not String.IsNullOrWhiteSpace(p.Distrito)
    End Function

    ''' <summary>
    ''' Uses the invariant culture, so 1234.5 becomes "1234.50" with a dot and no thousands
    ''' separator, whatever the machine locale.
    ''' </summary>
    Private Function FormatDecimal(value As Decimal) As String
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Treats Nothing, empty and whitespace-only alike. For example, NullSafe("  ", "PE") returns
    ''' "PE", and with no fallback it returns an empty string.
    ''' </summary>
    Private Function NullSafe(value As String, Optional fallback As String = "") As String
        If String.IsNullOrWhiteSpace(value) Then Return fallback
        Return value
    End Function

    Public Sub CreateXML(FullNameFileXML As String, retencionBE As RetencionBE)

        ' Argument checks come before mapping, so a missing path or entity fails before any XML
        ' work starts.
        If String.IsNullOrWhiteSpace(FullNameFileXML) Then Throw New ArgumentException("FullNameFileXML es obligatorio.", NameOf(FullNameFileXML))
        If retencionBE Is Nothing Then Throw New ArgumentNullException(NameOf(retencionBE))
        ' Mapear BE → Header del builder
        Dim header = MapToHeader(retencionBE)

        ' Generar XDocument
        Dim xdoc As XDocument = BuildXml(header)

        ' Crear carpeta si no existe
        Dim folder As String = Path.GetDirectoryName(FullNameFileXML)
        ' GetDirectoryName yields nothing usable for a bare file name, so in that case no folder
        ' is created and the file is written relative to the current directory.
        If Not String.IsNullOrWhiteSpace(folder) AndAlso Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If

        ' Guardar con declaración e ISO-8859-1
        Dim settings As New XmlWriterSettings() With {
            .Encoding = Encoding.GetEncoding("ISO-8859-1"),
            .Indent = True,
            .OmitXmlDeclaration = False,
            .NewLineHandling = NewLineHandling.Entitize
        }

        ' XmlWriter.Create overwrites an existing file at this path. The Using block disposes the
        ' writer, which flushes and closes the file even when Save throws.
        Using writer = XmlWriter.Create(FullNameFileXML, settings)
            xdoc.Save(writer)
        End Using
    End Sub

    ' =======================================================================
    ' Mapper interno desde RetencionBE → RetentionHeader
    ' =======================================================================
    Private Function MapToHeader(be As RetencionBE) As RetentionHeader
        ' RetentionSystemCode and RetentionPercent are copied without fallback, so the entity's
        ' values replace the "01" and 3 defaults even when blank or zero. SignatureXmlRaw is
        ' Nothing, which means this path always emits the placeholder ds:Signature.
        Dim hdr As New RetentionHeader With {
        .SerieNumero = be.SerieNumero,
        .IssueDate = be.FechaEmision,
        .RetentionSystemCode = be.RegimenRetencionCodigo,
        .RetentionPercent = be.TasaRetencion,
        .Note = be.Observaciones,
        .TotalRetainedPen = be.TotalRetenidoPEN,
        .TotalPaidPen = be.TotalPagadoPEN,
        .SignatureXmlRaw = Nothing,
        .SignatureId = "signatureKG",
        .SignatureCacId = "IDSignKG"
    }

        ' Emisor
        hdr.Agent = New Party With {
        .Ruc = be.EmisorRuc,
        .RazonSocial = be.EmisorRazonSocial,
        .NombreComercial = NullIfEmpty(be.EmisorNombreComercial),
        .Ubigeo = NullIfEmpty(be.EmisorUbigeo),
        .Direccion = NullIfEmpty(be.EmisorDireccion),
        .Urbanizacion = NullIfEmpty(be.EmisorUrbanizacion),
        .Provincia = NullIfEmpty(be.EmisorProvincia),
        .Departamento = NullIfEmpty(be.EmisorDepartamento),
        .Distrito = NullIfEmpty(be.EmisorDistrito),
        .PaisCodigo = If(String.IsNullOrWhiteSpace(be.EmisorPais), "PE", be.EmisorPais)
    }

        ' Receptor (Proveedor)
        hdr.Receiver = New Party With {
        .Ruc = be.ProveedorRuc,
        .RazonSocial = be.ProveedorRazonSocial,
        .NombreComercial = NullIfEmpty(be.ProveedorNombreComercial),
        .Ubigeo = NullIfEmpty(be.ProveedorUbigeo),
        .Direccion = NullIfEmpty(be.ProveedorDireccion),
        .Urbanizacion = NullIfEmpty(be.ProveedorUrbanizacion),
        .Provincia = NullIfEmpty(be.ProveedorProvincia),
        .Departamento = NullIfEmpty(be.ProveedorDepartamento),
        .Distrito = NullIfEmpty(be.ProveedorDistrito),
        .PaisCodigo = If(String.IsNullOrWhiteSpace(be.ProveedorPais), "PE", be.ProveedorPais)
    }

        ' Items → RelatedDocuments
        If be.Items IsNot Nothing Then
            ' Items are mapped in enumeration order, and that order is the order of the document
            ' references in the XML.
            For Each it As RetencionItemBE In be.Items
                hdr.RelatedDocuments.Add(MapToLine(it))
            Next
        End If

        Return hdr
    End Function

    ''' <summary>
    ''' Copies one item field by field. It attaches an ExchangeRateInfo only under the same non-PEN
    ''' test that BuildRetentionDocumentReference enforces, so mapped lines do not trip that
    ''' exception.
    ''' </summary>
    Private Function MapToLine(it As RetencionItemBE) As RetentionDocumentLine
        Dim line As New RetentionDocumentLine With {
    .DocumentTypeCode = it.DocRelTipoCodigo,
    .DocumentId = it.DocRelNumero,
    .DocumentIssueDate = it.DocRelFechaEmision,
    .DocumentTotalAmount = it.DocRelImporteTotal,
    .DocumentCurrency = it.DocRelMoneda,
    .PaymentDate = it.PagoFecha,
    .PaymentId = it.PagoNumero,
    .PaymentAmount = it.PagoImporte,
    .PaymentCurrency = it.PagoMoneda,
    .RetentionAmountPen = it.RetImportePEN,
    .RetentionDate = it.RetFecha,
    .NetTotalPaidPen = it.NetoPagadoPEN
}

        ' ExchangeRate (si moneda documento != PEN)
        If Not String.Equals(it.DocRelMoneda, "PEN", StringComparison.OrdinalIgnoreCase) Then
            ' For example, with DocRelMoneda USD, a blank TcMonedaDestino and TcFecha Nothing, the
            ' target becomes PEN and the rate date becomes PagoFecha.
            line.ExchangeRate = New ExchangeRateInfo With {
            .SourceCurrencyCode = it.TcMonedaOrigen,
            .TargetCurrencyCode = If(String.IsNullOrWhiteSpace(it.TcMonedaDestino), "PEN", it.TcMonedaDestino),
            .CalculationRate = it.TcFactor,
            .[Date] = If(it.TcFecha, it.PagoFecha)
        }
        End If

        Return line
    End Function

    ''' <summary>
    ''' Turns whitespace-only values into Nothing. The builder's IsNullOrWhiteSpace checks treat
    ''' both the same way, so the output does not change.
    ''' </summary>
    Private Function NullIfEmpty(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), Nothing, value)
    End Function

End Class
