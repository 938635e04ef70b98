Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Issue 5: the UBL files of each document, signed, zipped, and the CDR zip stored beside them.
''' </summary>
Public Class DocumentosTests
    Inherits ConServidores

    Private Shared ReadOnly cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Private Shared ReadOnly cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"

    ''' <summary>
    ''' Checks the file's name, declaration and signature, and returns it loaded.
    ''' </summary>
    Private Shared Function Documento(ruta As String, nombre As String) As XDocument
        ' The name is checked on the path string itself, so a wrong file name fails here as an
        ' equality with both names shown, before any read is attempted.
        Assert.Equal(nombre, Path.GetFileName(ruta))
        ' The declaration is plain ASCII, so this prefix check holds whatever encoding ReadAllText
        ' assumes for the rest of the file; case is ignored, so a lower-case encoding label also
        ' passes.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""ISO-8859-1""", File.ReadAllText(ruta), StringComparison.OrdinalIgnoreCase)
        ' The signature is verified on the raw bytes exactly as they sit on disk, not on text that
        ' XDocument has parsed and could reshape.
        Assert.True(FirmaValida(File.ReadAllBytes(ruta)))
        ' Load follows the declared encoding, so the accented names compared by the tests come
        ' back as the characters that were written.
        Return XDocument.Load(ruta)
    End Function

    ''' <summary>
    ''' Checks that the zip holds the signed file under its name, byte for byte, and that this copy verifies.
    ''' </summary>
    Private Shared Sub ZipConElFirmado(zip As String, ruta As String)
        Using archivo = ZipFile.OpenRead(zip), copia As New MemoryStream()
            ' Single throws when the archive holds no entry or more than one, so any extra file in
            ' the zip fails the test.
            Dim entrada = archivo.Entries.Single()
            ' Comparing FullName with the bare file name means the entry must sit at the archive
            ' root, with no folder prefix.
            Assert.Equal(Path.GetFileName(ruta), entrada.FullName)
            ' The entry is copied to memory once so the same bytes can be both compared and
            ' verified.
            entrada.Open().CopyTo(copia)
            ' Equal bytes show that zipping stored the signed file unchanged, with no
            ' re-serialisation that would break the signature.
            Assert.Equal(File.ReadAllBytes(ruta), copia.ToArray())
            Assert.True(FirmaValida(copia.ToArray()))
        End Using
    End Sub

    Private Shared Function Nombre(doc As XDocument, parte As String) As String
        ' Takes the first RegistrationName anywhere under the named direct child of the root; a
        ' missing party throws NullReferenceException and a party without a name throws
        ' InvalidOperationException from First.
        Return doc.Root.Element(cac + parte).Descendants(cbc + "RegistrationName").First().Value
    End Function

    ''' <summary>
    ''' Checks that nothing holds the file open any longer.
    ''' </summary>
    Private Shared Sub Cerrado(ruta As String)
        ' ReadWrite access with FileShare.None raises IOException while any other handle, even a
        ' reader, is still open; the empty Using releases this probe's own handle at once.
        Using New FileStream(ruta, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        End Using
    End Sub

    Private Shared Function Ids(doc As XDocument, parte As String) As String()
        ' Collects every cbc:ID at any depth under the party, in document order, so Contains
        ' passes wherever the identifier is nested.
        Return doc.Root.Element(cac + parte).Descendants(cbc + "ID").Select(Function(e) e.Value).ToArray()
    End Function

    <Fact>
    Public Sub GuiaRemision_CreateFileXML21_FirmadaConPartesYLineas()
        Dim dao As New GuiaRemisionDAO
        ' The file is generated first and the record read back afterwards, because the XML path
        ' and the state are only known through the stored row.
        dao.CreateFileXML21(1)
        Dim be = dao.GetByID(1)
        Dim doc = Documento(be.ArchivoXml, "20100000001-09-T001-00000001.xml")
        Assert.Equal(eEstadoSunat.PendienteEnvio, CType(be.Estado, eEstadoSunat))
        Assert.Contains("20100000001", Ids(doc, "DespatchSupplierParty"))
        Assert.Contains("20500000003", Ids(doc, "DeliveryCustomerParty"))
        Assert.Equal("COMERCIAL MUÑOZ & HIJOS S.A.C.", Nombre(doc, "DeliveryCustomerParty"))
        ' Public transport: the carrier's legal name, in both builders.
        Dim transportista = Function(d As XDocument) d.Descendants(cac + "CarrierParty").Descendants(cbc + "RegistrationName").Single().Value
        Assert.Equal("TRANSPORTES RAPIDOS DEL CENTRO S.A.C.", transportista(doc))
        ZipConElFirmado(dao.ZipXML(1), be.ArchivoXml)
        ' Only DespatchLine children of the root are taken; Value of SellersItemIdentification
        ' joins the text of its nested elements, which yields the product code in line order.
        Assert.Equal({"PRD-0001", "PRD-0002"}, doc.Root.Elements(cac + "DespatchLine").Select(Function(l) l.Descendants(cac + "SellersItemIdentification").First().Value))
        ' Motive 01: no related document block.
        Assert.Null(doc.Root.Element(cac + "AdditionalDocumentReference"))
        ' The path captured in be before this call is reloaded, so this check passes only if the
        ' second builder writes to that same file.
        dao.xCreateFileXML21(1)
        Assert.Equal("TRANSPORTES RAPIDOS DEL CENTRO S.A.C.", transportista(XDocument.Load(be.ArchivoXml)))
    End Sub

    <Fact>
    Public Sub GuiaRemision_xCreateFileXML21_MotivoOchoLlevaDocumentoRelacionado()
        Dim dao As New GuiaRemisionDAO
        ' Document 2 is built only by the second builder, which is the one expected to emit the
        ' related document block.
        dao.xCreateFileXML21(2)
        Dim ruta = dao.GetByID(2).ArchivoXml
        Dim doc = Documento(ruta, "20100000001-09-T001-00000002.xml")
        ' First AdditionalDocumentReference under the root, and its cbc:ID; a missing block throws
        ' NullReferenceException.
        Assert.Equal("118-2026-10-012345", doc.Root.Element(cac + "AdditionalDocumentReference").Element(cbc + "ID").Value)
        Assert.Equal("JOSÉ ÑAHUI QUISPE", Nombre(doc, "DeliveryCustomerParty"))
        ZipConElFirmado(dao.ZipXML(2), ruta)
        Assert.Equal(2, doc.Root.Elements(cac + "DespatchLine").Count())
    End Sub

    <Fact>
    Public Sub GuiaTransportista_CreateFileXML21_FirmadaConPartesYLineas()
        Dim dao As New GuiaTransportistaDAO
        dao.CreateFileXML21(1)
        Dim be = dao.GetByID(1)
        Dim doc = Documento(be.ArchivoXml, "20100000001-31-V001-00000001.xml")
        ' The state is compared as the plain number 2 rather than through the enum.
        Assert.Equal(2, be.Estado)
        Assert.Contains("20100000001", Ids(doc, "DespatchSupplierParty"))
        Assert.Equal("FERRETERÍA SÁNCHEZ E.I.R.L.", Nombre(doc, "DeliveryCustomerParty"))
        Assert.Equal(2, doc.Root.Elements(cac + "DespatchLine").Count())
        ' The second item is a good regulated by the authority: catalogue 55 code 7022.
        Dim regulado = doc.Descendants(cac + "AdditionalItemProperty").Single(Function(p) p.Element(cbc + "Name").Value = "Indicador de bien regulado por SUNAT")
        ' Code and value are compared as one pair, so a failure shows both together.
        Assert.Equal({"7022", "1"}, {regulado.Element(cbc + "NameCode").Value, regulado.Element(cbc + "Value").Value})
    End Sub

    <Fact>
    Public Sub NotaDebito_CreateFileXMLV21_FirmadaConImpuestosYLineas()
        Dim dao As New NotaDebitoDAO
        dao.CreateFileXMLV21(1)
        Dim be = dao.GetByID(1)
        Dim doc = Documento(be.RutaComprobanteXML, "20100000001-08-FD01-00000001.xml")
        ' The signature is found in the XML-DSig namespace; only the first one is read, and its Id
        ' is checked.
        Assert.Equal("SignatureSP", doc.Descendants(XName.Get("Signature", "http://www.w3.org/2000/09/xmldsig#")).First().Attribute("Id").Value)
        Dim impuesto = doc.Root.Element(cac + "TaxTotal")
        ' The stored total and the XML amount are compared as strings, so they must be formatted
        ' identically, decimals included.
        Assert.Equal(be.TotalIgvNotaDebito, impuesto.Element(cac + "TaxSubtotal").Element(cbc + "TaxAmount").Value)
        Assert.Equal("20500000003", Ids(doc, "AccountingCustomerParty").First())
        Assert.Equal("COMERCIAL MUÑOZ & HIJOS S.A.C.", Nombre(doc, "AccountingCustomerParty"))
        ' One DebitedQuantity per DebitNoteLine, in document order, so the line order matters as
        ' well as the values.
        Assert.Equal({"1.00", "1000.00"}, doc.Root.Elements(cac + "DebitNoteLine").Select(Function(l) l.Element(cbc + "DebitedQuantity").Value))
        ZipConElFirmado(dao.ZipXML(1), be.RutaComprobanteXML)
    End Sub

    <Fact>
    Public Sub Retencion_CreateFileXML21_FirmadaZipeadaYGuardada()
        Dim dao As New RetencionDAO
        dao.CreateFileXML21(2)
        Dim be = dao.GetById(2)
        Dim doc = Documento(be.XmlNombreArchivo, "20100000001-20-R001-00000002.xml")
        Assert.Equal(eEstadoSunat.PendienteEnvio, CType(be.IdEstadoSunat, eEstadoSunat))
        Assert.Equal("signatureKG", doc.Descendants(XName.Get("Signature", "http://www.w3.org/2000/09/xmldsig#")).First().Attribute("Id").Value)
        ' The references sit in the separate SUNAT aggregate namespace; only direct children of
        ' the root are counted.
        Assert.Equal(2, doc.Root.Elements(XName.Get("SUNATRetentionDocumentReference", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")).Count())
        Assert.Equal("JOSÉ ÑAHUI QUISPE", Nombre(doc, "ReceiverParty"))
        ' The zip path is derived from the XML path because generation alone is expected to leave
        ' the zip beside the file: ...-R001-00000002.xml gives ...-R001-00000002.zip.
        ZipConElFirmado(Path.ChangeExtension(be.XmlNombreArchivo, "zip"), be.XmlNombreArchivo)
    End Sub

    <Fact>
    Public Sub ZipXML_GuardaElXmlConSuNombreJuntoAlArchivo()
        Dim dao As New GuiaTransportistaDAO
        dao.CreateFileXML21(2)
        Dim ruta = dao.GetByID(2).ArchivoXml
        Dim zip = dao.ZipXML(2)
        ' ZipXML returns the XML path with its extension swapped, e.g. ...-V001-00000002.xml
        ' becomes ...-V001-00000002.zip.
        Assert.Equal(Path.ChangeExtension(ruta, "zip"), zip)
        ZipConElFirmado(zip, ruta)
    End Sub

    <Fact>
    Public Sub SaveConstanciaRecepcionZIP_GuardaExtraeYDejaElEstadoFinal()
        Dim remision As New GuiaRemisionDAO
        remision.CreateFileXML21(1)
        ' ZipCDR is given the document's base name, a response code and a description; a code of
        ' "0" leads to the accepted state.
        Assert.True(remision.SaveConstanciaRecepcionZIP(1, ZipCDR("20100000001-09-T001-00000001", "0", "Aceptada")))
        Dim gr = remision.GetByID(1)
        ' The expected path is the XML's folder plus "R-" and the document name; backslashes in
        ' the stored path are turned into the platform separator so the comparison also holds
        ' where "/" is used.
        Assert.Equal(Path.Combine(Path.GetDirectoryName(gr.ArchivoXml), "R-20100000001-09-T001-00000001.xml"), gr.RutaRespuestaSunatXML.Replace("\", Path.DirectorySeparatorChar))
        ' The received zip is kept beside the extracted response XML.
        Assert.True(File.Exists(Path.ChangeExtension(gr.RutaRespuestaSunatXML, "zip")))
        Assert.Equal(eEstadoSunat.Aceptado, CType(gr.Estado, eEstadoSunat))

        Dim transportista As New GuiaTransportistaDAO
        transportista.CreateFileXML21(1)
        ' The return value is not checked here; a non-zero response code must leave the waybill
        ' rejected.
        transportista.SaveConstanciaRecepcionZIP(1, ZipCDR("20100000001-31-V001-00000001", "2335", "Rechazada"))
        Assert.Equal(eEstadoSunat.Rechazado, CType(transportista.GetByID(1).Estado, eEstadoSunat))
        ' The extracted response file must have no handle left open once the save returns.
        Cerrado(transportista.GetByID(1).RutaRespuestaSunatXML)

        Dim nota As New NotaDebitoDAO
        nota.CreateFileXMLV21(1)
        nota.SaveConstanciaRecepcionZIP(1, ZipCDR("20100000001-08-FD01-00000001", "0", "Aceptada"))
        Assert.Equal(eEstadoSunat.Aceptado, CType(nota.GetByID(1).Estado, eEstadoSunat))
        Cerrado(nota.GetByID(1).RutaRespuestaSunatXML)

        Dim retencion As New RetencionDAO
        retencion.CreateFileXML21(1)
        retencion.SaveConstanciaRecepcionZIP(1, ZipCDR("20100000001-20-R001-00000001", "0", "Aceptado"))
        Dim rt = retencion.GetById(1)
        ' Retention records keep the CDR path in their own field rather than in
        ' RutaRespuestaSunatXML.
        Assert.True(File.Exists(rt.XmlNombreArchivoCDR))
        Assert.Equal(eEstadoSunat.Aceptado, CType(rt.IdEstadoSunat, eEstadoSunat))
    End Sub

End Class
