' Provides the code-behind for a WPF control that edits a single avisos record through the COASVD
' entity context. The inherited base drives the calls. ObtieneBD creates the context kept in bd,
' which every other query here relies on, so it has to run first. EstableceDCPrincipal then loads
' or creates the record and binds it. Before a save, the typed expediente number is turned into a
' Trabajos link, and after a save the new id is kept for later reloads. Dialog handlers fill the
' colegiado, municipio and expediente fields.
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Commands
Imports tsWPF
Imports tsl5.Extensiones
Imports DevExpress.Spreadsheet

Public Class ucAviso
    Inherits tsUserControl

    Private bd As COASVDEntities
    ''' <summary>
    ''' Holds the id of the record to load, where Nothing means a new record; the constructor and
    ''' DespuesGuardar set it.
    ''' </summary>
    Private _idAviso As Integer?
    ''' <summary>
    ''' Holds the entity currently bound as DataContext, which handlers write to directly.
    ''' </summary>
    Dim ra As avisos

    Public Sub New(Optional idAviso As Integer? = Nothing)
        _idAviso = idAviso
        InitializeComponent()
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim res As Comun.EstadosAplicacion

        If FuerzaNuevo OrElse Not _idAviso.HasValue Then
            ra = New avisos
            DataContext = ra
            _idAviso = Nothing

            ra.Fecha = Date.Today
            res = Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no avisos row matches _idAviso.
            ra = (From x In bd.avisos Where x.idAviso = _idAviso).First
            res = Comun.EstadosAplicacion.HojaCargada
        End If

        DataContext = ra

        Return res
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

        cbColegiado.ItemsSource = ColegiadoReducido.ListadoColegiadoReducido((From x In bd.Colegiados
                                                                              Order By x.Apellidos, x.Nombre, x.NumeroColegiado))

        ' Lists only municipalities with province code "41", the same code passed to
        ' dxwMunicipios, so both pickers offer the same set.
        cbMunicipio.ItemsSource = (From x In bd.Municipios
            Where x.CodigoProvincia = "41"
                                   Order By x.Nombre).ToList


    End Sub

    Public Overrides Sub EstableceTitulo()

        ' For example, a loaded record with id 25 gives the caption "Aviso Nº 25" and the tag
        ' "Aviso.25".
        If Estado = Comun.EstadosAplicacion.HojaCargada Then
            docpanel.Caption = "Aviso Nº " & ra.idAviso.ToString
            docpanel.Tag = "Aviso." & ra.idAviso.ToString
        Else
            docpanel.Caption = "Aviso Nuevo"
            docpanel.Tag = "Aviso.Nuevo"
        End If

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get

            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Avisos.Nuevo"
            Else

                ' Reads the id through DataContext, which EstableceDCPrincipal always sets to ra.
                Return "Avisos." & DirectCast(DataContext, avisos).idAviso.ToString

            End If


        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "avisos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Aviso"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        ' Creates a new context on each call; the queries and dialogs here share it, so entities
        ' they return belong to the same context as ra.
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As tsWPF.Permisos

        p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)


        Return p
    End Function

    Private Sub ucAviso_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' Keeps the id generated by the save, so a later EstableceDCPrincipal without FuerzaNuevo
        ' reloads this record instead of starting a new one.
        _idAviso = ra.idAviso
    End Sub

    Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)

        Dim dlg As New dxwColegiados(bd)

        Dim res = dlg.ShowDialog

        ' ShowDialog returns a nullable Boolean, and a Nothing result counts as not accepted.
        If res Then
            cbColegiado.EditValue = dlg.idColegiado
        End If
    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)
        cbColegiado.EditValue = Nothing

    End Sub

    Private Sub BtCancelarMunicipio_Click(sender As Object, e As RoutedEventArgs)
        cbMunicipio.EditValue = Nothing

    End Sub

    Private Sub BtDesasignaTrabajo_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btIrAlTrabajo_Click(sender As Object, e As RoutedEventArgs)

        ' The lookup runs even for an empty field, but the control opens only when the number is
        ' non-empty and a Trabajo matches.
        Dim t = (From x In bd.Trabajos Where x.NumeroExpediente = ra.NumeroExpedienteTmp).FirstOrDefault

        If (ra.NumeroExpedienteTmp.NothingAVacio <> "") AndAlso t IsNot Nothing Then
            AbrirApEnPestaña(New ucTrabajo(t.idTrabajo), "")
        End If


    End Sub

    Private Sub ucAviso_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim h As New Hashtable
        ' An empty expediente clears the link, while a non-empty one must match an existing
        ' Trabajo, otherwise the error is reported and the save is cancelled.
        If (ra.NumeroExpedienteTmp.NothingAVacio = "") Then
            ra.idTrabajo = Nothing
        Else
            Dim t = (From x In bd.Trabajos Where x.NumeroExpediente = ra.NumeroExpedienteTmp).FirstOrDefault
            If t Is Nothing Then
                h.Add("Almacenar-TRABAJOINEXISTENTE", "No existe el expediente " & ra.NumeroExpedienteTmp)
            Else
                ' Sets the navigation property, so the context fills idTrabajo from the matched
                ' entity.
                ra.Trabajos = t
            End If

        End If

        If h.Count > 0 Then
            MensajesError = h
            Cancelar = True
        End If
    End Sub


    Private Sub beNumeroExpediente_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim ltr = ColegiadoReducido.ListadoColegiadoReducido((From x In bd.Colegiados
                                                              Order By x.Apellidos, x.Nombre, x.NumeroColegiado))
        Dim dlg = New dxwTrabajos(bd, ltr, Nothing)
        Dim r = dlg.ShowDialog
        If (r) Then
            ' Only the temporary expediente number is stored here; AntesGuardar resolves the
            ' actual link at save time.
            ra.NumeroExpedienteTmp = dlg.RegistrosSeleccionado.NumeroExpediente
            ra.RefrescaCamposSoloLectura()
        End If

    End Sub

    Private Sub btMostrarMunicipio_Click(sender As Object, e As RoutedEventArgs)

        Dim dlg = New dxwMunicipios(bd, "41")
        Dim r = dlg.ShowDialog

        If (r) Then
            ra.CodigoMunicipio = dlg.CodigoMunicipio
        End If
    End Sub

    Public Overrides Sub Cargado()
        ' Sets ucAvisos as the search control type.
        Me.Tipo_ucControlBusqueda = GetType(ucAvisos)
    End Sub


End Class
