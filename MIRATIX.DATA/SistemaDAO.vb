Imports System.Data.SqlClient
Imports System.IO

Public Class SistemaDAO

    ''' <summary>
    ''' Folder of the files of a document issued on FechaEmision: the root folder of the system
    ''' settings, the emitter's RUC and the date. It ends in a separator and is created when
    ''' missing.
    ''' </summary>
    Public Function GetRutaCarpetaSUNAT(ByVal EmisorBE As EmisorBE, ByVal FechaEmision As Date) As String
        Dim RutaRaiz As String
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_sistema_get_ruta_sunat"

        Try
            cn.Open()
            RutaRaiz = Convert.ToString(cmd.ExecuteScalar)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Dim Carpeta As String = Path.Combine(RutaRaiz, EmisorBE.NumeroRUC, FechaEmision.ToString("yyyy-MM-dd"))
        Directory.CreateDirectory(Carpeta)

        Return Carpeta & Path.DirectorySeparatorChar
    End Function

End Class
