' Builds a SUNAT despatch advice (guía de remisión) as a UBL 2.1 XML file from one record, then
' records, signs, zips, submits and tracks it. Generation loads the issuer and the guide through
' GetByID, writes the XML in ISO-8859-1, stores the file path and hands the file to FirmaXMLDAO
' for signing. Later steps read that stored path back: ZipXML packs the file, EnviarGRE posts the
' zip and stores the returned ticket, GetStatusGRE queries by that ticket, and
' SaveConstanciaRecepcionZIP saves and parses the SUNAT reply. The class fields EmisorBE,
' GuiaRemisionBE and BE are overwritten by each call, so the instance always holds whatever was
' loaded last.
Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Http
Imports RestSharp
Imports MIRATIX.FRAMEWORK

Public Class GuiaRemisionDAO

#Region "variables"
    Private _IdGuiaRemision As Integer
    ''' <summary>
    ''' Set by GetByID through the BE property on every call, so it holds the last guide loaded by
    ''' any method of this instance, including the ones loaded by SaveCloud and GetStatusGRE.
    ''' </summary>
    Private _BE As New GuiaRemisionBE
#End Region

#Region "get/set"

    Public Property IdGuiaRemision As Integer
        Get
            Return _IdGuiaRemision
        End Get
        Set(ByVal value As Integer)
            _IdGuiaRemision = value
        End Set
    End Property

    Public Property BE() As GuiaRemisionBE
        Get
            Return _BE
        End Get
        Set(value As GuiaRemisionBE)
            _BE = value
        End Set
    End Property

#End Region

