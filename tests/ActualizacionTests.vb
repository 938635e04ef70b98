Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Issue 4: the updates of every DAO, read back through GetByID (or the web database).
''' </summary>
Public Class ActualizacionTests
    Inherits ConServidores

    ''' <summary>
    ''' One fixed instant is shared by every call that takes a date, so each read-back can be
    ''' compared for exact equality.
    ''' </summary>
    Private Shared ReadOnly Hora As Date = #2026-12-15 10:30:00#

    ''' <summary>
    ''' Builds an error record for a given row id. The code "ERR-0104" is expected back as "0104",
    ''' with state "8", once SaveExcepcion has stored it.
    ''' </summary>
    Private Shared Function Excepcion(id As Integer) As ExcepcionBE
        Return New ExcepcionBE With {.IDComprobante = id, .IDEstado = eEstadoSunat.ErrorEnvio, .CodigoExcepcion = "ERR-0104", .Descripcion = "Sin conexion", .FechaHora = Hora}
    End Function

    <Fact>
    Public Sub GuiaRemision_ActualizacionesSeLeenYSinFilaDanFalse()
        Dim dao As New GuiaRemisionDAO
        Assert.True(dao.EstadoSunatUpdate(1, eEstadoSunat.ControlInterno))
        ' Right after EstadoSunatUpdate with ControlInterno, the stored state must read 6. This
        ' check comes before the saves below, which move it again.
        Assert.Equal(6, dao.GetByID(1).Estado)
        Assert.True(dao.SaveRutaArchivoXML(1, "/cpe/a.xml"))
        Assert.True(dao.SaveRutaArchivoCdrXML(1, "/cpe/R-a.xml"))
        Assert.True(dao.SaveEstadoWeb(1, eEstadoWeb.Publicado, Hora))
        Assert.True(dao.UpdateNroTicket(1, "TK-1", Hora))
        Dim be = dao.GetByID(1)
        Assert.Equal({"/cpe/a.xml", "/cpe/R-a.xml", "TK-1"}, {be.ArchivoXml, be.RutaRespuestaSunatXML, be.NroTicket})
        ' After the path, web-state and ticket saves, the test expects the state to read EnProceso
        ' rather than the 6 checked above.
        Assert.Equal(eEstadoSunat.EnProceso, CType(be.Estado, eEstadoSunat))
        Assert.Equal(eEstadoWeb.Publicado, CType(be.EstadoWeb, eEstadoWeb))
        Assert.Equal(Hora, be.FechaHoraTicket.Value)
        Assert.True(dao.SaveExcepcion(Excepcion(1)))
        be = dao.GetByID(1)
        ' SaveExcepcion must overwrite the state with 8 and store the code without its "ERR-"
        ' prefix, together with the description as the observation.
        Assert.Equal({"8", "0104", "Sin conexion"}, {be.Estado.ToString(), be.CodigoRespuesta, be.Observacion})

        ' No row has id 99. Each update must then report False instead of throwing, and this holds
        ' for every DAO tested here.
        Assert.False(dao.EstadoSunatUpdate(99, 1))
        Assert.False(dao.SaveRutaArchivoXML(99, "x"))
        Assert.False(dao.SaveRutaArchivoCdrXML(99, "x"))
        Assert.False(dao.SaveEstadoWeb(99, eEstadoWeb.Publicado, Hora))
        Assert.False(dao.UpdateNroTicket(99, "x", Hora))
        Assert.False(dao.SaveExcepcion(Excepcion(99)))
    End Sub

    <Fact>
    Public Sub GuiaTransportista_ActualizacionesSeLeenYSinFilaDanFalse()
        Dim dao As New GuiaTransportistaDAO
        Assert.True(dao.EstadoSunatUpdate(2, eEstadoSunat.ControlInterno))
        Assert.Equal(6, dao.GetByID(2).Estado)
        Assert.True(dao.SaveRutaArchivoXML(2, "/cpe/b.xml"))
        Assert.True(dao.SaveRutaArchivoCdrXML(2, "/cpe/R-b.xml"))
        Assert.True(dao.SaveEstadoWeb(2, eEstadoWeb.Publicado, Hora))
        Assert.True(dao.UpdateNroTicket(2, "TK-2", Hora))
        Dim be = dao.GetByID(2)
        Assert.Equal({"/cpe/b.xml", "/cpe/R-b.xml", "TK-2"}, {be.ArchivoXml, be.RutaRespuestaSunatXML, be.NroTicket})
        ' The same saves on a transporter guide are expected to leave state 5 and web state 2.
        Assert.Equal({5, 2}, {be.Estado, be.EstadoWeb})
        ' NubefactApi writes the ticket of the same row that the DAO reads. Passing Nothing as the
        ' date must store NULL, replacing the Hora set just above.
        Assert.True(New NubefactApi().UpdateNroTicket(2, "TK-3", Nothing))
        be = dao.GetByID(2)
        Assert.Equal("TK-3", be.NroTicket)
        Assert.Null(be.FechaHoraTicket)
        Assert.True(dao.SaveExcepcion(Excepcion(2)))
        be = dao.GetByID(2)
        Assert.Equal({"8", "0104", "Sin conexion"}, {be.Estado.ToString(), be.CodigoRespuesta, be.Observacion})

        Assert.False(dao.EstadoSunatUpdate(99, 1))
        Assert.False(dao.SaveRutaArchivoXML(99, "x"))
        Assert.False(dao.SaveRutaArchivoCdrXML(99, "x"))
        Assert.False(dao.SaveEstadoWeb(99, eEstadoWeb.Publicado, Hora))
        Assert.False(dao.UpdateNroTicket(99, "x", Hora))
        ' NubefactApi also returns False when the row is missing.
        Assert.False(New NubefactApi().UpdateNroTicket(99, "x", Hora))
        Assert.False(dao.SaveExcepcion(Excepcion(99)))
    End Sub

    <Fact>
    Public Sub NotaDebito_ActualizacionesSeLeenYSinFilaDanFalse()
        Dim dao As New NotaDebitoDAO
        Assert.True(dao.SaveRutaArchivoXML(1, "/cpe/c.xml"))
        Assert.True(dao.SaveRutaArchivoCdrXML(1, "/cpe/R-c.xml"))
        Assert.True(dao.SaveValorFirma(1, "digest=="))
        Assert.True(dao.SaveEstadoWeb(1, eEstadoWeb.Publicado, Hora))
        Dim be = dao.GetByID(1)
        Assert.Equal({"/cpe/c.xml", "/cpe/R-c.xml", "digest=="}, {be.RutaComprobanteXML, be.RutaRespuestaSunatXML, be.ValorFirma})
        ' No state update is called for the debit note, yet state 5 and web state 2 are expected
        ' after these saves.
        Assert.Equal({5, 2}, {be.Estado, be.EstadoWeb})
        Assert.True(dao.SaveExcepcion(Excepcion(1)))
        be = dao.GetByID(1)
        Assert.Equal({"8", "0104", "Sin conexion"}, {be.Estado.ToString(), be.CodigoRespuesta, be.Observacion})

        Assert.False(dao.SaveRutaArchivoXML(99, "x"))
        Assert.False(dao.SaveRutaArchivoCdrXML(99, "x"))
        Assert.False(dao.SaveValorFirma(99, "x"))
        Assert.False(dao.SaveEstadoWeb(99, eEstadoWeb.Publicado, Hora))
        Assert.False(dao.SaveExcepcion(Excepcion(99)))
    End Sub

    <Fact>
    Public Sub Retencion_ActualizacionesSeLeenYSinFilaDanFalse()
        Dim dao As New RetencionDAO
        ' Retention uses its own state method, which takes a note and a date. FecSunat must read
        ' back as Hora.
        Assert.True(dao.SaveEstadoSunat(1, eEstadoSunat.ControlInterno, "revisar", Hora))
        Assert.True(dao.SaveNomFileXML(1, "/cpe/d.xml"))
        Assert.True(dao.SaveRutaArchivoCdrXML(1, "/cpe/R-d.xml"))
        Assert.True(dao.SaveEstadoWeb(1, eEstadoWeb.Publicado, Hora))
        Dim be = dao.GetById(1)
        Assert.Equal({"/cpe/d.xml", "/cpe/R-d.xml"}, {be.XmlNombreArchivo, be.XmlNombreArchivoCDR})
        ' The state is passed as ControlInterno but must read back as 5 after the saves that
        ' follow.
        Assert.Equal({5, 2}, {be.IdEstadoSunat.Value, be.IdEstadoWeb.Value})
        Assert.Equal(Hora, be.FecSunat.Value)
        Assert.True(dao.SaveExcepcion(Excepcion(1)))
        Assert.Equal(8, dao.GetById(1).IdEstadoSunat)

        ' A missing row still gives False with an empty note and no date.
        Assert.False(dao.SaveEstadoSunat(99, 1, "", Nothing))
        Assert.False(dao.SaveNomFileXML(99, "x"))
        Assert.False(dao.SaveRutaArchivoCdrXML(99, "x"))
        Assert.False(dao.SaveEstadoWeb(99, eEstadoWeb.Publicado, Hora))
        Assert.False(dao.SaveExcepcion(Excepcion(99)))
    End Sub

    <Fact>
    Public Sub SaveConstanciaRecepcionXML_GuardaEstadoFinalCodigoYDescripcion()
        Dim remision As New GuiaRemisionDAO
        ' The CDR path is stored first, because SaveConstanciaRecepcionXML reads the file saved
        ' under that path. The return value of this setup call is not checked.
        remision.SaveRutaArchivoCdrXML(1, ArchivoCDR("G1", "0", "Aceptada"))
        Assert.True(remision.SaveConstanciaRecepcionXML(1))
        Dim gr = remision.GetByID(1)
        ' Response code 0 must yield final state 3, with the code and the description stored as
        ' given.
        Assert.Equal({"3", "0", "Aceptada"}, {gr.Estado.ToString(), gr.CodigoRespuesta, gr.Observacion})

        Dim transportista As New GuiaTransportistaDAO
        transportista.SaveRutaArchivoCdrXML(1, ArchivoCDR("G2", "2335", "Rechazada"))
        Assert.True(transportista.SaveConstanciaRecepcionXML(1))
        Dim gt = transportista.GetByID(1)
        ' Response code 2335 must yield state 4 instead.
        Assert.Equal({"4", "2335", "Rechazada"}, {gt.Estado.ToString(), gt.CodigoRespuesta, gt.Observacion})

        Dim nota As New NotaDebitoDAO
        nota.SaveRutaArchivoCdrXML(1, ArchivoCDR("N1", "0", "Aceptada"))
        Assert.True(nota.SaveConstanciaRecepcionXML(1))
        Dim nd = nota.GetByID(1)
        Assert.Equal({"3", "0", "Aceptada"}, {nd.Estado.ToString(), nd.CodigoRespuesta, nd.Observacion})

        Dim retencion As New RetencionDAO
        retencion.SaveRutaArchivoCdrXML(1, ArchivoCDR("R1", "0", "Aceptado"))
        Assert.True(retencion.SaveConstanciaRecepcionXML(1))
        Assert.Equal(3, retencion.GetById(1).IdEstadoSunat)
        ' Retention keeps no separate code column. Its observation must combine the two values as
        ' "code - description".
        Assert.Equal("0 - Aceptado", Consulta(ConexionDAO.GetConexionDBComprobantes(), "SELECT ObservacionSunat FROM miratix_retencion WHERE IdRetencion = @id", 1))
    End Sub

    <Fact>
    Public Sub SaveCloud_InsertaElRegistroWebDeCadaTipo()
        Dim emisor = New EmisorDAO().GetByID(1)
        ' The XML path must be saved before SaveCloud. The expected web row takes this file name,
        ' puts it under "/r20100000001/" and swaps the extension to .pdf for the PDF path.
        Call New GuiaRemisionDAO().SaveRutaArchivoXML(1, "/cpe/20100000001-09-T001-00000001.xml")
        Assert.True(New GuiaRemisionDAO().SaveCloud(emisor, 1))
        Assert.True(New GuiaTransportistaDAO().SaveCloud(emisor, 1))
        Assert.True(New NotaDebitoDAO().SaveCloud(emisor, 1))
        Assert.True(New RetencionDAO().SaveCloud(emisor, 1))

        ' The base constructor reloads the scripts before each test, so the first insert is
        ' expected to get id 1.
        Assert.Equal("09|T001-00000001|2026-12-01|/r20100000001/20100000001-09-T001-00000001.xml|/r20100000001/20100000001-09-T001-00000001.pdf|0000",
                     Consulta(ConexionDAO.GetConexionDBComprobantesWeb(), "SELECT CONCAT_WS('|', Tipo, NumeroCorrelativo, FechaEmision, RutaArchivoXML, RutaArchivoPDF, CodLocal) FROM miratix_comprobante_web WHERE IDComprobanteWeb = @id", 1))
        ' The rows after id 1 are checked in id order. Their types 31, 08 and 20 must follow the
        ' order of the SaveCloud calls for the transporter guide, the debit note and the
        ' retention.
        Assert.Equal("31|08|20", Consulta(ConexionDAO.GetConexionDBComprobantesWeb(), "SELECT GROUP_CONCAT(Tipo ORDER BY IDComprobanteWeb SEPARATOR '|') FROM miratix_comprobante_web WHERE IDComprobanteWeb > @id", 1))
    End Sub

    <Fact>
    Public Sub GuiaCDRServiceDAO_Procesar_EscribeElCDREnCadaTipoDeGuia()
        Const Columnas = "CONCAT_WS('|', CdrCodigoRespuesta, CdrDescripcion, CdrUrlQr, CdrNombreArchivo, CdrObservacion)"
        ' Procesar copies the CDR's response code, description, QR link (DocumentDescription),
        ' file name and Note into the guide's Cdr columns. Code 0 must count as accepted with a
        ' QR.
        Dim resultado = New GuiaCDRServiceDAO().Procesar(ArchivoCDR("G1", "0", "Aceptada"), 1, eTipoGuiaCDR.GuiaRemision)
        Assert.True(resultado.EsAceptado AndAlso resultado.TieneQR)
        Assert.Equal("0|Aceptada|https://qr.example/G1|R-G1.xml|Observacion de prueba",
                     Consulta(ConexionDAO.GetConexionDBComprobantes(), "SELECT " & Columnas & " FROM miratix_guia_remision WHERE IdGuiaRemision = @id", 1))

        ' A code of 98 is stored as given, this time on the transporter guide with id 2.
        Call New GuiaCDRServiceDAO().Procesar(ArchivoCDR("G2", "98", "Observada"), 2, eTipoGuiaCDR.GuiaTransportista)
        Assert.Equal("98|Observada|https://qr.example/G2|R-G2.xml|Observacion de prueba",
                     Consulta(ConexionDAO.GetConexionDBComprobantes(), "SELECT " & Columnas & " FROM miratix_guia_transportista WHERE IdGuiaTransportista = @id", 2))
    End Sub

    <Fact>
    Public Sub GuiaCDRServiceDAO_Procesar_IdDesconocidoArchivoSinRespuestaYTipoInvalido()
        Dim dao As New GuiaCDRServiceDAO
        Dim ruta = ArchivoCDR("G1", "0", "Aceptada")
        ' With a valid file, an unknown id must fail with a message naming the key that was
        ' searched.
        Assert.Contains("IdGuiaRemision = 99", Assert.Throws(Of InvalidOperationException)(Function() dao.Procesar(ruta, 99, eTipoGuiaCDR.GuiaRemision)).Message)
        ' A guide type outside the enum must be rejected before any row is touched.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() dao.Procesar(ruta, 1, CType(3, eTipoGuiaCDR)))
        ' Only after the id and type checks is the file replaced by a response lacking
        ' DocumentResponse, so those two checks fail for their own reason and not because of the
        ' content.
        File.WriteAllText(ruta, "<ApplicationResponse/>")
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() dao.Procesar(ruta, 1, eTipoGuiaCDR.GuiaRemision))
        Assert.Contains("DocumentResponse", ex.InnerException.Message)
        ' The failed parse must leave the response code column NULL.
        Assert.Equal(DBNull.Value, Consulta(ConexionDAO.GetConexionDBComprobantes(), "SELECT CdrCodigoRespuesta FROM miratix_guia_remision WHERE IdGuiaRemision = @id", 1))
    End Sub

    <Fact>
    Public Sub ProcedimientoQueFalla_LlegaConElMensajeDeLaBase()
        Dim emisor = New EmisorDAO().GetByID(1)
        ' The first SaveCloud for note 2 succeeds. Repeating it must raise SqlException carrying
        ' the database's own duplicate-key text.
        Assert.True(New NotaDebitoDAO().SaveCloud(emisor, 2))
        Dim ex = Assert.Throws(Of SqlException)(Function() New NotaDebitoDAO().SaveCloud(emisor, 2))
        Assert.Contains("Duplicate entry", ex.Message)
    End Sub

End Class
