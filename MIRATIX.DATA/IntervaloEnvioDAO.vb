' Reads all rows of the miratix_intervalo_envio_get_all stored procedure from the comprobantes
' database into a DataTable, using a fresh connection each call.
Imports System.Data.SqlClient


Public Class IntervaloEnvioDAO
    Public Function GetByAll() As DataTable
        Dim cnn As SqlConnection
        cnn = New SqlConnection(ConexionDAO.GetConexionDBComprobantes())

        Dim cmd As New SqlCommand
        Dim tbl As New DataTable

        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_intervalo_envio_get_all"

        Try

            cnn.Open()
            tbl.Load(cmd.ExecuteReader())
        Catch ex As Exception
            Throw ex
        Finally
            ' Checked because Open may have thrown, leaving the connection closed.
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
            End If

        End Try
        Return tbl
    End Function
End Class
