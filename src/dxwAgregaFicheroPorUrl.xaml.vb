' Downloads a file from a URL the user types, then hands the caller its bytes and a file name,
' closing with DialogResult True on success. The constructor stores the starting URL, and the
' Loaded handler copies it into the text box. The accept handler takes the name from
' Content-Disposition, or else builds a random name with an extension from Content-Type. Any error
' shows a message and leaves the dialog open, so the user can retry.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsl5.Extensiones

Public Class dxwAgregaFicheroPorUrl
    Inherits DXWindow

    Friend Fichero() As Byte
    Friend NombreFichero As String
    Dim _URL As String

    Sub New(URL As String)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        _URL = URL

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Try
            Using WC As New System.Net.WebClient
            Fichero = WC.DownloadData(teURL.EditValue)

            ' An empty download counts as a failure and is reported through the Catch below.
            If Fichero.Length = 0 Then
                Throw New Exception("No se ha podido descargar el fichero de la url solicitada")
            Else
                Dim Disposicion As String = WC.ResponseHeaders("Content-Disposition").NothingAVacio
                Dim PosNombre As Integer = Disposicion.IndexOf("filename=", StringComparison.OrdinalIgnoreCase)
                ' Takes the text after "filename=" up to the next ';' and strips spaces and
                ' quotes, then turns backslashes into underscores. For example, attachment;
                ' filename="a\b.pdf" gives a_b.pdf.
                NombreFichero = If(PosNombre >= 0, Disposicion.Substring(PosNombre + 9).Split(";"c)(0).Trim().Trim(""""c), "").Replace("\", "_")

                If NombreFichero = "" Then
                    Dim NombreExtension As String = WC.ResponseHeaders("Content-Type").NothingAVacio
                    If NombreExtension.Contains("/") Then
                        ' Keeps the subtype without parameters, so "application/pdf; charset=x"
                        ' gives "pdf".
                        NombreExtension = NombreExtension.Split("/"c)(1).Split(";"c)(0).Trim()
                    End If
                    NombreFichero = System.IO.Path.GetRandomFileName() + "." + NombreExtension
                End If

                If NombreFichero = "" Then Throw New Exception("No se ha podido determinar el nombre del fichero")

                Me.DialogResult = True
                Me.Close()
            End If
            End Using
        Catch ex As Exception
            DXMessageBox.Show("Error descargando el fichero " + ex.Message, "Error")
        End Try
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub dxwAgregarDelegacionVotoManual_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teURL.Text = _URL
    End Sub
End Class
