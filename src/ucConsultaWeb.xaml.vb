Imports System.Windows
Imports tsWPF
Imports tsWPF.Comun
Imports bdCOASVD
Public Class ucConsultaWeb
    Inherits tsUserControl

    ''' <summary>
    ''' Data context for this control. It is assigned only in ObtieneBD, so ObtieneBD must run
    ''' before EstableceDCPrincipal, EstableceDataContextSecundarios or ObtienePermisos use it.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Id of the record to show. It comes from the constructor and is refreshed after each save.
    ''' When it is Nothing, the control cannot load anything and EstableceDCPrincipal throws.
    ''' </summary>
    Dim _idConsultaWeb As Integer?
    ''' <summary>
    ''' The loaded record. It backs the main DataContext, the titles, the file viewer and the
    ''' colegiado link.
    ''' </summary>
    Dim ra As consultasweb


    Sub New(Optional idConsultaWeb As Integer? = Nothing)
        _idConsultaWeb = idConsultaWeb
        InitializeComponent()
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Estado As EstadosAplicacion
        ' The control is read-only, so both a forced new record and a missing id throw instead of
        ' creating a record.
        If FuerzaNuevo OrElse _idConsultaWeb Is Nothing Then
            Throw New Exception("Aplicación de solo lectura")
        Else
            ' First throws if no row has this id, so an id that is not in the table ends loading
            ' with an exception.
            Me.ra = bd.consultasweb.First(Function(x) x.idConsulta = _idConsultaWeb)
            Estado = EstadosAplicacion.Modificar
        End If
        Me.DataContext = ra
        ' All three groups bind to the same related Correos entity. Changing one of them means
        ' keeping it consistent with the other two.
        lgDatosCorreo.DataContext = ra.Correos
        lgFicherosAdjuntos.DataContext = ra.Correos
        lgReintentosErrores.DataContext = ra.Correos
        Return Estado

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Fills the state combo from the descriptions of EstadoConsultaEnum.
        cbEstado.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(consultasweb.EstadoConsultaEnum), Nothing).ToList
        ' Active people have no FechaBaja. The currently assigned person is kept even after
        ' leaving, so the saved value still shows in the combo. The list is ordered by surname and
        ' then name.
        cbPersona.ItemsSource = (From x In bd.Personas
                                 Where (Me.ra.idPersonaAsignada.HasValue AndAlso x.idPersona = Me.ra.idPersonaAsignada) OrElse (x.FechaBaja.HasValue = False)
                                 Order By x.Apellidos, x.Nombre).ToList

    End Sub

    Public Overrides Sub EstableceTitulo()
        If Me.Estado = EstadosAplicacion.Modificar Then
            docpanel.Caption = "ConsultaWeb Nº " + ra.idConsulta.ToString()
            docpanel.Tag = "ConsultaWeb." + ra.idConsulta.ToString()
        Else
            docpanel.Caption = "ConsultaWeb Nueva"
            docpanel.Tag = "ConsultaWeb.Nueva"
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = EstadosAplicacion.Nuevo Then
                Return "ConsultaWebs.Nuevo"
            Else
                ' Outside the Nuevo state, the key is read from the DataContext, which must
                ' already hold a consultasweb.
                Return "ConsultaWebs." + DirectCast(Me.DataContext, bdCOASVD.consultasweb).idConsulta.ToString()
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "consultasweb"
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "ConsultaWeb"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim Permisos As tsWPF.Permisos
        Permisos = bdCOASVD.permisos.ObtienePermisos(Me.bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario)
        ' Only the delete right comes from the AP.ADMINISTRADORES permissions. Creating is always
        ' off and every other right is always on.
        Dim Permisos2 As tsWPF.Permisos = New tsWPF.Permisos() With {
            .Nuevos = False,
            .Modificar = True,
            .Eliminar = Permisos.Eliminar,
            .Consultar = True,
            .Exportar = True,
            .Impresion = True,
            .Otros = True
        }
        Return Permisos2
    End Function

    Private Sub ucConsultaWeb_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles MyBase.DespuesGuardar
        ' Stores the saved record's id so that a later reload of the main context finds the same
        ' row.
        _idConsultaWeb = ra.idConsulta

    End Sub

    Private Sub biVerFicheroid_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim rf = ra.Correos.Ficheros
            If rf IsNot Nothing AndAlso rf.Fichero IsNot Nothing Then
                Dim Directorio As String = tsl5.Utilidades.ObtieneDirectorioAleatorio("VelreRex")
                ' GetFileName keeps only the last part of the stored name. For example,
                ' "sub\doc.pdf" becomes "doc.pdf".
                Dim NombreFichero As String = Directorio + "\" + System.IO.Path.GetFileName(rf.NombreFichero)
                Dim DirectorioDestino As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(NombreFichero))
                ' If the resolved folder is not the random folder, the method returns without
                ' writing or opening anything.
                If Not String.Equals(DirectorioDestino, System.IO.Path.GetFullPath(Directorio).TrimEnd("\"c), StringComparison.OrdinalIgnoreCase) Then
                    Return
                End If
                tsl5.Utilidades.ByteArrayAFichero(rf.Fichero, NombreFichero, True)
                ' Opens the written copy, not the stored bytes, so each view writes a new copy to
                ' disk.
                System.Diagnostics.Process.Start(NombreFichero)
            End If
        Catch ex As Exception
            ' Any error from writing or opening the file is shown in a message box rather than
            ' propagated.
            MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)

        End Try
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    Private Sub hlColegiado_Click(sender As Object, e As RoutedEventArgs)
        ' The colegiado tab opens only when the query has an idColegiado.
        If ra.idColegiado Is Nothing = False Then
            AbrirApEnPestaña(New ucColegiado(ra.idColegiado, Nothing), MyBase.OtrosParametros)
        End If
    End Sub


End Class
