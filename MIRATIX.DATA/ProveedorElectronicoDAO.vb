' Runs the stored procedure MIRATIX_PROVEEDOR_ELECTRONICO_GET_ALL for one service-type integer and
' returns its rows as a DataTable.
Imports System.Data.SqlClient

Public Class ProveedorElectronicoDAO
    Public Function GetProveedores(ByVal TipoServicio As Integer) As DataTable
        Dim Connection As New SqlConnection(ConexionDAO.GetConexionDBComprobantes())
        Dim Command As New SqlCommand
        Dim dtResult As New DataTable

        Command.Connection = Connection
        Command.CommandType = CommandType.StoredProcedure
        Command.CommandText = "MIRATIX_PROVEEDOR_ELECTRONICO_GET_ALL"
        Command.Parameters.Add("@TipoServicio", SqlDbType.Int).Value = TipoServicio

        Try
            Connection.Open()
            ' Load reads every row before the Finally block closes the connection, so the returned
            ' table stays usable afterwards.
            dtResult.Load(Command.ExecuteReader)
        Catch ex As Exception
            ' The caller gets only the original message.
            Throw New Exception(ex.Message)
        Finally
            If Connection.State = ConnectionState.Open Then Connection.Close()
        End Try

        Return dtResult
    End Function

End Class
