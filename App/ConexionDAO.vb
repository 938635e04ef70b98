''' <summary>
''' Connection strings of the two databases, taken from MySettings (a host program's .config
''' overrides the defaults).
''' </summary>
Public Class ConexionDAO

    ''' <summary>
    ''' Comprobantes database (MIRATIX_DATA).
    ''' </summary>
    Public Shared Function GetConexionDBComprobantes() As String
        Return My.MySettings.Default.MIRATIX_DATAConnectionString
    End Function

    ''' <summary>
    ''' Web database (CE_DATA).
    ''' </summary>
    Public Shared Function GetConexionDBComprobantesWeb() As String
        Return My.MySettings.Default.CE_DATAConnectionString
    End Function

    ''' <summary>
    ''' Blob storage, used when a caller passes no connection of its own.
    ''' </summary>
    Public Shared Function GetConexionStorage() As String
        Return My.MySettings.Default.StorageConnectionString
    End Function

    ''' <summary>
    ''' Base address of the authority's GRE API.
    ''' </summary>
    Public Shared Function GetUrlApiSunatGRE() As String
        Return My.MySettings.Default.UrlApiSunatGRE
    End Function

    ''' <summary>
    ''' Base address of the provider's GRE API.
    ''' </summary>
    Public Shared Function GetUrlApiNubefactGRE() As String
        Return My.MySettings.Default.UrlApiNubefactGRE
    End Function

End Class