#Region "Metodos"
    ''' <summary>
    ''' SistemaDAO supplies the output folder, and EmisorDAO loads the issuer record. The two entity
    ''' fields below are reassigned at the start of the generation, zip and reply methods, so no
    ''' value carries meaning between calls.
    ''' </summary>
    Private SistemaDAO As New SistemaDAO
    Private EmisorDAO As New EmisorDAO
    Private EmisorBE As New EmisorBE
    Private GuiaRemisionBE As New GuiaRemisionBE

    ''' <summary>
    ''' Crear / Generar XML para Guía de Remisión segun la version 2.1
    ''' </summary>
    ''' <param name="IdGuiaRemision"></param>
    ''' <remarks></remarks>
    Public Sub CreateFileXML21(ByVal IdGuiaRemision As Integer)

        ' The culture is set on the calling thread and is not restored, so every later conversion
        ' of numbers and dates to text on this thread, here and after the method returns, follows
        ' es-PE rules.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("es-PE")

        ' The issuer is always the record with id 1, so its RUC and name go into the file name and
        ' the supplier party of every guide.
        EmisorBE = EmisorDAO.GetByID(1)
        ' GetByID also replaces the BE property. If the guide id has no row, the method still
        ' continues with an empty entity, and the file name and content are then built from empty
        ' values.
        GuiaRemisionBE = GetByID(IdGuiaRemision)

        ' The folder is joined to the file name by plain concatenation, so the returned folder
        ' must already end in a path separator.
        Dim RutaXML As String = SistemaDAO.GetRutaCarpetaSUNAT(EmisorBE, GuiaRemisionBE.FecEmision)
        Dim NombreArchivo As String = String.Empty
        Dim Extension As String = ".xml"

        ' For example, RUC 20100000001, document type 09 and correlativo T001-00000001 give the
        ' name 20100000001-09-T001-00000001.xml. The later steps derive their zip and reply names
        ' from this name.
        NombreArchivo = EmisorBE.NumeroRUC

        '*** Construyendo el nombre del archivo ***
        '- Numero de RUC + el Tipo de Doc + Numero de Correlativo
        NombreArchivo = NombreArchivo & "-" & GuiaRemisionBE.CodTipoDocumentoSunat & "-" & GuiaRemisionBE.NumCorrelativo

        ' The writer creates the file or overwrites one with the same name. ISO-8859-1 encodes
        ' every text value, so the declaration that the writer emits names that encoding.
        Dim writer As New XmlTextWriter(RutaXML & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        'Abriendo documento para su escritura 
        writer.WriteStartDocument(False)

        '=====================
        'Con formato
        writer.Formatting = Formatting.Indented

        'Con Indentación
        writer.Indentation = 0
        '=====================

        'Inicio -> Etiqueta principal (root) 
        writer.WriteStartElement("DespatchAdvice") 'cabecera
        ' The namespaces are declared as ordinary attributes on the root. Every element after this
        ' one is written with its prefix as part of a literal name, so these five declarations are
        ' what bind cac, cbc, ds and ext throughout the document.
        writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2")
        writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
        writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")

        '================================================================================
        '												INICIO (UBL 2.0) 3.2.1. Extensiones UBL
        '================================================================================
        writer.WriteStartElement("ext:UBLExtensions")
        ' The extension block is written first and left with empty content. Nothing else in this
        ' method writes into it, and the file is handed to the signer unchanged apart from the
        ' encoding-name replacement below.
        writer.WriteStartElement("ext:UBLExtension")
        writer.WriteStartElement("ext:ExtensionContent")
        writer.WriteEndElement()
        writer.WriteEndElement()
        writer.WriteEndElement()
        '================================================================================
        '												FIN (UBL 2.0) 3.2.1. Extensiones UBL
        '================================================================================

        '- cbc:UBLVersionID
        '   Version de la estructura del documento. Valor: '2.1'
        '   Rango:'1.0' ... '2.x' ; el valor por defecto es: '2.1'
        writer.WriteElementString("cbc:UBLVersionID", GuiaRemisionBE.VersionUbl)

        '- cbc:CustomizationID
        '   Versión de los contenidos y relaciones entre sus elementos
        '   Rango: "1.0",...,"2.x"; el valor por defecto es: "1.0"
        writer.WriteElementString("cbc:CustomizationID", GuiaRemisionBE.VersionDoc)

        '- cbc:ID
        '   Numero de la Guía de Remisión (Correlativo del Documento, es un número correlativo autogenerado por el sistema
        '   desde el software de facturación)
        '   Formato: serie - correlativo (Ej. EG01-1) 
        writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumCorrelativo)

        '- cbc:IssueDate
        '   Fecha de emisión del comprobante / Formato: YYYY-MM-DD
        writer.WriteElementString("cbc:IssueDate", GuiaRemisionBE.FecEmision)

        '- cbc:IssueTime
        '   Hora de emisión del comprobante / Formato: hh:mm:ss.ms
        writer.WriteElementString("cbc:IssueTime", GuiaRemisionBE.HoraEmision)

        '- cbc:DespatchAdviceTypeCode
        '   Tipo de comprobante / Catalogo No.01
        '   Valor:'09'
        writer.WriteElementString("cbc:DespatchAdviceTypeCode", GuiaRemisionBE.CodTipoDocumentoSunat)

        '- cbc:Note
        '   05. Observaciones Adicionales
        If GuiaRemisionBE.ObsGuiaRemision <> "" Or IsDBNull(GuiaRemisionBE.ObsGuiaRemision) Then
            ' CDATA keeps characters such as & and < in the observation readable without escaping.
            ' XmlTextWriter rejects a text that itself contains the sequence ]]>, and the whole
            ' generation then stops with an exception.
            writer.WriteStartElement("cbc:Note")
            writer.WriteCData(GuiaRemisionBE.ObsGuiaRemision)
            writer.WriteEndElement()
        End If

        '- cac:OrderReference
        '   6.1. Documento de BAJA que se informa referenciados en la guía
        If GuiaRemisionBE.NumDocumentoBaja <> "" Or IsDBNull(GuiaRemisionBE.NumDocumentoBaja) Then
            ' The reference to the cancelled document is emitted only when its number is
            ' non-empty. The type code is then written even if it is empty.
            writer.WriteStartElement("cac:OrderReference")

            writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumDocumentoBaja) '01. Número del documento de baja

            writer.WriteStartElement("cbc:OrderTypeCode") '02. Código del documento de baja relacionado
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "SUNAT:Identificador de Tipo de Documento")
            writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01")
            ' The type code is tagged with catalogue 01, the same catalogue used for the guide's
            ' own type.
            writer.WriteString(GuiaRemisionBE.CodTipoDocumentoBajaSunat)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End If
        '- cac:AdditionalDocumentReference
        '   11. Otros documentos relacionados
        '       Se usa solo si el motivo del traslado es 08
        If GuiaRemisionBE.CodMotivoTraslado = "08" Then
            ' Written only for transfer reason "08". Any other reason code omits the
            ' related-document reference completely, even when its number and type are filled.
            writer.WriteStartElement("cac:AdditionalDocumentReference")

            writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumDocumentoRelacionado) '01. Número del documento

            writer.WriteStartElement("cbc:DocumentTypeCode")
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "SUNAT:Identificador de documento relacionado")
            writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo21")
            writer.WriteString(GuiaRemisionBE.CodTipoDocumentoRelacionado) '02. Código de otro documento relacionado
            writer.WriteEndElement()

            writer.WriteEndElement()
        End If

        '===================================================
        'Emisor
        '===================================================

        '- cac:DespatchSupplierParty
        'Emisor - Informacion del Proveedor de los bienes a transportar
        writer.WriteStartElement("cac:DespatchSupplierParty")
        writer.WriteStartElement("cac:Party")
        '   cac:PartyIdentification/cbc:ID
        writer.WriteStartElement("cac:PartyIdentification")
        writer.WriteStartElement("cbc:ID")
        ' The integer 6 becomes the attribute text "6" through Visual Basic's implicit conversion.
        ' The value is fixed, unlike the recipient's scheme, which comes from the record.
        writer.WriteAttributeString("schemeID", 6)
        writer.WriteString(EmisorBE.NumeroRUC) 'Numero de RUC
        writer.WriteEndElement() '*** cbc:ID
        writer.WriteEndElement() '*** cac:PartyIdentification

        '   cac:PartyLegalEntity/cbc:RegistrationName
        writer.WriteStartElement("cac:PartyLegalEntity")
        writer.WriteStartElement("cbc:RegistrationName")
        writer.WriteCData(EmisorBE.RazonSocial)
        writer.WriteEndElement() '*** cbc:RegistrationName
        writer.WriteEndElement() '*** cac:PartyLegalEntity

        writer.WriteEndElement() 'cac:Party
        writer.WriteEndElement() 'cac:DespatchSupplierParty

        '===================================================
        'Destinatario
        '===================================================

        '- cac:DeliveryCustomerParty
        'Datos del Destinatario
        writer.WriteStartElement("cac:DeliveryCustomerParty")
        writer.WriteStartElement("cac:Party")

        '   cac:PartyIdentification
        writer.WriteStartElement("cac:PartyIdentification")

        '- cac:PartyIdentification/cbc:ID
        writer.WriteStartElement("cbc:ID")
        ' The recipient's document type code is copied as stored, and the number follows as
        ' element text. No check ties the number's format to the code.
        writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodTipoDocIdentidadDestinatario)
        writer.WriteString(GuiaRemisionBE.NumDocIdentidadDestinatario)
        writer.WriteEndElement() '*** cbc:ID

        writer.WriteEndElement() '*** cac:PartyIdentification

        writer.WriteStartElement("cac:PartyLegalEntity")

        '- cac:PartyLegalEntity/cbc:RegistrationName
        writer.WriteStartElement("cbc:RegistrationName")
        writer.WriteCData(GuiaRemisionBE.RazonSocialDestinatario)
        writer.WriteEndElement() '*** cbc:RegistrationName

        writer.WriteEndElement() 'cac:PartyLegalEntity

        writer.WriteEndElement() 'cac:Party
        writer.WriteEndElement() 'cac:DeliveryCustomerParty

        '===================================================
        'Terceros
        '===================================================

        If (GuiaRemisionBE.CodDocIdentidadTercero <> "" And GuiaRemisionBE.NumDocIdentidadTercero <> "" And GuiaRemisionBE.RazonSocialTercero <> "") Then
            ' All three third-party fields must be non-empty. If any one is empty, the whole
            ' SellerSupplierParty block is left out rather than written partially.
            writer.WriteStartElement("cac:SellerSupplierParty")

            writer.WriteStartElement("cbc:CustomerAssignedAccountID")
            writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodDocIdentidadTercero)
            writer.WriteString(GuiaRemisionBE.NumDocIdentidadTercero)
            writer.WriteEndElement()

            writer.WriteStartElement("cac:Party")
            writer.WriteStartElement("cac:PartyLegalEntity")
            writer.WriteStartElement("cbc:RegistrationName")
            writer.WriteCData(GuiaRemisionBE.RazonSocialTercero)
            writer.WriteEndElement()
            writer.WriteEndElement()
            writer.WriteEndElement()

            writer.WriteEndElement()
        End If

        '- cac:Shipment (Información de envio)
        writer.WriteStartElement("cac:Shipment")

        '   cbc:ID
        writer.WriteElementString("cbc:ID", "1")

        '   - cbc:HandlingCode
        '   07. Código identificador del motivo del traslado
        writer.WriteElementString("cbc:HandlingCode", GuiaRemisionBE.CodMotivoTraslado)

        '   08. Descripción del motivo de traslado (Obligatorio: Solo si el código del motivo de traslado es el 08 y 09)
        If GuiaRemisionBE.CodMotivoTraslado = "08" Or GuiaRemisionBE.CodMotivoTraslado = "09" Then
            ' Only reasons "08" and "09" add a description. Any other code writes HandlingCode
            ' alone, whatever the description field holds.
            writer.WriteElementString("cbc:Information", GuiaRemisionBE.DesMotivoTraslado)
        End If

        '   - cbc:GrossWeightMeasure
        '   09. Peso bruto  / Debe ser mayor o igual a: 0,00
        writer.WriteStartElement("cbc:GrossWeightMeasure")
        ' The unit code and weight text are copied as stored, with no check on the number's format
        ' or that it is zero or more.
        writer.WriteAttributeString("unitCode", GuiaRemisionBE.CodUnidadMedidaPesoBruto)
        writer.WriteString(GuiaRemisionBE.PesoBruto)
        writer.WriteEndElement()

        '   - cbc:TotalTransportHandlingUnitQuantity
        '   10. Total de bultos / Entero, mayor a 0
        If GuiaRemisionBE.CodMotivoTraslado = "08" AndAlso (GuiaRemisionBE.TotalBultos <> "" Or IsDBNull(GuiaRemisionBE.TotalBultos)) Then
            ' Bultos are written only for reason "08". AndAlso runs the > 0 comparison only after
            ' IsNumeric passes, so "3" writes 3, while "0", "-2" or "abc" leave the element out
            ' without raising an error.
            If IsNumeric(GuiaRemisionBE.TotalBultos) AndAlso GuiaRemisionBE.TotalBultos > 0 Then
                writer.WriteElementString("cbc:TotalTransportHandlingUnitQuantity", GuiaRemisionBE.TotalBultos)
            End If
        End If

        '- cacShipmentStage
        '   12. Modalidad de transporte - Etapa de envío
        writer.WriteStartElement("cac:ShipmentStage")

        '   - cbc:TransportModeCode
        '   Modalidad de Transporte  / Codigo de Tabla 18
        writer.WriteElementString("cbc:TransportModeCode", GuiaRemisionBE.CodTipoMedioTransporte)

        '   - cacTransitPeriod
        writer.WriteStartElement("cac:TransitPeriod")
        '- cbc:StartDate
        '   Inicio de traslado / Formato: YYYY-MM-DD
        writer.WriteElementString("cbc:StartDate", GuiaRemisionBE.FecInicioTraslado)
        writer.WriteEndElement() '/cac:TransitPeriod

        '- cac:CarrierParty (Modalidad TRANSPORTE PUBLICO)
        If GuiaRemisionBE.CodTipoMedioTransporte = "01" Then
            ' Mode "01" writes the carrier identification and name, then closes CarrierParty.
            ' LoadingTransportEvent is then written as a sibling inside ShipmentStage, carrying
            ' the date goods were handed to the carrier.
            writer.WriteStartElement("cac:CarrierParty")

            writer.WriteStartElement("cac:PartyIdentification")
            '05. Datos del transportista
            writer.WriteStartElement("cbc:ID")
            writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodTipoDocIdentidadTransportista)
            writer.WriteString(GuiaRemisionBE.NumDocIdentidadTransportista)
            writer.WriteEndElement()
            writer.WriteEndElement() '*** cac:PartyIdentification
            writer.WriteStartElement("cac:PartyLegalEntity")
            writer.WriteStartElement("cbc:RegistrationName")
            writer.WriteCData(GuiaRemisionBE.RazonSocialTransportista)
            writer.WriteEndElement()
            writer.WriteEndElement() '*** cac:PartyLegalEntity
            writer.WriteEndElement() '*** /cac:CarrierParty
            writer.WriteStartElement("cac:LoadingTransportEvent")
            writer.WriteElementString("cbc:OccurrenceDate", GuiaRemisionBE.FecEntregaTransportista)
            writer.WriteEndElement()
        End If

        '- cac:DriverPerson (Modalidad TRANSPORTE PRIVADO)
        If GuiaRemisionBE.CodTipoMedioTransporte = "02" Then
            ' Mode "02" writes the driver. The document type, number and licence all come from the
            ' record, and the element list is fixed.
            writer.WriteStartElement("cac:DriverPerson")
            '- cbc:ID
            '   25. Tipo, número y nombres y apellidos del conductor
            '       Tipo de documento / Tabla "06"
            writer.WriteStartElement("cbc:ID")
            writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodDocIdentidadConductor)
            writer.WriteAttributeString("schemeName", "Documento de Identidad")
            writer.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            writer.WriteString(GuiaRemisionBE.NumDocIdentidadConductor)
            writer.WriteEndElement() '*** cbc:ID
            writer.WriteElementString("cbc:FirstName", GuiaRemisionBE.NombreConductor)
            ' FirstName and FamilyName both receive the whole NombreConductor value, so the same
            ' text appears twice.
            writer.WriteElementString("cbc:FamilyName", GuiaRemisionBE.NombreConductor)
            writer.WriteStartElement("cbc:JobTitle")
            writer.WriteString("Principal")
            writer.WriteEndElement()
            writer.WriteStartElement("cac:IdentityDocumentReference")
            '09. Número de la licencia de conducir del conductor
            writer.WriteStartElement("cbc:ID")
            writer.WriteString(GuiaRemisionBE.NroLicenciaConductor)
            writer.WriteEndElement()
            writer.WriteEndElement() '*** cac:IdentityDocumentReference
            writer.WriteEndElement() '*** cac:DriverPerson
        End If

        ' ShipmentStage closes here for every mode. A mode other than "01" or "02" leaves only
        ' TransportModeCode and TransitPeriod inside it.
        writer.WriteEndElement() '*** "cac:ShipmentStage"

        '============================================================================
        'Punto de llegada & Punto de Partida
        '============================================================================

        '- cac:Delivery
        writer.WriteStartElement("cac:Delivery")
        '   cac:Delivery/cac:DeliveryAddress
        writer.WriteStartElement("cac:DeliveryAddress")
        '   cac:DeliveryAddress/cbc:ID
        'Segun Numeral 2.3.
        writer.WriteStartElement("cbc:ID")
        ' The arrival ubigeo is tagged with the INEI scheme. The code is copied as stored, with no
        ' length check.
        writer.WriteAttributeString("schemeName", "Ubigeos")
        writer.WriteAttributeString("schemeAgencyName", "PE:INEI")
        writer.WriteString(GuiaRemisionBE.UbigeoPuntoLlegada)
        writer.WriteEndElement() '/cbc:ID

        'Cuando el motivo del traslado es 04
        If GuiaRemisionBE.CodMotivoTraslado = "04" Then
            '15. Código del establecimiento anexo - Punto de llegada (Solo Guias segun norma RS 226)
            writer.WriteStartElement("cbc:AddressTypeCode")
            ' Reason "04" adds the annex establishment code under the issuer's RUC. The city,
            ' subentity and district that follow take the record's origin-named fields, yet they
            ' sit in the arrival address.
            writer.WriteAttributeString("listID", EmisorBE.NumeroRUC)
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "Establecimientos anexos")
            writer.WriteString(GuiaRemisionBE.CodEstablecimientoDestino)
            writer.WriteEndElement()

            '16. Dirección de punto punto de llegada (solo para traslado entre establecimientos), debe incluir ubigeo, distrito, provincia y estado del punto de llegada
            writer.WriteElementString("cbc:CityName", GuiaRemisionBE.NomDepartamentoOrigen)
            writer.WriteElementString("cbc:CountrySubentity", GuiaRemisionBE.NomProvinciaOrigen)
            writer.WriteElementString("cbc:District", GuiaRemisionBE.NomDistritoOrigen)
        End If

        '   cac:DeliveryAddress/cac:AddressLine
        '   cac:DeliveryAddress/cac:AddressLine/cbc:Line
        writer.WriteStartElement("cac:AddressLine")
        '18. Dirección del punto de llegada
        writer.WriteElementString("cbc:Line", GuiaRemisionBE.DireccionPuntoLlegada)
        ' AddressLine must close before DeliveryAddress, and both must close before Despatch
        ' opens, because Despatch is a child of Delivery and not of DeliveryAddress.
        writer.WriteEndElement() '/cac:AddressLine
        writer.WriteEndElement() '/cac:DeliveryAddress

        '   cac:Despatch
        '   cac:Despatch/cac:DespatchAddress
        writer.WriteStartElement("cac:Despatch")
        ' cac:Despatch opens while cac:Delivery is still open, so the departure address ends up
        ' nested inside Delivery. The two closing calls at the end of this block close Despatch
        ' and then Delivery.
        writer.WriteStartElement("cac:DespatchAddress")
        '   cac:DespatchAddress/cbc:ID
        'Segun Numeral 2.3.
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeName", "Ubigeos")
        writer.WriteAttributeString("schemeAgencyName", "PE:INEI")
        writer.WriteString(GuiaRemisionBE.UbigeoPuntoPartida)
        writer.WriteEndElement() '*** cbc:ID

        'Cuando el motivo del traslado es 04
        If GuiaRemisionBE.CodMotivoTraslado = "04" Then
            '13. Código del establecimiento anexo - Punto de Partida (Solo Guias segun norma RS 226)
            writer.WriteStartElement("cbc:AddressTypeCode")
            ' For reason "04" the departure establishment code uses the same listID, the issuer's
            ' RUC, as the arrival code. No city or district fields are added on this side.
            writer.WriteAttributeString("listID", EmisorBE.NumeroRUC)
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "Establecimientos anexos")
            writer.WriteString(GuiaRemisionBE.CodEstablecimientoOrigen)
            writer.WriteEndElement()
        End If

        '   cac:DespatchAddress/cac:AddressLine
        '   cac:DespatchAddress/cac:AddressLine/cbc:Line
        writer.WriteStartElement("cac:AddressLine")
        '15. Dirección del punto de partida
        writer.WriteElementString("cbc:Line", GuiaRemisionBE.DireccionPuntoPartida)
        writer.WriteEndElement() '*** cac:AddressLine
        writer.WriteEndElement() '*** cac:DespatchAddress
        writer.WriteEndElement() '*** cac:Despatch

        ' Closing Delivery here leaves Shipment as the open element, so the vehicle unit and
        ' origin address below are its children.
        writer.WriteEndElement() '*** cac:Delivery

        '----------------------------------------------------
        'Informacion del vehiculo que traslada los productos
        '----------------------------------------------------
        '- cac:TransportHandlingUnit (Modalidad DE TRANSPORTE - TRANSPORTISTA PRIVADO)
        If GuiaRemisionBE.CodTipoMedioTransporte = "02" Then
            ' Only the main vehicle plate is written, as the ID of a single TransportEquipment,
            ' and only for mode "02".
            writer.WriteStartElement("cac:TransportHandlingUnit")
            writer.WriteStartElement("cac:TransportEquipment")
            '26. Vehiculos secundarios (solo placa de vehiculo)
            writer.WriteElementString("cbc:ID", GuiaRemisionBE.DesPlacaVehiculo)
            writer.WriteEndElement() '*** 
            writer.WriteEndElement() '*** TransportHandlingUnit
        End If

        '- cac:OriginAddress (Punto de Partida)
        '29. Punto de partida de los bienes
        writer.WriteStartElement("cac:OriginAddress")
        ' The origin repeats the departure ubigeo and address already written under Despatch, this
        ' time without the scheme attributes.
        writer.WriteElementString("cbc:ID", GuiaRemisionBE.UbigeoPuntoPartida)
        writer.WriteElementString("cbc:StreetName", GuiaRemisionBE.DireccionPuntoPartida)
        writer.WriteEndElement() '*** cac:OriginAddress
        'Nuevo

        If GuiaRemisionBE.CodAeropuertoDesembarque <> "" Or IsDBNull(GuiaRemisionBE.CodAeropuertoDesembarque) Then
            ' The port location is written only when the airport code is non-empty.
            writer.WriteStartElement("cac:FirstArrivalPortLocation")
            writer.WriteElementString("cbc:ID", GuiaRemisionBE.CodAeropuertoDesembarque)
            writer.WriteEndElement()
        End If
        'internacional
        writer.WriteEndElement() '*** cac:Shipment

        '- cac:DespatchLine
        '30. Detalle de los bienes a transportar
        For Each itemDetalle As GuiaRemisionItem In GuiaRemisionBE.Detalle

            ' One DespatchLine per detail item, in list order. An empty Detalle list produces a
            ' guide with no lines.
            writer.WriteStartElement("cac:DespatchLine")

            ' NroOrdenItem is used twice, as the line ID here and as LineID under
            ' OrderLineReference, so both always carry the same value.
            writer.WriteElementString("cbc:ID", itemDetalle.NroOrdenItem) '1

            '30.1. Cantidad y Unidad de Medida por item 
            writer.WriteStartElement("cbc:DeliveredQuantity")
            writer.WriteAttributeString("unitCode", itemDetalle.CodUnidadMedida)
            writer.WriteString(itemDetalle.Cantidad)
            ' The quantity text is copied as stored, and the unit code is copied unchecked into
            ' unitCode.
            writer.WriteEndElement() '*** cbc:DeliveredQuantity
            '30.4. Número de orden del ítem y placa del vehículo principal (Solo Guias segun norma RS 226)
            writer.WriteStartElement("cac:OrderLineReference")
            writer.WriteElementString("cbc:LineID", itemDetalle.NroOrdenItem)

            writer.WriteEndElement() '*** cac:OrderLineReference

            writer.WriteStartElement("cac:Item") 'Datos del Item

            writer.WriteStartElement("cbc:Description")
            '30.3. Descripción detallada por item
            writer.WriteCData(itemDetalle.DescripcionProducto)
            writer.WriteEndElement()
            writer.WriteStartElement("cac:SellersItemIdentification")
            '30.2. Código por item
            writer.WriteElementString("cbc:ID", itemDetalle.CodProducto)
            writer.WriteEndElement() '*** Cierre: SellersItemIdentification / Codigo del producto

            writer.WriteEndElement() '*** Cierre: Item

            writer.WriteEndElement() '*** Cierre: cbc:DespatchLine
        Next

        '----------------------------------------------------
        'Cierre
        '----------------------------------------------------

        writer.WriteEndDocument() 'etiqueta root

        'Cerrando flujo de escritura 
        writer.Close()
        ' WriteEndDocument closes any element still open, and Close flushes the file. The file
        ' must be closed before it is reopened just below.
        writer.Dispose()

        '----------------------------------------------------
        'Formateando cadena segun en el encoding que se genero el XML sino hay error en la visualización
        '----------------------------------------------------
        Dim sText As String = File.ReadAllText(RutaXML & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        ' XmlTextWriter names the encoding in lowercase in the declaration, for example
        ' encoding="iso-8859-1". This turns it into encoding="ISO-8859-1". The replacement also
        ' changes any matching lowercase text inside element values. Reading and writing with the
        ' same encoding keeps the other characters intact.
        sText = sText.Replace("iso-8859-1", "ISO-8859-1")
        System.IO.File.WriteAllText(RutaXML & NombreArchivo & Extension, sText, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        '----------------------------------------------------
        'Actualizando ruta del archivo XML
        '----------------------------------------------------
        SaveRutaArchivoXML(IdGuiaRemision, RutaXML & NombreArchivo & Extension)

        '----------------------------------------------------
        'Firmando archivo XML
        '----------------------------------------------------
        Dim FirmaXMLDAO As New FirmaXMLDAO
        ' Signing happens last, after the encoding-name rewrite, so the signed file is the one
        ' left on disk. "09" is passed as the document type, the same type SaveCloud and the file
        ' name use.
        FirmaXMLDAO.Create(EmisorBE, RutaXML & NombreArchivo & Extension, "09")


    End Sub

    ''' <summary>
    ''' Writes to the same path and file name as CreateFileXML21, so running either one replaces the
    ''' other's output. It adds catalogue attributes to the type code and hands the parties and
    ''' shipment to DatosEmisor, DatosDestinatario and DatosEnvio. As a result there is no
    ''' SellerSupplierParty, no reason-04 establishment codes and no vehicle unit.
    ''' </summary>
    Public Sub xCreateFileXML21(ByVal IdGuiaRemision As Integer)

        ' As in CreateFileXML21, the culture change outlives the call on this thread.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("es-PE")

        EmisorBE = EmisorDAO.GetByID(1)
        GuiaRemisionBE = GetByID(IdGuiaRemision)

        Dim RutaXML As String = SistemaDAO.GetRutaCarpetaSUNAT(EmisorBE, GuiaRemisionBE.FecEmision)
        Dim NombreArchivo As String = String.Empty
        Dim Extension As String = ".xml"

        NombreArchivo = EmisorBE.NumeroRUC

        '*** Construyendo el nombre del archivo ***
        '- Numero de RUC + el Tipo de Doc + Numero de Correlativo
        NombreArchivo = NombreArchivo & "-" & GuiaRemisionBE.CodTipoDocumentoSunat & "-" & GuiaRemisionBE.NumCorrelativo

        ' The writer is passed ByRef to the three helper methods below, and they continue writing
        ' into this same document.
        Dim writer As New XmlTextWriter(RutaXML & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        'Abriendo documento para su escritura 
        writer.WriteStartDocument(False)

        '=====================
        'Con formato
        writer.Formatting = Formatting.Indented

        'Con Indentación
        writer.Indentation = 0
        '=====================

        'Inicio -> Etiqueta principal (root) 
        writer.WriteStartElement("DespatchAdvice") 'cabecera
        writer.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2")
        writer.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        writer.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        writer.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
        writer.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")

        '================================================================================
        '												INICIO (UBL 2.0) 3.2.1. Extensiones UBL
        '================================================================================
        writer.WriteStartElement("ext:UBLExtensions")
        writer.WriteStartElement("ext:UBLExtension")
        writer.WriteStartElement("ext:ExtensionContent")
        writer.WriteEndElement()
        writer.WriteEndElement()
        writer.WriteEndElement()
        '================================================================================
        '												FIN (UBL 2.0) 3.2.1. Extensiones UBL
        '================================================================================

        '- cbc:UBLVersionID
        '   Version de la estructura del documento. Valor: '2.1'
        '   Rango:'1.0' ... '2.x' ; el valor por defecto es: '2.1'
        writer.WriteElementString("cbc:UBLVersionID", GuiaRemisionBE.VersionUbl)

        '- cbc:CustomizationID
        '   Versión de los contenidos y relaciones entre sus elementos
        '   Rango: "1.0",...,"2.x"; el valor por defecto es: "1.0"
        writer.WriteElementString("cbc:CustomizationID", GuiaRemisionBE.VersionDoc)

        '- cbc:ID
        '   Numero de la Guía de Remisión (Correlativo del Documento, es un número correlativo autogenerado por el sistema
        '   desde el software de facturación)
        '   Formato: serie - correlativo (Ej. EG01-1) 
        writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumCorrelativo)

        '- cbc:IssueDate
        '   Fecha de emisión del comprobante / Formato: YYYY-MM-DD
        writer.WriteElementString("cbc:IssueDate", GuiaRemisionBE.FecEmision)

        '- cbc:IssueTime
        '   Hora de emisión del comprobante / Formato: hh:mm:ss.ms
        writer.WriteElementString("cbc:IssueTime", GuiaRemisionBE.HoraEmision)

        '- cbc:DespatchAdviceTypeCode
        '   Tipo de comprobante / Catalogo No.01
        '   Valor:'09'
        writer.WriteStartElement("cbc:DespatchAdviceTypeCode")
        ' The type code carries catalogue 01 attributes here, where CreateFileXML21 writes a bare
        ' value.
        writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("listName", "Tipo de Documento")
        writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01")
        writer.WriteString(GuiaRemisionBE.CodTipoDocumentoSunat)
        writer.WriteEndElement()

        '- cbc:Note
        '   05. Observaciones Adicionales
        If GuiaRemisionBE.ObsGuiaRemision <> "" Or IsDBNull(GuiaRemisionBE.ObsGuiaRemision) Then
            writer.WriteStartElement("cbc:Note")
            writer.WriteCData(GuiaRemisionBE.ObsGuiaRemision)
            writer.WriteEndElement()
        End If

        '- cac:OrderReference
        '   6.1. Documento de BAJA que se informa referenciados en la guía
        If GuiaRemisionBE.NumDocumentoBaja <> "" Or IsDBNull(GuiaRemisionBE.NumDocumentoBaja) Then
            writer.WriteStartElement("cac:OrderReference")

            writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumDocumentoBaja) '01. Número del documento de baja

            writer.WriteStartElement("cbc:OrderTypeCode") '02. Código del documento de baja relacionado
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "SUNAT:Identificador de Tipo de Documento")
            writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01")
            writer.WriteString(GuiaRemisionBE.CodTipoDocumentoBajaSunat)
            writer.WriteEndElement()

            writer.WriteEndElement()
        End If
        '- cac:AdditionalDocumentReference
        '   11. Otros documentos relacionados
        '       Se usa solo si el motivo del traslado es 08
        If GuiaRemisionBE.CodMotivoTraslado = "08" Then
            writer.WriteStartElement("cac:AdditionalDocumentReference")

            writer.WriteElementString("cbc:ID", GuiaRemisionBE.NumDocumentoRelacionado) '01. Número del documento

            writer.WriteStartElement("cbc:DocumentTypeCode")
            writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
            writer.WriteAttributeString("listName", "SUNAT:Identificador de documento relacionado")
            writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo21")
            writer.WriteString(GuiaRemisionBE.CodTipoDocumentoRelacionado) '02. Código de otro documento relacionado
            writer.WriteEndElement()

            writer.WriteEndElement()
        End If

        '===================================================
        'Emisor 
        '===================================================
        DatosEmisor(writer, EmisorBE)

        '===================================================
        'Destinatario
        '===================================================
        DatosDestinatario(writer, GuiaRemisionBE)

        '===================================================
        'Envio
        '===================================================

        DatosEnvio(writer, GuiaRemisionBE)

        '----------------------------------------------------
        'Detalle
        '----------------------------------------------------
        '- cac:DespatchLine
        '30. Detalle de los bienes a transportar
        For Each itemDetalle As GuiaRemisionItem In GuiaRemisionBE.Detalle

            ' The line loop is the same as in CreateFileXML21, so both methods emit identical
            ' DespatchLine content for the same record.
            writer.WriteStartElement("cac:DespatchLine")

            writer.WriteElementString("cbc:ID", itemDetalle.NroOrdenItem) '1

            '30.1. Cantidad y Unidad de Medida por item 
            writer.WriteStartElement("cbc:DeliveredQuantity")
            writer.WriteAttributeString("unitCode", itemDetalle.CodUnidadMedida)
            writer.WriteString(itemDetalle.Cantidad)
            writer.WriteEndElement() '*** cbc:DeliveredQuantity
            '30.4. Número de orden del ítem y placa del vehículo principal (Solo Guias segun norma RS 226)
            writer.WriteStartElement("cac:OrderLineReference")
            writer.WriteElementString("cbc:LineID", itemDetalle.NroOrdenItem)

            writer.WriteEndElement() '*** cac:OrderLineReference

            writer.WriteStartElement("cac:Item") 'Datos del Item

            writer.WriteStartElement("cbc:Description")
            '30.3. Descripción detallada por item
            writer.WriteCData(itemDetalle.DescripcionProducto)
            writer.WriteEndElement()
            writer.WriteStartElement("cac:SellersItemIdentification")
            '30.2. Código por item
            writer.WriteElementString("cbc:ID", itemDetalle.CodProducto)
            writer.WriteEndElement() '*** Cierre: SellersItemIdentification / Codigo del producto

            writer.WriteEndElement() '*** Cierre: Item

            writer.WriteEndElement() '*** Cierre: cbc:DespatchLine
        Next

        '----------------------------------------------------
        'Cierre
        '----------------------------------------------------

        writer.WriteEndDocument() 'etiqueta root

        'Cerrando flujo de escritura 
        writer.Close()
        writer.Dispose()

        '----------------------------------------------------
        'Formateando cadena segun en el encoding que se genero el XML sino hay error en la visualización
        '----------------------------------------------------
        Dim sText As String = File.ReadAllText(RutaXML & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        ' As in CreateFileXML21, the declaration is rewritten before the path is saved and the
        ' file is signed.
        sText = sText.Replace("iso-8859-1", "ISO-8859-1")
        System.IO.File.WriteAllText(RutaXML & NombreArchivo & Extension, sText, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        '----------------------------------------------------
        'Actualizando ruta del archivo XML
        '----------------------------------------------------
        SaveRutaArchivoXML(IdGuiaRemision, RutaXML & NombreArchivo & Extension)

        '----------------------------------------------------
        'Firmando archivo XML
        '----------------------------------------------------
        Dim FirmaXMLDAO As New FirmaXMLDAO
        FirmaXMLDAO.Create(EmisorBE, RutaXML & NombreArchivo & Extension, "09")

    End Sub

    ''' <summary>
    ''' Comprimiendo XML para Guía de Remisión ()
    ''' </summary>
    ''' <param name="IdGuiaRemision"></param>
    ''' <remarks></remarks>
    Public Function ZipXML(ByVal IdGuiaRemision As Integer) As String

        ' The issuer is loaded but not used further in this method. The zip is located only from
        ' the guide's stored XML path.
        EmisorBE = EmisorDAO.GetByID(1)
        GuiaRemisionBE = New GuiaRemisionBE
        GuiaRemisionBE = GetByID(IdGuiaRemision)
        ' For example, ...\20100000001-09-T001-00000001.xml gives
        ' ...\20100000001-09-T001-00000001.zip in the same folder. EnviarGRE derives this same zip
        ' path itself and reads it, so this method must run before EnviarGRE.
        Dim ArchivoZIP = Path.ChangeExtension(GuiaRemisionBE.RutaComprobanteXML, "zip")

        ' FileMode.Create replaces any earlier zip of the same name. An empty stored path makes
        ' ChangeExtension return an empty string, and opening that path fails.
        Using fs As New FileStream(ArchivoZIP, FileMode.Create)
            Using archive As ZipArchive = New ZipArchive(fs, ZipArchiveMode.Create)
                ' The entry is named with the bare file name, with no folder, so the archive holds
                ' a single file at its root.
                Dim zippedfile As ZipArchiveEntry = archive.CreateEntry(Path.GetFileName(GuiaRemisionBE.RutaComprobanteXML))

                ' The entry receives the XML file's bytes as they are, so the signature still holds.
                Dim oStreamWriter As BinaryWriter = New BinaryWriter(zippedfile.Open())
                oStreamWriter.Write(My.Computer.FileSystem.ReadAllBytes(GuiaRemisionBE.RutaComprobanteXML))

                oStreamWriter.Flush()
                ' Closing the writer closes the entry's stream. The archive writes its directory
                ' when its Using block ends, so the zip is only complete after both blocks close.
                oStreamWriter.Close()
            End Using
        End Using

        Return ArchivoZIP
    End Function

    ''' <summary>
    ''' Loads the guide header and its detail lines from two result sets of
    ''' miratix_guia_remision_get_id.
    ''' </summary>
    Public Function GetByID(ByVal IdGuiaRemision As Integer) As GuiaRemisionBE

        ' ListBE receives the loaded entity at the end, but only BE is returned.
        Dim ListBE As New List(Of GuiaRemisionBE)
        Dim ListDetalle As New List(Of GuiaRemisionItem)
        Dim BE As New GuiaRemisionBE
        Dim BEDetalle As New GuiaRemisionItem
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_get_id"
        cmd.Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision

        Try
            cn.Open()

            dr = cmd.ExecuteReader

            ' With no header row, the method returns a new, default GuiaRemisionBE rather than
            ' Nothing, and it also stores that empty object in the BE property.
            If dr.HasRows Then
                ' If the procedure returned several header rows, each would overwrite the same
                ' fields, and the last row read would win.
                While dr.Read
                    BE.IdGuiaRemision = dr.ReadNullAsEmptyString("IdGuiaRemision")
                    BE.FecEmision = dr.ReadNullAsEmptyString("FecEmision")
                    BE.HoraEmision = dr.ReadNullAsEmptyString("HoraEmision")
                    BE.CodTipoDocumentoSunat = dr.ReadNullAsEmptyString("CodTipoDocumentoSunat")
                    BE.NumCorrelativo = dr.ReadNullAsEmptyString("NumCorrelativo")
                    BE.CodTipoDocIdentidadDestinatario = dr.ReadNullAsEmptyString("CodTipoDocIdentidadDestinatario")
                    BE.NumDocIdentidadDestinatario = dr.ReadNullAsEmptyString("NumDocIdentidadDestinatario")
                    BE.RazonSocialDestinatario = dr.ReadNullAsEmptyString("RazonSocialDestinatario")
                    BE.EmailDestinatario = dr.ReadNullAsEmptyString("EmailDestinatario")
                    BE.ObsGuiaRemision = dr.ReadNullAsEmptyString("ObsGuiaRemision")
                    BE.CodTipoDocumentoBajaSunat = dr.ReadNullAsEmptyString("CodTipoDocumentoBajaSunat")
                    BE.NumDocumentoBaja = dr.ReadNullAsEmptyString("NumDocumentoBaja")
                    BE.CodTipoDocumentoRelacionado = dr.ReadNullAsEmptyString("CodTipoDocumentoRelacionado")
                    BE.NumDocumentoRelacionado = dr.ReadNullAsEmptyString("NumDocumentoRelacionado")
                    BE.CodDocIdentidadTercero = dr.ReadNullAsEmptyString("CodDocIdentidadTercero")
                    BE.NumDocIdentidadTercero = dr.ReadNullAsEmptyString("NumDocIdentidadTercero")
                    BE.RazonSocialTercero = dr.ReadNullAsEmptyString("RazonSocialTercero")
                    BE.CodMotivoTraslado = dr.ReadNullAsEmptyString("CodMotivoTraslado")
                    BE.DesMotivoTraslado = dr.ReadNullAsEmptyString("DesMotivoTraslado")
                    BE.CodUnidadMedidaPesoBruto = dr.ReadNullAsEmptyString("CodUnidadMedidaPesoBruto")
                    BE.PesoBruto = dr.ReadNullAsEmptyString("PesoBruto")
                    BE.TotalBultos = dr.ReadNullAsEmptyString("TotalBultos")
                    BE.CodTipoMedioTransporte = dr.ReadNullAsEmptyString("CodTipoMedioTransporte")
                    BE.FecInicioTraslado = dr.ReadNullAsEmptyString("FecInicioTraslado")
                    BE.CodTipoDocIdentidadTransportista = dr.ReadNullAsEmptyString("CodTipoDocIdentidadTransportista")
                    BE.NumDocIdentidadTransportista = dr.ReadNullAsEmptyString("NumDocIdentidadTransportista")
                    BE.RazonSocialTransportista = dr.ReadNullAsEmptyString("RazonSocialTransportista")
                    BE.DesPlacaVehiculo = dr.ReadNullAsEmptyString("DesPlacaVehiculo")
                    BE.CodDocIdentidadConductor = dr.ReadNullAsEmptyString("CodDocIdentidadConductor")
                    BE.NumDocIdentidadConductor = dr.ReadNullAsEmptyString("NumDocIdentidadConductor")
                    BE.UbigeoPuntoLlegada = dr.ReadNullAsEmptyString("UbigeoPuntoLlegada")
                    BE.DireccionPuntoLlegada = dr.ReadNullAsEmptyString("DireccionPuntoLlegada")
                    BE.DesPlacaVehiculoPrincipal = dr.ReadNullAsEmptyString("DesPlacaVehiculoPrincipal")
                    BE.UbigeoPuntoPartida = dr.ReadNullAsEmptyString("UbigeoPuntoPartida")
                    BE.DireccionPuntoPartida = dr.ReadNullAsEmptyString("DireccionPuntoPartida")
                    BE.CodAeropuertoDesembarque = dr.ReadNullAsEmptyString("CodAeropuertoDesembarque")
                    BE.VersionUbl = dr.ReadNullAsEmptyString("VersionUbl")
                    BE.VersionDoc = dr.ReadNullAsEmptyString("VersionDoc")
                    BE.CodigoRespuesta = dr.ReadNullAsEmptyString("CodigoRespuesta")
                    BE.Observacion = dr.ReadNullAsEmptyString("Observacion")
                    BE.Estado = dr.ReadNullAsEmptyString("Estado")
                    BE.EstadoGuiaRemision = dr.ReadNullAsEmptyString("EstadoGuiaRemision")
                    BE.EstadoWeb = dr.ReadNullAsEmptyString("EstadoWeb")
                    BE.ValorFirma = dr.ReadNullAsEmptyString("ValorFirma")
                    BE.DigestValue = dr.ReadNullAsEmptyString("DigestValue")
                    BE.ArchivoXml = dr.ReadNullAsEmptyString("ArchivoXml")
                    BE.RutaRespuestaSunatXML = dr.ReadNullAsEmptyString("RutaRespuestaSunatXML")
                    ' RutaComprobanteXML and ArchivoXml both come from the ArchivoXml column. The
                    ' zip, pdf and reply-zip paths are all derived from it.
                    BE.RutaComprobanteXML = dr.ReadNullAsEmptyString("ArchivoXml")
                    ' ChangeExtension keeps the folder and name, for example D:\cpe\a.xml becomes
                    ' D:\cpe\a.zip and D:\cpe\a.pdf. RutaRespuestaSunatZIP gets the same value as
                    ' RutaComprobanteZIP. An empty column leaves all three paths empty.
                    BE.RutaComprobanteZIP = Path.ChangeExtension(dr.ReadNullAsEmptyString("ArchivoXml"), "zip")
                    BE.RutaComprobantePDF = Path.ChangeExtension(dr.ReadNullAsEmptyString("ArchivoXml"), "pdf")
                    BE.RutaRespuestaSunatZIP = Path.ChangeExtension(dr.ReadNullAsEmptyString("ArchivoXml"), "zip")
                    BE.Maquina = dr.ReadNullAsEmptyString("Maquina")
                    BE.IdUsuario = dr.ReadNullAsEmptyString("IdUsuario")
                    BE.FechaHoraSistemaExterno = dr.ReadNullAsEmptyDate("FechaHoraSistemaExterno")
                    BE.FechaHoraSunat = dr.ReadNullAsEmptyDate("FechaHoraSunat")
                    BE.FechaHoraWeb = dr.ReadNullAsEmptyDate("FechaHoraWeb")
                    BE.FechaRegistro = dr.ReadNullAsEmptyDate("FechaRegistro")
                    ' The correlativo is sliced by fixed position. "T001-00000123" gives the
                    ' series "T001" and, from the eight characters starting at index 5, the number
                    ' 123. A value shorter than 13 characters, or one with non-digits in that
                    ' range, throws, and the error is rethrown by the Catch below.
                    BE.SerieComprobante = dr.ReadNullAsEmptyString("NumCorrelativo").Substring(0, 4)
                    BE.NumeroComprobante = Convert.ToInt32(dr.ReadNullAsEmptyString("NumCorrelativo").Substring(5, 8))
                    BE.NombreConductor = dr.ReadNullAsEmptyString("NombreConductor")
                    BE.NroLicenciaConductor = dr.ReadNullAsEmptyString("NroLicenciaConductor")
                    BE.NroTicket = dr.ReadNullAsEmptyString("NroTicket")
                    BE.FechaHoraTicket = dr.ReadNullAsEmptyDate("FechaHoraTicket")
                    BE.CodEstablecimientoOrigen = dr.ReadNullAsEmptyString("CodEstablecimientoOrigen")
                    BE.CodEstablecimientoDestino = dr.ReadNullAsEmptyString("CodEstablecimientoDestino")
                    BE.NomDepartamentoOrigen = dr.ReadNullAsEmptyString("NomDepartamentoOrigen")
                    BE.NomProvinciaOrigen = dr.ReadNullAsEmptyString("NomProvinciaOrigen")
                    BE.NomDistritoOrigen = dr.ReadNullAsEmptyString("NomDistritoOrigen")
                    BE.FecEntregaTransportista = dr.ReadNullAsEmptyString("FecEntregaTransportista")
                End While

                ' The detail rows come from the procedure's second result set. That set is read
                ' only when the first set had at least one row.
                dr.NextResult()

                If dr.HasRows Then

                    While dr.Read

                        ' A new item is created for each row, so every entry added to Detalle is a
                        ' separate object.
                        BEDetalle = New GuiaRemisionItem
                        BEDetalle.IdGuiaRemisionDetalle = dr.ReadNullAsEmptyString("IdGuiaRemisionDetalle")
                        BEDetalle.IdGuiaRemision = dr.ReadNullAsEmptyString("IdGuiaRemision")
                        BEDetalle.NroOrdenItem = dr.ReadNullAsEmptyString("NroOrdenItem")
                        BEDetalle.CodProducto = dr.ReadNullAsEmptyString("CodProducto")
                        BEDetalle.CodUnidadMedida = dr.ReadNullAsEmptyString("CodUnidadMedida")
                        BEDetalle.Cantidad = dr.ReadNullAsEmptyString("Cantidad")
                        BEDetalle.DescripcionProducto = dr.ReadNullAsEmptyString("DescripcionProducto")

                        BE.Detalle.Add(BEDetalle)

                    End While

                    ' ListBE is filled only when both the header and the detail sets have rows.
                    ' The returned BE does not depend on it.
                    ListBE.Add(BE)

                End If

            End If

        Catch ex As Exception
            ' Only the message survives. The new Exception replaces the original type and stack,
            ' so a caller cannot catch SqlException or a conversion error by type.
            Throw New Exception(ex.Message)
        Finally

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        ' Loading a guide therefore always replaces the BE property, even when the returned entity
        ' is empty.
        Me.BE = BE

        Return BE

    End Function

    Public Function GetByIDXML(ByVal IdGuiaRemision As Integer) As String

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim dr As XmlReader = Nothing
        Dim xmlRes As New System.Xml.XmlDocument
        Dim Resultado As String = String.Empty

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_get_id_xml"
        cmd.Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision

        Try
            cn.Open()

            ' ExecuteXmlReader expects the procedure to return XML. Read moves onto the first
            ' node, and Load then builds the document from that position.
            dr = cmd.ExecuteXmlReader()
            dr.Read()

            xmlRes.Load(dr)
            Resultado = xmlRes.InnerXml

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        ' A bare declaration with no encoding is prepended to the inner XML. The returned value is
        ' a string, and no file is written.
        Return "<?xml version=""1.0""?>" & Resultado

    End Function

    Public Function GetByAll(ByVal FechaInicial As Date, ByVal FechaFinal As Date) As DataTable
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim dt As New DataTable

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_get_all"
        With cmd
            ' SqlDbType.Date drops the time part, so both bounds are passed as whole days.
            .Parameters.Add("@fechainicial", SqlDbType.Date).Value = FechaInicial
            .Parameters.Add("@fechafinal", SqlDbType.Date).Value = FechaFinal
        End With

        Try
            cn.Open()
            ' Load consumes the reader. The table's columns are whatever the procedure returns.
            dt.Load(cmd.ExecuteReader)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return dt

    End Function

    Public Function EstadoSunatUpdate(ByVal IdGuiaRemision As Integer, ByVal EstadoSunat As Integer) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim rpta As Boolean = False

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_estado_sunat_upd"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            .Parameters.Add("@Estado", SqlDbType.Int).Value = EstadoSunat
        End With

        Try

            cn.Open()

            ' ExecuteNonQuery reports affected rows. An unknown id gives 0, and a procedure
            ' running with SET NOCOUNT ON gives -1, so both of those return False even when no
            ' error occurred.
            Dim Resultado As Integer = cmd.ExecuteNonQuery
            If Resultado > 0 Then
                rpta = True
            End If

        Catch ex As Exception
            ' Throw ex rethrows the same exception object, with its stack trace restarting at this
            ' line.
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try
        Return rpta
    End Function

#Region "Guardar Ruta Archivo XML"

    Public Function SaveCloud(ByVal EmisorBE As EmisorBE, ByVal IDComprobante As Integer) As Boolean
        ' SecurityProtocol is a process-wide setting, so after this call every
        ' ServicePointManager-based connection in the process is limited to TLS 1.2.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' This uses the web database connection, not the one used by the other methods, and it
        ' records the guide there.
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantesWeb)
        Dim cmd As New SqlCommand
        Dim Resultado As Boolean = False
        Dim RutaCloud As String = String.Empty
        Dim BE As New GuiaRemisionBE

        BE = GetByID(IDComprobante)

        ' For RUC 20100000001 the folder prefix is "/r20100000001/". SaveCloudArchivos uploads to
        ' "r" followed by the RUC, matching this name without slashes.
        RutaCloud = "/r" & EmisorBE.NumeroRUC & "/"

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_comprobante_web_ins"

        With cmd.Parameters
            .Add("@IDComprobanteWeb", SqlDbType.Int).Direction = ParameterDirection.Output
            .Add("@IDComprobante", SqlDbType.Int).Value = BE.IdGuiaRemision
            .Add("@Tipo", SqlDbType.Char, 2).Value = BE.CodTipoDocumentoSunat
            .Add("@NumeroRUC", SqlDbType.VarChar, 15).Value = EmisorBE.NumeroRUC
            .Add("@NumeroCorrelativo", SqlDbType.VarChar, 20).Value = BE.NumCorrelativo
            .Add("@FechaEmision", SqlDbType.VarChar, 10).Value = BE.FecEmision
            ' Guides carry no amount, so the amount column is always recorded as 0.
            .Add("@Importe", SqlDbType.Decimal).Value = 0.0
            ' Only the file names are kept, under the cloud prefix, for example
            ' /r20100000001/20100000001-09-T001-00000001.pdf. The local folders are dropped.
            .Add("@RutaArchivoPDF", SqlDbType.VarChar, 500).Value = RutaCloud & Path.GetFileName(BE.RutaComprobantePDF)
            .Add("@RutaArchivoXML", SqlDbType.VarChar, 500).Value = RutaCloud & Path.GetFileName(BE.RutaComprobanteXML)
            ' Date.Now is the local time of the machine running this code.
            .Add("@FechaRegistro", SqlDbType.DateTime).Value = Date.Now
            .Add("@CodLocal", SqlDbType.VarChar, 10).Value = EmisorBE.CodigoLocal
        End With

        Try

            cn.Open()

            'Ejecutar operacion de G/R
            Dim ResultadoSQL As Integer = cmd.ExecuteNonQuery

            'Validacion de la Transaccion
            If ResultadoSQL > 0 Then
                Resultado = True
            End If

        Catch ex As Exception
            Throw ex

        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Resultado
    End Function

    Public Function SaveCloudArchivos(ByVal EmisorBE As EmisorBE, ByVal IDComprobante As Integer) As Boolean

        Dim Resultado As Boolean = False
        Dim BE As New GuiaRemisionBE()
        BE = GetByID(IDComprobante)

        ' AndAlso uploads the PDF only after the XML upload returns True. The result is True only
        ' when both uploads succeed, and a failed XML upload skips the PDF entirely.
        If ToolsAzure.SaveStorageFiles("", "r" + EmisorBE.NumeroRUC, BE.RutaComprobanteXML) AndAlso ToolsAzure.SaveStorageFiles("", "r" + EmisorBE.NumeroRUC, BE.RutaComprobantePDF) Then
            Resultado = True
        End If

        Return Resultado

    End Function

    Public Function SaveRutaArchivoXML(ByVal IdGuiaRemision As Integer, ByVal RutaCarpetaXML As String) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim Resultado As Boolean = False

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_ruta_update"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            .Parameters.Add("@RutaArchivoXml", SqlDbType.VarChar, 500).Value = RutaCarpetaXML
            ' Saving the path also resets the status to PendienteEnvio, so regenerating a guide
            ' marks it unsent again.
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.PendienteEnvio
        End With

        Try
            cn.Open()

            Dim Actualizar As Integer = cmd.ExecuteNonQuery

            If Actualizar > 0 Then
                Resultado = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Resultado

    End Function

#End Region

#Region "Guardar Constancia de Recepcion SUNAT"

    Public Function UnZipXML(ByVal NombreArchivo As String) As Boolean
        Dim Resultado As Boolean = False
        ' Entries are extracted next to the zip itself. A bare file name with no folder falls back
        ' to the current directory through ".".
        Dim CarpetaDestino As String = Path.GetDirectoryName(NombreArchivo)
        Dim CarpetaBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(CarpetaDestino), ".", CarpetaDestino))
        ' The trailing separator makes the prefix test below compare whole folder names. Without
        ' it, a base of "C:\sunat" would also accept "C:\sunat2\a.xml".
        If Not CarpetaBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            CarpetaBase &= Path.DirectorySeparatorChar
        End If
        Using archive = ZipFile.OpenRead(NombreArchivo)
            For Each zarchivo As ZipArchiveEntry In archive.Entries
                ' Only entries whose names end in .xml, in any letter case, are extracted. The
                ' rest of the archive is ignored.
                If zarchivo.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    ' GetFullPath resolves ".." segments, and a rooted entry name makes Combine
                    ' return that name alone. For example, "..\x.xml" resolves outside the base
                    ' folder and is skipped by the prefix test below.
                    Dim RutaDestino As String = Path.GetFullPath(Path.Combine(CarpetaBase, zarchivo.FullName))
                    If Not RutaDestino.StartsWith(CarpetaBase, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    ' True overwrites a file of the same name, so a repeated reply for the same
                    ' guide replaces the earlier extraction.
                    zarchivo.ExtractToFile(RutaDestino, True)
                    Resultado = True
                End If
            Next
        End Using

        ' True means at least one XML entry was extracted. An archive with no .xml entry inside
        ' the folder returns False.
        Return Resultado
    End Function

    Public Function SaveRutaArchivoCdrXML(ByVal IdGuiaRemision As Integer, ByVal RutaCarpetaCdrXML As String) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim Resultado As Boolean = False

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_ruta_cdr_update"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            .Parameters.Add("@RutaArchivoCdrXml", SqlDbType.VarChar, 500).Value = RutaCarpetaCdrXML
            ' Saving the reply path sets the status to EnProceso. SaveConstanciaRecepcionXML then
            ' replaces that status with Aceptado or Rechazado.
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.EnProceso
        End With

        Try
            cn.Open()

            Dim Actualizar As Integer = cmd.ExecuteNonQuery

            If Actualizar > 0 Then
                Resultado = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Resultado

    End Function

    Public Function SaveConstanciaRecepcionXML(ByVal IdGuiaRemision As Integer) As Boolean
        Dim Resultado As Boolean = False

        Dim Nodo As String = String.Empty

        Dim ResponseCode As String = String.Empty
        Dim ReferenceID As String = String.Empty ' Numero de Factura o Nota de Credito o Debito
        Dim Description As String = String.Empty

        ' The reply path comes from the database, so SaveRutaArchivoCdrXML must have stored it
        ' first. An empty or missing path makes the reader fail when it opens.
        GuiaRemisionBE = GetByID(IdGuiaRemision)

        Using reader As New XmlTextReader(GuiaRemisionBE.RutaRespuestaSunatXML)
            ' With no resolver, external DTDs and entities referenced by the reply file are not
            ' fetched.
            reader.XmlResolver = Nothing

            While reader.Read

                Nodo = reader.Name

                Select Case reader.NodeType

                    Case XmlNodeType.Element

                        'Obtener el codigo de respuesta
                        If reader.Name = "cbc:ResponseCode" Then
                            reader.Read()
                            ResponseCode = reader.Value
                        End If

                        'Obtener el numero del comprobante
                        If reader.Name = "cbc:ReferenceID" Then
                            reader.Read()
                            ReferenceID = reader.Value 'Nro de Factura Electronica  
                        End If

                        'Obtener la descripcion del comprobante
                        If reader.Name = "cbc:Description" Then
                            reader.Read()
                            Description = reader.Value
                        End If

                        ' Walking the attributes only advances the reader, and no attribute value
                        ' is kept.
                        If reader.HasAttributes Then
                            While reader.MoveToNextAttribute
                            End While
                        End If
                    Case XmlNodeType.Text
                    Case XmlNodeType.EndElement
                End Select

            End While
        End Using

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_estado_update"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            ' Only the exact text "0" marks the guide as accepted. Any other code, or an empty one
            ' when no ResponseCode element was found, records it as rejected.
            .Parameters.Add("@Estado", SqlDbType.Int).Value = If(ResponseCode = "0", eEstadoSunat.Aceptado, eEstadoSunat.Rechazado)
            ' The code parameter is sized to 4 characters and the description to 4000, and longer
            ' values are cut to those sizes when sent.
            .Parameters.Add("@CodigoRespuesta", SqlDbType.VarChar, 4).Value = ResponseCode
            .Parameters.Add("@Observacion", SqlDbType.VarChar, 4000).Value = Description
        End With

        Try
            cn.Open()

            Dim Actualizar As Integer = cmd.ExecuteNonQuery

            If Actualizar > 0 Then
                Resultado = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Resultado

    End Function

    Public Function SaveConstanciaRecepcionZIP(ByVal IdGuiaRemision As Integer, ByVal ContenidoArchivoZIP() As Byte) As Boolean
        Dim Resultado As Boolean = False
        Dim RutaArchivoZIP As String = String.Empty

        Try

            GuiaRemisionBE = GetByID(IdGuiaRemision)

            '1. Construir la ruta donde se guardara la Constancia Recepcion ZIP
            '-- Obteniendo Nombre original el archivo
            RutaArchivoZIP = Path.GetFileNameWithoutExtension(GuiaRemisionBE.RutaComprobanteXML)
            '-- Añadiendo el Prefijo R- al archivo ZIP
            RutaArchivoZIP = "R-" & Path.ChangeExtension(RutaArchivoZIP, ".zip")

            ' The folder and name are joined with a backslash, not Path.Combine, so the folder
            ' must not already end in one.
            RutaArchivoZIP = Path.GetDirectoryName(GuiaRemisionBE.RutaComprobanteXML) & "\" & RutaArchivoZIP

            '2. Escribir el archivo ZIP
            File.WriteAllBytes(RutaArchivoZIP, ContenidoArchivoZIP)

            '3. Extraer Archivo XML del ZIP
            UnZipXML(RutaArchivoZIP)

            '5. Guardar ruta CDR-XML de la Factura
            SaveRutaArchivoCdrXML(IdGuiaRemision, Path.ChangeExtension(RutaArchivoZIP, ".xml"))

            '6. Leemos el archivo CdrXML y guardamos la respuesta de la SUNAT
            SaveConstanciaRecepcionXML(IdGuiaRemision)

            ' The method either returns True or throws. Any failure in the chain is rethrown with
            ' a Spanish prefix that says the SUNAT reply file was not saved.
            Resultado = True

        Catch ex As Exception
            Throw New Exception("No se guardo el archivo de respuesta de la SUNAT. " & ex.Message)
        End Try

        Return Resultado
    End Function

#End Region

    Public Function SaveExcepcion(ByVal BE As ExcepcionBE) As Boolean

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim rpta As Boolean = False

        ' The exception code is normalized through Tools.Num before it is sent in the 4-character
        ' parameter.
        BE.CodigoExcepcion = Tools.Num(BE.CodigoExcepcion)

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_excepcion_upd"
        With cmd
            ' IDComprobante is the guide id here, and the same procedure records the status, code,
            ' description and time together.
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = BE.IDComprobante
            .Parameters.Add("@IdEstado", SqlDbType.Int).Value = BE.IDEstado
            .Parameters.Add("@CodigoExcepcion", SqlDbType.VarChar, 4).Value = BE.CodigoExcepcion
            .Parameters.Add("@Descripcion", SqlDbType.VarChar, 4000).Value = BE.Descripcion
            .Parameters.Add("@FechaHora", SqlDbType.DateTime).Value = BE.FechaHora
        End With

        Try

            cn.Open()

            Dim Resultado As Integer = cmd.ExecuteNonQuery
            If Resultado > 0 Then
                rpta = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return rpta

    End Function

    Public Function SaveEstadoWeb(ByVal IdGuiaRemision As Integer, ByVal IDEstadoWeb As eEstadoWeb, ByVal FechaWeb As Date) As Boolean

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim Resultado As Boolean = False

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_estado_web"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            ' The enum is sent as its integer value.
            .Parameters.Add("@IdEstadoWeb", SqlDbType.Int).Value = IDEstadoWeb
            .Parameters.Add("@FechaHoraWeb", SqlDbType.DateTime).Value = FechaWeb
        End With

        Try

            cn.Open()

            'Ejecutar operacion
            Dim EjecutarTransaccion As Integer = cmd.ExecuteNonQuery

            'Validacion de la Transaccion
            If EjecutarTransaccion > 0 Then
                Resultado = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return Resultado

    End Function

    Public Function UpdateNroTicket(ByVal IdGuiaRemision As Integer, ByVal NroTicket As String, ByVal FechaHoraTicket As Date?) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand
        Dim rpta As Boolean = False

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_guia_remision_ticket_upd"
        With cmd
            .Parameters.Add("@IdGuiaRemision", SqlDbType.Int).Value = IdGuiaRemision
            ' A Date? with no value is passed as Nothing, which ADO.NET does not send as SQL NULL.
            ' The procedure then sees the parameter as not supplied.
            .Parameters.Add("@FechaHoraTicket", SqlDbType.DateTime).Value = FechaHoraTicket
            .Parameters.Add("@NroTicket", SqlDbType.VarChar, 50).Value = NroTicket
        End With

        Try

            cn.Open()

            Dim Resultado As Integer = cmd.ExecuteNonQuery
            If Resultado > 0 Then
                rpta = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return rpta
    End Function

#Region "GRE API"

    ''' <summary>
    ''' Submits the zipped, signed guide and returns the parsed reply. A failed call, an unreadable
    ''' reply or a failed ticket update reaches the caller as an exception.
    ''' </summary>
    Public Function EnviarGRE(ByVal GuiaRemisionBE As GuiaRemisionBE, ByVal EmisorBE As EmisorBE) As ResultEnvioGRE

        Dim Result As New ResultEnvioGRE

        Dim RutaArchivoZIP As String
        ' The zip is expected beside the XML, under the same name, as ZipXML writes it. Reading it
        ' happens before the Try, so a missing file throws directly to the caller.
        RutaArchivoZIP = Path.ChangeExtension(GuiaRemisionBE.RutaComprobanteXML, "zip")

        Dim NombreSinExtension As String
        NombreSinExtension = Path.GetFileNameWithoutExtension(RutaArchivoZIP)

        Dim ArchivoBytes = File.ReadAllBytes(RutaArchivoZIP)
        Dim ArchivoBase64 As String = Convert.ToBase64String(ArchivoBytes)

        Dim hash As String = ""
        Using sha256 As SHA256 = SHA256.Create()
            Dim hashBytes As Byte() = sha256.ComputeHash(ArchivoBytes)
            ' SHA-256 of the exact zip bytes, written as lowercase hex with two characters per
            ' byte, for example 0x0A becomes "0a". The result is always 64 characters.
            hash = String.Concat(hashBytes.Select(Function(x) x.ToString("x2")))
        End Using

        ' The bearer token is taken as stored on the issuer. This method neither checks it nor
        ' renews it.
        Dim tokenid As String = EmisorBE.TokenId
        ' The base address is the UrlApiSunatGRE setting, which GetStatusGRE uses as well.
        Dim urlSunat As String = ConexionDAO.GetUrlApiSunatGRE()

        ' Serialized as
        ' {"archivo":{"nomArchivo":"<name>.zip","arcGreZip":"<base64>","hashZip":"<hex>"}}. The
        ' anonymous type's property names become the JSON keys, so renaming them changes the
        ' request.
        Dim obj As New With {
            .archivo = New With {
                .nomArchivo = String.Format("{0}.zip", NombreSinExtension),
                .arcGreZip = ArchivoBase64,
                .hashZip = hash
            }
        }

        ' A failure inside this block is rethrown, so it reaches the caller like the file read above.
        Try
            Dim JsonBE As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            Dim client = New RestClient(urlSunat)
            ' The name without extension, for example 20100000001-09-T001-00000001, is also the
            ' last segment of the request path.
            Dim requestPOST = New RestRequest(String.Format("/v1/contribuyente/gem/comprobantes/{0}", NombreSinExtension), Method.Post)

            'Set the authorization header.
            requestPOST.AddHeader("Authorization", String.Format("Bearer {0}", tokenid))
            requestPOST.AddParameter("application/json", JsonBE, ParameterType.RequestBody)
            Dim responsePOST As RestResponse = client.Execute(requestPOST)
            ' RestSharp's Execute does not throw on HTTP error statuses, so an error body is
            ' deserialized the same way. An empty body deserializes to Nothing, and the numTicket
            ' check below then throws.
            Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResultEnvioGRE)(responsePOST.Content)

            ' The ticket and reception time are stored only when the reply carries a ticket. The
            ' Boolean from UpdateNroTicket is ignored, and only its exceptions stop the method.
            If Result.numTicket IsNot Nothing Then
                UpdateNroTicket(GuiaRemisionBE.IdGuiaRemision, Result.numTicket, Result.fecRecepcion)
            End If

        Catch ex As Exception
            Throw ex
        End Try

        ' An error reply without a ticket is still returned as a deserialized result, so the
        ' caller must inspect its fields.
        Return Result

    End Function

    ''' <summary>
    ''' Rethrows a failed request, and returns Nothing when the response body is empty.
    ''' </summary>
    Public Function GetStatusGRE(ByVal IdGuiaRemision As Integer, ByVal EmisorBE As EmisorBE) As StatusGRE

        Dim Result As New StatusGRE

        Dim GRBE As New GuiaRemisionBE
        ' The ticket saved by EnviarGRE is read back from the database. With no ticket, the
        ' request path ends in "envios/" with nothing after it.
        GRBE = GetByID(IdGuiaRemision)

        Try

            ' A new HttpClient is created on every call, and the token header is added to this one
            ' request only.
            Dim client As HttpClient = New HttpClient()

            Dim request = New HttpRequestMessage(HttpMethod.Get, String.Format("{0}/v1/contribuyente/gem/comprobantes/envios/{1}", ConexionDAO.GetUrlApiSunatGRE(), GRBE.NroTicket))

            request.Headers.Add("Authorization", String.Format("Bearer {0}", EmisorBE.TokenId))

            ' .Result blocks the calling thread until the response arrives. Failures arrive
            ' wrapped in AggregateException and are rethrown.
            Dim response As HttpResponseMessage = client.SendAsync(request).Result

            ' The body is deserialized whatever the HTTP status, so an error body is mapped onto
            ' StatusGRE as far as its field names match.
            Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of StatusGRE)(response.Content.ReadAsStringAsync().Result)

        Catch ex As Exception
            Throw ex
        End Try

        Return Result

    End Function
#End Region

#Region "Metodos XML - v1.20"
    ''' <summary>
    ''' The writer must already have an open DespatchAdvice element. The method appends one complete
    ''' DespatchSupplierParty, with the RUC and catalogue 06 attributes and with RazonSocial as both
    ''' PartyName and RegistrationName.
    ''' </summary>
    Public Sub DatosEmisor(ByRef writer As XmlTextWriter, ByVal EmisorBE As EmisorBE)
        '===================================================
        'Emisor 
        '===================================================

        '- cac:DespatchSupplierParty
        'Emisor - Informacion del Proveedor de los bienes a transportar
        writer.WriteStartElement("cac:DespatchSupplierParty")
        writer.WriteStartElement("cac:Party")

        writer.WriteStartElement("cac:PartyIdentification")
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeID", "6")
        writer.WriteAttributeString("schemeName", "Documento de Identidad")
        writer.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        writer.WriteString(EmisorBE.NumeroRUC)
        writer.WriteEndElement()
        writer.WriteEndElement()

        writer.WriteStartElement("cac:PartyName")
        writer.WriteStartElement("cbc:Name")
        writer.WriteCData(EmisorBE.RazonSocial)
        writer.WriteEndElement()
        writer.WriteEndElement()

        writer.WriteStartElement("cac:PartyLegalEntity")
        writer.WriteStartElement("cbc:RegistrationName")
        writer.WriteCData(EmisorBE.RazonSocial)
        writer.WriteEndElement() '*** cbc:RegistrationName
        writer.WriteEndElement() '*** cac:PartyLegalEntity

        writer.WriteEndElement() 'cac:Party
        writer.WriteEndElement() 'cac:DespatchSupplierParty
    End Sub
    ''' <summary>
    ''' Appends a complete DeliveryCustomerParty to the open document. The recipient's document type
    ''' code, number and name come from the guide, and the scheme attributes are fixed text.
    ''' </summary>
    Public Sub DatosDestinatario(ByRef writer As XmlTextWriter, ByVal GuiaRemisionBE As GuiaRemisionBE)
        '===================================================
        'Destinatario
        '===================================================

        '- cac:DeliveryCustomerParty
        'Datos del Destinatario
        writer.WriteStartElement("cac:DeliveryCustomerParty")
        writer.WriteStartElement("cac:Party")

        '   cac:PartyIdentification
        writer.WriteStartElement("cac:PartyIdentification")

        '- cac:PartyIdentification/cbc:ID
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodTipoDocIdentidadDestinatario)
        writer.WriteAttributeString("schemeName", "Documento de Identidad")
        writer.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        writer.WriteString(GuiaRemisionBE.NumDocIdentidadDestinatario)
        writer.WriteEndElement() '*** cbc:ID

        writer.WriteEndElement() '*** cac:PartyIdentification

        writer.WriteStartElement("cac:PartyLegalEntity")

        '- cac:PartyLegalEntity/cbc:RegistrationName
        writer.WriteStartElement("cbc:RegistrationName")
        writer.WriteCData(GuiaRemisionBE.RazonSocialDestinatario)
        writer.WriteEndElement() '*** cbc:RegistrationName

        writer.WriteEndElement() 'cac:PartyLegalEntity

        writer.WriteEndElement() 'cac:Party
        writer.WriteEndElement() 'cac:DeliveryCustomerParty
    End Sub
    ''' <summary>
    ''' Unlike the inline shipment in CreateFileXML21, this writes the reason description and bultos
    ''' for every reason code, even when they are empty. It writes DriverPerson for every transport
    ''' mode, and it omits the loading event, vehicle unit and reason-04 establishment codes.
    ''' </summary>
    Public Sub DatosEnvio(ByRef writer As XmlTextWriter, ByVal GuiaRemisionBE As GuiaRemisionBE)
        'Datos del envio
        writer.WriteStartElement("cac:Shipment")

        '   cbc:ID
        writer.WriteElementString("cbc:ID", "1")

        ' código de motivo de traslado
        writer.WriteStartElement("cbc:HandlingCode")
        writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("listName", "Motivo de traslado")
        writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo20")
        writer.WriteString(GuiaRemisionBE.CodMotivoTraslado)
        ' The reason code is tagged with catalogue 20. The description written next is not
        ' conditional on the code.
        writer.WriteEndElement() 'cabecera

        ' Descripción de motivo de traslado
        writer.WriteElementString("cbc:HandlingInstructions", GuiaRemisionBE.DesMotivoTraslado)


        ' Peso bruto
        writer.WriteStartElement("cbc:GrossWeightMeasure")
        writer.WriteAttributeString("unitCode", GuiaRemisionBE.CodUnidadMedidaPesoBruto)
        writer.WriteString(GuiaRemisionBE.PesoBruto)
        ' TotalBultos is written next as stored, with no numeric or positive check, so an empty or
        ' "0" value still produces the element.
        writer.WriteEndElement()

        ' Total Bultos
        writer.WriteElementString("cbc:TotalTransportHandlingUnitQuantity", GuiaRemisionBE.TotalBultos)

        '   - cacShipmentStage
        writer.WriteStartElement("cac:ShipmentStage")

        '   - cbc:TransportModeCode
        'Modalidad de Transporte  / Codigo de Tabla 18
        writer.WriteStartElement("cbc:TransportModeCode")
        writer.WriteAttributeString("listAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("listName", "Motivo de traslado")
        writer.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo18")
        ' The mode code is copied as stored under catalogue 18 attributes, and only "01" adds the
        ' carrier block below.
        writer.WriteString(GuiaRemisionBE.CodTipoMedioTransporte)
        writer.WriteEndElement() 'cabecera

        '   - cacTransitPeriod
        writer.WriteStartElement("cac:TransitPeriod")

        '- cbc:StartDate
        '   Inicio de traslado / Formato: YYYY-MM-DD
        writer.WriteElementString("cbc:StartDate", GuiaRemisionBE.FecInicioTraslado)
        writer.WriteEndElement() '/cac:TransitPeriod

        '- cac:CarrierParty (Modalidad TRANSPORTE PUBLICO)
        If GuiaRemisionBE.CodTipoMedioTransporte = "01" Then
            ' For mode "01" the carrier's name is written twice, as PartyName and as
            ' RegistrationName, both from RazonSocialTransportista.
            writer.WriteStartElement("cac:CarrierParty")

            writer.WriteStartElement("cac:PartyIdentification")
            '05. Datos del transportista
            writer.WriteStartElement("cbc:ID")
            writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodTipoDocIdentidadTransportista)
            writer.WriteString(GuiaRemisionBE.NumDocIdentidadTransportista)
            writer.WriteEndElement()
            writer.WriteEndElement() '*** cac:PartyIdentification

            writer.WriteStartElement("cac:PartyName")
            writer.WriteStartElement("cbc:Name")
            writer.WriteCData(GuiaRemisionBE.RazonSocialTransportista)
            writer.WriteEndElement()
            writer.WriteEndElement()

            writer.WriteStartElement("cac:PartyLegalEntity")
            writer.WriteStartElement("cbc:RegistrationName")
            writer.WriteCData(GuiaRemisionBE.RazonSocialTransportista)
            writer.WriteEndElement()
            writer.WriteEndElement() '*** cac:PartyLegalEntity

            writer.WriteEndElement() '*** /cac:CarrierParty
        End If

        '- cac:DriverPerson (Modalidad TRANSPORTE PRIVADO)
        writer.WriteStartElement("cac:DriverPerson")
        '- cbc:ID
        '   25. Tipo, número y nombres y apellidos del conductor
        '       Tipo de documento / Tabla "06"
        writer.WriteStartElement("cbc:ID")
        ' The driver block has no mode check and is written for every guide, so a mode-"01" guide
        ' carries both a carrier and a driver.
        writer.WriteAttributeString("schemeID", GuiaRemisionBE.CodDocIdentidadConductor)
        writer.WriteAttributeString("schemeName", "Documento de Identidad")
        writer.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        writer.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        writer.WriteString(GuiaRemisionBE.NumDocIdentidadConductor)
        writer.WriteEndElement() '*** cbc:ID
        writer.WriteElementString("cbc:FirstName", GuiaRemisionBE.NombreConductor)
        writer.WriteElementString("cbc:FamilyName", GuiaRemisionBE.NombreConductor)
        writer.WriteStartElement("cbc:JobTitle")
        writer.WriteString("Principal")
        writer.WriteEndElement()
        writer.WriteStartElement("cac:IdentityDocumentReference")
        '09. Número de la licencia de conducir del conductor
        writer.WriteStartElement("cbc:ID")
        writer.WriteString(GuiaRemisionBE.NroLicenciaConductor)
        writer.WriteEndElement()
        writer.WriteEndElement() '*** cac:IdentityDocumentReference
        writer.WriteEndElement() '*** cac:DriverPerson

        ' ShipmentStage closes after the driver, and the delivery addresses follow as direct
        ' children of Shipment.
        writer.WriteEndElement() '*** "cac:ShipmentStage"

        '============================================================================
        'Punto de llegada & Punto de Partida
        '============================================================================

        '- cac:Delivery
        writer.WriteStartElement("cac:Delivery")
        '   cac:Delivery/cac:DeliveryAddress
        writer.WriteStartElement("cac:DeliveryAddress")
        '   cac:DeliveryAddress/cbc:ID
        'Segun Numeral 2.3.
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeName", "Ubigeos")
        writer.WriteAttributeString("schemeAgencyName", "PE:INEI")
        writer.WriteString(GuiaRemisionBE.UbigeoPuntoLlegada)
        writer.WriteEndElement() '/cbc:ID

        '   cac:DeliveryAddress/cac:AddressLine
        '   cac:DeliveryAddress/cac:AddressLine/cbc:Line
        writer.WriteStartElement("cac:AddressLine")
        '18. Dirección del punto de llegada
        writer.WriteElementString("cbc:Line", GuiaRemisionBE.DireccionPuntoLlegada)
        writer.WriteEndElement() '/cac:AddressLine
        writer.WriteEndElement() '/cac:DeliveryAddress

        '   cac:Despatch
        '   cac:Despatch/cac:DespatchAddress
        writer.WriteStartElement("cac:Despatch")
        ' As in CreateFileXML21, Despatch is opened inside Delivery and closed before it.
        writer.WriteStartElement("cac:DespatchAddress")
        '   cac:DespatchAddress/cbc:ID
        'Segun Numeral 2.3.
        writer.WriteStartElement("cbc:ID")
        writer.WriteAttributeString("schemeName", "Ubigeos")
        writer.WriteAttributeString("schemeAgencyName", "PE:INEI")
        writer.WriteString(GuiaRemisionBE.UbigeoPuntoPartida)
        writer.WriteEndElement() '*** cbc:ID

        '   cac:DespatchAddress/cac:AddressLine
        '   cac:DespatchAddress/cac:AddressLine/cbc:Line
        writer.WriteStartElement("cac:AddressLine")
        '15. Dirección del punto de partida
        writer.WriteElementString("cbc:Line", GuiaRemisionBE.DireccionPuntoPartida)
        writer.WriteEndElement() '*** cac:AddressLine
        writer.WriteEndElement() '*** cac:DespatchAddress
        writer.WriteEndElement() '*** cac:Despatch

        writer.WriteEndElement() '*** cac:Delivery

        '- cac:OriginAddress (Punto de Partida)
        '29. Punto de partida de los bienes
        writer.WriteStartElement("cac:OriginAddress")
        ' The departure ubigeo and address are repeated as OriginAddress, after Delivery has
        ' closed.
        writer.WriteElementString("cbc:ID", GuiaRemisionBE.UbigeoPuntoPartida)
        writer.WriteElementString("cbc:StreetName", GuiaRemisionBE.DireccionPuntoPartida)
        writer.WriteEndElement() '*** cac:OriginAddress
        'Nuevo

        If GuiaRemisionBE.CodAeropuertoDesembarque <> "" Or IsDBNull(GuiaRemisionBE.CodAeropuertoDesembarque) Then
            ' The airport code adds the port location only when it is non-empty. Shipment is then
            ' closed, so the caller's detail lines follow at the root level.
            writer.WriteStartElement("cac:FirstArrivalPortLocation")
            writer.WriteElementString("cbc:ID", GuiaRemisionBE.CodAeropuertoDesembarque)
            writer.WriteEndElement()
        End If
        'internacional
        writer.WriteEndElement() '*** cac:Shipment
    End Sub
#End Region
#End Region
End Class
