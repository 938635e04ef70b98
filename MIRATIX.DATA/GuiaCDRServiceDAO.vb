' Reads a CDR XML file into a GuiaCDRResultado and writes its fields onto an existing guide row.
' Procesar first checks the id, then LeerCDR parses the file, then RegistrarCDR uses the guide
' type to choose one of two UPDATE methods. Because parsing comes first, a missing or malformed
' file stops the call before the database is touched. Each UPDATE opens its own connection and has
' no transaction. If no row matches the id, an exception is raised after the file has already been
' parsed.
Imports System.IO
Imports Dapper
Imports System.Data.SqlClient

Public Class GuiaCDRServiceDAO

    ''' <summary>
    ''' This is read once at construction, and each registration opens a new SqlConnection with it.
    ''' </summary>
    Private ReadOnly _connectionString As String

    ''' <summary>
    ''' Element lookups must include these UBL namespaces, because names without a namespace would
    ''' not match the prefixed elements in the file.
    ''' </summary>
    Private Shared ReadOnly NsCac As XNamespace =
        "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Private Shared ReadOnly NsCbc As XNamespace =
        "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"

    Public Sub New()
        _connectionString = ConexionDAO.GetConexionDBComprobantes()
    End Sub

    ''' <summary>
    ''' A result is returned only when both the parse and the update succeed, since exceptions from
    ''' either step propagate to the caller.
    ''' </summary>
    Public Function Procesar(rutaFisica As String, idGuia As Integer, tipoGuia As eTipoGuiaCDR) As GuiaCDRResultado

        If idGuia <= 0 Then
            Throw New ArgumentException("El identificador de la guía debe ser mayor a cero.", NameOf(idGuia))
        End If

        Dim resultado = LeerCDR(rutaFisica)

        RegistrarCDR(idGuia, tipoGuia, resultado)

        Return resultado

    End Function

    Private Function LeerCDR(rutaArchivo As String) As GuiaCDRResultado

        If String.IsNullOrWhiteSpace(rutaArchivo) Then
            Throw New ArgumentException("La ruta del archivo CDR no puede estar vacía.", NameOf(rutaArchivo))
        End If

        ' This check sits outside the Try, so FileNotFoundException reaches the caller as is,
        ' while errors raised inside the Try are wrapped.
        If Not File.Exists(rutaArchivo) Then
            Throw New FileNotFoundException($"No se encontró el archivo CDR '{rutaArchivo}'.", rutaArchivo)
        End If

        Dim nombreArchivo = Path.GetFileName(rutaArchivo)

        Try

            Dim documento = XDocument.Load(rutaArchivo)

            Dim resultado As New GuiaCDRResultado With {
                .NombreArchivo = nombreArchivo,
                .FechaProceso = DateTime.Now
            }

            ' The whole tree is searched and only the first DocumentResponse is used.
            Dim documentResponse = documento.Descendants(NsCac + "DocumentResponse").FirstOrDefault()
            If documentResponse Is Nothing Then
                Throw New InvalidOperationException("El archivo XML no contiene el nodo DocumentResponse.")
            End If

            Dim response = documentResponse.Element(NsCac + "Response")
            ' Without a Response element, CodigoRespuesta stays Nothing and EsAceptado is false.
            If response IsNot Nothing Then

                Dim responseCode = response.Element(NsCbc + "ResponseCode")
                Dim descripcion = response.Element(NsCbc + "Description")

                If responseCode IsNot Nothing Then
                    resultado.CodigoRespuesta = responseCode.Value.Trim()
                End If

                If descripcion IsNot Nothing Then
                    resultado.Descripcion = descripcion.Value.Trim()
                End If

            End If

            ' Takes the first reference with a non-blank DocumentDescription; for example, if the
            ' first reference has an empty description and the second holds a URL, the second is
            ' used.
            Dim documentReference = documentResponse.Elements(NsCac + "DocumentReference").
            FirstOrDefault(Function(x) x.Element(NsCbc + "DocumentDescription") IsNot Nothing AndAlso
                                Not String.IsNullOrWhiteSpace(x.Element(NsCbc + "DocumentDescription").Value))

            If documentReference IsNot Nothing Then

                Dim urlQr = documentReference.Element(NsCbc + "DocumentDescription")

                If urlQr IsNot Nothing Then
                    resultado.UrlQR = urlQr.Value.Trim()
                End If

            End If

            ' Note elements are collected from anywhere in the document, not only under
            ' DocumentResponse; blank notes are dropped and the rest trimmed. For example, "A" and
            ' " B " become "A", a newline, then "B".
            Dim observaciones = documento.Descendants(NsCbc + "Note").
            Where(Function(x) Not String.IsNullOrWhiteSpace(x.Value)).
            Select(Function(x) x.Value.Trim()).
            ToList()

            If observaciones.Count > 0 Then
                resultado.Observacion = String.Join(Environment.NewLine, observaciones)
            End If

            Return resultado

        Catch ex As Exception
            Throw New InvalidOperationException($"No se pudo procesar el archivo CDR '{nombreArchivo}'.", ex)
        End Try

    End Function

    Private Sub RegistrarCDR(idGuia As Integer,
                     tipoGuia As eTipoGuiaCDR,
                     resultado As GuiaCDRResultado)

        ' Case Else rejects any enum value other than 1 or 2, such as 0 or an integer cast to the
        ' enum.
        Select Case tipoGuia

            Case eTipoGuiaCDR.GuiaRemision
                RegistrarGuiaRemision(idGuia, resultado)

            Case eTipoGuiaCDR.GuiaTransportista
                RegistrarGuiaTransportista(idGuia, resultado)

            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(tipoGuia), "El tipo de guía no es válido.")

        End Select

    End Sub

    Private Sub RegistrarGuiaRemision(idGuiaRemision As Integer, resultado As GuiaCDRResultado)

        Using cn As New SqlConnection(_connectionString)

            cn.Open()

            ' Dapper binds each anonymous-object property to the @parameter of the same name; a
            ' property left as Nothing is sent as NULL and overwrites the stored column.
            Dim fila = cn.Execute("UPDATE dbo.miratix_guia_remision SET CdrCodigoRespuesta = @CdrCodigoRespuesta,     CdrDescripcion = @CdrDescripcion,     CdrUrlQr = @CdrUrlQr,     CdrNombreArchivo = @CdrNombreArchivo,     CdrFechaProceso = @CdrFechaProceso,     CdrObservacion = @CdrObservacion WHERE IdGuiaRemision = @IdGuiaRemision;", New With {
            .CdrCodigoRespuesta = resultado.CodigoRespuesta,
            .CdrDescripcion = resultado.Descripcion,
            .CdrUrlQr = resultado.UrlQR,
            .CdrNombreArchivo = resultado.NombreArchivo,
            .CdrFechaProceso = resultado.FechaProceso,
            .CdrObservacion = resultado.Observacion,
            .IdGuiaRemision = idGuiaRemision})

            ' Execute returns the number of affected rows, and zero means no guide has this id.
            If fila = 0 Then

                Throw New InvalidOperationException(
                $"No se encontró la Guía de Remisión con IdGuiaRemision = {idGuiaRemision}.")

            End If

        End Using

    End Sub

    Private Sub RegistrarGuiaTransportista(idGuiaTransportista As Integer, resultado As GuiaCDRResultado)

        Using cn As New SqlConnection(_connectionString)

            cn.Open()

            ' This writes the same six columns as the remission update, on a different table and
            ' key column, so changes to one statement must be mirrored in the other.
            Dim fila = cn.Execute("UPDATE dbo.miratix_guia_transportista SET CdrCodigoRespuesta = @CdrCodigoRespuesta,     CdrDescripcion = @CdrDescripcion,     CdrUrlQr = @CdrUrlQr,     CdrNombreArchivo = @CdrNombreArchivo,     CdrFechaProceso = @CdrFechaProceso,     CdrObservacion = @CdrObservacion WHERE IdGuiaTransportista = @IdGuiaTransportista;", New With {
            .CdrCodigoRespuesta = resultado.CodigoRespuesta,
            .CdrDescripcion = resultado.Descripcion,
            .CdrUrlQr = resultado.UrlQR,
            .CdrNombreArchivo = resultado.NombreArchivo,
            .CdrFechaProceso = resultado.FechaProceso,
            .CdrObservacion = resultado.Observacion,
            .IdGuiaTransportista = idGuiaTransportista})

            If fila = 0 Then

                Throw New InvalidOperationException(
                $"No se encontró la Guía Transportista con IdGuiaTransportista = {idGuiaTransportista}.")

            End If

        End Using

    End Sub

End Class
