' Handles retention certificates of document type "20": loads them from stored procedures, writes
' the signed and zipped XML to disk, processes the response ZIP returned for it, and publishes the
' result to a web database and cloud storage. CreateFileXML21 runs build, sign and zip in that
' order, then records the state and the file path. SaveConstanciaRecepcionZIP, SaveCloud and
' SaveCloudArchivos find their files from the XmlNombreArchivo that GetById returns, so that
' column must hold the generated XML path before they run. SaveConstanciaRecepcionZIP stores the
' response XML path and then has SaveConstanciaRecepcionXML read it back through GetById. That
' XML's response code becomes the final SUNAT state.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Xml
Imports MIRATIX.FRAMEWORK

Public Class RetencionDAO
    Private ReadOnly emisorDAO As New EmisorDAO
    Private SistemaDAO As New SistemaDAO
    Private SunatRetentionXmlBuilder As New SunatRetentionXmlBuilder
    Private FirmaXMLDAO As New FirmaXMLDAO
    Private ReadOnly tipoDocumento As String = "20"


#Region "******** Generara XML UBL 2.1 ********"

    ''' <summary>
    ''' Builds, signs and zips the certificate in that order. Signing works on the file the
    ''' builder wrote, and the zip reads the file after signing. PendienteEnvio is saved before
    ''' the file path, so a failure in SaveNomFileXML leaves a record in PendienteEnvio without a
    ''' stored path.
    ''' </summary>
    Public Sub CreateFileXML21(ByVal IdRetencion As Integer)

        ' The culture is set on the current thread and is not restored. Every later date or number
        ' formatting on this thread follows es-PE, including work done after this method returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("es-PE")

        ' The emisor with ID 1 is always used, whatever the retention record holds in its own
        ' Emisor fields.
        Dim emisorBE = emisorDAO.GetByID(1)

        Dim retencionBE = GetById(IdRetencion)

        Dim directorioBase As String = Me.SistemaDAO.GetRutaCarpetaSUNAT(emisorBE, retencionBE.FechaEmision)
        ' With NumeroRUC 12345678901 and SerieNumero "R001-15", this gives
        ' "12345678901-20-R001-15.xml".
        Dim nombreArchivoXML As String = emisorBE.NumeroRUC & "-" & tipoDocumento & "-" & retencionBE.SerieNumero & ".xml"
        ' Plain concatenation. directorioBase must already end with a separator, or the name is
        ' glued onto the last folder name.
        Dim fullNameArchivoXML As String = directorioBase & nombreArchivoXML

        '====== Crear el XML =========
        Me.SunatRetentionXmlBuilder.CreateXML(fullNameArchivoXML, retencionBE)

        '====== Firmarlo ==============
        Me.FirmaXMLDAO.Create(emisorBE, fullNameArchivoXML, tipoDocumento)

        '====== Comprimirlo ==============
        CreateZip(fullNameArchivoXML)

        ' Grabar Estado como PendienteEnvio.
        SaveEstadoSunat(IdRetencion, eEstadoSunat.PendienteEnvio, "", Nothing)

        '====== Guarda Ruta Archivo ==============
        SaveNomFileXML(IdRetencion, fullNameArchivoXML)

    End Sub

#End Region

