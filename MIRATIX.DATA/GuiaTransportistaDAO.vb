' Handles transport waybills stored in SQL Server through stored procedures: it lists and loads
' guides, writes one guide's UBL DespatchAdvice XML, zips it, posts it to the SUNAT GRE REST API,
' queries the ticket status, unpacks the returned response, and records each stage's path, state,
' ticket and web copy. GetByID is the hub: many methods reload the guide through it and build
' their file paths from its ArchivoXml column. The steps depend on each other. ZipXML packs the
' XML that CreateFileXML21 wrote. EnviarGRE reads that zip and stores the ticket. GetStatusGRE
' queries with that ticket. SaveConstanciaRecepcionZIP places the response beside the guide's XML.
' Several methods overwrite the EmisorBE, GuiaTransportistaBE and BE fields, so one instance holds
' whichever guide was loaded last.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports System.Threading
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Net

Public Class GuiaTransportistaDAO

#Region " Atributos "

    Private _IdGuiaTransportista As Int32
    Public Property IdGuiaTransportista() As Int32
        Get
            Return _IdGuiaTransportista
        End Get
        Set(ByVal Value As Int32)
            _IdGuiaTransportista = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the guide most recently loaded by GetByID, which assigns it at the end of every call,
    ''' including the blank object returned when no row matches.
    ''' </summary>
    Private _BE As New GuiaTransportistaBE

    Public Property BE() As GuiaTransportistaBE
        Get
            Return _BE
        End Get
        Set(ByVal Value As GuiaTransportistaBE)
            _BE = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared helpers. SistemaDAO supplies the output folder in CreateFileXML21, and EmisorDAO
    ''' loads the issuer with id 1 in CreateFileXML21 and ZipXML.
    ''' </summary>
    Private SistemaDAO As New SistemaDAO
    Private EmisorDAO As New EmisorDAO

    Enum eEstadoGuiaRemision
        Activo = 1
        Anulado = 2
    End Enum

    ''' <summary>
    ''' Instance-level issuer and guide. CreateFileXML21, ZipXML, SaveConstanciaRecepcionZIP and
    ''' SaveConstanciaRecepcionXML overwrite them on each call. SaveCloud, SaveCloudArchivos,
    ''' EnviarGRE and GetStatusGRE use parameters or locals with the same names, so they leave these
    ''' fields untouched. Because calls replace these fields, two threads using one instance would
    ''' see each other's guide.
    ''' </summary>
    Private EmisorBE As New EmisorBE
    Private GuiaTransportistaBE As New GuiaTransportistaBE

#End Region

    ''' <summary>
    ''' Returns the rows the listing procedure yields for the date range. Both bounds are bound as
    ''' SQL date values, so any time part of the arguments is dropped. A range with no guides gives
    ''' a table that still has the result's columns but no rows.
    ''' </summary>
    Public Function GetByAll(FechaInicial As Date, FechaFinal As Date) As DataTable
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim dt As New DataTable

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_get_all"

        With sqlComm
            ' The parameter names must match the procedure's declared parameters; the order of Add
            ' calls does not matter for a stored procedure call.
            .Parameters.Add("@fechainicial", SqlDbType.Date).Value = FechaInicial
            .Parameters.Add("@fechafinal", SqlDbType.Date).Value = FechaFinal
        End With

        Try
            cnBD.Open()
            dt.Load(sqlComm.ExecuteReader)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' The Finally closes the connection whether or not loading succeeded, so a failed
            ' query does not leave it open.
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Loads one guide with its item lines from two result sets: the first holds the header
    ''' columns, the second the detail rows. Values come through ReadNullAsEmptyString and are then
    ''' converted with CInt, CDec or Convert, which parse under the thread's current culture; that
    ''' is why CreateFileXML21 sets es-PE before calling. When the id matches nothing, a new blank
    ''' GuiaTransportistaBE is returned, not Nothing, and any database or conversion error is
    ''' rethrown as a plain Exception carrying the original message.
    ''' </summary>
    Public Function GetByID(idGuiaTransportista As Integer) As GuiaTransportistaBE
        Dim list As New List(Of GuiaTransportistaBE)
        Dim items As New List(Of GuiaTransportistaItem)
        Dim BE As New GuiaTransportistaBE
        ' Placeholder only; each detail row replaces it with a fresh instance below.
        Dim Item As New GuiaTransportistaItem

        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmComando As New SqlCommand
        Dim drLector As SqlDataReader = Nothing

        'ABRIENDO LA BASE DE DATOS
        cmComando.Connection = cnBD
        cmComando.CommandType = CommandType.StoredProcedure
        cmComando.CommandText = "miratix_guia_transportista_get_id"
        ' The parameter name is the one every miratix_guia_transportista procedure declares.
        cmComando.Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista

        Try
            cnBD.Open()
            drLector = cmComando.ExecuteReader()

            ' With no header rows, both result sets are skipped and the blank BE is returned; the
            ' detail set is read only when a header was found.
            If drLector.HasRows Then
                ' If the procedure returned several header rows, each one overwrites the same BE,
                ' so the last row wins.
                While drLector.Read()
                    ' The id passes through CInt after being read as text, so a non-numeric value
                    ' throws InvalidCastException, which the Catch rewraps.
                    BE.IdGuiaTransportista = CInt(drLector.ReadNullAsEmptyString("IdGuiaTransportista"))
                    BE.VersionUbl = drLector.ReadNullAsEmptyString("VersionUbl")
                    BE.VersionDoc = drLector.ReadNullAsEmptyString("VersionDoc")
                    BE.NumCorrelativo = drLector.ReadNullAsEmptyString("NumCorrelativo")
                    BE.FechaEmision = drLector.ReadNullAsEmptyString("FechaEmision")
                    BE.HoraEmision = drLector.ReadNullAsEmptyString("HoraEmision")
                    BE.CodTipoDocumentoSunat = drLector.ReadNullAsEmptyString("CodTipoDocumentoSunat")
                    BE.ObsGuiaTransportista = drLector.ReadNullAsEmptyString("ObsGuiaTransportista")
                    BE.CodTipoDocumentoIdentidadTransportista = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadTransportista")
                    BE.NumDocumentoIdentidadTransportista = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadTransportista")
                    BE.RazonSocialTransportista = drLector.ReadNullAsEmptyString("RazonSocialTransportista")
                    BE.EmailDestinatario = drLector.ReadNullAsEmptyString("EmailDestinatario")
                    BE.NumRegistroMtcTransportista = drLector.ReadNullAsEmptyString("NumRegistroMtcTransportista")
                    BE.CodEntidadAutorizacionTransportista = drLector.ReadNullAsEmptyString("CodEntidadAutorizacionTransportista")
                    BE.NumAutorizacionTransportista = drLector.ReadNullAsEmptyString("NumAutorizacionTransportista")
                    BE.CodTipoDocumentoRelacionado = drLector.ReadNullAsEmptyString("CodTipoDocumentoRelacionado")
                    BE.NumDocumentoRelacionado = drLector.ReadNullAsEmptyString("NumDocumentoRelacionado")
                    BE.NombreDocumentoRelacionado = drLector.ReadNullAsEmptyString("NombreDocumentoRelacionado")
                    BE.RucEmisorDocumentoRelacionado = drLector.ReadNullAsEmptyString("RucEmisorDocumentoRelacionado")
                    BE.CodTipoDocumentoIdentidadRemitente = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadRemitente")
                    BE.NumDocumentoIdentidadRemitente = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadRemitente")
                    BE.RazonSocialRemitente = drLector.ReadNullAsEmptyString("RazonSocialRemitente")
                    BE.CodTipoDocumentoIdentidadDestinatario = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadDestinatario")
                    BE.NumDocumentoIdentidadDestinatario = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadDestinatario")
                    BE.RazonSocialDestinatario = drLector.ReadNullAsEmptyString("RazonSocialDestinatario")
                    BE.EmailDestinatario = drLector.ReadNullAsEmptyString("EmailDestinatario")
                    BE.UbigeoPuntoPartida = drLector.ReadNullAsEmptyString("UbigeoPuntoPartida")
                    BE.DireccionPuntoPartida = drLector.ReadNullAsEmptyString("DireccionPuntoPartida")
                    BE.GeoReferenciaLongitudPuntoPartida = drLector.ReadNullAsEmptyString("GeoReferenciaLongitudPuntoPartida")
                    BE.GeoReferenciaLatitudPuntoPartida = drLector.ReadNullAsEmptyString("GeoReferenciaLatitudPuntoPartida")
                    BE.UbigeoPuntoLlegada = drLector.ReadNullAsEmptyString("UbigeoPuntoLlegada")
                    BE.DireccionPuntoLlegada = drLector.ReadNullAsEmptyString("DireccionPuntoLlegada")
                    BE.GeoReferenciaLongitudPuntoLlegada = drLector.ReadNullAsEmptyString("GeoReferenciaLongitudPuntoLlegada")
                    BE.GeoReferenciaLatitudPuntoLlegada = drLector.ReadNullAsEmptyString("GeoReferenciaLatitudPuntoLlegada")
                    BE.NumPlacaVehiculoPrincipal = drLector.ReadNullAsEmptyString("NumPlacaVehiculoPrincipal")
                    BE.NumTarjetaCirculacionVehiculoPrincipal = drLector.ReadNullAsEmptyString("NumTarjetaCirculacionVehiculoPrincipal")
                    BE.CodEntidadAutorizacionVehiculoPrincipal = drLector.ReadNullAsEmptyString("CodEntidadAutorizacionVehiculoPrincipal")
                    BE.NumAutorizacionVehiculoPrincipal = drLector.ReadNullAsEmptyString("NumAutorizacionVehiculoPrincipal")
                    BE.NumPlacaVehiculoSecundarioUno = drLector.ReadNullAsEmptyString("NumPlacaVehiculoSecundarioUno")
                    BE.NumTarjetaCirculacionVehiculoSecundarioUno = drLector.ReadNullAsEmptyString("NumTarjetaCirculacionVehiculoSecundarioUno")
                    BE.CodEntidadAutorizacionVehiculoSecundarioUno = drLector.ReadNullAsEmptyString("CodEntidadAutorizacionVehiculoSecundarioUno")
                    BE.NumAutorizacionVehiculoSecundarioUno = drLector.ReadNullAsEmptyString("NumAutorizacionVehiculoSecundarioUno")
                    BE.NumPlacaVehiculoSecundarioDos = drLector.ReadNullAsEmptyString("NumPlacaVehiculoSecundarioDos")
                    BE.NumTarjetaCirculacionVehiculoSecundarioDos = drLector.ReadNullAsEmptyString("NumTarjetaCirculacionVehiculoSecundarioDos")
                    BE.CodEntidadAutorizacionVehiculoSecundarioDos = drLector.ReadNullAsEmptyString("CodEntidadAutorizacionVehiculoSecundarioDos")
                    BE.NumAutorizacionVehiculoSecundarioDos = drLector.ReadNullAsEmptyString("NumAutorizacionVehiculoSecundarioDos")
                    BE.CodTipoDocumentoIdentidadConductorPrincipal = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadConductorPrincipal")
                    BE.NumDocumentoIdentidadConductorPrincipal = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadConductorPrincipal")
                    BE.NombreConductorPrincipal = drLector.ReadNullAsEmptyString("NombreConductorPrincipal")
                    BE.ApellidosConductorPrincipal = drLector.ReadNullAsEmptyString("ApellidosConductorPrincipal")
                    BE.NumLicenciaConductorPrincipal = drLector.ReadNullAsEmptyString("NumLicenciaConductorPrincipal")
                    BE.CodTipoDocumentoIdentidadConductorSecundarioUno = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadConductorSecundarioUno")
                    BE.NumDocumentoIdentidadConductorSecundarioUno = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadConductorSecundarioUno")
                    BE.NombreConductorSecundarioUno = drLector.ReadNullAsEmptyString("NombreConductorSecundarioUno")
                    BE.ApellidosConductorSecundarioUno = drLector.ReadNullAsEmptyString("ApellidosConductorSecundarioUno")
                    BE.NumLicenciaConductorSecundarioUno = drLector.ReadNullAsEmptyString("NumLicenciaConductorSecundarioUno")
                    BE.CodTipoDocumentoIdentidadConductorSecundarioDos = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadConductorSecundarioDos")
                    BE.NumDocumentoIdentidadConductorSecundarioDos = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadConductorSecundarioDos")
                    BE.NombreConductorSecundarioDos = drLector.ReadNullAsEmptyString("NombreConductorSecundarioDos")
                    BE.ApellidosConductorSecundarioDos = drLector.ReadNullAsEmptyString("ApellidosConductorSecundarioDos")
                    BE.NumLicenciaConductorSecundarioDos = drLector.ReadNullAsEmptyString("NumLicenciaConductorSecundarioDos")
                    BE.FechaInicioTraslado = drLector.ReadNullAsEmptyString("FechaInicioTraslado")
                    BE.CodUnidadMedidaPesoBruto = drLector.ReadNullAsEmptyString("CodUnidadMedidaPesoBruto")
                    ' PesoBruto is parsed with CDec under the current culture. CreateFileXML21
                    ' later turns it back into text under that same culture, so both sides agree
                    ' on the decimal separator.
                    BE.PesoBruto = CDec(drLector.ReadNullAsEmptyString("PesoBruto"))
                    BE.TotalBultos = drLector.ReadNullAsEmptyString("TotalBultos")
                    With BE
                        ' For the five indicator columns, a database NULL becomes Nothing instead
                        ' of a value read from the column. CreateFileXML21 writes each indicator
                        ' only when its value compares equal to True.
                        .IdTrasladoTotalBienes = If(drLector.IsDBNull(drLector.GetOrdinal("IdTrasladoTotalBienes")), Nothing, drLector("IdTrasladoTotalBienes"))
                        .IdRetornoEnvasesVacios = If(drLector.IsDBNull(drLector.GetOrdinal("IdRetornoEnvasesVacios")), Nothing, drLector("IdRetornoEnvasesVacios"))
                        .IdRetornoVehiculoVacio = If(drLector.IsDBNull(drLector.GetOrdinal("IdRetornoVehiculoVacio")), Nothing, drLector("IdRetornoVehiculoVacio"))
                        .IdTransbordoProgramado = If(drLector.IsDBNull(drLector.GetOrdinal("IdTransbordoProgramado")), Nothing, drLector("IdTransbordoProgramado"))
                        .IdTransporteSubContratado = If(drLector.IsDBNull(drLector.GetOrdinal("IdTransporteSubContratado")), Nothing, drLector("IdTransporteSubContratado"))
                        .CodTipoDocumentoIdentidadSubContratador = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadSubContratador")
                        .NumDocumentoIdentidadSubContratador = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadSubContratador")
                        .RazonSocialSubContratador = drLector.ReadNullAsEmptyString("RazonSocialSubContratador")
                        .TipoFletePagado = drLector.ReadNullAsEmptyString("TipoFletePagado")
                        .CodTipoDocumentoIdentidadTercero = drLector.ReadNullAsEmptyString("CodTipoDocumentoIdentidadTercero")
                        .NumDocumentoIdentidadTercero = drLector.ReadNullAsEmptyString("NumDocumentoIdentidadTercero")
                        .RazonSocialTercero = drLector.ReadNullAsEmptyString("RazonSocialTercero")
                        .CodMotivoTraslado = drLector.ReadNullAsEmptyString("CodMotivoTraslado")
                        .DesMotivoTraslado = drLector.ReadNullAsEmptyString("DesMotivoTraslado")
                        .CodTipoMedioTransporte = drLector.ReadNullAsEmptyString("CodTipoMedioTransporte")
                        .CodigoRespuesta = drLector.ReadNullAsEmptyString("CodigoRespuesta")
                        .Observacion = drLector.ReadNullAsEmptyString("Observacion")
                        ' Estado, EstadoGuiaTransportista and EstadoWeb go through CInt, so each
                        ' of these columns must yield numeric text for the load to succeed.
                        .Estado = CInt(drLector.ReadNullAsEmptyString("Estado"))
                        .EstadoGuiaTransportista = CInt(drLector.ReadNullAsEmptyString("EstadoGuiaTransportista"))
                        .EstadoWeb = CInt(drLector.ReadNullAsEmptyString("EstadoWeb"))
                        '''' Anexos
                        .ValorFirma = drLector.ReadNullAsEmptyString("ValorFirma")
                        .DigestValue = drLector.ReadNullAsEmptyString("DigestValue")
                        '''' Datos XML Guia
                        .ArchivoXml = drLector.ReadNullAsEmptyString("ArchivoXml")
                        .RutaRespuestaSunatXML = drLector.ReadNullAsEmptyString("RutaRespuestaSunatXML")
                        ' RutaComprobanteXML is the ArchivoXml column itself, and the zip and PDF
                        ' paths come from swapping its extension. For example,
                        ' ...\20100000001-31-V001-00000012.xml gives the same name ending in .zip
                        ' or .pdf. ZipXML, EnviarGRE, SaveCloud and SaveCloudArchivos rely on
                        ' these derived paths.
                        .RutaComprobanteXML = drLector.ReadNullAsEmptyString("ArchivoXml")
                        .RutaComprobanteZIP = Path.ChangeExtension(drLector.ReadNullAsEmptyString("ArchivoXml"), "zip")
                        .RutaComprobantePDF = Path.ChangeExtension(drLector.ReadNullAsEmptyString("ArchivoXml"), "pdf")
                        .RutaRespuestaSunatZIP = Path.ChangeExtension(drLector.ReadNullAsEmptyString("ArchivoXml"), "zip")
                        '''' Datos sistema
                        .Maquina = drLector.ReadNullAsEmptyString("Maquina")
                        .IdUsuario = CInt(drLector.ReadNullAsEmptyString("IdUsuario"))
                        .FechaHoraSistemaExterno = drLector.ReadNullAsEmptyDate("FechaHoraSistemaExterno").Value
                        .FechaHoraSunat = drLector.ReadNullAsEmptyDate("FechaHoraSunat")
                        .FechaHoraWeb = drLector.ReadNullAsEmptyDate("FechaHoraWeb")
                        .FechaRegistro = drLector.ReadNullAsEmptyDate("FechaRegistro").Value
                        '''' Datos gestion
                        .SerieComprobante = drLector.ReadNullAsEmptyString("NumCorrelativo").Substring(0, 4)
                        .NumeroComprobante = Convert.ToInt32(drLector.ReadNullAsEmptyString("NumCorrelativo").Substring(5, 8))
                        '''' Datos GRE Electronica
                        .NroTicket = drLector.ReadNullAsEmptyString("NroTicket")
                        .FechaHoraTicket = drLector.ReadNullAsEmptyDate("FechaHoraTicket")
                    End With

                End While

                ' Moves to the second result set, which holds the item lines, only after the
                ' header loop has consumed the first.
                drLector.NextResult()

                If drLector.HasRows Then
                    While drLector.Read()
                        ' A fresh Item per row is required because BE.Detalle keeps references;
                        ' reusing one object would make every entry show the last row's values.
                        Item = New GuiaTransportistaItem
                        ' The ids are read with ReadNullAsNumeric, while the other item columns
                        ' are read as text; Cantidad stays text and is written to the XML exactly
                        ' as stored.
                        Item.IdGuiaTransportistaDetalle = CInt(drLector.ReadNullAsNumeric("IdGuiaTransportistaDetalle"))
                        Item.IdGuiaTransportista = CInt(drLector.ReadNullAsNumeric("IdGuiaTransportista"))
                        Item.NroOrdenItem = drLector.ReadNullAsEmptyString("NroOrdenItem")
                        Item.CodProducto = drLector.ReadNullAsEmptyString("CodProducto")
                        With Item
                            .IdBienNormalizado = If(drLector.IsDBNull(drLector.GetOrdinal("IdBienNormalizado")), Nothing, drLector("IdBienNormalizado"))
                            .CodProductoSunat = drLector.ReadNullAsEmptyString("CodProductoSunat")
                            .CodPartidaArancelaria = drLector.ReadNullAsEmptyString("CodPartidaArancelaria")
                            .CodUnidadMedida = drLector.ReadNullAsEmptyString("CodUnidadMedida")
                            .Cantidad = drLector.ReadNullAsEmptyString("Cantidad")
                            .DescripcionProducto = drLector.ReadNullAsEmptyString("DescripcionProducto")
                        End With
                        ' Items are appended in the order the procedure returns them, and
                        ' CreateFileXML21 writes its DespatchLine elements in that same order.
                        BE.Detalle.Add(Item)
                    End While
                    list.Add(BE)
                End If
            End If
        Catch ex As Exception
            ' Rethrown as a new plain Exception with only the message, so the original exception
            ' type does not reach the caller.
            Throw New Exception(ex.Message)
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        ' The loaded guide is also kept in the BE property, so after any method that calls
        ' GetByID, BE holds that last guide.
        Me.BE = BE
        Return BE
    End Function

    ''' <summary>
    ''' Returns the guide as XML built by the database. ExecuteXmlReader streams the procedure's XML
    ''' result, the first Read positions the reader on its first node, and XmlDocument.Load builds
    ''' the tree from there. The serialized InnerXml is returned with a version declaration in
    ''' front, giving text such as &lt;?xml version="1.0"?&gt;&lt;root&gt;...; Chr(34) supplies the
    ''' double quotes around the version.
    ''' </summary>
    Public Function GetByIDXML(idGuiaTransportista As Integer) As String
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmComando As New SqlCommand
        Dim xrXML As XmlReader = Nothing
        Dim xdDOC As New XmlDocument
        Dim strXMLSerializado As String = String.Empty

        'ABRIENDO LA BASE DE DATOS
        cmComando.Connection = cnBD
        cmComando.CommandType = CommandType.StoredProcedure
        cmComando.CommandText = "miratix_guia_transportista_get_id_xml"
        cmComando.Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista

        Try
            cnBD.Open()
            xrXML = cmComando.ExecuteXmlReader()

            xrXML.Read()

            'ASIGNACIÓN AL DOCUMENTO
            xdDOC.Load(xrXML)
            strXMLSerializado = xdDOC.InnerXml

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return "<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>" & strXMLSerializado
    End Function

    Public Sub CreateFileXML21(idGuiaTransportista As Integer)
        ' The culture is set before GetByID so that its CDec parse and the later Decimal-to-text
        ' conversion of PesoBruto both follow es-PE rules. The setting stays on the calling thread
        ' after this method returns.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("es-PE")

        ' The issuer is always the record with id 1, and its RUC starts the file name.
        EmisorBE = EmisorDAO.GetByID(1)
        GuiaTransportistaBE = GetByID(idGuiaTransportista)

        ' The folder path is joined to the file name by plain concatenation, so the value
        ' GetRutaCarpetaSUNAT returns has to end in a directory separator.
        Dim RutaCarpeta As String = SistemaDAO.GetRutaCarpetaSUNAT(EmisorBE, GuiaTransportistaBE.FechaEmision)
        Dim NombreArchivo As String = String.Empty
        Dim Extension As String = ".xml"
        ' The file name is RUC-type-correlative. For example, RUC 20100000001, type 31 and
        ' correlative V001-00000012 give 20100000001-31-V001-00000012.xml.
        ' SaveConstanciaRecepcionZIP later builds the response name by putting R- before this same
        ' base name.
        NombreArchivo = EmisorBE.NumeroRUC
        NombreArchivo &= "-" & GuiaTransportistaBE.CodTipoDocumentoSunat & "-" & GuiaTransportistaBE.NumCorrelativo

        'XmlTextWriter contiene métodos que permiten escribir datos XML.
        'Creamos un objeto de esta clase.
        Dim objEscritor As New XmlTextWriter(RutaCarpeta & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        ' WriteStartDocument(False) writes the declaration with the writer's ISO-8859-1 encoding
        ' name and standalone="no".
        objEscritor.WriteStartDocument(False)

        'Con esto hacemos que el XML se muestre indentado.
        objEscritor.Formatting = Formatting.Indented
        ' Indented formatting with an indentation of zero puts each element on its own line
        ' without leading spaces.
        objEscritor.Indentation = 0

        'Ponemos la cabecera del documento XML.

        '## ==============inicio raiz
        objEscritor.WriteStartElement("DespatchAdvice")
        ' The namespace prefixes are declared here as plain attributes on the root and then used
        ' literally in element names such as cbc:ID. Any new prefix used below needs its own
        ' declaration on this root element.
        objEscritor.WriteAttributeString("xmlns", "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2")
        objEscritor.WriteAttributeString("xmlns:cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        objEscritor.WriteAttributeString("xmlns:cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        objEscritor.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
        objEscritor.WriteAttributeString("xmlns:ext", "urn:oasis:names:specification:ubl:schema:xsd:CommonExtensionComponents-2")
        '## ==============inicio espacio firma
        objEscritor.WriteStartElement("ext:UBLExtensions")
        objEscritor.WriteStartElement("ext:UBLExtension")
        objEscritor.WriteStartElement("ext:ExtensionContent")
        'REEMPLAZALDO EN EL PROGRAMA
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        '## ==============inicio datos generales
        'VERSION UBL
        objEscritor.WriteElementString("cbc:UBLVersionID", GuiaTransportistaBE.VersionUbl)
        'VERSION ESTRUCTURA DOCUMENTO
        objEscritor.WriteElementString("cbc:CustomizationID", GuiaTransportistaBE.VersionDoc)
        'NUMERO DE COMPROBANTE ==> SERIE - NUMERO
        objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumCorrelativo)
        ' WriteComment places XML comments inside the output document itself. They become part of
        ' the file that is signed and zipped.
        objEscritor.WriteComment("FECHA Y HORA DE EMISION")
        'FECHA DE EMISION
        objEscritor.WriteElementString("cbc:IssueDate", GuiaTransportistaBE.FechaEmision)
        'HORA DE EMISION
        objEscritor.WriteElementString("cbc:IssueTime", GuiaTransportistaBE.HoraEmision)
        objEscritor.WriteComment("TIPO DE DOCUMENTO SUNAT ==>31 GUIA DE REMISION TRANSPORTISTA")
        'TIPO DE COMPROBANTE
        objEscritor.WriteStartElement("cbc:DespatchAdviceTypeCode")
        ' The catalog attributes are fixed text; only the element content comes from the guide.
        objEscritor.WriteAttributeString("listAgencyName", "PE:SUNAT")
        objEscritor.WriteAttributeString("listName", "Tipo de Documento")
        objEscritor.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo01")
        objEscritor.WriteString(GuiaTransportistaBE.CodTipoDocumentoSunat)
        objEscritor.WriteEndElement()
        '<cbc:Note>

        If GuiaTransportistaBE.ObsGuiaTransportista <> String.Empty Or IsDBNull(GuiaTransportistaBE.ObsGuiaTransportista) Then
            objEscritor.WriteComment("OBSERVACION")
            'OBSERVACION
            objEscritor.WriteElementString("cbc:Note", GuiaTransportistaBE.ObsGuiaTransportista)
        End If

        '<cac:AdditionalDocumentReference> OPCIONAL
        If GuiaTransportistaBE.CodTipoDocumentoRelacionado <> String.Empty Then
            objEscritor.WriteComment("DOCUMENTOS ADICIONALES")
            objEscritor.WriteStartElement("cac:AdditionalDocumentReference")
            'numero de documento
            objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumDocumentoRelacionado)
            'tipo de documento
            objEscritor.WriteStartElement("cbc:DocumentTypeCode")
            objEscritor.WriteAttributeString("listAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("listName", "Documento relacinado al trasnporte")
            objEscritor.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo61")
            objEscritor.WriteString(GuiaTransportistaBE.CodTipoDocumentoRelacionado) '<CBC:DOCUMENTTYPECODE>
            objEscritor.WriteEndElement()
            'DESCRIPCION DEL TIPO DE DOCUMENTO
            objEscritor.WriteElementString("cbc:DocumentType", GuiaTransportistaBE.NombreDocumentoRelacionado)
            objEscritor.WriteStartElement("cac:IssuerParty")
            objEscritor.WriteStartElement("cac:PartyIdentification")
            objEscritor.WriteStartElement("cbc:ID")
            ' The integer 6 is written as the attribute text "6". This issuer identification
            ' always carries that scheme, unlike the other party IDs, which take their scheme from
            ' the guide.
            objEscritor.WriteAttributeString("schemeID", 6)
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            objEscritor.WriteString(GuiaTransportistaBE.RucEmisorDocumentoRelacionado)
            ' These four closes unwind cbc:ID, PartyIdentification, IssuerParty and
            ' AdditionalDocumentReference. Each WriteEndElement closes the innermost open element,
            ' so an added start call needs a matching end in the same branch, or every later
            ' element nests wrongly.
            objEscritor.WriteEndElement() 'cbc:ID
            objEscritor.WriteEndElement() 'cac:PartyIdentification
            objEscritor.WriteEndElement() 'cac:IssuerParty
            objEscritor.WriteEndElement() 'cac:AdditionalDocumentReference

        End If

        ' The carrier party is always written, with the carrier's document type as schemeID and
        ' its number as the ID content.
        objEscritor.WriteComment("DATOS DEL TRANSPORTISTA")

        '<cac:DespatchSupplierParty>
        objEscritor.WriteStartElement("cac:DespatchSupplierParty")
        '<cac:Party>
        objEscritor.WriteStartElement("cac:Party")
        '<cac:PartyIdentification>
        objEscritor.WriteStartElement("cac:PartyIdentification")
        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadTransportista)
        objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadTransportista)
        ' The first end closes cbc:ID and the second closes PartyIdentification. The three ends
        ' after RegistrationName close PartyLegalEntity, Party and DespatchSupplierParty.
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        '</cac:PartyIdentification>
        '<cac:PartyLegalEntity>
        objEscritor.WriteStartElement("cac:PartyLegalEntity")
        objEscritor.WriteElementString("cbc:RegistrationName", GuiaTransportistaBE.RazonSocialTransportista)
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()

        ' The recipient block has the same shape as the carrier block and is also always written.
        objEscritor.WriteComment("DATOS DEL DESTINATARIO")

        '<cac:DeliveryCustomerParty>
        objEscritor.WriteStartElement("cac:DeliveryCustomerParty")
        '<cac:Party>
        objEscritor.WriteStartElement("cac:Party")
        '<cac:PartyIdentification>
        objEscritor.WriteStartElement("cac:PartyIdentification")
        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadDestinatario)
        objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadDestinatario)
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        '</cac:PartyIdentification>
        '<cac:PartyLegalEntity>
        objEscritor.WriteStartElement("cac:PartyLegalEntity")
        objEscritor.WriteElementString("cbc:RegistrationName", GuiaTransportistaBE.RazonSocialDestinatario)
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        objEscritor.WriteEndElement()
        '</cac:DeliveryCustomerParty>

        If GuiaTransportistaBE.TipoFletePagado = "SUNAT_Envio_IndicadorPagadorFlete_Tercero" Then

            ' The payer party is written only when TipoFletePagado exactly matches
            ' SUNAT_Envio_IndicadorPagadorFlete_Tercero; any other value skips it, even when the
            ' third-party fields are filled.
            objEscritor.WriteComment("DATOS DE QUIEN PAGA EL FLETE...SOLO SI ES UN TERCERO")

            '<cac:OriginatorCustomerParty>
            objEscritor.WriteStartElement("cac:OriginatorCustomerParty")
            '<cac:Party>
            objEscritor.WriteStartElement("cac:Party")
            '<cac:PartyIdentification>
            objEscritor.WriteStartElement("cac:PartyIdentification")
            objEscritor.WriteStartElement("cbc:ID")
            objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadTercero)
            objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadTercero)
            objEscritor.WriteEndElement()
            objEscritor.WriteEndElement()
            '</cac:PartyIdentification>
            '<cac:PartyLegalEntity>
            objEscritor.WriteStartElement("cac:PartyLegalEntity")
            objEscritor.WriteElementString("cbc:RegistrationName", GuiaTransportistaBE.RazonSocialTercero)
            objEscritor.WriteEndElement()
            objEscritor.WriteEndElement()
            objEscritor.WriteEndElement()

        End If

        ' Shipment wraps the weight, the indicators, the optional consignment, the stage, the
        ' delivery and the transport unit, in the order they are written below.
        objEscritor.WriteComment("DATOS DEL ENVIO")

        '<cac:Shipment>
        objEscritor.WriteStartElement("cac:Shipment")

        objEscritor.WriteComment("ID OBLIGATORIO POR UBL")
        ' The shipment's ID is the fixed text SUNAT_Envio, not a value from the guide.
        objEscritor.WriteElementString("cbc:ID", "SUNAT_Envio")

        '<cbc:GrossWeightMeasure unitCode="KGM">9000.20</cbc:GrossWeightMeasure>
        objEscritor.WriteStartElement("cbc:GrossWeightMeasure")
        ' unitCode comes from CodUnidadMedidaPesoBruto. The weight is a Decimal passed to
        ' WriteString, so it becomes text under the es-PE culture set at the top of the method.
        objEscritor.WriteAttributeString("unitCode", GuiaTransportistaBE.CodUnidadMedidaPesoBruto)
        objEscritor.WriteString(GuiaTransportistaBE.PesoBruto)
        objEscritor.WriteEndElement()

        objEscritor.WriteComment("INDICADORES")

        ' Each indicator is its own SpecialInstructions element, written when its flag compares
        ' equal to True. Several can appear, and they always follow this order: total transfer,
        ' empty containers, empty vehicle, transshipment, freight, subcontracting.
        If GuiaTransportistaBE.IdTrasladoTotalBienes = True Then

            objEscritor.WriteComment("Indicador del traslado Total de los bienes")
            objEscritor.WriteElementString("cbc:SpecialInstructions", "SUNAT_Envio_IndicadorTrasladoTotal")

        End If

        If GuiaTransportistaBE.IdRetornoEnvasesVacios = True Then

            objEscritor.WriteComment("Indicador de retorno de envases vacios")
            objEscritor.WriteElementString("cbc:SpecialInstructions", "SUNAT_Envio_IndicadorRetornoVehiculoEnvaseVacio")

        End If

        If GuiaTransportistaBE.IdRetornoVehiculoVacio = True Then

            objEscritor.WriteComment("Indicador de retorno de vehiculo vacio")
            objEscritor.WriteElementString("cbc:SpecialInstructions", "SUNAT_Envio_IndicadorRetornoVehiculoVacio")

        End If

        If GuiaTransportistaBE.IdTransbordoProgramado = True Then

            objEscritor.WriteComment("Indicador de transbordo programado")
            objEscritor.WriteElementString("cbc:SpecialInstructions", "SUNAT_Envio_IndicadorTransbordoProgramado")

        End If

        ' Any non-empty TipoFletePagado is written as its own instruction, so the stored value has
        ' to be one of the instruction codes. The third-party payer block above is a separate test
        ' on one specific value.
        If GuiaTransportistaBE.TipoFletePagado <> String.Empty Then

            objEscritor.WriteComment("Indicador de flete pagado")
            objEscritor.WriteElementString("cbc:SpecialInstructions", GuiaTransportistaBE.TipoFletePagado)

        End If


        ' The subcontracting flag also opens a Consignment with the subcontractor's identity.
        ' Without the flag, the subcontractor fields are ignored even when filled.
        If GuiaTransportistaBE.IdTransporteSubContratado = True Then

            objEscritor.WriteComment("Indicador de tranporte subcontratado")
            objEscritor.WriteElementString("cbc:SpecialInstructions", "SUNAT_Envio_IndicadorTrasporteSubcontratado")

            '<cac:Consignment>
            objEscritor.WriteStartElement("cac:Consignment")
            objEscritor.WriteComment("ID OBLIGATORIO POR UBL")
            objEscritor.WriteElementString("cbc:ID", "SUNAT_Envio")

            objEscritor.WriteComment("DATOS DEL SUBCONTRATADOR")

            '<cac:LogisticsOperatorParty>
            objEscritor.WriteStartElement("cac:LogisticsOperatorParty")
            '<cac:PartyIdentification>
            objEscritor.WriteStartElement("cac:PartyIdentification")

            objEscritor.WriteStartElement("cbc:ID")
            objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadSubContratador)
            objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadSubContratador)
            objEscritor.WriteEndElement() 'cbc:ID

            objEscritor.WriteEndElement() 'cac:PartyIdentification

            '<cac:PartyLegalEntity>
            objEscritor.WriteStartElement("cac:PartyLegalEntity")
            objEscritor.WriteElementString("cbc:RegistrationName", GuiaTransportistaBE.RazonSocialSubContratador)
            objEscritor.WriteEndElement() 'cac:PartyLegalEntity

            objEscritor.WriteEndElement() 'cac:LogisticsOperatorParty

            objEscritor.WriteEndElement() '</cac:Consignment>

        End If

        ' ShipmentStage holds the transfer start date, the carrier's registrations and the
        ' drivers, in that order.
        objEscritor.WriteStartElement("cac:ShipmentStage")

        objEscritor.WriteComment("FECHA DE INCIO DE TRASLADO")

        objEscritor.WriteStartElement("cac:TransitPeriod")
        ' FechaInicioTraslado is written exactly as stored; no date formatting happens here.
        objEscritor.WriteElementString("cbc:StartDate", GuiaTransportistaBE.FechaInicioTraslado)
        objEscritor.WriteEndElement() 'cac:TransitPeriod

        ' CarrierParty appears when either the MTC registration or the authorization number is
        ' set, and each part is tested again inside it. For example, an MTC number with an empty
        ' authorization gives a CarrierParty containing only PartyLegalEntity/CompanyID.
        If GuiaTransportistaBE.NumRegistroMtcTransportista <> String.Empty Or GuiaTransportistaBE.NumAutorizacionTransportista <> String.Empty Then

            objEscritor.WriteComment("DATOS DE REGITROS Y AUTORIZACIONES DEL TRANSPORTISTA")

            objEscritor.WriteStartElement("cac:CarrierParty")

            If GuiaTransportistaBE.NumRegistroMtcTransportista <> String.Empty Then

                objEscritor.WriteStartElement("cac:PartyLegalEntity")
                objEscritor.WriteComment("NUMERO DE REGISTRO DEL MTC")
                objEscritor.WriteElementString("cbc:CompanyID", GuiaTransportistaBE.NumRegistroMtcTransportista)
                objEscritor.WriteEndElement()

            End If

            If GuiaTransportistaBE.NumAutorizacionTransportista <> String.Empty Then

                objEscritor.WriteComment("AUTORIZACIONES ESPECIALES")

                objEscritor.WriteStartElement("cac:AgentParty")

                objEscritor.WriteComment("AUTORIZACION-1")

                objEscritor.WriteStartElement("cac:PartyLegalEntity")

                objEscritor.WriteStartElement("cbc:CompanyID")

                objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodEntidadAutorizacionTransportista)
                objEscritor.WriteAttributeString("schemeName", "Entidad Autorizadora")
                objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
                objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogoD37")
                objEscritor.WriteString(GuiaTransportistaBE.NumAutorizacionTransportista)

                objEscritor.WriteEndElement() 'cbc:CompanyID

                objEscritor.WriteEndElement() 'cac:PartyLegalEntity

                objEscritor.WriteEndElement() 'cac:AgentParty

            End If

            objEscritor.WriteEndElement() 'cac:CarrierParty

        End If

        objEscritor.WriteComment("CONDUCTOR PRINCIPAL")

        ' The main driver is always written, even when its fields are empty.
        objEscritor.WriteStartElement("cac:DriverPerson")

        objEscritor.WriteComment("TIPO Y NUMERO DE DOCUMENTO DE IDENTIDAD")

        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadConductorPrincipal)
        objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
        objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadConductorPrincipal)
        objEscritor.WriteEndElement() 'cbc:ID

        objEscritor.WriteComment("NOMBRES DEL CONDUCTOR PRINCIPAL")
        objEscritor.WriteElementString("cbc:FirstName", GuiaTransportistaBE.NombreConductorPrincipal)

        objEscritor.WriteComment("APELLIDOS DEL CONDUCTOR PRINCIPAL")
        objEscritor.WriteElementString("cbc:FamilyName", GuiaTransportistaBE.ApellidosConductorPrincipal)

        objEscritor.WriteComment("TIPO DE CONDUCTOR: PRINCIPAL")
        objEscritor.WriteElementString("cbc:JobTitle", "Principal")

        objEscritor.WriteStartElement("cac:IdentityDocumentReference") 'Licencia de conducir

        objEscritor.WriteComment("LICENCIA DE CONDUCIR DEL CONDUCTOR PRINCIPAL")
        objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumLicenciaConductorPrincipal)

        objEscritor.WriteEndElement() 'cac:IdentityDocumentReference

        objEscritor.WriteEndElement() 'cac:DriverPerson

        ' A secondary driver is written only when all five of its fields are non-empty; otherwise
        ' the whole driver is left out without notice. For example, document type, number, names
        ' and surnames set but an empty licence writes nothing for driver 1.
        If GuiaTransportistaBE.CodTipoDocumentoIdentidadConductorSecundarioUno <> String.Empty AndAlso GuiaTransportistaBE.NumDocumentoIdentidadConductorSecundarioUno <> String.Empty AndAlso GuiaTransportistaBE.NombreConductorSecundarioUno <> String.Empty AndAlso GuiaTransportistaBE.ApellidosConductorSecundarioUno <> String.Empty AndAlso GuiaTransportistaBE.NumLicenciaConductorSecundarioUno <> String.Empty Then

            objEscritor.WriteComment("CONDUCTOR SECUNDARIO - 1")

            objEscritor.WriteStartElement("cac:DriverPerson")

            objEscritor.WriteComment("TIPO Y NUMERO DE DOCUMENTO DE IDENTIDAD")

            objEscritor.WriteStartElement("cbc:ID")
            objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadConductorSecundarioUno)
            objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadConductorSecundarioUno)
            objEscritor.WriteEndElement() 'cbc:ID

            objEscritor.WriteComment("NOMBRES DEL CONDUCTOR SECUNDARIO - 1")
            objEscritor.WriteElementString("cbc:FirstName", GuiaTransportistaBE.NombreConductorSecundarioUno)

            objEscritor.WriteComment("APELLIDOS DEL CONDUCTOR SECUNDARIO - 1")
            objEscritor.WriteElementString("cbc:FamilyName", GuiaTransportistaBE.ApellidosConductorSecundarioUno)

            objEscritor.WriteComment("TIPO DE CONDUCTOR: SECUNDARIO - 1")
            objEscritor.WriteElementString("cbc:JobTitle", "Secundario")

            objEscritor.WriteStartElement("cac:IdentityDocumentReference") 'Licencia de conducir

            objEscritor.WriteComment("LICENCIA DE CONDUCIR DEL CONDUCTOR SECUNDARIO - 1")
            objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumLicenciaConductorSecundarioUno)

            objEscritor.WriteEndElement() 'cac:IdentityDocumentReference

            objEscritor.WriteEndElement() 'cac:DriverPerson

        End If

        ' Driver 2 is tested on its own fields only, so it can appear even when driver 1 was
        ' skipped.
        If GuiaTransportistaBE.CodTipoDocumentoIdentidadConductorSecundarioDos <> String.Empty AndAlso GuiaTransportistaBE.NumDocumentoIdentidadConductorSecundarioDos <> String.Empty AndAlso GuiaTransportistaBE.NombreConductorSecundarioDos <> String.Empty AndAlso GuiaTransportistaBE.ApellidosConductorSecundarioDos <> String.Empty AndAlso GuiaTransportistaBE.NumLicenciaConductorSecundarioDos <> String.Empty Then

            objEscritor.WriteComment("CONDUCTOR SECUNDARIO - 2")

            objEscritor.WriteStartElement("cac:DriverPerson")

            objEscritor.WriteComment("TIPO Y NUMERO DE DOCUMENTO DE IDENTIDAD")

            objEscritor.WriteStartElement("cbc:ID")
            objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadConductorSecundarioDos)
            objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")
            objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadConductorSecundarioDos)
            objEscritor.WriteEndElement() 'cbc:ID

            objEscritor.WriteComment("NOMBRES DEL CONDUCTOR SECUNDARIO - 2")
            objEscritor.WriteElementString("cbc:FirstName", GuiaTransportistaBE.NombreConductorSecundarioDos)

            objEscritor.WriteComment("APELLIDOS DEL CONDUCTOR SECUNDARIO - 2")
            objEscritor.WriteElementString("cbc:FamilyName", GuiaTransportistaBE.ApellidosConductorSecundarioDos)

            objEscritor.WriteComment("TIPO DE CONDUCTOR: SECUNDARIO - 2")
            objEscritor.WriteElementString("cbc:JobTitle", "Secundario")

            objEscritor.WriteStartElement("cac:IdentityDocumentReference") 'Licencia de conducir

            objEscritor.WriteComment("LICENCIA DE CONDUCIR DEL CONDUCTOR SECUNDARIO - 2")
            objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumLicenciaConductorSecundarioDos)

            objEscritor.WriteEndElement() 'cac:IdentityDocumentReference

            objEscritor.WriteEndElement() 'cac:DriverPerson

        End If

        objEscritor.WriteEndElement() '</cac:ShipmentStage>

        ' Delivery holds the arrival address first. Nested inside Delivery, after that address, is
        ' Despatch, which holds the departure address and the sender.
        objEscritor.WriteStartElement("cac:Delivery")

        objEscritor.WriteComment("DIRECCION DEL PUNTO DE LLEGADA")

        objEscritor.WriteStartElement("cac:DeliveryAddress")

        objEscritor.WriteComment("UBIGEO DE LLEGADA")

        '<cbc:ID schemeAgencyName="PE:INEI" schemeName="Ubigeos">150204</cbc:ID>
        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeName", "Ubigeos")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:INEI")
        objEscritor.WriteString(GuiaTransportistaBE.UbigeoPuntoLlegada)
        objEscritor.WriteEndElement()

        objEscritor.WriteComment("DIRECCION COMPLETA Y DETALLADA DE LLEGADA")

        objEscritor.WriteStartElement("cac:AddressLine")
        objEscritor.WriteElementString("cbc:Line", GuiaTransportistaBE.DireccionPuntoLlegada)
        objEscritor.WriteEndElement() 'cac:AddressLine

        ' Coordinates are written only when both latitude and longitude are non-empty; a latitude
        ' on its own drops the whole LocationCoordinate.
        If GuiaTransportistaBE.GeoReferenciaLatitudPuntoLlegada <> String.Empty And GuiaTransportistaBE.GeoReferenciaLongitudPuntoLlegada <> String.Empty Then

            objEscritor.WriteComment("PUNTO DE GEOREFERENCIA DE LLEGADA")

            objEscritor.WriteStartElement("cac:LocationCoordinate")

            objEscritor.WriteStartElement("cbc:LatitudeDegreesMeasure")
            objEscritor.WriteAttributeString("unitCode", "DD")
            objEscritor.WriteString(GuiaTransportistaBE.GeoReferenciaLatitudPuntoLlegada)
            objEscritor.WriteEndElement() 'cbc:LatitudeDegreesMeasure

            objEscritor.WriteStartElement("cbc:LongitudeDegreesMeasure ")
            objEscritor.WriteAttributeString("unitCode", "DD")
            objEscritor.WriteString(GuiaTransportistaBE.GeoReferenciaLongitudPuntoLlegada)
            objEscritor.WriteEndElement() 'cbc:LongitudeDegreesMeasure 

            objEscritor.WriteEndElement() 'cac:LocationCoordinate

        End If

        objEscritor.WriteEndElement() '</cac:DeliveryAddress>

        objEscritor.WriteStartElement("cac:Despatch")

        objEscritor.WriteComment("DIRECCION DEL PUNTO DE PARTIDA")

        objEscritor.WriteStartElement("cac:DespatchAddress")

        objEscritor.WriteComment("UBIGEO DE PARTIDA")

        '<cbc:ID schemeAgencyName="PE:INEI" schemeName="Ubigeos">150204</cbc:ID>
        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeName", "Ubigeos")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:INEI")
        objEscritor.WriteString(GuiaTransportistaBE.UbigeoPuntoPartida)
        objEscritor.WriteEndElement()

        objEscritor.WriteComment("DIRECCION COMPLETA Y DETALLADA DE PARTIDA")

        objEscritor.WriteStartElement("cac:AddressLine")
        objEscritor.WriteElementString("cbc:Line", GuiaTransportistaBE.DireccionPuntoPartida)
        objEscritor.WriteEndElement() 'cac:AddressLine

        If GuiaTransportistaBE.GeoReferenciaLatitudPuntoPartida <> String.Empty And GuiaTransportistaBE.GeoReferenciaLongitudPuntoPartida <> String.Empty Then

            objEscritor.WriteComment("PUNTO DE GEOREFERENCIA DE PARTIDA")

            objEscritor.WriteStartElement("cac:LocationCoordinate")

            objEscritor.WriteStartElement("cbc:LatitudeDegreesMeasure")
            objEscritor.WriteAttributeString("unitCode", "DD")
            objEscritor.WriteString(GuiaTransportistaBE.GeoReferenciaLatitudPuntoPartida)
            objEscritor.WriteEndElement() 'cbc:LatitudeDegreesMeasure

            objEscritor.WriteStartElement("cbc:LongitudeDegreesMeasure ")
            objEscritor.WriteAttributeString("unitCode", "DD")
            objEscritor.WriteString(GuiaTransportistaBE.GeoReferenciaLongitudPuntoPartida)
            objEscritor.WriteEndElement() 'cbc:LongitudeDegreesMeasure 

            objEscritor.WriteEndElement() 'cac:LocationCoordinate

        End If

        objEscritor.WriteEndElement() '</cac:DespatchAddress>

        ' The sender is always written, inside Despatch and after the departure address.
        objEscritor.WriteComment("DATOS DEL REMITENTE")

        '<cac:DespatchParty>
        objEscritor.WriteStartElement("cac:DespatchParty")
        '<cac:PartyIdentification>
        objEscritor.WriteStartElement("cac:PartyIdentification")
        '<cbc:ID>
        objEscritor.WriteStartElement("cbc:ID")
        objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodTipoDocumentoIdentidadRemitente)
        objEscritor.WriteAttributeString("schemeName", "Documento de Identidad")
        objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
        objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo06")

        objEscritor.WriteString(GuiaTransportistaBE.NumDocumentoIdentidadRemitente)
        objEscritor.WriteEndElement() '</cbc:ID>
        objEscritor.WriteEndElement() '</cac:PartyIdentification>
        objEscritor.WriteStartElement("cac:PartyLegalEntity")
        '<cbc:RegistrationName>
        objEscritor.WriteElementString("cbc:RegistrationName", GuiaTransportistaBE.RazonSocialRemitente)
        objEscritor.WriteEndElement() '</cac:PartyLegalEntity>
        ' These three ends close DespatchParty, Despatch and Delivery; DespatchAddress was already
        ' closed before the sender was written.
        objEscritor.WriteEndElement() '</cac:DespatchParty>
        objEscritor.WriteEndElement() '</cac:Despatch>
        objEscritor.WriteEndElement() '</cac:Delivery>

        ' One TransportEquipment element describes the main vehicle. Secondary vehicles are nested
        ' inside it as AttachedTransportEquipment, and the main vehicle's own authorization
        ' reference comes after them, just before the element closes.
        objEscritor.WriteStartElement("cac:TransportHandlingUnit")

        objEscritor.WriteComment("VEHICULO PRINCIPAL")

        objEscritor.WriteStartElement("cac:TransportEquipment")

        objEscritor.WriteComment("PLACA : VEHICULO PRINCIPAL")
        ' The main plate is always written; the circulation card is added only when non-empty.
        objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumPlacaVehiculoPrincipal) 'cbc:ID

        If GuiaTransportistaBE.NumTarjetaCirculacionVehiculoPrincipal <> String.Empty Then
            objEscritor.WriteComment("Tarjeta unica de Circulacion / Certificado de habilitacion vehicular")
            objEscritor.WriteStartElement("cac:ApplicableTransportMeans")
            objEscritor.WriteElementString("cbc:RegistrationNationalityID", GuiaTransportistaBE.NumTarjetaCirculacionVehiculoPrincipal)
            objEscritor.WriteEndElement() 'cac:ApplicableTransportMeans
        End If

        ' Secondary vehicle 1 is keyed on its plate. The card inside it is optional, and its
        ' authorization needs both the entity code and the number.
        If GuiaTransportistaBE.NumPlacaVehiculoSecundarioUno <> String.Empty Then

            objEscritor.WriteComment("VEHICULOS SECUNDARIOS")

            objEscritor.WriteStartElement("cac:AttachedTransportEquipment")

            objEscritor.WriteComment("PLACA VEHICULO SECUNDARIO - 1")
            objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumPlacaVehiculoSecundarioUno)

            If GuiaTransportistaBE.NumTarjetaCirculacionVehiculoSecundarioUno <> String.Empty Then
                objEscritor.WriteComment("TARJETA UNICA CIRCULACION / CERTIFICADO HABILITACION VEHICULAR - VEHICULO SECUNDARIO - 1")
                objEscritor.WriteStartElement("cac:ApplicableTransportMeans")
                objEscritor.WriteElementString("cbc:RegistrationNationalityID", GuiaTransportistaBE.NumTarjetaCirculacionVehiculoSecundarioUno)
                objEscritor.WriteEndElement() 'cac:ApplicableTransportMeans
            End If

            If GuiaTransportistaBE.CodEntidadAutorizacionVehiculoSecundarioUno <> String.Empty AndAlso GuiaTransportistaBE.NumAutorizacionVehiculoSecundarioUno <> String.Empty Then
                objEscritor.WriteComment("AUTORIZACIONES ESPECIALES - VEHICULO SECUNDARIO - 1")
                objEscritor.WriteStartElement("cac:ShipmentDocumentReference")
                objEscritor.WriteStartElement("cbc:ID")
                objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodEntidadAutorizacionVehiculoSecundarioUno)
                objEscritor.WriteAttributeString("schemeName", "Entidad Autorizadora")
                objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
                objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogoD37")
                objEscritor.WriteString(GuiaTransportistaBE.NumAutorizacionVehiculoSecundarioUno)
                objEscritor.WriteEndElement() 'cbc:ID
                objEscritor.WriteEndElement() 'cac:ShipmentDocumentReference
            End If
            objEscritor.WriteEndElement() 'cac:AttachedTransportEquipment
        End If

        ' Vehicle 2 is keyed on its own plate and does not depend on vehicle 1 being present.
        If GuiaTransportistaBE.NumPlacaVehiculoSecundarioDos <> String.Empty Then

            objEscritor.WriteComment("VEHICULO SECUNDARIO-2")

            objEscritor.WriteStartElement("cac:AttachedTransportEquipment")

            objEscritor.WriteComment("PLACA VEHICULO SECUNDARIO - 2")
            objEscritor.WriteElementString("cbc:ID", GuiaTransportistaBE.NumPlacaVehiculoSecundarioDos)

            If GuiaTransportistaBE.NumTarjetaCirculacionVehiculoSecundarioDos <> String.Empty Then
                objEscritor.WriteComment("TARJETA UNICA CIRCULACION / CERTIFICADO HABILITACION VEHICULAR - VEHICULO SECUNDARIO - 2")
                objEscritor.WriteStartElement("cac:ApplicableTransportMeans")
                objEscritor.WriteElementString("cbc:RegistrationNationalityID", GuiaTransportistaBE.NumTarjetaCirculacionVehiculoSecundarioDos)
                objEscritor.WriteEndElement() 'cac:ApplicableTransportMeans
            End If

            If GuiaTransportistaBE.CodEntidadAutorizacionVehiculoSecundarioDos <> String.Empty AndAlso GuiaTransportistaBE.NumAutorizacionVehiculoSecundarioDos <> String.Empty Then
                objEscritor.WriteComment("AUTORIZACIONES ESPECIALES - VEHICULO SECUNDARIO - 2")
                objEscritor.WriteStartElement("cac:ShipmentDocumentReference")
                objEscritor.WriteStartElement("cbc:ID")
                objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodEntidadAutorizacionVehiculoSecundarioDos)
                objEscritor.WriteAttributeString("schemeName", "Entidad Autorizadora")
                objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
                objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogoD37")
                objEscritor.WriteString(GuiaTransportistaBE.NumAutorizacionVehiculoSecundarioDos)
                objEscritor.WriteEndElement() 'cbc:ID
                objEscritor.WriteEndElement() 'cac:ShipmentDocumentReference
            End If
            objEscritor.WriteEndElement() 'cac:AttachedTransportEquipment
        End If

        ' The main vehicle's authorization needs both code and number, and in the output it comes
        ' after any attached equipment.
        If GuiaTransportistaBE.CodEntidadAutorizacionVehiculoPrincipal <> String.Empty And GuiaTransportistaBE.NumAutorizacionVehiculoPrincipal <> String.Empty Then
            objEscritor.WriteComment("AUTORIZACIONES ESPECIALES - VEHICULO PRINCIPAL")
            objEscritor.WriteStartElement("cac:ShipmentDocumentReference")
            objEscritor.WriteStartElement("cbc:ID")
            objEscritor.WriteAttributeString("schemeID", GuiaTransportistaBE.CodEntidadAutorizacionVehiculoPrincipal)
            objEscritor.WriteAttributeString("schemeName", "Entidad Autorizadora")
            objEscritor.WriteAttributeString("schemeAgencyName", "PE:SUNAT")
            objEscritor.WriteAttributeString("schemeURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogoD37")
            objEscritor.WriteString(GuiaTransportistaBE.NumAutorizacionVehiculoPrincipal)
            objEscritor.WriteEndElement() 'cbc:ID
            objEscritor.WriteEndElement() 'cac:ShipmentDocumentReference
        End If

        ' Closes TransportEquipment, then TransportHandlingUnit and Shipment, which ends the
        ' header part before the item lines.
        objEscritor.WriteEndElement() 'cac:TransportEquipment

        objEscritor.WriteEndElement() 'cac:TransportHandlingUnit

        objEscritor.WriteEndElement() 'cac:Shipment
        '## ==============  fin datos generales


        For Each Det As GuiaTransportistaItem In GuiaTransportistaBE.Detalle

            'cac:DespatchLine
            objEscritor.WriteStartElement("cac:DespatchLine")

            ' One DespatchLine is written per item, in Detalle order; an empty list gives a
            ' document with no lines. NroOrdenItem serves as both the line ID and the
            ' OrderLineReference LineID.
            objEscritor.WriteComment("NUMERO DE ORDEN DEL ITEM")
            'cbc:ID
            objEscritor.WriteElementString("cbc:ID", Det.NroOrdenItem)


            objEscritor.WriteComment("UNIDAD DE MEDIDA Y CANTIDAD")
            objEscritor.WriteStartElement("cbc:DeliveredQuantity")
            ' The quantity's unit comes from the item's CodUnidadMedida, and the quantity is the
            ' stored text, unformatted.
            objEscritor.WriteAttributeString("unitCode", Det.CodUnidadMedida)
            objEscritor.WriteString(Det.Cantidad)
            objEscritor.WriteEndElement() '</cbc:DeliveredQuantity>

            objEscritor.WriteStartElement("cac:OrderLineReference")
            objEscritor.WriteElementString("cbc:LineID", Det.NroOrdenItem)
            objEscritor.WriteEndElement() 'cac:OrderLineReference

            'cac:Item
            objEscritor.WriteStartElement("cac:Item")

            objEscritor.WriteComment("DESCRIPCION")

            '<cbc:Description>
            objEscritor.WriteElementString("cbc:Description", Det.DescripcionProducto)

            objEscritor.WriteComment("CODIGO DE PRODUCTO")

            'cac:SellersItemIdentification
            objEscritor.WriteStartElement("cac:SellersItemIdentification")
            objEscritor.WriteElementString("cbc:ID", Det.CodProducto)
            objEscritor.WriteEndElement() 'cac:SellersItemIdentification

            ' The commodity classification is written only when CodProductoSunat is non-empty,
            ' always with the same fixed UNSPSC list attributes.
            If Det.CodProductoSunat <> String.Empty Then

                objEscritor.WriteComment("CODIGO DE SUNAT")

                objEscritor.WriteStartElement("cac:CommodityClassification")
                objEscritor.WriteStartElement("cbc:ItemClassificationCode")
                objEscritor.WriteAttributeString("listID", "UNSPSC")
                objEscritor.WriteAttributeString("listAgencyName", "GS1 US")
                objEscritor.WriteAttributeString("listName", "Item Classification")
                objEscritor.WriteString(Det.CodProductoSunat)
                objEscritor.WriteEndElement() 'cbc:ItemClassificationCode
                objEscritor.WriteEndElement() 'cac:CommodityClassification

            End If

            ' The tariff subheading becomes an AdditionalItemProperty with a fixed name and
            ' NameCode, and CodPartidaArancelaria as its Value.
            If Det.CodPartidaArancelaria <> String.Empty Then

                objEscritor.WriteComment("SUB PARTIDA NACIONAL")

                objEscritor.WriteStartElement("cac:AdditionalItemProperty")
                objEscritor.WriteElementString("cbc:Name", "Subpartida Nacional")
                objEscritor.WriteStartElement("cbc:NameCode")
                objEscritor.WriteAttributeString("listAgencyName", "PE:SUNAT")
                objEscritor.WriteAttributeString("listName", "Propiedad del item")
                objEscritor.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55")
                objEscritor.WriteString("7020")
                objEscritor.WriteEndElement() 'cbc:NameCode
                objEscritor.WriteElementString("cbc:Value", Det.CodPartidaArancelaria)
                objEscritor.WriteEndElement() 'cac:AdditionalItemProperty

            End If

            ' The regulated-goods property is written when IdBienNormalizado compares equal to
            ' True, and always with Value 1.
            If Det.IdBienNormalizado = True Then

                objEscritor.WriteComment("INDICADOR DE BIEN NORMALIZADO")

                objEscritor.WriteStartElement("cac:AdditionalItemProperty")
                objEscritor.WriteElementString("cbc:Name", "Indicador de bien regulado por SUNAT")
                objEscritor.WriteStartElement("cbc:NameCode")
                objEscritor.WriteAttributeString("listAgencyName", "PE:SUNAT")
                objEscritor.WriteAttributeString("listName", "Propiedad del item")
                objEscritor.WriteAttributeString("listURI", "urn:pe:gob:sunat:cpe:see:gem:catalogos:catalogo55")
                objEscritor.WriteString("7022")
                objEscritor.WriteEndElement() 'cbc:NameCode
                objEscritor.WriteElementString("cbc:Value", "1")
                objEscritor.WriteEndElement() 'cac:AdditionalItemProperty

            End If

            objEscritor.WriteEndElement() '</cac:Item>

            objEscritor.WriteEndElement() '</cac:DespatchLine>

        Next


        ' WriteEndDocument closes any element still open. Close then flushes and releases the
        ' file, which has to happen before the same path is read back below.
        objEscritor.WriteEndDocument()
        objEscritor.Close()
        objEscritor.Dispose()

        ' The file is read back, the lower-case encoding name is replaced with upper case, and the
        ' text is written again in ISO-8859-1. Replace works on the whole text, so the same
        ' lower-case text inside any field value changes too.
        Dim archivoXML As String = File.ReadAllText(RutaCarpeta & NombreArchivo & Extension, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        archivoXML = archivoXML.Replace("iso-8859-1", "ISO-8859-1")
        File.WriteAllText(RutaCarpeta & NombreArchivo & Extension, archivoXML, System.Text.Encoding.GetEncoding("ISO-8859-1"))

        ' The path is stored and the guide set to PendienteEnvio before signing, so if
        ' FirmaXMLDAO.Create throws, the record already points to this file with that state.
        SaveRutaArchivoXML(idGuiaTransportista, RutaCarpeta & NombreArchivo & Extension)

        Dim FirmaXMLDAO As New FirmaXMLDAO
        ' Signing receives the issuer loaded above, the file path and the document type code.
        ' ZipXML later packs whatever is at this path when it runs.
        FirmaXMLDAO.Create(EmisorBE, RutaCarpeta & NombreArchivo & Extension, GuiaTransportistaBE.CodTipoDocumentoSunat)

    End Sub

    ''' <summary>
    ''' Packs the guide's XML, found through the path GetByID returns, into a zip with the same base
    ''' name in the same folder, and returns that zip path. The archive holds one entry named like
    ''' the XML, for example ...-V001-00000012.xml inside ...-V001-00000012.zip. FileMode.Create
    ''' replaces any older zip of that name. The XML path has to have been stored by CreateFileXML21
    ''' first; an empty path makes the FileStream constructor throw.
    ''' </summary>
    Public Function ZipXML(idGuiaTransportista As Integer) As String
        EmisorBE = EmisorDAO.GetByID(1)
        GuiaTransportistaBE = New GuiaTransportistaBE
        GuiaTransportistaBE = GetByID(idGuiaTransportista)

        Dim RutaZIP As String = Path.ChangeExtension(GuiaTransportistaBE.RutaComprobanteXML, "zip")

        Using zip As FileStream = New FileStream(RutaZIP, FileMode.Create)
            Using archive As ZipArchive = New ZipArchive(zip, ZipArchiveMode.Create)
                Dim entry As ZipArchiveEntry = archive.CreateEntry(Path.GetFileName(GuiaTransportistaBE.RutaComprobanteXML))
                ' The whole XML is read into memory and written to the entry stream. Closing the
                ' writer closes the entry before the archive and file stream are disposed, which
                ' completes the zip.
                Dim MyWriter As BinaryWriter = New BinaryWriter(entry.Open())
                MyWriter.Write(My.Computer.FileSystem.ReadAllBytes(GuiaTransportistaBE.RutaComprobanteXML))
                MyWriter.Flush()
                MyWriter.Close()
            End Using
        End Using

        Return RutaZIP
    End Function

    ''' <summary>
    ''' Stores the generated XML path, up to 500 characters, and sets the SUNAT state to
    ''' PendienteEnvio in one procedure call. Returns True when the procedure reports at least one
    ''' affected row; with NOCOUNT on, ExecuteNonQuery returns -1 and the result is False even
    ''' though the update ran.
    ''' </summary>
    Public Function SaveRutaArchivoXML(idGuiaTransportista As Integer, RutaCarpetaXML As String) As Boolean
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_ruta_update"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Parameters.Add("@RutaArchivoXml", SqlDbType.VarChar, 500).Value = RutaCarpetaXML
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.PendienteEnvio
        End With

        Try
            cnBD.Open()
            If sqlComm.ExecuteNonQuery > 0 Then resultado = True
        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Saves the response zip bytes next to the guide's XML, extracts the XML inside, records that
    ''' path with state EnProceso, and then reads the response code to set the final state. Any
    ''' failure is rethrown as a new Exception whose message is a fixed Spanish sentence followed by
    ''' the original message.
    ''' </summary>
    Public Function SaveConstanciaRecepcionZIP(idGuiaTransportista As Integer, ContenidoArchivoZIP() As Byte) As Boolean
        Dim resultado As Boolean = False
        Dim nombreArchivo As String = String.Empty

        Try

            ' Reloads the guide into the shared field to get the XML path the response is placed
            ' beside.
            GuiaTransportistaBE = GetByID(idGuiaTransportista)

            nombreArchivo = Path.GetFileNameWithoutExtension(GuiaTransportistaBE.RutaComprobanteXML)

            ' The name is R- plus the XML base name, with .zip appended. For
            ' ...\20100000001-31-V001-00000012.xml this gives R-20100000001-31-V001-00000012.zip.
            ' A base name that contained a dot would have its tail replaced instead of extended.
            nombreArchivo = "R-" & Path.ChangeExtension(nombreArchivo, ".zip")

            nombreArchivo = Path.GetDirectoryName(GuiaTransportistaBE.RutaComprobanteXML) & "\" & nombreArchivo

            ' WriteAllBytes overwrites an earlier response zip with the same name.
            File.WriteAllBytes(nombreArchivo, ContenidoArchivoZIP)

            ' The Boolean returned by UnZipXML is not checked; if no XML was extracted, the
            ' problem surfaces when SaveConstanciaRecepcionXML opens the recorded path.
            UnZipXML(nombreArchivo)

            ' The recorded path assumes the extracted entry has the zip's name with .xml. It is
            ' saved before the next call because SaveConstanciaRecepcionXML reloads the guide and
            ' opens RutaRespuestaSunatXML.
            SaveRutaArchivoCdrXML(idGuiaTransportista, Path.ChangeExtension(nombreArchivo, ".xml"))

            Me.SaveConstanciaRecepcionXML(idGuiaTransportista)

            ' Reached only after every step has succeeded; any exception skips it and goes to the
            ' Catch.
            resultado = True

        Catch ex As Exception
            Throw New Exception("No se guardo el archivo de respuesta de la SUNAT. " & ex.Message)
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Extracts every .xml entry of the zip, with the extension matched ignoring case, into the
    ''' zip's own folder, overwriting existing files. Returns True if at least one entry was
    ''' extracted, and other entries are ignored. An entry whose resolved path would leave that
    ''' folder is skipped. For example, with the zip in C:\cdr\, entry R-x.xml resolves to
    ''' C:\cdr\R-x.xml and is extracted, while ..\y.xml resolves to C:\y.xml and is not.
    ''' </summary>
    Public Function UnZipXML(NombreArchivo As String) As Boolean
        Dim resultado As Boolean = False

        Dim carpeta As String = Path.GetDirectoryName(NombreArchivo)
        ' A bare file name has no directory part, so the current directory stands in; GetFullPath
        ' makes the later prefix test compare absolute paths.
        Dim carpetaCompleta As String = Path.GetFullPath(If(String.IsNullOrEmpty(carpeta), ".", carpeta))
        ' The trailing separator keeps the prefix test exact; without it, folder C:\cdr would also
        ' match C:\cdr2\a.xml.
        If Not carpetaCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            carpetaCompleta &= Path.DirectorySeparatorChar
        End If

        Using archive As ZipArchive = ZipFile.OpenRead(NombreArchivo)

            For Each entry As ZipArchiveEntry In archive.Entries

                If entry.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then

                    ' Combine followed by GetFullPath resolves any .. segments in the entry name,
                    ' so the comparison below sees the real destination.
                    Dim destino As String = Path.GetFullPath(Path.Combine(carpetaCompleta, entry.FullName))

                    If destino.StartsWith(carpetaCompleta, StringComparison.OrdinalIgnoreCase) Then

                        ' ExtractToFile does not create folders, so an entry stored under a
                        ' subfolder that does not exist yet throws here.
                        entry.ExtractToFile(destino, True)

                        resultado = True

                    End If

                End If

            Next

        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' Records the extracted response XML path and moves the SUNAT state to EnProceso;
    ''' SaveConstanciaRecepcionXML sets the final Aceptado or Rechazado state afterwards. Returns
    ''' True only when a row is reported affected.
    ''' </summary>
    Public Function SaveRutaArchivoCdrXML(idGuiaTransportista As Integer, RutaCarpetaCdrXML As String) As Boolean
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_ruta_cdr_update"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Parameters.Add("@RutaArchivoCdrXml", SqlDbType.VarChar, 500).Value = RutaCarpetaCdrXML
            .Parameters.Add("@EstadoSunat", SqlDbType.Int).Value = eEstadoSunat.EnProceso
        End With

        Try
            cnBD.Open()
            If sqlComm.ExecuteNonQuery > 0 Then resultado = True
        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Reads the response XML whose path GetByID returns, picks out the response code and
    ''' description, and stores state, code and description. Code "0" maps to Aceptado. Any other
    ''' code, or an empty one when the element is absent, maps to Rechazado. For example, a
    ''' ResponseCode of 0 stores Aceptado with the description as Observacion.
    ''' </summary>
    Public Function SaveConstanciaRecepcionXML(idGuiaTransportista As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim Nodo, codigoRespuesta, ID, Descripcion As String
        Nodo = String.Empty
        codigoRespuesta = String.Empty
        ID = String.Empty
        Descripcion = String.Empty

        GuiaTransportistaBE = GetByID(idGuiaTransportista)

        Using lectorXml As XmlTextReader = New XmlTextReader(GuiaTransportistaBE.RutaRespuestaSunatXML)
            ' DTD processing is prohibited, so a response file that contains a DTD makes Read
            ' throw.
            lectorXml.DtdProcessing = DtdProcessing.Prohibit

            While (lectorXml.Read())
                Nodo = lectorXml.Name

                Select Case lectorXml.NodeType


                    Case XmlNodeType.Element
                        ' Matching uses the qualified name, so the prefix has to be exactly cbc.
                        ' The next Read moves to the element's text node, whose Value is taken,
                        ' and if an element repeats, its last occurrence wins.
                        If lectorXml.Name = "cbc:ResponseCode" Then

                            lectorXml.Read()
                            codigoRespuesta = lectorXml.Value

                        End If

                        If lectorXml.Name = "cbc:ReferenceID" Then

                            lectorXml.Read()
                            ID = lectorXml.Value

                        End If
                        If lectorXml.Name = "cbc:Description" Then

                            lectorXml.Read()
                            Descripcion = lectorXml.Value

                        End If

                        If lectorXml.HasAttributes Then
                            While lectorXml.MoveToNextAttribute
                            End While
                        End If

                    Case XmlNodeType.Text

                    Case XmlNodeType.EndElement

                End Select

            End While
        End Using

        ' The state update runs after the reader has been disposed, on its own connection.
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_estado_update"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            ' CodigoRespuesta is sized at 4 characters and Observacion at 4000; a longer value is
            ' cut to that size by the parameter.
            .Parameters.Add("@Estado", SqlDbType.Int).Value = If(codigoRespuesta = "0", eEstadoSunat.Aceptado, eEstadoSunat.Rechazado)
            .Parameters.Add("@CodigoRespuesta", SqlDbType.VarChar, 4).Value = codigoRespuesta
            .Parameters.Add("@Observacion", SqlDbType.VarChar, 4000).Value = Descripcion
        End With

        Try
            cnBD.Open()
            If sqlComm.ExecuteNonQuery > 0 Then resultado = True
        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Records an error for a guide: its id, state, code, description and time. The code passes
    ''' through Tools.Num before being bound to a 4-character parameter. Returns True when a row is
    ''' reported affected.
    ''' </summary>
    Public Function SaveExcepcion(BE As ExcepcionBE) As Boolean
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False

        'VALIDAR EL CODIGO DE EXCEPCION
        BE.CodigoExcepcion = MIRATIX.FRAMEWORK.Tools.Num(BE.CodigoExcepcion)

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_excepcion_upd"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = BE.IDComprobante
            .Parameters.Add("@IdEstado", SqlDbType.Int).Value = BE.IDEstado
            .Parameters.Add("@CodigoExcepcion", SqlDbType.VarChar, 4).Value = BE.CodigoExcepcion
            .Parameters.Add("@Descripcion", SqlDbType.VarChar, 4000).Value = BE.Descripcion
            .Parameters.Add("@FechaHora", SqlDbType.DateTime).Value = BE.FechaHora
        End With

        Try
            cnBD.Open()

            If sqlComm.ExecuteNonQuery > 0 Then resultado = True

        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Registers the guide in the web database, which uses a separate connection string, with
    ''' web-relative paths to its PDF and XML. For example, RUC 20100000001 and file
    ''' 20100000001-31-V001-00000012.pdf give /r20100000001/20100000001-31-V001-00000012.pdf. The
    ''' amount is always sent as zero, and the registration time is the local clock at the moment of
    ''' the call.
    ''' </summary>
    Public Function SaveCloud(EmisorBE As EmisorBE, IDComprobante As Integer) As Boolean

        ' Setting ServicePointManager.SecurityProtocol changes the protocol for the whole process,
        ' not only for this call.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantesWeb)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False

        Dim rutaWeb As String = String.Empty

        Dim GuiaTransportistaBE As New GuiaTransportistaBE
        GuiaTransportistaBE = GetByID(IDComprobante)

        ' The r plus RUC folder is the same name SaveCloudArchivos passes to SaveStorageFiles, so
        ' the paths recorded here line up with those uploads.
        rutaWeb = "/r" & EmisorBE.NumeroRUC & "/"

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_comprobante_web_ins"

        With sqlComm.Parameters
            .Add("@IDComprobanteWeb", SqlDbType.Int).Direction = ParameterDirection.Output
            .Add("@IDComprobante", SqlDbType.Int).Value = GuiaTransportistaBE.IdGuiaTransportista
            .Add("@Tipo", SqlDbType.Char, 2).Value = GuiaTransportistaBE.CodTipoDocumentoSunat
            .Add("@NumeroRUC", SqlDbType.VarChar, 15).Value = EmisorBE.NumeroRUC 'RUC
            .Add("@NumeroCorrelativo", SqlDbType.VarChar, 20).Value = GuiaTransportistaBE.NumCorrelativo
            .Add("@FechaEmision", SqlDbType.VarChar, 10).Value = GuiaTransportistaBE.FechaEmision
            .Add("@Importe", SqlDbType.Decimal).Value = 0.0
            .Add("@RutaArchivoPDF", SqlDbType.VarChar, 500).Value = rutaWeb & Path.GetFileName(GuiaTransportistaBE.RutaComprobantePDF)
            .Add("@RutaArchivoXML", SqlDbType.VarChar, 500).Value = rutaWeb & Path.GetFileName(GuiaTransportistaBE.RutaComprobanteXML)
            .Add("@FechaRegistro", SqlDbType.DateTime).Value = DateTime.Now
            .Add("@CodLocal", SqlDbType.VarChar, 10).Value = EmisorBE.CodigoLocal
        End With

        Try
            cnBD.Open()

            If sqlComm.ExecuteNonQuery > 0 Then resultado = True

        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Uploads the guide's XML and PDF through ToolsAzure.SaveStorageFiles under the r plus RUC
    ''' name. AndAlso skips the PDF when the XML upload fails. Returns True only when both report
    ''' success. The PDF is expected at the XML path with a .pdf extension.
    ''' </summary>
    Public Function SaveCloudArchivos(EmisorBE As EmisorBE, IDComprobante As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim GuiaTransportistaBE As New GuiaTransportistaBE

        GuiaTransportistaBE = GetByID(IDComprobante)

        If MIRATIX.FRAMEWORK.ToolsAzure.SaveStorageFiles(String.Empty, "r" & EmisorBE.NumeroRUC, GuiaTransportistaBE.RutaComprobanteXML) AndAlso
            MIRATIX.FRAMEWORK.ToolsAzure.SaveStorageFiles(String.Empty, "r" & EmisorBE.NumeroRUC, GuiaTransportistaBE.RutaComprobantePDF) Then
            resultado = True
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Stores the web-publishing state and its time for a guide; returns True when a row is
    ''' reported affected.
    ''' </summary>
    Public Function SaveEstadoWeb(idGuiaTransportista As Integer, IDEstadoWeb As eEstadoWeb, FechaWeb As Date) As Boolean
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False


        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_estado_web"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Parameters.Add("@IdEstadoWeb", SqlDbType.Int).Value = IDEstadoWeb
            .Parameters.Add("@FechaHoraWeb", SqlDbType.DateTime).Value = FechaWeb
        End With

        Try
            cnBD.Open()
            If sqlComm.ExecuteNonQuery > 0 Then resultado = True
        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Overwrites the SUNAT state with the integer given, without reading any response file;
    ''' returns True when a row is reported affected.
    ''' </summary>
    Public Function EstadoSunatUpdate(idGuiaTransportista As Integer, EstadoSunat As Integer) As Boolean

        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean = False

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_estado_sunat_upd"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Parameters.Add("@Estado", SqlDbType.Int).Value = EstadoSunat
        End With

        Try
            cnBD.Open()

            If sqlComm.ExecuteNonQuery > 0 Then resultado = True

        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Submits the zipped waybill and stores the returned ticket. Every exception is rethrown to
    ''' the caller.
    ''' </summary>
    Public Function EnviarGRE(GuiaTransportistaBE As GuiaTransportistaBE, EmisorBE As EmisorBE) As ResultEnvioGRE
        Dim result As New ResultEnvioGRE

        ' The zip path is the XML path with .zip, as ZipXML creates it. The file is read before
        ' the Try, so a missing zip throws straight to the caller.
        Dim rutaZip = Path.ChangeExtension(GuiaTransportistaBE.RutaComprobanteXML, "zip")
        ' The name without extension goes into the URL path and, with .zip added back, into
        ' nomArchivo.
        Dim nombreArchivoZip As String = Path.GetFileNameWithoutExtension(rutaZip)
        Dim contentFile = File.ReadAllBytes(rutaZip)
        Dim archivoBase64 = Convert.ToBase64String(contentFile)
        Dim hashString As String = ""

        ' The hash is SHA-256 of the exact zip bytes sent, as lower-case hex with two digits per
        ' byte. A byte 0x0A becomes 0a, and the whole string is 64 characters.
        Using algorithm As SHA256 = SHA256.Create()
            Dim hash As Byte() = algorithm.ComputeHash(contentFile)
            hashString = String.Concat(hash.Select(Function(x) x.ToString("x2")))
        End Using

        ' The bearer token is taken from the issuer as given; nothing here obtains or renews it.
        Dim Authorizacion As String = EmisorBE.TokenId
        Dim urlSunat As String = ConexionDAO.GetUrlApiSunatGRE()
        ' Serializes to {"archivo":{"nomArchivo":...,"arcGreZip":...,"hashZip":...}}, with the
        ' base64 zip in arcGreZip.
        Dim model = New With {
            .archivo = New With {
                .nomArchivo = String.Format("{0}.zip", nombreArchivoZip),
                .arcGreZip = archivoBase64,
                .hashZip = hashString
            }
        }

        Try

            Dim input As String = Newtonsoft.Json.JsonConvert.SerializeObject(model)

            Dim clientApi As New RestSharp.RestClient(urlSunat)
            Dim requestApi As New RestSharp.RestRequest(String.Format("/v1/contribuyente/gem/comprobantes/{0}", nombreArchivoZip), RestSharp.Method.Post)
            requestApi.AddHeader("Authorization", String.Format("Bearer {0}", Authorizacion))
            requestApi.AddParameter("application/json", input, RestSharp.ParameterType.RequestBody)
            ' RestSharp's Execute reports HTTP failures in the response instead of throwing, so an
            ' error reply's body is still deserialized into ResultEnvioGRE, and the ticket check
            ' then decides whether anything is stored.
            Dim response As RestSharp.RestResponse = clientApi.Execute(requestApi)

            ' An empty response body deserializes to Nothing, and the ticket check then throws.
            result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ResultEnvioGRE)(response.Content)

            ' The ticket is stored only when one came back. A failure while storing it is
            ' rethrown below.
            If result.numTicket IsNot Nothing Then
                UpdateNroTicket(GuiaTransportistaBE.IdGuiaTransportista, result.numTicket, result.fecRecepcion)
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Stores the ticket number, up to 50 characters, and its reception time. resultado starts as
    ''' False and becomes True only when a row is reported affected. GetStatusGRE later reads this
    ''' ticket back through GetByID.
    ''' </summary>
    Public Function UpdateNroTicket(idGuiaTransportista As Integer, nroTicket As String, fechaHoraTicket As Date?) As Boolean
        Dim cnBD As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim sqlComm As New SqlCommand
        Dim resultado As Boolean

        sqlComm.Connection = cnBD
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.CommandText = "miratix_guia_transportista_ticket_upd"

        With sqlComm
            .Parameters.Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Parameters.Add("@FechaHoraTicket", SqlDbType.DateTime).Value = fechaHoraTicket
            .Parameters.Add("@NroTicket", SqlDbType.VarChar, 50).Value = nroTicket
        End With

        Try
            cnBD.Open()
            If sqlComm.ExecuteNonQuery > 0 Then resultado = True
        Catch ex As Exception
            Throw ex
        Finally
            If cnBD.State = ConnectionState.Open Then cnBD.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Queries the submission status by the stored ticket. Rethrows any error, and returns Nothing
    ''' for an empty body.
    ''' </summary>
    Public Function GetStatusGRE(idGuiaTransportista As Integer, EmisorBE As EmisorBE) As StatusGRE
        Dim result As New StatusGRE
        Dim GuiaTransportistaBE As New GuiaTransportistaBE

        ' The ticket comes from the stored guide, so EnviarGRE has to have saved one first. With
        ' an empty NroTicket, the URL ends in envios/ with no ticket.
        GuiaTransportistaBE = GetByID(idGuiaTransportista)

        Try
            ' Each call creates its own HttpClient and blocks on .Result for both the send and the
            ' body read. The HTTP status code is not inspected, so an error body is deserialized
            ' into StatusGRE the same way as a success. For example, base URL B and ticket T
            ' request B/v1/contribuyente/gem/comprobantes/envios/T.
            Dim client As New Net.Http.HttpClient()
            Dim request As New Net.Http.HttpRequestMessage(Net.Http.HttpMethod.Get, String.Format("{0}/v1/contribuyente/gem/comprobantes/envios/{1}", ConexionDAO.GetUrlApiSunatGRE(), GuiaTransportistaBE.NroTicket))

            request.Headers.Add("Authorization", String.Format("Bearer {0}", EmisorBE.TokenId))

            Dim taskhttp As Net.Http.HttpResponseMessage = client.SendAsync(request).Result
            result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of StatusGRE)(taskhttp.Content.ReadAsStringAsync().Result)

        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

End Class
