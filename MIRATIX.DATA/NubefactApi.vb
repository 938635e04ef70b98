' Sends a transport guide's zipped XML to a remote API and checks its status later, storing the
' ticket it returns in the database. GetToken posts form-encoded credentials to an OAuth2 token
' endpoint for a bearer token. EnviarGRE fetches a token, reads the zip next to the guide's XML
' path and posts it Base64-encoded with its SHA-256 hash; when the reply carries a ticket,
' UpdateNroTicket saves it. GetStatusGRE later loads the guide by id and queries that saved
' ticket, so it depends on a prior successful send. Every call requests a fresh token.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports RestSharp

Public Class NubefactApi

    Private Const clientId As String = "YOUR_CLIENT_ID"
    Private Const clientSecret As String = "YOUR_CLIENT_SECRET"
    Private Const scope As String = "https://api-cpe.sunat.gob.pe"
    Private Const username As String = "YOUR_SOL_USERNAME"
    Private Const password As String = "YOUR_SOL_PASSWORD"
    Private Const grantType As String = "password"

    ''' <summary>
    ''' Evaluated once when the instance is created, so a changed configured URL only takes effect
    ''' in a new NubefactApi.
    ''' </summary>
    Dim apiTokenUrl As String = ConexionDAO.GetUrlApiNubefactGRE()
    ''' <summary>
    ''' Any exception or empty reply is swallowed, so callers get a TokenResult whose access_token
    ''' may be empty and must check it.
    ''' </summary>
    Public Function GetToken() As TokenResult
        Dim tokenResult = New TokenResult
        Try

            Dim optionsRest = New RestClientOptions(apiTokenUrl) With {.MaxTimeout = -1}
            Dim client = New RestClient(optionsRest)
            ' The client id is part of the request path as well as being sent again as a form
            ' field below.
            Dim request = New RestRequest(String.Format("/v1/clientessol/{0}/oauth2/token/", clientId), Method.POST)

            request.AddHeader("Content-Type", "application/x-www-form-urlencoded")
            request.AddHeader("Cookie", "TS019e7fc2=YOUR_COOKIE_VALUE")
            request.AddParameter("grant_type", grantType)
            request.AddParameter("scope", scope)
            request.AddParameter("client_id", clientId)
            request.AddParameter("client_secret", clientSecret)
            request.AddParameter("username", username)
            ' The key is grantType's value, so the form field is named "password". Changing
            ' grantType would also rename this field.
            request.AddParameter(grantType, password)

            Dim response As RestResponse = client.Execute(request)

            ' An empty reply makes DeserializeObject return Nothing, and If then keeps the blank
            ' TokenResult created above.
            tokenResult = If(JsonConvert.DeserializeObject(Of TokenResult)(response.Content), tokenResult)

        Catch ex As Exception

        End Try

        Return tokenResult
    End Function

    ''' <summary>
    ''' The token fetch, zip read and hash run outside the Try. A missing zip file reaches the
    ''' caller as an exception, and so do send errors, which the Catch rethrows.
    ''' </summary>
    Public Function EnviarGRE(ByVal GuiaTransportistaBE As GuiaTransportistaBE) As ResultEnvioGRE
        Dim tokenResult = GetToken()
        Dim GREResult = New ResultEnvioGRE

        ' Only the extension is swapped, e.g. "C:\out\G-1.xml" becomes "C:\out\G-1.zip"; that zip
        ' must already exist, since ReadAllBytes below throws if it is missing.
        Dim xmlPath As String = Path.ChangeExtension(GuiaTransportistaBE.RutaComprobanteXML, "zip")
        ' The bare name ("G-1") both names the zip in the JSON and ends the send URL.
        Dim xmlName = Path.GetFileNameWithoutExtension(xmlPath)

        Dim binaryDataFile = File.ReadAllBytes(xmlPath)
        Dim b64 = Convert.ToBase64String(binaryDataFile)

        Dim hashZip As String = ""
        Using sha256 As SHA256 = SHA256.Create()
            Dim hash As Byte() = sha256.ComputeHash(binaryDataFile)
            ' "x2" writes each byte as two lowercase hex digits, so the 32-byte digest becomes a
            ' 64-character string.
            hashZip = String.Concat(hash.Select(Function(b) b.ToString("x2")))
        End Using

        Dim token As String = tokenResult.access_token
        Dim apiUrl As String = ConexionDAO.GetUrlApiNubefactGRE()
        ' The anonymous type's property names become the JSON keys,
        ' {"archivo":{"nomArchivo","arcGreZip","hashZip"}}, so renaming any of them changes the
        ' payload.
        Dim request = New With {
            .archivo = New With {
                .nomArchivo = String.Format("{0}.zip", xmlName),
                .arcGreZip = b64,
                .hashZip = hashZip
            }
        }

        Try
            Dim result As String
            Dim json = JsonConvert.SerializeObject(request)


            Dim sunatClient = New RestSharp.RestClient(apiUrl)
            Dim sunatRequest = New RestRequest(String.Format("/v1/contribuyente/gem/comprobantes/{0}", xmlName), Method.POST)

            sunatRequest.AddHeader("Authorization", String.Format("Bearer {0}", token))
            ' With ParameterType.RequestBody the JSON string is sent as the raw body, and the
            ' parameter name serves as its content type.
            sunatRequest.AddParameter("application/json", json, ParameterType.RequestBody)
            Dim response As RestResponse = sunatClient.Execute(sunatRequest)
            result = response.Content
            ' An empty reply deserializes to Nothing, so the numTicket check then throws and the
            ' Catch rethrows it.
            GREResult = JsonConvert.DeserializeObject(Of ResultEnvioGRE)(result)

            ' Without a ticket nothing is stored, and the deserialized reply is returned as
            ' received.
            If GREResult.numTicket IsNot Nothing Then
                ' If this update throws, the Catch below rethrows it.
                UpdateNroTicket(GuiaTransportistaBE.IdGuiaTransportista, GREResult.numTicket, GREResult.fecRecepcion)
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return GREResult
    End Function

    ''' <summary>
    ''' Runs the stored procedure that writes the ticket and its timestamp onto the guide row; it
    ''' returns True only when at least one row was affected, so an unknown id gives False.
    ''' </summary>
    Function UpdateNroTicket(ByVal idGuiaTransportista As Int32, ByVal nroTicket As String, ByVal fechaHoraTicket As DateTime?) As Boolean
        Dim cn As New SqlClient.SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim cms As New SqlClient.SqlCommand()
        Dim guardo As Boolean = False

        cms.Connection = cn
        cms.CommandType = CommandType.StoredProcedure
        cms.CommandText = "miratix_guia_transportista_ticket_upd"

        With cms.Parameters
            .Add("@IdGuiaTransportista", SqlDbType.Int).Value = idGuiaTransportista
            .Add("@FechaHoraTicket", SqlDbType.DateTime).Value = fechaHoraTicket
            .Add("@NroTicket", SqlDbType.VarChar, 50).Value = nroTicket
        End With

        Try
            cn.Open()
            Dim existe As Int32 = cms.ExecuteNonQuery()
            If existe > 0 Then
                guardo = True
            End If
        Catch ex As Exception
            Throw ex

        Finally
            ' Open may have failed, so the connection is closed only if it actually reached the
            ' Open state.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If

        End Try

        Return guardo
    End Function

    ''' <summary>
    ''' Reads the ticket saved by EnviarGRE, so it must run after a successful send. Failures are
    ''' rethrown.
    ''' </summary>
    Public Function GetStatusGRE(ByVal idGuiaTransportista As Int32) As StatusGRE
        Dim result = New StatusGRE
        Dim guia As New GuiaTransportistaBE
        Dim guiaDAO As New GuiaTransportistaDAO
        ' The ticket number read here from the stored guide is the last segment of the status URL.
        guia = guiaDAO.GetByID(idGuiaTransportista)

        Dim tokenResult = GetToken()

        Dim token As String = tokenResult.access_token
        Try
            Dim requestAccess = New HttpClient
            Dim requestMessage = New HttpRequestMessage(HttpMethod.Get, $"{ConexionDAO.GetUrlApiNubefactGRE()}/v1/contribuyente/gem/comprobantes/envios/{guia.NroTicket}")

            requestMessage.Headers.Add("Authorization", $"Bearer {token}")
            ' Result blocks the calling thread until the asynchronous send completes.
            Dim responseGet = requestAccess.SendAsync(requestMessage).Result

            ' The body is deserialized whatever the HTTP status code, and reading it also blocks
            ' through Result.
            Dim responseBody = JsonConvert.DeserializeObject(Of StatusGRE)(responseGet.Content.ReadAsStringAsync().Result)

            result = responseBody

        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function


End Class
