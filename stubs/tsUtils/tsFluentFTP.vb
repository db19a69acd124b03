' Working replacement of the maker's tsFluentFTP (file transfer with the program's FTP servers),
' written from its callers in VelreRex over the FluentFTP package. The servers are not rebuilt.
Imports System.IO
Imports System.Threading
Imports FluentFTP
Imports FluentFTP.Client.BaseClient

Namespace tsFluentFTP

    ''' <summary>How to reach one FTP server.</summary>
    Public Class ServidorFTP
        Public Property Servidor As String
        Public Property Puerto As Integer = 21
        Public Property Usuario As String
        Public Property Contraseña As String
        ''' <summary>FTPS with explicit TLS.</summary>
        Public Property SSL As Boolean

        Friend Sub Configura(c As BaseFtpClient)
            c.Host = Servidor
            c.Port = Puerto
            c.Credentials = New Net.NetworkCredential(Usuario, Contraseña)
            c.Config.EncryptionMode = If(SSL, FtpEncryptionMode.Explicit, FtpEncryptionMode.None)
        End Sub

        ''' <summary>A path as the server takes it (forward slashes).</summary>
        Friend Function Ruta(RutaRemota As String) As String
            Return If(RutaRemota, "").Replace("\", "/")
        End Function

        Friend Function Conecta() As FtpClient
            Dim c As New FtpClient
            Configura(c)
            c.Connect()
            Return c
        End Function
    End Class

    ''' <summary>File operations on a ServidorFTP; each opens and closes its own connection.</summary>
    Public Module ftp

        ''' <summary>Downloads the remote file to a local file (replaced when it exists); an error when it fails.</summary>
        Public Function DescargaFichero(FicheroLocal As String, FicheroRemoto As String, Servidor As ServidorFTP, Optional Progreso As Action(Of FtpProgress) = Nothing, Optional Verificacion As FtpVerify = FtpVerify.None) As FtpStatus
            Using c = Servidor.Conecta
                Dim r = c.DownloadFile(FicheroLocal, Servidor.Ruta(FicheroRemoto), FtpLocalExists.Overwrite, Verificacion, Progreso)
                If r = FtpStatus.Failed Then Throw New IOException("No se ha podido descargar " & FicheroRemoto)
                Return r
            End Using
        End Function

        ''' <summary>Downloads the remote file into the stream (left at its end).</summary>
        Public Sub DescargaFichero(FicheroRemoto As String, Destino As Stream, Servidor As ServidorFTP, Optional Progreso As Action(Of FtpProgress) = Nothing)
            Using c = Servidor.Conecta
                If Not c.DownloadStream(Destino, Servidor.Ruta(FicheroRemoto), 0, Progreso) Then Throw New IOException("No se ha podido descargar " & FicheroRemoto)
            End Using
        End Sub

        ''' <summary>Downloads the remote file to a local file without blocking; the status tells how it went.</summary>
        Public Async Function DescargaFicheroAsync(FicheroLocal As String, FicheroRemoto As String, Servidor As ServidorFTP, Progreso As IProgress(Of FtpProgress), Verificacion As FtpVerify, Cancelacion As CancellationTokenSource) As Task(Of FtpStatus)
            Dim Token = If(Cancelacion IsNot Nothing, Cancelacion.Token, CancellationToken.None)
            Using c As New AsyncFtpClient
                Servidor.Configura(c)
                Await c.Connect(Token)
                Return Await c.DownloadFile(FicheroLocal, Servidor.Ruta(FicheroRemoto), FtpLocalExists.Overwrite, Verificacion, Progreso, Token)
            End Using
        End Function

        ''' <summary>Uploads a local file, creating the remote folders and replacing an existing file.</summary>
        Public Function EnviaFichero(FicheroLocal As String, FicheroRemoto As String, Servidor As ServidorFTP, Optional Verificacion As FtpVerify = FtpVerify.None) As FtpStatus
            Using c = Servidor.Conecta
                Dim r = c.UploadFile(FicheroLocal, Servidor.Ruta(FicheroRemoto), FtpRemoteExists.Overwrite, True, Verificacion)
                If r = FtpStatus.Failed Then Throw New IOException("No se ha podido enviar " & FicheroLocal)
                Return r
            End Using
        End Function

        ''' <summary>Uploads the bytes as a remote file, creating the remote folders and replacing an existing file.</summary>
        Public Function EnviaFichero(Contenido As Byte(), FicheroRemoto As String, Servidor As ServidorFTP) As FtpStatus
            Using c = Servidor.Conecta
                Dim r = c.UploadBytes(Contenido, Servidor.Ruta(FicheroRemoto), FtpRemoteExists.Overwrite, True)
                If r = FtpStatus.Failed Then Throw New IOException("No se ha podido enviar " & FicheroRemoto)
                Return r
            End Using
        End Function

        Public Function ExisteFichero(FicheroRemoto As String, Servidor As ServidorFTP) As Boolean
            Using c = Servidor.Conecta
                Return c.FileExists(Servidor.Ruta(FicheroRemoto))
            End Using
        End Function

        ''' <summary>Renames (or moves) a remote file, replacing the destination if it exists.</summary>
        Public Sub RenombraFichero(Origen As String, Destino As String, Servidor As ServidorFTP)
            Using c = Servidor.Conecta
                If Not c.MoveFile(Servidor.Ruta(Origen), Servidor.Ruta(Destino), FtpRemoteExists.Overwrite) Then Throw New IOException("No se ha podido renombrar " & Origen)
            End Using
        End Sub

        ''' <summary>Creates the remote folder and every missing folder above it.</summary>
        Public Sub CreaDirectorio(Directorio As String, Servidor As ServidorFTP)
            Using c = Servidor.Conecta
                c.CreateDirectory(Servidor.Ruta(Directorio), True)
            End Using
        End Sub

    End Module

End Namespace
