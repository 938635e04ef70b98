Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests that run against the local servers (servers.sh): each test starts from the
''' example's seed and the tests' own, with the system folder pointed at this test's folder.
''' </summary>
Public MustInherit Class ConServidores

    Protected Shared ReadOnly Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")
    Protected ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "miratix-tests", Guid.NewGuid().ToString("N"))
    Protected Shared ReadOnly Ajustes As ApplicationSettingsBase = CType(Type.GetType("My.MySettings, App").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)

    ''' <summary>
    ''' Under the test host Mono's settings provider looks for the settings beside the entry
    ''' assembly, which a test domain lacks; this hands it the values of the App.config the tests use.
    ''' </summary>
    Shared Sub New()
        For Each ajuste As SettingElement In CType(ConfigurationManager.GetSection("applicationSettings/My.MySettings"), ClientSettingsSection).Settings
            Ajustes(ajuste.Name) = ajuste.Value.ValueXml.InnerText
        Next
    End Sub

    Protected Sub New()
        Using cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
            cn.Open()
            Call New SqlCommand(File.ReadAllText(Path.Combine(Datos, "ejemplo.sql")), cn).ExecuteNonQuery()
            Call New SqlCommand(File.ReadAllText(Path.Combine(Datos, "seed.sql")), cn).ExecuteNonQuery()
            Dim cmd As New SqlCommand("UPDATE miratix_emisor SET RutaCertificado = @ruta WHERE IdEmisor = 1; UPDATE miratix_sistema SET RutaCarpetaSUNAT = @carpeta", cn)
            cmd.Parameters.AddWithValue("@ruta", Path.Combine(Datos, "emisor.p12"))
            cmd.Parameters.AddWithValue("@carpeta", Carpeta)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' First value of a query with the parameter @id.
    ''' </summary>
    Protected Shared Function Consulta(ByVal conexion As String, ByVal sql As String, ByVal id As Integer) As Object
        Using cn As New SqlConnection(conexion)
            cn.Open()
            Dim cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@id", id)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A CDR as the authority sends it for the document nombre.
    ''' </summary>
    Protected Shared Function CDR(ByVal nombre As String, ByVal codigo As String, ByVal descripcion As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><ApplicationResponse xmlns=""urn:oasis:names:specification:ubl:schema:xsd:ApplicationResponse-2"" xmlns:cac=""urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"" xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">" &
            "<cbc:ID>1</cbc:ID><cbc:Note>Observacion de prueba</cbc:Note><cac:DocumentResponse><cac:Response><cbc:ReferenceID>" & nombre & "</cbc:ReferenceID><cbc:ResponseCode>" & codigo & "</cbc:ResponseCode>" &
            "<cbc:Description>" & descripcion & "</cbc:Description></cac:Response><cac:DocumentReference><cbc:ID>" & nombre & "</cbc:ID><cbc:DocumentDescription>https://qr.example/" & nombre & "</cbc:DocumentDescription></cac:DocumentReference></cac:DocumentResponse></ApplicationResponse>"
    End Function

    ''' <summary>
    ''' The same CDR zipped under R-nombre.xml.
    ''' </summary>
    Protected Shared Function ZipCDR(ByVal nombre As String, ByVal codigo As String, ByVal descripcion As String) As Byte()
        Using ms As New MemoryStream()
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Using w As New StreamWriter(zip.CreateEntry("R-" & nombre & ".xml").Open())
                    w.Write(CDR(nombre, codigo, descripcion))
                End Using
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Writes a CDR file into this test's folder and returns its path.
    ''' </summary>
    Protected Function ArchivoCDR(ByVal nombre As String, ByVal codigo As String, ByVal descripcion As String) As String
        Directory.CreateDirectory(Carpeta)
        Dim ruta = Path.Combine(Carpeta, "R-" & nombre & ".xml")
        File.WriteAllText(ruta, CDR(nombre, codigo, descripcion))
        Return ruta
    End Function

    ''' <summary>
    ''' Loads a document's bytes and checks its signature with the test certificate.
    ''' </summary>
    Protected Shared Function FirmaValida(ByVal xml As Byte()) As Boolean
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.Load(New MemoryStream(xml))
        Dim firma As New SignedXml(doc)
        firma.LoadXml(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0))
        Return firma.CheckSignature(New X509Certificate2(Path.Combine(Datos, "emisor.p12"), "miratix"), True)
    End Function

End Class
