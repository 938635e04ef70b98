Imports System.IO

''' <summary>
''' Issue 6: waybills sent to the GRE API (its stand-in), their ticket polled and their CDR stored.
''' </summary>
Public Class GreTests
    Inherits ConServidores

    <Fact>
    Public Sub GuiaRemision_EnviadaConsultadaYAceptada()
        Dim dao As New GuiaRemisionDAO
        Dim emisor = New EmisorDAO().GetByID(1)
        dao.CreateFileXML21(1)
        ' Each test runs the steps in the same order: build the file, zip it, then send.
        dao.ZipXML(1)

        ' The response holds the ticket, and the DAO also stores it, which is checked by reading
        ' the record back.
        Dim envio = dao.EnviarGRE(dao.GetByID(1), emisor)
        Assert.False(String.IsNullOrEmpty(envio.numTicket))
        Assert.Equal(envio.numTicket, dao.GetByID(1).NroTicket)

        ' The status call receives only the id and the emitter, not the ticket returned above.
        Dim estado = dao.GetStatusGRE(1, emisor)
        ' Response code and CDR flag are checked as one pair, so a failure shows both together.
        Assert.Equal({"0", "1"}, {estado.codRespuesta, estado.indCdrGenerado})
        ' arcCdr is handed unchanged to the same save used with ZipCDR elsewhere, so both must be
        ' in one format.
        Assert.True(dao.SaveConstanciaRecepcionZIP(1, estado.arcCdr))
        Dim be = dao.GetByID(1)
        Assert.Equal(eEstadoSunat.Aceptado, CType(be.Estado, eEstadoSunat))

        ' Procesar reads the stored response file by its path, together with the document id and
        ' the waybill kind.
        Dim cdr = New GuiaCDRServiceDAO().Procesar(be.RutaRespuestaSunatXML, 1, eTipoGuiaCDR.GuiaRemision)
        Assert.True(cdr.EsAceptado)
        ' The QR link must name the document by emitter, type, series and number.
        Assert.Contains("20100000001-09-T001-00000001", cdr.UrlQR)
    End Sub

    <Fact>
    Public Sub GuiaTransportista_EnviadaConsultadaYAceptada()
        Dim dao As New GuiaTransportistaDAO
        Dim emisor = New EmisorDAO().GetByID(1)
        dao.CreateFileXML21(2)
        dao.ZipXML(2)

        Dim envio = dao.EnviarGRE(dao.GetByID(2), emisor)
        Assert.Equal(envio.numTicket, dao.GetByID(2).NroTicket)

        Dim estado = dao.GetStatusGRE(2, emisor)
        Assert.Equal("0", estado.codRespuesta)
        Assert.True(dao.SaveConstanciaRecepcionZIP(2, estado.arcCdr))
        Dim be = dao.GetByID(2)
        Assert.Equal(eEstadoSunat.Aceptado, CType(be.Estado, eEstadoSunat))

        Dim cdr = New GuiaCDRServiceDAO().Procesar(be.RutaRespuestaSunatXML, 2, eTipoGuiaCDR.GuiaTransportista)
        Assert.Equal("0", cdr.CodigoRespuesta)
        Assert.Contains("20100000001-31-V001-00000002", cdr.UrlQR)
    End Sub

    <Fact>
    Public Sub NubefactApi_TokenEnvioYConsulta()
        Dim api As New NubefactApi
        ' A token must be obtained before any send through this client.
        Assert.False(String.IsNullOrEmpty(api.GetToken().access_token))

        Dim dao As New GuiaTransportistaDAO
        dao.CreateFileXML21(1)
        dao.ZipXML(1)
        Dim envio = api.EnviarGRE(dao.GetByID(1))
        Assert.Equal(envio.numTicket, dao.GetByID(1).NroTicket)

        ' Status is asked for by id alone.
        Dim estado = api.GetStatusGRE(1)
        Assert.Equal("0", estado.codRespuesta)
        Assert.NotEmpty(estado.arcCdr)
    End Sub

    <Fact>
    Public Sub RespuestaConErrores_DaElMensajeYNoGuardaTicket()
        Dim dao As New GuiaRemisionDAO
        dao.CreateFileXML21(2)
        ' The file name no longer matches the document's number.
        Dim otro = dao.GetByID(2).ArchivoXml.Replace("T001-00000002", "T001-00000099")
        File.Copy(dao.GetByID(2).ArchivoXml, otro)
        ' Pointing the record at the copy makes the following zip and send use the mismatched
        ' name.
        dao.SaveRutaArchivoXML(2, otro)
        dao.ZipXML(2)

        Dim envio = dao.EnviarGRE(dao.GetByID(2), New EmisorDAO().GetByID(1))
        Assert.Null(envio.numTicket)
        ' GetErrorStatus starts with the top-level message followed by " - ", then lists each
        ' error as "code: message".
        Assert.StartsWith(envio.msg & " - ", envio.GetErrorStatus())
        Assert.Contains(envio.errors.First().cod & ": " & envio.errors.First().msg, envio.GetErrorStatus())
        ' On error the stored ticket stays an empty string, not Nothing.
        Assert.Equal("", dao.GetByID(2).NroTicket)
    End Sub

    <Fact>
    Public Sub SinRespuestaDelApi_ElEnvioDaElError()
        Dim remision As New GuiaRemisionDAO, transportista As New GuiaTransportistaDAO
        Dim emisor = New EmisorDAO().GetByID(1)
        remision.CreateFileXML21(1)
        remision.ZipXML(1)
        transportista.CreateFileXML21(1)
        transportista.ZipXML(1)
        ' The settings are saved first and restored in Finally, because they are shared and every
        ' later test would otherwise call the dead address.
        Dim urls = {Ajustes("UrlApiSunatGRE"), Ajustes("UrlApiNubefactGRE")}
        ' Nothing listens on port 9 here.
        Ajustes("UrlApiSunatGRE") = "http://127.0.0.1:9"
        Ajustes("UrlApiNubefactGRE") = "http://127.0.0.1:9"
        Try
            ' ThrowsAny accepts any exception type, so a connection failure passes whether raised
            ' directly or wrapped.
            Assert.ThrowsAny(Of Exception)(Function() remision.EnviarGRE(remision.GetByID(1), emisor))
            Assert.ThrowsAny(Of Exception)(Function() transportista.EnviarGRE(transportista.GetByID(1), emisor))
            Assert.ThrowsAny(Of Exception)(Function() New NubefactApi().EnviarGRE(transportista.GetByID(1)))
        Finally
            Ajustes("UrlApiSunatGRE") = urls(0)
            Ajustes("UrlApiNubefactGRE") = urls(1)
        End Try
    End Sub

End Class