#Region "MIRATIX_RETENCION "

    ''' <summary>
    ''' Reads two result sets from one procedure: the header row, then the item rows. If no header
    ''' row comes back, a blank RetencionBE is returned with an empty Items list, not Nothing.
    ''' </summary>
    Public Function GetById(ByVal IdRetencion As Integer) As RetencionBE
        Dim items As New List(Of RetencionItemBE)
        Dim retencionBE As New RetencionBE
        Dim item As RetencionItemBE
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim dr As SqlDataReader = Nothing

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_GET_ID"
        cm.Parameters.Add("@IdRetencion", SqlDbType.Int).Value = IdRetencion

        Try
            cn.Open()
            dr = cm.ExecuteReader()

            If dr.HasRows Then
                While dr.Read()
                    ' If the procedure returned several header rows, each one overwrites the same
                    ' object, so the last row wins.
                    With retencionBE
                        .IdRetencion = dr.ReadNullAsEmptyString("IdRetencion")
                        .SerieNumero = dr.ReadNullAsEmptyString("SerieNumero")
                        .FechaEmision = dr.ReadNullAsEmptyDate("FechaEmision")
                        .EmisorRuc = dr.ReadNullAsEmptyString("EmisorRuc")
                        .EmisorTipoDoc = dr.ReadNullAsEmptyString("EmisorTipoDoc")
                        .EmisorNombreComercial = dr.ReadNullAsEmptyString("EmisorNombreComercial")
                        .EmisorRazonSocial = dr.ReadNullAsEmptyString("EmisorRazonSocial")
                        .EmisorUbigeo = dr.ReadNullAsEmptyString("EmisorUbigeo")
                        .EmisorDireccion = dr.ReadNullAsEmptyString("EmisorDireccion")
                        .EmisorUrbanizacion = dr.ReadNullAsEmptyString("EmisorUrbanizacion")
                        .EmisorProvincia = dr.ReadNullAsEmptyString("EmisorProvincia")
                        .EmisorDepartamento = dr.ReadNullAsEmptyString("EmisorDepartamento")
                        .EmisorDistrito = dr.ReadNullAsEmptyString("EmisorDistrito")
                        .EmisorPais = dr.ReadNullAsEmptyString("EmisorPais")
                        .ProveedorRuc = dr.ReadNullAsEmptyString("ProveedorRuc")
                        .ProveedorTipoDoc = dr.ReadNullAsEmptyString("ProveedorTipoDoc")
                        .ProveedorNombreComercial = dr.ReadNullAsEmptyString("ProveedorNombreComercial")
                        .ProveedorRazonSocial = dr.ReadNullAsEmptyString("ProveedorRazonSocial")
                        .ProveedorUbigeo = dr.ReadNullAsEmptyString("ProveedorUbigeo")
                        .ProveedorDireccion = dr.ReadNullAsEmptyString("ProveedorDireccion")
                        .ProveedorUrbanizacion = dr.ReadNullAsEmptyString("ProveedorUrbanizacion")
                        .ProveedorProvincia = dr.ReadNullAsEmptyString("ProveedorProvincia")
                        .ProveedorDepartamento = dr.ReadNullAsEmptyString("ProveedorDepartamento")
                        .ProveedorDistrito = dr.ReadNullAsEmptyString("ProveedorDistrito")
                        .ProveedorPais = dr.ReadNullAsEmptyString("ProveedorPais")
                        .ProveedorEmail = dr.ReadNullAsEmptyString("ProveedorEmail")
                        .RegimenRetencionCodigo = dr.ReadNullAsEmptyString("RegimenRetencionCodigo")
                        .TasaRetencion = dr.ReadNullAsEmptyString("TasaRetencion")
                        .Observaciones = dr.ReadNullAsEmptyString("Observaciones")
                        .TotalRetenidoPEN = dr.ReadNullAsEmptyString("TotalRetenidoPEN")
                        .TotalPagadoPEN = dr.ReadNullAsEmptyString("TotalPagadoPEN")
                        .XmlNombreArchivo = dr.ReadNullAsEmptyString("XmlNombreArchivo")
                        .XmlNombreArchivoCDR = dr.ReadNullAsEmptyString("XmlNombreArchivoCDR")
                        .IdEstadoSunat = dr.ReadNullAsEmptyString("IdEstadoSunat")
                        .IdEstadoWeb = dr.ReadNullAsEmptyString("IdEstadoWeb")
                        .IdEstadoRetencion = dr.ReadNullAsEmptyString("IdEstadoRetencion")
                        .FecSunat = dr.ReadNullAsEmptyDate("FecSunat")
                        .FecRegistro = dr.ReadNullAsEmptyDate("FecRegistro")

                    End With
                End While
            End If

            ' Moves the reader to the second result set, the items. Items keep the order the
            ' procedure returns; ItemOrden is read but not used to sort.
            dr.NextResult()

            If dr.HasRows Then
                While dr.Read()
                    item = New RetencionItemBE
                    With item
                        .IdRetencionItem = dr.ReadNullAsEmptyString("IdRetencionItem")
                        .IdRetencion = dr.ReadNullAsEmptyString("IdRetencion")
                        .DocRelTipoCodigo = dr.ReadNullAsEmptyString("DocRelTipoCodigo")
                        .DocRelNumero = dr.ReadNullAsEmptyString("DocRelNumero")
                        .DocRelFechaEmision = dr.ReadNullAsEmptyDate("DocRelFechaEmision")
                        .DocRelImporteTotal = dr.ReadNullAsEmptyString("DocRelImporteTotal")
                        .DocRelMoneda = dr.ReadNullAsEmptyString("DocRelMoneda")
                        .PagoFecha = dr.ReadNullAsEmptyDate("PagoFecha")
                        .PagoNumero = dr.ReadNullAsEmptyString("PagoNumero")
                        .PagoImporte = dr.ReadNullAsEmptyString("PagoImporte")
                        .PagoMoneda = dr.ReadNullAsEmptyString("PagoMoneda")
                        .RetImportePEN = dr.ReadNullAsEmptyString("RetImportePEN")
                        .RetFecha = dr.ReadNullAsEmptyDate("RetFecha")
                        .NetoPagadoPEN = dr.ReadNullAsEmptyString("NetoPagadoPEN")
                        .TcMonedaOrigen = dr.ReadNullAsEmptyString("TcMonedaOrigen")
                        .TcMonedaDestino = dr.ReadNullAsEmptyString("TcMonedaDestino")
                        .TcFactor = dr.ReadNullAsEmptyString("TcFactor")
                        .TcFecha = dr.ReadNullAsEmptyDate("TcFecha")
                        .ItemOrden = dr.ReadNullAsEmptyString("ItemOrden")
                        items.Add(item)
                    End With
                End While
            End If
            ' Assigned even when there are no item rows, so callers always get a list to iterate.
            retencionBE.Items = items

        Catch ex As Exception
            ' Only the message is kept. Callers receive a plain Exception without the original
            ' type or stack trace.
            Throw New Exception(ex.Message)
        Finally
            ' The reader is closed before the connection, because an open reader holds the
            ' connection busy.
            If dr IsNot Nothing Then dr.Close()
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return retencionBE

    End Function

    ''' <summary>
    ''' Returns the raw procedure result as a DataTable, with whatever columns the procedure
    ''' selects.
    ''' </summary>
    Public Function GetByAll(ByVal fecInicial As DateTime, ByVal fecFinal As DateTime) As DataTable
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim dt As New DataTable

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_GET_ALL"

        ' Both bounds are sent as SqlDbType.Date, so any time of day in the arguments is dropped.
        cm.Parameters.Add("@fecInicial", SqlDbType.Date).Value = fecInicial
        cm.Parameters.Add("@fecFinal", SqlDbType.Date).Value = fecFinal

        Try
            cn.Open()
            ' Load consumes the whole reader, so closing the connection in Finally does not lose
            ' rows.
            dt.Load(cm.ExecuteReader())
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Returns the retention as XML text built by the database, which is why ExecuteXmlReader is
    ''' used instead of a data reader.
    ''' </summary>
    Public Function GetByIdXML(ByVal idRetencion As Integer) As String
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim dr As XmlReader = Nothing
        Dim doc As New XmlDocument
        Dim resultado As String = String.Empty

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_GET_ID_XML"

        cm.Parameters.Add("@idRetencion", SqlDbType.Int).Value = idRetencion

        Try
            cn.Open()
            dr = cm.ExecuteXmlReader()
            ' Positions the reader on the first node so XmlDocument.Load can start from it.
            dr.Read()
            doc.Load(dr)
            resultado = doc.InnerXml
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        ' An XML declaration without encoding is prepended, because InnerXml carries none. The
        ' string is "<?xml version="1.0"?>" followed by the loaded XML.
        Return String.Concat("<?xml version=""1.0""?>", resultado)
    End Function

    ' Proceso de comprimir archivo XML
    Public Function CreateZip(ByVal fullNameFileXML As String) As String
        Dim fullNameFileZip As String = Path.ChangeExtension(fullNameFileXML, "zip")
        ' FileMode.Create overwrites any ZIP left over from an earlier run.
        Using fileZipStream = New FileStream(fullNameFileZip, FileMode.Create)
            Using archive As System.IO.Compression.ZipArchive = New System.IO.Compression.ZipArchive(fileZipStream, System.IO.Compression.ZipArchiveMode.Create)
                ' The entry name is the bare file name with no folders, so the archive holds one
                ' top-level XML.
                Dim fileEntry As System.IO.Compression.ZipArchiveEntry = archive.CreateEntry(Path.GetFileName(fullNameFileXML))
                ' The entry holds the file's bytes as they are on disk.
                Dim writer As BinaryWriter = New BinaryWriter(fileEntry.Open())
                writer.Write(My.Computer.FileSystem.ReadAllBytes(fullNameFileXML))
                writer.Flush()
                ' Closing the writer closes the entry stream. This must happen before the archive
                ' is disposed, since disposal writes the ZIP directory.
                writer.Close()
            End Using
        End Using

        Return fullNameFileZip
    End Function

    ''' <summary>
    ''' Extracts only the ".xml" entries of the ZIP into the ZIP's own folder, overwriting existing
    ''' files. Returns True if at least one entry was written.
    ''' </summary>
    Public Function UnZipXML(ByVal NombreArchivo As String) As Boolean
        Dim resultado = False
        Dim carpetaDestino As String = Path.GetDirectoryName(NombreArchivo)
        ' A bare file name has no directory part, so it resolves against the current directory.
        Dim carpetaBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(carpetaDestino), ".", carpetaDestino))
        ' The trailing separator stops the prefix check below from matching a sibling folder. For
        ' example, "C:\data2\x.xml" would otherwise pass for base "C:\data".
        If Not carpetaBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            carpetaBase &= Path.DirectorySeparatorChar
        End If
        Using archive = ZipFile.OpenRead(NombreArchivo)
            For Each entry In archive.Entries
                If entry.FullName.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                    Dim rutaDestino As String = Path.GetFullPath(Path.Combine(carpetaBase, entry.FullName))
                    ' Entries whose resolved path leaves the target folder, such as "..\x.xml",
                    ' are skipped without error.
                    If Not rutaDestino.StartsWith(carpetaBase, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    entry.ExtractToFile(rutaDestino, True)
                    resultado = True
                End If
            Next
        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' Returns True only when the procedure reports at least one affected row. CreateFileXML21
    ''' passes Nothing as fecSunat; SaveConstanciaRecepcionXML passes the current time.
    ''' </summary>
    Public Function SaveEstadoSunat(ByVal idRetencion As Integer, ByVal EstadoSunat As Integer, ByVal observacion As String, ByVal fecSunat As Date?) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_ESTADO_SUNAT_UPD"

        With cm.Parameters
            .Add("@idRetencion", SqlDbType.Int).Value = idRetencion
            .Add("@idEstadoSunat", SqlDbType.Int).Value = EstadoSunat
            ' The observation parameter is sized 250. SaveConstanciaRecepcionXML builds it from
            ' the response code plus the description.
            .Add("@observacion", SqlDbType.VarChar, 250).Value = observacion
            .Add("@fecSunat", SqlDbType.DateTime).Value = fecSunat
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Stores the full path of the generated XML, not just its name. Later steps derive the ZIP,
    ''' CDR and PDF locations from it.
    ''' </summary>
    Public Function SaveNomFileXML(ByVal idRetencion As Integer, ByVal fullNameFileXML As String) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_NOMBRE_FILE_UPD"

        With cm.Parameters
            .Add("@idRetencion", SqlDbType.Int).Value = idRetencion
            .Add("@nomFileXml", SqlDbType.VarChar, 500).Value = fullNameFileXML
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Records an exception for the retention together with a SUNAT state, using the IDComprobante
    ''' and IDEstado taken from excepcionBE.
    ''' </summary>
    Public Function SaveExcepcion(ByVal excepcionBE As ExcepcionBE) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False
        ' Tools.Num is applied in place, so the caller's ExcepcionBE keeps the converted code
        ' after this call.
        excepcionBE.CodigoExcepcion = Tools.Num(excepcionBE.CodigoExcepcion)

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_EXCEPCION_UPD"

        With cm.Parameters
            .Add("@idRetencion", SqlDbType.Int).Value = excepcionBE.IDComprobante
            .Add("@idEstadoSunat", SqlDbType.Int).Value = excepcionBE.IDEstado
            ' The exception code parameter is sized 4.
            .Add("@CodExcepcion", SqlDbType.VarChar, 4).Value = excepcionBE.CodigoExcepcion
            .Add("@Descripcion", SqlDbType.VarChar, 4000).Value = excepcionBE.Descripcion
            .Add("@FecHora", SqlDbType.DateTime).Value = excepcionBE.FechaHora
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Stores the response ZIP next to the generated XML, extracts it, records the CDR path (which
    ''' also sets EnProceso) and then sets the final state from the CDR. Steps done before a failure
    ''' are not undone.
    ''' </summary>
    Public Function SaveConstanciaRecepcionZIP(ByVal idRetencion As Integer, ByVal ContenidoArchivoZIP() As Byte) As Boolean
        Dim resultado As Boolean = False
        Dim NombreArchivoZIP As String = String.Empty

        Try
            Dim retencionBE = GetById(idRetencion)

            NombreArchivoZIP = Path.GetFileNameWithoutExtension(retencionBE.XmlNombreArchivo)
            ' The "R-" prefix marks the response. For "C:\S\123-20-R001-15.xml" the name becomes
            ' "R-123-20-R001-15.zip", and the next line puts it in "C:\S\".
            NombreArchivoZIP = "R-" & Path.ChangeExtension(NombreArchivoZIP, ".zip")
            ' The separator is a hard-coded backslash rather than Path.Combine.
            NombreArchivoZIP = Path.GetDirectoryName(retencionBE.XmlNombreArchivo) & "\" & NombreArchivoZIP
            File.WriteAllBytes(NombreArchivoZIP, ContenidoArchivoZIP)

            ' The return value is ignored. The CDR path below is derived from the ZIP name, not
            ' from the extracted entries, so the ZIP must contain an XML with that same base name.
            ' Otherwise SaveConstanciaRecepcionXML cannot open the file and throws.
            UnZipXML(NombreArchivoZIP)

            SaveRutaArchivoCdrXML(idRetencion, Path.ChangeExtension(NombreArchivoZIP, ".xml"))

            SaveConstanciaRecepcionXML(idRetencion)

            resultado = True
        Catch ex As Exception
            ' Any failure in the steps above, including database errors, reaches the caller with
            ' this Spanish prefix and the original message only.
            Throw New Exception("No se guardo el archivo de respuesta de la SUNAT. " & ex.Message)
        End Try

        Return resultado

    End Function

    ''' <summary>
    ''' Saves the CDR path and, in the same call, sets the SUNAT state to EnProceso.
    ''' SaveConstanciaRecepcionXML then replaces that state with Aceptado or Rechazado.
    ''' </summary>
    Public Function SaveRutaArchivoCdrXML(ByVal idRetencion As Integer, ByVal RutaCarpetaCdrXML As String) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_CDR_FILE_UPD"

        With cm.Parameters
            .Add("@idRetencion", SqlDbType.Int).Value = idRetencion
            .Add("@nomFileCdrXml", SqlDbType.VarChar, 500).Value = RutaCarpetaCdrXML
            .Add("@idEstadoSunat", SqlDbType.Int).Value = eEstadoSunat.EnProceso
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Reads the CDR saved for the retention, picks out its response code, reference and
    ''' description, and saves the resulting SUNAT state.
    ''' </summary>
    Public Function SaveConstanciaRecepcionXML(ByVal idRetencion As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim campo As String = String.Empty
        Dim ResponseCode As String = String.Empty
        Dim ReferenceID As String = String.Empty
        Dim descripcion As String = String.Empty

        ' The path comes from the database, so SaveRutaArchivoCdrXML must have stored it first.
        Dim NombreArchivoXML = GetById(idRetencion).XmlNombreArchivoCDR

        Using xmlreader As XmlTextReader = New XmlTextReader(NombreArchivoXML)
            ' With no resolver, external resources referenced by the file are not fetched.
            xmlreader.XmlResolver = Nothing
            'Leemos
            Do While (xmlreader.Read())
                campo = xmlreader.Name
                Select Case xmlreader.NodeType
                    Case XmlNodeType.Element
                        If (xmlreader.Name = "cbc:ResponseCode") Then
                            ' Takes the value of the node right after the start tag, normally its
                            ' text. For an empty element that node is the end tag and the value is
                            ' empty.
                            xmlreader.Read()
                            ResponseCode = xmlreader.Value
                        End If
                        If (xmlreader.Name = "cbc:ReferenceID") Then
                            xmlreader.Read()
                            ReferenceID = xmlreader.Value
                        End If
                        If (xmlreader.Name = "cbc:Description") Then
                            xmlreader.Read()
                            descripcion = xmlreader.Value
                        End If
                        If xmlreader.HasAttributes = True Then
                            While (xmlreader.MoveToNextAttribute())
                            End While
                        End If
                    Case XmlNodeType.Text
                    Case XmlNodeType.EndElement
                End Select
            Loop
        End Using

        ' Response code "0" gives Aceptado. Any other code, including none found in the file,
        ' gives Rechazado.
        Dim idEstadoSunat As Integer = If(ResponseCode = "0", eEstadoSunat.Aceptado, eEstadoSunat.Rechazado)
        ' With no response code and no description found, the observation is " - ".
        Dim observacion As String = ResponseCode & " - " & descripcion

        ' Grabar Estado sunat
        resultado = SaveEstadoSunat(idRetencion, idEstadoSunat, observacion, DateTime.Now)

        Return resultado
    End Function

    ''' <summary>
    ''' Inserts a row describing the retention and the web paths of its PDF and XML into the web
    ''' database. This uses a different connection string from the other methods.
    ''' </summary>
    Public Function SaveCloud(ByVal EmisorBE As EmisorBE, ByVal idRetencion As Integer) As Boolean

        ' ServicePointManager is process-wide, so this TLS setting also applies to every later
        ' connection in the process.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantesWeb())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False

        Dim rutaWeb As String = String.Empty
        Dim retencionBE As New RetencionBE

        retencionBE = GetById(idRetencion)

        ' For RUC 123, rutaWeb is "/r123/", and the PDF path below becomes
        ' "/r123/123-20-R001-15.pdf". The folder matches the "r" + RUC container used by
        ' SaveCloudArchivos.
        rutaWeb = "/r" & EmisorBE.NumeroRUC & "/"

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "miratix_comprobante_web_ins"

        With cm.Parameters
            .Add("@IDComprobanteWeb", SqlDbType.Int).Direction = ParameterDirection.Output
            ' Uses the IdRetencion read from the database rather than the argument, so a missing
            ' record sends the blank object's value.
            .Add("@IDComprobante", SqlDbType.Int).Value = retencionBE.IdRetencion
            .Add("@Tipo", SqlDbType.Char, 2).Value = tipoDocumento
            .Add("@NumeroRUC", SqlDbType.VarChar, 15).Value = EmisorBE.NumeroRUC
            .Add("@NumeroCorrelativo", SqlDbType.VarChar, 20).Value = retencionBE.SerieNumero
            .Add("@FechaEmision", SqlDbType.VarChar, 10).Value = retencionBE.FechaEmision
            .Add("@Importe", SqlDbType.Decimal).Value = retencionBE.TotalRetenidoPEN
            .Add("@RutaArchivoPDF", SqlDbType.VarChar, 500).Value = rutaWeb & Path.GetFileName(Path.ChangeExtension(retencionBE.XmlNombreArchivo, ".pdf"))
            .Add("@RutaArchivoXML", SqlDbType.VarChar, 500).Value = rutaWeb & Path.GetFileName(retencionBE.XmlNombreArchivo)
            .Add("@FechaRegistro", SqlDbType.DateTime).Value = DateTime.Now
            .Add("@CodLocal", SqlDbType.VarChar, 10).Value = EmisorBE.CodigoLocal
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function


    ''' <summary>
    ''' Uploads the XML and the PDF beside it to the "r" + RUC storage container. Returns True only
    ''' if both uploads report success.
    ''' </summary>
    Public Function SaveCloudArchivos(ByVal EmisorBE As EmisorBE, ByVal idRetencion As Integer) As Boolean
        Dim resultado As Boolean = False

        Dim retencionBE As New RetencionBE
        retencionBE = GetById(idRetencion)
        ' Replace changes every ".xml" in the path, matching case exactly. The PDF must already
        ' exist next to the XML under that name.
        Dim fileNamePDF = retencionBE.XmlNombreArchivo.Replace(".xml", ".pdf")

        ' Copiar a la nube
        If ToolsAzure.SaveStorageFiles("", "r" & EmisorBE.NumeroRUC, retencionBE.XmlNombreArchivo) AndAlso
            ToolsAzure.SaveStorageFiles("", "r" & EmisorBE.NumeroRUC, fileNamePDF) Then
            resultado = True
        End If

        Return resultado
    End Function


    ''' <summary>
    ''' The enum is sent as its integer value. fecWeb is stored as the time of the web state change.
    ''' </summary>
    Public Function SaveEstadoWeb(ByVal idRetencion As Integer, ByVal idEstadoWeb As eEstadoWeb, ByVal fecWeb As DateTime) As Boolean
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cm As New SqlCommand
        Dim resultado As Boolean = False

        cm.Connection = cn
        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "MIRATIX_RETENCION_ESTADO_WEB_UPD"

        With cm.Parameters
            .Add("@idRetencion", SqlDbType.Int).Value = idRetencion
            .Add("@IdEstadoWeb", SqlDbType.Int).Value = idEstadoWeb
            .Add("@FecWeb", SqlDbType.DateTime).Value = fecWeb
        End With

        Try
            cn.Open()
            If cm.ExecuteNonQuery() > 0 Then
                resultado = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If cn.State = ConnectionState.Open Then cn.Close()
        End Try

        Return resultado
    End Function

#End Region


End Class
