' Returns every row of the miratix_local_get_all stored procedure, run on the comprobantes web
' connection string, as a DataTable on a per-call connection.
Imports System.Data.SqlClient
Imports RalroMex.Framework

Public Class LocalDAO
    Public Function GetByALL() As DataTable
        Dim cnn As SqlConnection
        cnn = New SqlConnection(ConexionDAO.GetConexionDBComprobantesWeb())

        Dim cmd As New SqlCommand
        Dim tbl As New DataTable
        cmd.Connection = cnn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "miratix_local_get_all"

        Try

            cnn.Open()
            ' Load reads everything before Finally closes the connection, so the returned table
            ' stays usable.
            tbl.Load(cmd.ExecuteReader())
        Catch ex As Exception
            Throw ex
        Finally
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
            End If

        End Try
        Return tbl
    End Function

End Class
