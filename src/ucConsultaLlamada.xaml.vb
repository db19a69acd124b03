' Edits a single phone-call consultation record of type Consultas, either loading an existing one
' by id or creating a new one, and binds it as the control's DataContext. ObtieneBD creates the
' context bd, which every query here uses, so it must run before EstableceDCPrincipal or any
' handler. EstableceDCPrincipal loads and caches the colegiado, person and department lists, then
' fills the combos from them. The field-change handler keeps dependent fields consistent,
' AntesGuardar refuses a save with no requester, and DespuesGuardar stores the saved id. Attached
' documents are added and removed through the documentosconsultas collection, and the grid is
' rebound after each change.
Imports bdCOASVD
Imports tsWPF
Imports System.Data.Objects
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsl5
Imports tsl5.Extensiones

Public Class ucConsultaLlamada
    Inherits tsUserControl

    ''' <summary>
    ''' Assigned only in ObtieneBD; each call there replaces it with a new context.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Nothing means a new record. It is set after a save so that a later reload edits that record
    ''' instead of inserting another.
    ''' </summary>
    Private _idConsultaLlamada As Integer?

    ''' <summary>
    ''' The record being edited; every handler reads or writes it, and it is also the DataContext.
    ''' </summary>
    Dim ra As Consultas

    'Si estamos viendo un listado 
    Dim lCols As List(Of ColegiadoReducido)
    ''' <summary>
    ''' These lists are filled only while Nothing, so they are loaded from the database once per
    ''' control and reused on every later reload.
    ''' </summary>
    Dim lPers As List(Of Personas)
    Dim lDepsFil As List(Of Departamentos)
    Private _ListaColegiados As List(Of ColegiadoReducido)

    'Contador de nuevos
    Private Shared NumeroNuevos As Integer = 0

    Public Sub New(Optional ByVal idConsultaLlamada As Integer? = Nothing)
        MyBase.New

        _idConsultaLlamada = idConsultaLlamada

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Builds a new record when FuerzaNuevo is set or there is no id, otherwise loads the stored
    ''' id, and returns Insertar or Editar accordingly.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        If lCols Is Nothing Then lCols = ColegiadoReducido.ListadoColegiadoReducido(bd.Colegiados.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ThenBy(Function(x) x.NumeroColegiado))
        If lPers Is Nothing Then lPers = bd.Personas.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ToList()
        If lDepsFil Is Nothing Then lDepsFil = bd.Departamentos.Where(Function(x) x.VisibleEnConsultasLlamadas).ToList()
        Dim estadoResultante As tsWPF.Comun.EstadosAplicacion
        If FuerzaNuevo OrElse Not _idConsultaLlamada.HasValue Then
            ra = New Consultas
            ra.FechaInicio = Now
            Me.DataContext = ra
            ' Clears the id so that a FuerzaNuevo call on a saved record does not keep pointing at
            ' the old one.
            _idConsultaLlamada = Nothing
            ra.TipoConsulta = 1
            ' First throws if the current user id has no row in usuarios.
            ra.usuarios = bd.usuarios.First(Function(x) x.idUsuario = Utilidades.idUsuario)
            ' A new record offers only colegiados without FechaBaja.
            cbColegiado.ItemsSource = lCols.Where(Function(x) Not x.FechaBaja.HasValue).ToList()
            cbNumeroColegiado.ItemsSource = lCols.Where(Function(x) Not x.FechaBaja.HasValue).ToList()
            ' Only active persons who belong to at least one department flagged
            ' VisibleEnConsultasLlamadas.
            cbPersonaAsignada.ItemsSource = (From x In lPers Where Not x.FechaBaja.HasValue AndAlso x.PersonasDepartamento.Any(Function(y) lDepsFil.Any(Function(z) y.idDepartamento.Equals(z.idDepartamento)))).ToList()
            cbDepartamentos.ItemsSource = lDepsFil

            estadoResultante = tsWPF.Comun.EstadosAplicacion.Insertar

        Else
            ra =
                bd.Consultas.First(Function(x) x.idConsulta = _idConsultaLlamada)

            ' A withdrawn colegiado is still listed when it is the one on this record. For
            ' example, a row with FechaBaja set and idColegiado 5 is kept when ra.idColegiado is
            ' 5. These stay deferred queries and are not turned into lists.
            cbColegiado.ItemsSource = lCols.Where(Function(x) If(x.FechaBaja.HasValue, ra.idColegiado.HasValue AndAlso x.idColegiado = ra.idColegiado.Value, True))
            cbNumeroColegiado.ItemsSource = lCols.Where(Function(x) If(x.FechaBaja.HasValue, ra.idColegiado.HasValue AndAlso x.idColegiado = ra.idColegiado.Value, True))
            ' AndAlso binds tighter than OrElse, so the person already assigned stays listed even
            ' if withdrawn or in another department.
            cbPersonaAsignada.ItemsSource = (From x In lPers Where Not x.FechaBaja.HasValue AndAlso x.PersonasDepartamento.Any(Function(y) y.idDepartamento.Equals(ra.idDepartamento)) OrElse x.idPersona = ra.idPersonaAsignada).ToList()
            cbDepartamentos.ItemsSource = lDepsFil

            estadoResultante = tsWPF.Comun.EstadosAplicacion.Editar

        End If

        ' The document grid is bound to ListaDocumentosExtendidos and is reassigned after every
        ' change to the documents.
        gcDocs.ItemsSource = ra.ListaDocumentosExtendidos

        Me.DataContext = ra
        Return estadoResultante
    End Function

    Public Overrides Sub EstableceTitulo()
        If Estado = Comun.EstadosAplicacion.Editar Then
            ' The tag for an existing record uses the same "ConsultaLlamada.<id>" form that
            ' idRegistroAplicacionActual returns.
            docpanel.Caption = "Consulta Llamada Nº " & ra.idConsulta.ToString()
            docpanel.Tag = "ConsultaLlamada." & ra.idConsulta.ToString()
        Else
            docpanel.Caption = "Consulta Llamada Nuevo"
            docpanel.Tag = "ConsultaLlamada.Nuevo"
        End If
    End Sub

    ''' <summary>
    ''' In Insertar state, each read increments the Shared counter, so two reads return different
    ''' ids such as "ConsultaLlamada.Nuevo-1" and then "-2". The count is shared by all instances.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Insertar Then
                NumeroNuevos += 1
                Return "ConsultaLlamada.Nuevo" & "-" & NumeroNuevos.ToString
            End If
            Return "ConsultaLlamada." & CType(DataContext, Consultas).idConsulta.ToString
        End Get
    End Property

    'Devuelve el nombre de la tabla de BBDD que se usa para identificar los datos del objeto
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Consultas"
        End Get
    End Property

    'Devuelve la descripción del registro en singular (ej. "Cliente")
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Consulta Llamada"
        End Get
    End Property

    'Especifica el objeto BD del contenedor (se le llama para aSI poder obtener los datos bajo demanda del control).
    'En los utroncs (masterdetailframe) controlar el parametro EsMismoBD
    'permitirá no tener que llamar a este método pudiendo compartir el contexto de datos, lo que posibilita
    'por ejemplo el uso de un único EntitySource compartido por ambos catálogos
    'En cambio, si se establece el valor a true, se invocará a este método pero puesto que es un UC interno
    'el ObtieneBD puede devolver Nothing, lo que implica que el maestro conceda el objeto se el detalle
    'Los detalles (ucDetallePlantilla y ucDetalleLineas utilizar en este caso el método PreparaDC para
    'preparar el EntitySource (incluir campo Where....)
    'Si por el contrario ObtieneBD crea un contexto nuevo, el control asumirá que debe utilizar
    'este contexto y por tanto crear y controlar un EntitySource propio
    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Only Eliminar depends on the user's permissions for "AP.ADMINISTRADORES"; every other
        ' permission is always granted.
        Dim permisosUsuario As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", Utilidades.idUsuario)
        Dim pMod As New tsWPF.Permisos
        With pMod
            .Nuevos = True
            .Modificar = True
            .Eliminar = permisosUsuario.Eliminar
            .Consultar = True
            .Exportar = True
            .Impresion = True
            .Otros = True
        End With
        Return pMod
    End Function


    Private Sub ucConsultaWeb_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' After saving, ra.idConsulta holds the stored key, so the next EstableceDCPrincipal takes
        ' the edit branch.
        _idConsultaLlamada = ra.idConsulta
    End Sub

    Public Overrides Sub Cargado()
        Me.Tipo_ucControlBusqueda = GetType(ucConsultasLlamadas)
        ' Several new records may be open at once; the counter behind idRegistroAplicacionActual
        ' keeps their ids distinct.
        Me.PermitirVariosNuevos = True
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        Me.cbTipoConsulta.ItemsSource = DescripcionValor.EnumADescripcionValor(GetType(Consultas.TipoConsultaEnum), Nothing).ToList()

        ' The action list is built only while the container's list is still empty, so it is shared
        ' and not rebuilt for each control. Action 1 is handled in EjecutarAccion.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            'Inicializa
            Dim acciones As New List(Of Accion)
            acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "AÑADIR DOCUMENTO"})
            ContenedorAplicacion.cbAcciones.ItemsSource = acciones
            If acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion


        End If

    End Sub

    Private Sub btTelefono_Click(sender As Object, e As RoutedEventArgs)

        ' Appends a timestamped "not answering" note, separated by carriage returns.
        ra.TextoSolucion += vbCr + "***  " & Date.Now & " ***" + vbCr + "Se le llama pero no atiende el teléfono." + vbCr + "********************"

        ' When the text is longer than MaxLength, it keeps MaxLength - 1 characters. For example,
        ' with MaxLength 100 and 130 characters, 99 are kept.
        If ra.TextoSolucion.Length > txtsolucion.MaxLength Then
            ra.TextoSolucion = ra.TextoSolucion.Substring(0, txtsolucion.MaxLength - 1)
            DXMessageBox.Show("Ha alcanzado el máximo de longitud disponible para la solución, por lo que se recortará.", "Atención")
        End If

    End Sub

    Private Sub HlDNI_Click(sender As Object, e As RoutedEventArgs)
        ' Value throws if no colegiado is selected.
        Dim idColegiadoLocal As Integer = ra.idColegiado.Value


        AbrirApEnPestaña(New VelreRex.ucColegiado(idColegiadoLocal, Nothing), OtrosParametros)

    End Sub

    ''' <summary>
    ''' Dispatches on the lower-cased field name of the layout item that changed.
    ''' </summary>
    Private Sub ucConsultaLlamada_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado

        Try
            Dim le As tsLayoutItem = CType(sender, tsLayoutItem)

            If le Is Nothing Then Return

            Select Case le.PropiedadesTS.NombreCampo.ToLower
                Case "idcolegiado"
                    ' Choosing a colegiado loads the entity and clears every external-person
                    ' field, so a record holds either a colegiado or an external person.
                    If ra.idColegiado.HasValue Then
                        'Obtiene el colegiado seleccionado
                        Dim col As Colegiados = bd.Colegiados.FirstOrDefault(Function(x) x.idColegiado = ra.idColegiado)

                        ra.Colegiados = col
                        ra.RefrescaCamposSoloLectura()

                        'Borrar los datos de personas físicas
                        ra.NombreNoColegiado = ""
                        ra.OrganismoNoColegiado = ""
                        ra.emailNoColegiado = ""
                        ra.Telefono1NoColegiado = ""
                        ra.Telefono2NoColegiado = ""

                    End If


                Case "nombrenocolegiado"

                    ' Typing a non-empty external name detaches the colegiado; an empty name
                    ' leaves it as it is.
                    If ra.NombreNoColegiado.NothingAVacio <> "" Then
                        ra.Colegiados = Nothing
                        ra.RefrescaCamposSoloLectura()
                    End If

                Case "solucionado"
                    'Se ha marcado como solucionado 
                    If ra.Solucionado AndAlso Not ra.FechaFin.HasValue Then
                        ra.FechaFin = Now
                    ElseIf Not ra.Solucionado Then
                        ra.FechaFin = Nothing
                    End If
                    ra.RefrescaCamposSoloLectura()

                Case "fechainicio", "fechafin"
                    ra.RefrescaCamposSoloLectura()

                Case "iddepartamento"
                    ' Refilters the assignable persons for the new department, keeping the
                    ' currently assigned one.
                    cbPersonaAsignada.ItemsSource = (From x In lPers Where Not x.FechaBaja.HasValue AndAlso x.PersonasDepartamento.Any(Function(y) y.idDepartamento.Equals(ra.idDepartamento)) OrElse x.idPersona = ra.idPersonaAsignada).ToList()

            End Select

        Catch exc As Exception

            ' Errors are shown in a message box and not propagated to the caller.
            DXMessageBox.Show(exc.Message, "Error Consultas_CampoActualizado")

        End Try

    End Sub

    Private Sub ucConsultaLlamada_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl


        Dim plt As PropiedadesTS = CType(sender.parent.propiedadests, PropiedadesTS)
        Try

            If Not plt Is Nothing Then

                'Elimina los errores que pudiera haber en las validaciones previas del control
                ErroresValidacion.EliminaError("validando" & "-" & CStr(plt.NombreCampo))

                Select Case plt.NombreCampo.ToLower

                    Case "email"
                        ' An empty or missing email is accepted; only a non-empty value is checked
                        ' for format.
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" Then
                            If Not e.Value.ToString.EsEmailValido Then Throw New Exception("El email es incorrecto")
                        End If

                End Select
            End If

        Catch exc As Exception

            ErrorValidacion = New tsWPF.ErrorValidacion("validando" & "-" & If(Not plt Is Nothing, CStr(plt.NombreCampo), ""), sender, exc.Message, exc, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            e.IsValid = False

        End Try

    End Sub

    Private Sub ucConsultaLlamada_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByVal EliminacionManual As Integer) Handles Me.AntesGuardar

        Dim MensajesRetorno As New Hashtable

        ' A save needs either a colegiado or a non-empty external name.
        If ra.Colegiados Is Nothing AndAlso ra.NombreNoColegiado.NothingAVacio = "" Then
            'Hay que seleccionar colegiado
            MensajesRetorno.Add("Almacenar-PERSONAOBLIGATORIA", "Debe especificar el colegiado/externo que realiza la consulta/llamada.")

        End If

        'Informa de errores
        If MensajesRetorno.Count > 0 Then
            ' Setting Cancelar and returning the messages stops the save.
            MensajesError = MensajesRetorno
            Cancelar = True
        End If

    End Sub

    Private Sub tbEmail_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the default mail client through a mailto URI built from the sender's Tag.
        Process.Start("mailto:" & sender.tag)
    End Sub

    Private Sub btNuevoDocumento_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

        If lCols Is Nothing Then _ListaColegiados = ColegiadoReducido.ListadoColegiadoReducido(bd.Colegiados.OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ThenBy(Function(x) x.NumeroColegiado))

        ' The selected colegiado is passed to the document dialog.
        Dim idColegiado As Integer? = cbColegiado.EditValue

        'Selecciona el/los documentos
        Dim dxw As New dxwDocumentos(bd, lCols, If(idColegiado, idColegiado))
        If CBool(dxw.ShowDialog()) Then
            For Each doc In dxw.RegistrosSeleccionados
                ' Documents already linked to the consultation are skipped, so one document is
                ' never attached twice.
                If Not ra.documentosconsultas.Any(Function(x) x.idDocumento = doc.idDocumento) Then
                    ' The link is built from the context's own Documentos entity, fetched by id.
                    Dim dc = New documentosconsultas With {
                            .Consultas = ra,
                            .Documentos = bd.Documentos.First(Function(x) x.idDocumento = doc.idDocumento)
                        }

                    ra.documentosconsultas.Add(dc)
                End If
            Next

            gcDocs.ItemsSource = ra.ListaDocumentosExtendidos
        End If

    End Sub

    Private Sub ucConsultaLlamada_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        Select Case idAccion
            Case 1 ' Nuevo documento
                ' Reuses the toolbar handler; it ignores its sender and event arguments, so
                ' Nothing is passed.
                btNuevoDocumento_ItemClick(Nothing, Nothing)
        End Select


    End Sub

    Private Sub gcDocs_AntesEliminar(gc As tsWPF.tsGridControl, ByRef Cancelar As Boolean) Handles gcDocs.AntesEliminar

        Dim row = CType(gc.CurrentItem, DocumentosExtendidos)
        'Elimina el documento de la consulta
        Cancelar = True
        If Not row Is Nothing Then
            ' First throws if the row has no matching link.
            Dim d As documentosconsultas = ra.documentosconsultas.First(Function(x) x.idDocumento = row.idDocumento)
            ra.documentosconsultas.Remove(d)
            bd.documentosconsultas.DeleteObject(d)
            gcDocs.ItemsSource = ra.ListaDocumentosExtendidos

        End If

    End Sub

    Private Sub ucConsultaLlamada_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Opens the document of the grid's current row in a new tab, whichever cell was clicked.
        Dim Row As DocumentosExtendidos = CType(gcDocs.CurrentItem, DocumentosExtendidos)
        If Not Row Is Nothing Then
            'Abre el documento
            Dim uc As New VelreRex.ucDocumento(Nothing, Row.idDocumento)
            AbrirApEnPestaña(uc, "")

        End If

    End Sub

    Private Sub ucConsultaLlamada_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        ' New opens a separate control in a new tab instead of resetting this one.
        Dim uc As New ucConsultaLlamada(Nothing)
        AbrirApEnPestaña(uc, "")
    End Sub


    Private Sub btCopiaEmail_Click(sender As Object, e As RoutedEventArgs)
        ' Copies only when there is a colegiado with a non-null email.
        If Not ra.Colegiados Is Nothing AndAlso Not ra.Colegiados.Email Is Nothing Then
            System.Windows.Clipboard.SetText(ra.Colegiados.Email)
        End If
    End Sub
End Class
