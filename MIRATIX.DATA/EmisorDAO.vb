Imports System.Data.SqlClient

Public Class EmisorDAO

    ''' <summary>
    ''' A new EmisorBE is returned even when no row matches, and then every property keeps its
    ''' default (0 or Nothing). When several rows come back, each overwrites the last.
    ''' </summary>
    Public Function GetByID(ByVal IdEmisor As Integer) As EmisorBE
        Dim BE As New EmisorBE
        Dim cn As New SqlConnection(ConexionDAO.GetConexionDBComprobantes)
        Dim cmd As New SqlCommand

        cmd.Connection = cn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_emisor_get_id"
        cmd.Parameters.Add("@IdEmisor", SqlDbType.Int).Value = IdEmisor

        Try
            cn.Open()
            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    ' The Decimal from ReadNullAsNumeric is narrowed to the Integer property, and
                    ' a NULL id gives 0.
                    BE.IdEmisor = dr.ReadNullAsNumeric("IdEmisor")
                    BE.NumeroRUC = dr.ReadNullAsEmptyString("NumeroRUC")
                    BE.RazonSocial = dr.ReadNullAsEmptyString("RazonSocial")
                    BE.TokenId = dr.ReadNullAsEmptyString("TokenId")
                    BE.CodigoLocal = dr.ReadNullAsEmptyString("CodigoLocal")
                    BE.CodigoUbigeo = dr.ReadNullAsEmptyString("CodigoUbigeo")
                    BE.NombreDepartamento = dr.ReadNullAsEmptyString("NombreDepartamento")
                    BE.NombreProvincia = dr.ReadNullAsEmptyString("NombreProvincia")
                    BE.NombreDistrito = dr.ReadNullAsEmptyString("NombreDistrito")
                    BE.NombreDireccion = dr.ReadNullAsEmptyString("NombreDireccion")
                    BE.ConexionStorageCloud = dr.ReadNullAsEmptyString("ConexionStorageCloud")
                    BE.RutaCertificado = dr.ReadNullAsEmptyString("RutaCertificado")
                    BE.ClaveCertificado = dr.ReadNullAsEmptyString("ClaveCertificado")
                End While
            End Using
        Catch ex As Exception
            ' Only the message is kept in the rethrown exception. The original exception type and
            ' stack trace are lost.
            Throw New Exception(ex.Message)
        Finally
            ' This runs whether the read succeeded or threw, so the connection is closed in both
            ' cases.
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
        End Try

        Return BE
    End Function

End Class
