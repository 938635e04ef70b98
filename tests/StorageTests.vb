Imports System.IO
Imports Azure.Storage.Blobs

''' <summary>
''' Issue 7: a document's XML and PDF uploaded to its emitter's container (Azurite here).
''' </summary>
Public Class StorageTests
    Inherits ConServidores

    ''' <summary>
    ''' Writes the document's XML and, when asked, its PDF into this test's folder.
    ''' </summary>
    Private Function Archivos(nombre As String, conPdf As Boolean) As String
        ' Carpeta comes from the base class; CreateDirectory does nothing when the folder already
        ' exists.
        Directory.CreateDirectory(Carpeta)
        Dim xml = Path.Combine(Carpeta, nombre & ".xml")
        ' The document name is written inside the XML, so each file's bytes differ from the
        ' others.
        File.WriteAllText(xml, "<xml>" & nombre & "</xml>")
        ' The PDF sits beside the XML with the same base name; its last byte is the name's length,
        ' and CByte throws OverflowException above 255.
        If conPdf Then File.WriteAllBytes(Path.ChangeExtension(xml, "pdf"), {37, 80, 68, 70, CByte(nombre.Length)})
        Return xml
    End Function

    Private Shared Function Blob(nombre As String) As BlobClient
        ' Every blob is looked up in the single container "r20100000001", through the storage
        ' connection the DAOs use.
        Return New BlobContainerClient(ConexionDAO.GetConexionStorage(), "r20100000001").GetBlobClient(nombre)
    End Function

    Private Shared Sub SubidoIgual(ruta As String)
        ' The blob is found by file name alone and must match the local file byte for byte.
        Assert.Equal(File.ReadAllBytes(ruta), Blob(Path.GetFileName(ruta)).DownloadContent().Value.Content.ToArray())
    End Sub

    <Fact>
    Public Sub SaveCloudArchivos_SubeXmlYPdfDeCadaTipo()
        Dim emisor = New EmisorDAO().GetByID(1)
        Dim remision = Archivos("20100000001-09-T001-00000001", True)
        Dim transportista = Archivos("20100000001-31-V001-00000001", True)
        Dim nota = Archivos("20100000001-08-FD01-00000001", True)
        Dim retencion = Archivos("20100000001-20-R001-00000001", True)
        ' The paths are stored first, since the upload call receives only the emitter and the
        ' record id.
        Call New GuiaRemisionDAO().SaveRutaArchivoXML(1, remision)
        Call New GuiaTransportistaDAO().SaveRutaArchivoXML(1, transportista)
        Call New NotaDebitoDAO().SaveRutaArchivoXML(1, nota)
        Call New RetencionDAO().SaveNomFileXML(1, retencion)

        Assert.True(New GuiaRemisionDAO().SaveCloudArchivos(emisor, 1))
        Assert.True(New GuiaTransportistaDAO().SaveCloudArchivos(emisor, 1))
        Assert.True(New NotaDebitoDAO().SaveCloudArchivos(emisor, 1))
        Assert.True(New RetencionDAO().SaveCloudArchivos(emisor, 1))

        For Each archivo In {remision, transportista, nota, retencion}
            SubidoIgual(archivo)
            ' Each PDF is found by swapping the XML's extension.
            SubidoIgual(Path.ChangeExtension(archivo, "pdf"))
        Next
    End Sub

    <Fact>
    Public Sub SaveCloudArchivos_SinPdfDaFalseYNoSubeElPdf()
        Dim xml = Archivos("20100000001-09-T001-00000002", False)
        ' Deleting any earlier blob first means the final Exists check cannot pass because of a
        ' PDF left by another run.
        Blob("20100000001-09-T001-00000002.pdf").DeleteIfExists()
        Call New GuiaRemisionDAO().SaveRutaArchivoXML(2, xml)

        ' A missing PDF must make the upload report False.
        Assert.False(New GuiaRemisionDAO().SaveCloudArchivos(New EmisorDAO().GetByID(1), 2))
        Assert.False(Blob("20100000001-09-T001-00000002.pdf").Exists().Value)
    End Sub

End Class
