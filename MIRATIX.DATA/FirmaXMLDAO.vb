Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

Public Class FirmaXMLDAO

    ''' <summary>
    ''' Signs the file in place with the emitter's certificate: an enveloped XML signature in
    ''' ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent, under the Id that cac:Signature
    ''' points at (or that a ds:Signature placeholder holds). The file keeps its encoding.
    ''' </summary>
    Public Sub Create(ByVal EmisorBE As EmisorBE, ByVal RutaXML As String, ByVal TipoDocumento As String)

        Dim Certificado As New X509Certificate2(EmisorBE.RutaCertificado, EmisorBE.ClaveCertificado, X509KeyStorageFlags.Exportable)

        Dim Documento As New XmlDocument With {.PreserveWhitespace = True}
        Documento.Load(RutaXML)

        Dim ns As New XmlNamespaceManager(Documento.NameTable)
        ns.AddNamespace("ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        ns.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        ns.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)

        Dim Contenido As XmlElement = Documento.SelectSingleNode("/*/ext:UBLExtensions/ext:UBLExtension/ext:ExtensionContent", ns)
        Dim Marcador As XmlElement = Contenido.SelectSingleNode("ds:Signature", ns)
        Dim Uri As XmlNode = Documento.SelectSingleNode("/*/cac:Signature/cac:DigitalSignatureAttachment/cac:ExternalReference/cbc:URI", ns)

        Dim IdFirma As String = "SignatureSP"
        If Uri IsNot Nothing Then
            IdFirma = Uri.InnerText.TrimStart("#"c)
        ElseIf Marcador IsNot Nothing Then
            IdFirma = Marcador.GetAttribute("Id")
        End If

        ' The placeholder goes before the digest is computed.
        Contenido.RemoveAll()

        Dim Firma As New SignedXml(Documento)
        Firma.SigningKey = Certificado.GetRSAPrivateKey()
        Firma.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
        Firma.Signature.Id = IdFirma

        Dim Referencia As New Reference("")
        Referencia.DigestMethod = SignedXml.XmlDsigSHA1Url
        Referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        Firma.AddReference(Referencia)

        Dim Clave As New KeyInfo()
        Clave.AddClause(New KeyInfoX509Data(Certificado))
        Firma.KeyInfo = Clave

        Firma.ComputeSignature()

        Contenido.AppendChild(Documento.ImportNode(Firma.GetXml(), True))

        ' Save writes with the encoding of the file's own declaration.
        Documento.Save(RutaXML)

    End Sub

End Class
