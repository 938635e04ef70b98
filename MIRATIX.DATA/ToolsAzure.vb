Imports System.IO
Imports Azure.Storage.Blobs

Namespace Global.MIRATIX.FRAMEWORK

    Public Class ToolsAzure

        ''' <summary>
        ''' Uploads the file into the container (created when missing) under the file's name,
        ''' replacing an older blob of that name. An empty connection means the storage
        ''' connection of the host program's config. A file that doesn't exist gives False.
        ''' </summary>
        Public Shared Function SaveStorageFiles(ByVal Conexion As String, ByVal Contenedor As String, ByVal RutaArchivo As String) As Boolean
            If Not File.Exists(RutaArchivo) Then
                Return False
            End If

            If String.IsNullOrEmpty(Conexion) Then
                Conexion = ConexionDAO.GetConexionStorage()
            End If

            Dim Container As New BlobContainerClient(Conexion, Contenedor)
            Container.CreateIfNotExists()
            Container.GetBlobClient(Path.GetFileName(RutaArchivo)).Upload(RutaArchivo, True)

            Return True
        End Function

    End Class

End Namespace
