' Stand-in for the GRE web API: answers the token, send and status calls the library makes, with
' real checks on what it receives. Listens on http://127.0.0.1:<port>/ (first argument, default
' 18080). Tickets live in memory only, so they are lost when the process stops.

Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program

    Private ReadOnly NsCbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"
    Private ReadOnly NsCac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Private ReadOnly NsDespatch As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:DespatchAdvice-2"
    Private ReadOnly NsResponse As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:ApplicationResponse-2"

    Private ReadOnly TokenPath As New Regex("^/v1/clientessol/([^/]+)/oauth2/token/?$")
    Private ReadOnly SendPath As New Regex("^/v1/contribuyente/gem/comprobantes/([^/]+)$")
    Private ReadOnly StatusPath As New Regex("^/v1/contribuyente/gem/comprobantes/envios/([^/]*)$")
    ' RUC-type-series-number, e.g. 20100000001-09-T001-00000001: groups RUC, type, document id.
    Private ReadOnly DocName As New Regex("^(\d{11})-(09|31)-([A-Z0-9]{4}-\d{1,8})$")
    Private ReadOnly Bearer As New Regex("^Bearer\s+\S+$", RegexOptions.IgnoreCase)

    ''' <summary>What a ticket stands for: the accepted document and when it arrived.</summary>
    Private Class Envio
        Public Ticket As String
        Public Name As String
        Public DocId As String
        Public DocType As String
        Public Ruc As String
        Public DocHash As String
        Public Received As DateTime
    End Class

    ''' <summary>
    ''' Tickets exist only in this process's memory, so a ticket issued before a restart gets the
    ''' 404 "El ticket no existe" reply, while the real GRE service still knows it.
    ''' </summary>
    Private ReadOnly Tickets As New ConcurrentDictionary(Of String, Envio)

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0), CultureInfo.InvariantCulture), 18080)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"GRE stand-in listening on http://127.0.0.1:{port}/")
        Do
            Dim ctx = listener.GetContext()
            Task.Run(Sub() Handle(ctx))
        Loop
    End Sub

    Private Sub Handle(ctx As HttpListenerContext)
        Dim req = ctx.Request
        Dim path = req.Url.AbsolutePath
        Dim status As Integer = 404
        Dim reply As Object = New With {.cod = "404", .msg = "Not Found"}
        Try
            Dim m As Match
            If req.HttpMethod = "POST" AndAlso TokenPath.IsMatch(path) Then
                m = TokenPath.Match(path)
                reply = Token(req, Uri.UnescapeDataString(m.Groups(1).Value), status)
            ElseIf req.HttpMethod = "GET" AndAlso StatusPath.IsMatch(path) Then
                m = StatusPath.Match(path)
                reply = GetStatus(req, Uri.UnescapeDataString(m.Groups(1).Value), status)
            ElseIf req.HttpMethod = "POST" AndAlso SendPath.IsMatch(path) Then
                m = SendPath.Match(path)
                reply = Send(req, Uri.UnescapeDataString(m.Groups(1).Value), status)
            End If
        Catch ex As Exception
            status = 500
            reply = New With {.cod = "500", .msg = "Internal Server Error", .exc = ex.Message}
        End Try

        Try
            Dim bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Catch ex As Exception
            Console.WriteLine($"  could not reply: {ex.Message}")
        End Try
        Console.WriteLine($"{DateTime.Now:HH:mm:ss} {req.HttpMethod} {path} -> {status}")
    End Sub

    ' ---- 1. POST /v1/clientessol/{clientId}/oauth2/token/ (form fields) ----

    Private Function Token(req As HttpListenerRequest, clientId As String, ByRef status As Integer) As Object
        Dim form = HttpUtility.ParseQueryString(ReadBody(req))
        Dim fields = {"grant_type", "scope", "client_id", "client_secret", "username", "password"}
        Dim missing = fields.Where(Function(f) String.IsNullOrEmpty(form(f))).ToList()

        status = 400
        If missing.Count > 0 Then
            Return OAuthError("invalid_request", "Falta el parametro: " & String.Join(", ", missing))
        End If
        If form("grant_type") <> "password" Then
            Return OAuthError("unsupported_grant_type", "grant_type debe ser password")
        End If
        If form("client_id") <> clientId Then
            Return OAuthError("invalid_client", "client_id no coincide con el de la ruta")
        End If

        status = 200
        ' The password grant issues a random token without checking username, password or
        ' client_secret, and keeps no record of it; the real GRE service verifies the credentials
        ' and can refuse them.
        Return New With {.access_token = Base64Url(RandomNumberGenerator.GetBytes(48)), .token_type = "JWT", .expires_in = 3600}
    End Function

    Private Function OAuthError(code As String, description As String) As Object
        Return New With {.[error] = code, .error_description = description}
    End Function

    ' ---- 2. POST /v1/contribuyente/gem/comprobantes/{name} (JSON body) ----

    Private Function Send(req As HttpListenerRequest, name As String, ByRef status As Integer) As Object
        Dim errors As New List(Of Object)
        Dim nameMatch = DocName.Match(name)

        If Not HasBearer(req) Then errors.Add(Problem("2001", "Falta el token: se espera la cabecera Authorization: Bearer <token>"))
        If Not nameMatch.Success Then errors.Add(Problem("2002", $"El nombre {name} no tiene la forma RUC-TT-SSSS-NNNNNNNN (TT 09 o 31)"))
        If req.ContentType Is Nothing OrElse Not req.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase) Then
            errors.Add(Problem("2003", "El cuerpo debe enviarse como application/json"))
        End If

        Dim archivo As JObject = Nothing
        Try
            archivo = TryCast(JObject.Parse(ReadBody(req))("archivo"), JObject)
        Catch ex As JsonException
        End Try
        If archivo Is Nothing Then
            errors.Add(Problem("2004", "El cuerpo debe ser JSON con el objeto archivo"))
            status = 400
            Return Rejected("400", "Bad Request", errors)
        End If

        Dim nomArchivo = Field(archivo, "nomArchivo")
        Dim arcGreZip = Field(archivo, "arcGreZip")
        Dim hashZip = Field(archivo, "hashZip")

        If nomArchivo <> name & ".zip" Then errors.Add(Problem("2005", $"nomArchivo debe ser {name}.zip y es {nomArchivo}"))

        Dim zip As Byte() = Nothing
        Try
            zip = Convert.FromBase64String(arcGreZip)
        Catch ex As FormatException
        End Try

        Dim xmlBytes As Byte() = Nothing
        Dim doc As XDocument = Nothing
        If zip Is Nothing OrElse zip.Length = 0 Then
            errors.Add(Problem("2006", "arcGreZip esta vacio o no es Base64"))
        Else
            If hashZip <> HexLower(SHA256.HashData(zip)) Then
                errors.Add(Problem("2007", "hashZip no es el SHA-256 (hex en minusculas) del zip recibido"))
            End If
            xmlBytes = ReadEntry(zip, name & ".xml", errors)
            If xmlBytes IsNot Nothing Then doc = Parse(xmlBytes, errors)
            ' Only the zip hash, the entry name, the root element, cbc:ID and the type code are
            ' checked here; the real GRE service also verifies the XML signature and the
            ' document's content, so a document accepted here can still be rejected there.
            If doc IsNot Nothing AndAlso nameMatch.Success Then CheckDocument(doc, nameMatch, errors)
        End If

        If errors.Count > 0 Then
            status = 422
            Return Rejected("422", "Unprocessable Entity", errors)
        End If

        Dim received = DateTime.Now
        received = received.AddTicks(-(received.Ticks Mod TimeSpan.TicksPerSecond))
        Dim envio As New Envio With {
            .Ticket = Guid.NewGuid().ToString(),
            .Name = name,
            .Ruc = nameMatch.Groups(1).Value,
            .DocType = nameMatch.Groups(2).Value,
            .DocId = nameMatch.Groups(3).Value,
            .DocHash = HexLower(SHA256.HashData(xmlBytes)),
            .Received = received
        }
        Tickets(envio.Ticket) = envio

        status = 200
        Return New With {.numTicket = envio.Ticket, .fecRecepcion = received.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture)}
    End Function

    ''' <summary>The entry's bytes, or Nothing after adding an error.</summary>
    Private Function ReadEntry(zip As Byte(), entryName As String, errors As List(Of Object)) As Byte()
        Try
            Using archive As New ZipArchive(New MemoryStream(zip), ZipArchiveMode.Read)
                Dim entry = archive.GetEntry(entryName)
                If entry Is Nothing Then
                    Dim names = String.Join(", ", archive.Entries.Select(Function(e) e.FullName))
                    errors.Add(Problem("2008", $"El zip no contiene {entryName} (contiene: {names})"))
                    Return Nothing
                End If
                Using s = entry.Open(), ms As New MemoryStream()
                    s.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        Catch ex As InvalidDataException
            errors.Add(Problem("2009", "arcGreZip no es un zip valido: " & ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the XML's bytes in the encoding that its declaration names.
    ''' </summary>
    Private Function Parse(bytes As Byte(), errors As List(Of Object)) As XDocument
        Try
            Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing}
            Using reader = XmlReader.Create(New MemoryStream(bytes), settings)
                Return XDocument.Load(reader)
            End Using
        Catch ex As XmlException
            errors.Add(Problem("2010", "El XML no esta bien formado: " & ex.Message))
            Return Nothing
        End Try
    End Function

    Private Sub CheckDocument(doc As XDocument, nameMatch As Match, errors As List(Of Object))
        Dim root = doc.Root
        If root.Name <> NsDespatch + "DespatchAdvice" Then
            errors.Add(Problem("2011", $"El elemento raiz debe ser DespatchAdvice ({NsDespatch.NamespaceName}) y es {root.Name}"))
        End If
        Dim id = root.Element(NsCbc + "ID")?.Value.Trim()
        If id <> nameMatch.Groups(3).Value Then
            errors.Add(Problem("2012", $"cbc:ID del XML ({id}) no coincide con {nameMatch.Groups(3).Value} del nombre"))
        End If
        Dim typeCode = root.Element(NsCbc + "DespatchAdviceTypeCode")?.Value.Trim()
        If typeCode <> nameMatch.Groups(2).Value Then
            errors.Add(Problem("2013", $"cbc:DespatchAdviceTypeCode del XML ({typeCode}) no coincide con {nameMatch.Groups(2).Value} del nombre"))
        End If
    End Sub

    Private Function Problem(code As String, message As String) As Object
        Return New With {.cod = code, .msg = message}
    End Function

    Private Function Rejected(code As String, message As String, errors As List(Of Object)) As Object
        Return New With {.cod = code, .msg = message, .errors = errors}
    End Function

    ' ---- 3. GET /v1/contribuyente/gem/comprobantes/envios/{ticket} ----

    Private Function GetStatus(req As HttpListenerRequest, ticket As String, ByRef status As Integer) As Object
        If Not HasBearer(req) Then
            status = 401
            Return New With {.codRespuesta = "99", .[error] = New With {.numError = "401", .desError = "Falta el token: se espera la cabecera Authorization: Bearer <token>"}}
        End If
        Dim envio As Envio = Nothing
        If ticket = "" OrElse Not Tickets.TryGetValue(ticket, envio) Then
            status = 404
            Return New With {.codRespuesta = "99", .[error] = New With {.numError = "1033", .desError = "El ticket no existe"}}
        End If
        status = 200
        ' Every known ticket is answered at once with codRespuesta 0 and a CDR that accepts the
        ' document; the real service can also report that the ticket is still being processed or
        ' that the document was rejected, and this stub never gives those replies.
        Return New With {.codRespuesta = "0", .indCdrGenerado = "1", .arcCdr = Convert.ToBase64String(CdrZip(envio))}
    End Function

    ''' <summary>
    ''' A zip with one entry, R-{name}.xml: an ApplicationResponse accepting the document. The
    ''' prefixes are fixed to cbc and cac because the library matches elements by prefixed name.
    ''' </summary>
    Private Function CdrZip(envio As Envio) As Byte()
        Dim t = envio.Received
        Dim qr = "https://e-factura.example/v1/contribuyente/gre/comprobantes/descargaqr?hashqr=" &
                 envio.Name & "." & envio.DocHash.Substring(0, 32)
        Dim cdr As New XDocument(
            New XDeclaration("1.0", "utf-8", Nothing),
            New XElement(NsResponse + "ApplicationResponse",
                New XAttribute("xmlns", NsResponse.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "cac", NsCac.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "cbc", NsCbc.NamespaceName),
                New XElement(NsCbc + "UBLVersionID", "2.1"),
                New XElement(NsCbc + "CustomizationID", "1.0"),
                New XElement(NsCbc + "ID", envio.Ticket),
                New XElement(NsCbc + "IssueDate", t.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
                New XElement(NsCbc + "IssueTime", t.ToString("HH:mm:ss", CultureInfo.InvariantCulture)),
                New XElement(NsCbc + "ResponseDate", t.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)),
                New XElement(NsCbc + "ResponseTime", t.ToString("HH:mm:ss", CultureInfo.InvariantCulture)),
                New XElement(NsCac + "ReceiverParty",
                    New XElement(NsCac + "PartyIdentification", New XElement(NsCbc + "ID", envio.Ruc))),
                New XElement(NsCac + "DocumentResponse",
                    New XElement(NsCac + "Response",
                        New XElement(NsCbc + "ReferenceID", envio.DocId),
                        New XElement(NsCbc + "ResponseCode", "0"),
                        New XElement(NsCbc + "Description", $"La Guia numero {envio.DocId}, ha sido aceptada")),
                    New XElement(NsCac + "DocumentReference",
                        New XElement(NsCbc + "ID", envio.DocId),
                        New XElement(NsCbc + "DocumentTypeCode", envio.DocType),
                        New XElement(NsCbc + "DocumentDescription", qr)),
                    New XElement(NsCac + "RecipientParty",
                        New XElement(NsCac + "PartyIdentification", New XElement(NsCbc + "ID", envio.Ruc))))))

        Using ms As New MemoryStream()
            Using archive As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Using s = archive.CreateEntry($"R-{envio.Name}.xml").Open(),
                      w = XmlWriter.Create(s, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
                    cdr.Save(w)
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ' ---- helpers ----

    Private Function HasBearer(req As HttpListenerRequest) As Boolean
        Dim auth = req.Headers("Authorization")
        ' Only the header's shape is checked, so any token, even an invented or expired one, is
        ' accepted, unlike the real service, which validates the token it issued.
        Return auth IsNot Nothing AndAlso Bearer.IsMatch(auth.Trim())
    End Function

    Private Function ReadBody(req As HttpListenerRequest) As String
        Using reader As New StreamReader(req.InputStream, Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>A string property of the object, or "" when absent or not a plain value.</summary>
    Private Function Field(obj As JObject, key As String) As String
        Dim value = TryCast(obj(key), JValue)
        Return If(value?.Value?.ToString(), "")
    End Function

    Private Function HexLower(bytes As Byte()) As String
        Return Convert.ToHexString(bytes).ToLowerInvariant()
    End Function

    Private Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

End Module
