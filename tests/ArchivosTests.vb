Imports System.IO
Imports System.IO.Compression

Public Class ArchivosTests

    ''' <summary>
    ''' A fresh header is built on each call, so a test can strip a field without affecting the
    ''' others. The two lines each retain 15 of 500, which gives the totals of 30 retained and 970
    ''' paid.
    ''' </summary>
    Private Shared Function Header() As SunatRetentionXmlBuilder.RetentionHeader
        Dim h As New SunatRetentionXmlBuilder.RetentionHeader With {
            .SerieNumero = "R001-00000001", .IssueDate = #2026-12-01#, .TotalRetainedPen = 30D, .TotalPaidPen = 970D,
            .Agent = New SunatRetentionXmlBuilder.Party With {.Ruc = "20100000001", .RazonSocial = "AGENTE SAC", .Direccion = "AV. LIMA 123"},
            .Receiver = New SunatRetentionXmlBuilder.Party With {.Ruc = "20600000002", .RazonSocial = "PROVEEDOR SAC"}}
        For Each numero In {"F001-00000010", "F001-00000011"}
            h.RelatedDocuments.Add(New SunatRetentionXmlBuilder.RetentionDocumentLine With {
                .DocumentTypeCode = "01", .DocumentId = numero, .DocumentIssueDate = #2026-11-20#, .DocumentTotalAmount = 500D,
                .DocumentCurrency = "PEN", .PaymentId = "1", .PaymentAmount = 500D, .PaymentCurrency = "PEN", .PaymentDate = #2026-12-01#,
                .RetentionAmountPen = 15D, .RetentionDate = #2026-12-01#, .NetTotalPaidPen = 485D})
        Next
        Return h
    End Function

    <Fact>
    Public Sub BuildXml_EscribePartesYLineas_YRechazaCabeceraIncompleta()
        Dim sac As XNamespace = "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1"
        Dim cac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
        Dim cbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"

        Dim doc = New SunatRetentionXmlBuilder().BuildXml(Header())

        ' The agent's RUC must be the first cbc:ID under AgentParty, and the receiver's name must
        ' appear under ReceiverParty.
        Assert.Equal("20100000001", doc.Root.Element(cac + "AgentParty").Descendants(cbc + "ID").First().Value)
        Assert.Equal("PROVEEDOR SAC", doc.Root.Element(cac + "ReceiverParty").Descendants(cbc + "RegistrationName").First().Value)
        Assert.Equal({"F001-00000010", "F001-00000011"}, doc.Root.Elements(sac + "SUNATRetentionDocumentReference").Select(Function(e) e.Element(cbc + "ID").Value))
        ' The retained total of 30 must be written with two decimals.
        Assert.Equal("30.00", doc.Root.Element(cbc + "TotalInvoiceAmount").Value)

        Dim sinProveedor = Header()
        ' A blank receiver RUC must be rejected with ArgumentException.
        sinProveedor.Receiver.Ruc = ""
        Assert.Throws(Of ArgumentException)(Function() New SunatRetentionXmlBuilder().BuildXml(sinProveedor))
        Dim sinLineas = Header()
        ' A header with no related documents must be rejected the same way.
        sinLineas.RelatedDocuments.Clear()
        Assert.Throws(Of ArgumentException)(Function() New SunatRetentionXmlBuilder().BuildXml(sinLineas))
    End Sub

    <Fact>
    Public Sub CreateXML_SinRutaSeRechazaAntesDeEscribir()
        ' A whitespace-only path must be refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Call New SunatRetentionXmlBuilder().CreateXML(" ", New RetencionBE))
    End Sub

    <Fact>
    Public Sub UnZipXML_ExtraeSoloXmlDentroDeLaCarpeta()
        ' The zip sits in a "sub" folder, so the entry "../fuera.xml" would escape into its parent
        ' folder, which the last assertion checks.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "unzip-" & Guid.NewGuid().ToString("N"), "sub")
        Directory.CreateDirectory(carpeta)
        Dim zip = Path.Combine(carpeta, "R-a.zip")
        Using archivo = ZipFile.Open(zip, ZipArchiveMode.Create)
            For Each nombre In {"R-a.xml", "leeme.txt", "../fuera.xml"}
                Using w As New StreamWriter(archivo.CreateEntry(nombre).Open())
                    w.Write("<a/>")
                End Using
            Next
        End Using

        ' UnZipXML extracts the zip into its own folder. Only the .xml entry that stays inside
        ' that folder may be written; the text file and the escaping entry must not appear.
        Assert.True(New GuiaRemisionDAO().UnZipXML(zip))

        Assert.True(File.Exists(Path.Combine(carpeta, "R-a.xml")))
        Assert.False(File.Exists(Path.Combine(carpeta, "leeme.txt")))
        Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(carpeta), "fuera.xml")))
    End Sub

End Class
