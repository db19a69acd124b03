' Shows one mail record read-only and lets the user open its attached file. The control is built
' with an optional record id. ObtieneBD creates the COASVDEntities context kept in bd.
' EstableceDCPrincipal then loads the matching Correos row into ra and binds it as the
' DataContext, so bd must be assigned before that load. The title, the record key and the
' attachment handler all read from ra once it is loaded.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Ink
Imports tsWPF.Comun
Imports bdCOASVD
Imports tsl5
Imports BBDDServidor

Public Class ucCorreo
    Inherits tsUserControl

    Private bd As COASVDEntities
    Private _idCorreo As Integer?
    Private ra As Correos

    Public Sub New(Optional idCorreo As Integer? = Nothing)
        MyBase.New()
        _idCorreo = idCorreo
        InitializeComponent()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' Without an id, or when a new record is forced, there is nothing to show, so loading
        ' fails instead of creating a record.
        If (FuerzaNuevo OrElse Not _idCorreo.HasValue) Then Throw New Exception("Aplicación de solo lectura")


        ' First throws if no row has this id, and the caller receives that exception.
        ra = (From x In bd.Correos Where x.idCorreo = _idCorreo).First

        EstableceDCPrincipal = EstadosAplicacion.Lectura
        DataContext = ra

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
    End Sub

    Public Overrides Sub EstableceTitulo()
        If Me.Estado = EstadosAplicacion.Lectura Then
            docpanel.Caption = "Correo Nº " & ra.idCorreo.ToString
            docpanel.Tag = "Correo." & ra.idCorreo.ToString()
        Else
            docpanel.Caption = "Correo Nueva"
            docpanel.Tag = "Correo.Nueva"
        End If
    End Sub

    ''' <summary>
    ''' In Nuevo state there is no id to use; otherwise the key comes from the bound Correos, so id
    ''' 15 gives "Correos.15".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "Correos.Nuevo"
            Else
                Return "Correos." & CType(DataContext, Correos).idCorreo.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Correos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Correo"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Only Consultar is set, which matches the read-only load above.
        ObtienePermisos = New tsWPF.Permisos()
        ObtienePermisos.Consultar = True
    End Function

    Private Sub ucCorreo_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Keeps the id in step with the loaded record so that a later reload fetches the same row.
        _idCorreo = ra.idCorreo
    End Sub

    Private Sub biVerFicheroid_Click(sender As Object, e As RoutedEventArgs)
        Try

            Dim fichero = ra.Ficheros
            If fichero IsNot Nothing AndAlso fichero.Fichero IsNot Nothing Then
                Dim directorio As String = tsl5.Utilidades.ObtieneDirectorioAleatorio(NameOf(VelreRex))
                ' GetFileName drops any folder part of the stored name, so "..\doc.pdf" becomes
                ' "doc.pdf", and a null name becomes empty.
                Dim nombre As String = System.IO.Path.GetFileName(If(fichero.NombreFichero, ""))
                Dim rutatemporal As String = directorio + "\" + nombre
                Dim directorioCompleto As String = System.IO.Path.GetFullPath(directorio).TrimEnd("\"c, "/"c)
                Dim padreRuta As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(rutatemporal))
                ' The file is written only if the name is not blank and its full path resolves
                ' directly inside the random directory; otherwise the handler returns without any
                ' message.
                If String.IsNullOrWhiteSpace(nombre) OrElse padreRuta Is Nothing OrElse
                   Not String.Equals(padreRuta.TrimEnd("\"c, "/"c), directorioCompleto, StringComparison.OrdinalIgnoreCase) Then
                    Exit Sub
                End If
                tsl5.Utilidades.ByteArrayAFichero(fichero.Fichero, rutatemporal, True)
                ' Opens the written file with the program the system associates with its
                ' extension.
                Process.Start(rutatemporal)
            End If
        Catch ex As Exception
            ' Errors from writing or opening the file are shown with the record description as the
            ' title.
            System.Windows.MessageBox.Show(ex.Message, DescripcionRegistro, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Overrides Sub Cargado()
    End Sub
End Class
