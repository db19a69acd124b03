' Manages one department's record and its appointment agenda in a scheduler and a grid, along with
' the department's exceptions to its usual hours. EstableceDCPrincipal picks or loads the
' department, fills RegistrosAgenda through Agenda.ObtieneAgenda, and binds the scheduler and the
' filtered grid. Scheduler edits, resizes and deletions are not written to the database straight
' away. Stored appointments have positive ids, and new ones get non-positive temporary ids and
' wait in ListaNuevasCitas. Deleted stored ids wait in ListaCitasEliminadas, and AntesGuardar adds
' and deletes these entries and validates the hour exceptions before saving. Cancelling an
' appointment from the grid's context menu queues two notification emails and saves at once.
Imports System.ComponentModel
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.XtraScheduler
Imports tsl5.Extensiones

Public Class ucDepartamento
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' Context created by ObtieneBD. Every query, AddObject, DeleteObject and SaveChanges in this
    ''' control goes through it, so it must exist before EstableceDCPrincipal runs.
    ''' </summary>
    Private bd As COASVDEntities

    ''' <summary>
    ''' Department to show. Nothing means none is chosen yet, which leads to a selection dialog or a
    ''' new record in EstableceDCPrincipal.
    ''' </summary>
    Private _idDepartamento As Integer?

    ''' <summary>
    ''' Set by ObtienePermisos when OtrosParametros carries OPAR=ACTUAL. It turns on department
    ''' selection and turns off creating and deleting.
    ''' </summary>
    Private ModoDepartamentoActual As Boolean

    ''' <summary>
    ''' With an id the selection dialogs in EstableceDCPrincipal are skipped, because
    ''' _idDepartamento already has a value.
    ''' </summary>
    Public Sub New(ByVal idDepartamento As Integer)
        MyBase.New()
        _idDepartamento = idDepartamento
        InitializeComponent()
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Adds the "Cancelar Cita" entry to the grid's context menu and hooks the storage's deleting
    ''' event, so deletions made in the scheduler reach ListaCitasEliminadas.
    ''' </summary>
    Public Overrides Sub Cargado()
        HabilitarRefresco = False
        Agenda.EstableceTiposRegistroAgenda(schctrl, "")
        Dim mnCancelar As New Controls.MenuItem With {.Header = "Cancelar Cita"}
        AddHandler mnCancelar.Click, AddressOf CancelarCita
        AddHandler schctrl.Storage.AppointmentDeleting, AddressOf Storage_AppointmentDeleting
        gcAgenda.ContextMenu.Items.Add(mnCancelar)
    End Sub

    Private Sub CancelarCita(sender As Object, e As Windows.RoutedEventArgs)


        ' Acts on the grid's current row. The matching citasprevias row is loaded by id, and First
        ' throws if none exists.
        If gcAgenda.CurrentItem IsNot Nothing Then

            Dim ciCancelar As CustomEvent = gcAgenda.CurrentItem

            Dim cp As citasprevias = (From x In bd.citasprevias Where x.idCita = ciCancelar.id).First

            ' Appointments that have already started or were already cancelled are refused. For
            ' example, one starting an hour from now with no FechaCancelacion passes this check.
            If cp.FechaHoraInicio <= Now OrElse cp.FechaCancelacion.HasValue Then
                DevExpress.Xpf.Core.DXMessageBox.Show("La cita no puede estar cancelada y su fecha/hora debe ser posterior a la actual.")
                Exit Sub
            End If

            ' The reason dialog and the emails only happen when Guardar returns False.
            If Not Guardar(sender, Nothing, False, True, 0) Then
                Dim inpCxancelación As New tsWPF.tsInputBox("Motivo Cancelación", "", tsWPF.InputBoxMultilineMode.Memo)
                If inpCxancelación.ShowDialog Then
                    Dim motivo As String = inpCxancelación.Valor
                    Dim cuenta As cuentascorreo = (From x In bd.cuentascorreo Where x.Codigo = "NOTIFICACIONES").First
                    Dim destinatario As String = ""
                    Dim DestinatarioCC As String = ""
                    Dim DestinatarioCC_Oculto As String = ""
                    ' When the test-recipients enumeration has a first value, it replaces the real
                    ' To, CC and BCC addresses for both emails.
                    Dim enumDestinatarioPruebas As bdCOASVD.Enumeraciones = (From x In bd.Enumeraciones Where x.Codigo = "CONF.DESTINATARIOSPRUEBAS").FirstOrDefault
                    If enumDestinatarioPruebas IsNot Nothing AndAlso enumDestinatarioPruebas.ValorAlfabetico1.NothingAVacio() <> "" Then
                        destinatario = enumDestinatarioPruebas.ValorAlfabetico1
                        DestinatarioCC = enumDestinatarioPruebas.ValorAlfabetico2
                        DestinatarioCC_Oculto = enumDestinatarioPruebas.ValorAlfabetico3
                    End If

                    ' Without test recipients, the email goes to the member's address when the
                    ' appointment has idColegiado and to the department's address otherwise. The
                    ' department is always CC.
                    If destinatario = "" Then destinatario = If(cp.idColegiado.HasValue, cp.Colegiados.Email, cp.Departamentos.email)

                    If DestinatarioCC = "" Then DestinatarioCC = cp.Departamentos.email
                    ' Fixed fallback addresses stop either email from being created with an empty
                    ' recipient.
                    If destinatario = "" Then destinatario = "avisos@correo.example"
                    If DestinatarioCC = "" Then DestinatarioCC = "avisos@correo.example"
                    Dim Asunto As String = $"Cancelación Cita con el Departamento de {cp.Departamentos.Nombre.PrimeraLetraMayusculas} ({cp.FechaHoraInicio.ToString("dd/MM/yyyy HH:mm")} - {cp.FechaHoraFin.ToString("HH:mm")})"
                    Dim cuerpo As String = "<h2>Su cita ha sido cancelada por el SOLDEREL.</h2> " _
                    & $"<p><b>Nº Cita: </b>{cp.idCita.ToString}</p>" _
                    & If(cp.idColegiado.HasValue, $"<p><b>Colegiado: </b>{cp.Colegiados.ApellidosNombreNumeroColegiado}</p>", "") _
                    & $"<p><b>Departamento: </b>{cp.Departamentos.Nombre.PrimeraLetraMayusculas}</p>" _
                    & $"<p><b>Asunto:</b> {cp.Asunto}</p>" _
                    & $"<p><b>Fecha:</b> {cp.FechaHoraInicio.ToString("dd/MM/yyyy")}</p>" _
                    & $"<p><b>Hora inicio:</b> {cp.FechaHoraInicio.ToString("HH:mm")}</p>" _
                    & $"<p><b>Hora fin:</b> {cp.FechaHoraFin.ToString("HH:mm")}</p>" _
                    & $"<p><b>Motivo Cancelación:</b> {motivo}</p>"
                    ' First email, to the member or department. Only its idCorreo is kept on the
                    ' appointment, in idCorreoCancelacion.
                    Dim eml As bdCOASVD.Correos = bdCOASVD.Correos.CreaRegistroEmail(bd, cuenta, destinatario, Asunto, cuerpo, "", DestinatarioCC_Oculto, "", cp.idCita, "CITAS_PREVIAS_CLG_CANC", Nothing, Nothing, cp.idColegiado, 1, bdCOASVD.Correos.EstadoCorreoEnum.Pendiente, False)
                    Asunto = $"Cancelación por parte del SOLDEREL de Cita con el Colegiado{If(cp.idColegiado.HasValue, cp.Colegiados.ApellidosNombreNumeroColegiado, "")} ({cp.FechaHoraInicio.ToString("dd/MM/yyyy HH:mm")} - {cp.FechaHoraFin.ToString("HH:mm")})"
                    cuerpo = $"</br><b>Nº Cita: </b>{cp.idCita.ToString}" _
                    & If(cp.idColegiado.HasValue, $"<p><b>Colegiado: </b>{cp.Colegiados.ApellidosNombreNumeroColegiado}</p>", "") _
                    & $"<p><b>Departamento: </b>{cp.Departamentos.Nombre.PrimeraLetraMayusculas}</p>" _
                    & $"<p><b>Asunto:</b> {cp.Asunto}</p>" _
                    & $"<p><b>Fecha:</b> {cp.FechaHoraInicio.ToString("dd/MM/yyyy")}</p>" _
                    & $"<p><b>Hora inicio:</b> {cp.FechaHoraInicio.ToString("HH:mm")}</p>" _
                    & $"<p><b>Hora fin:</b> {cp.FechaHoraFin.ToString("HH:mm")}</p>" _
                    & $"<p><b>Motivo Cancelación:</b> {motivo}</p>"
                    ' Second email, addressed to the CC recipient (normally the department) with
                    ' its own type code. Both are created as Pendiente and are only persisted by
                    ' the SaveChanges below.
                    bdCOASVD.Correos.CreaRegistroEmail(bd, cuenta, DestinatarioCC, Asunto, cuerpo, "", DestinatarioCC_Oculto, "", cp.idCita, "CITAS_PREVIAS_DEP_CANC", Nothing, Nothing, Nothing, Nothing, bdCOASVD.Correos.EstadoCorreoEnum.Pendiente, False)
                    cp.idCorreoCancelacion = eml.idCorreo
                    cp.FechaCancelacion = Now
                    cp.CanceladoPorSOLDEREL = True
                    ' Save happens here directly, outside the control's normal save path, and then
                    ' the view and the grid filter are refreshed.
                    bd.SaveChanges()
                    RefrescaUC(True, False)
                    EstableceISgcAgenda()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registros para la ageda con las citas previas.
    ''' </summary>
    Private WithEvents RegistrosAgenda As New BindingList(Of CustomEvent)
    ''' <summary>
    ''' Excepciones a los horarios habituales.
    ''' </summary>
    Private WithEvents ExHorarios As New BindingList(Of excepcioneshorariosdepartamentos)

    ''' <summary>
    ''' Department being shown. It is also the DataContext, and it owns the citasprevias and
    ''' exception collections edited here.
    ''' </summary>
    Private ra As Departamentos
    ''' <summary>
    ''' Non-cancelled subset of RegistrosAgenda that feeds the scheduler. The scheduler never shows
    ''' cancelled appointments, even when the grid does.
    ''' </summary>
    Private ranc As List(Of CustomEvent)
    Private rs As IQueryable(Of RegistroEntrada)
    Private rsci As IQueryable(Of comunicacionesinternas)
    ''' <summary>
    ''' Source of temporary ids for new appointments. It starts at 0 and is decremented before each
    ''' use, giving -1, -2 and so on, which never clash with stored positive ids.
    ''' </summary>
    Private ContEventos As Integer

    ''' <summary>
    ''' New appointments created in the scheduler, keyed by id_TMP. They are added to the context
    ''' only in AntesGuardar.
    ''' </summary>
    Private ListaNuevasCitas As New List(Of citasprevias)

    ''' <summary>
    ''' Ids of stored appointments deleted in the scheduler. They are removed from the context only
    ''' in AntesGuardar.
    ''' </summary>
    Private ListaCitasEliminadas As New List(Of Integer)

    ''' <summary>
    ''' In the current-department mode, users with the Otros permission choose from every department
    ''' visible in appointments. Other users need at least one department of their own: with one it
    ''' is used directly, and with several they choose in a dialog. Cancelling a dialog, or having
    ''' no department, removes the panel and returns Cancelado. Otherwise a new Departamentos is
    ''' created (FuerzaNuevo or no id, giving state Nuevo) or the chosen one is loaded (giving
    ''' Lectura), and then the exceptions, agenda, scheduler and grid are rebuilt.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim Estado As tsWPF.Comun.EstadosAplicacion
        If ModoDepartamentoActual Then
            If PermisosConcedidos.Otros Then
                If Not _idDepartamento.HasValue Then
                    Dim dps As List(Of bdCOASVD.Departamentos) = (From x In bd.Departamentos Where x.VisibleEnCitas Order By x.Nombre).ToList
                    Dim dxwd As New dxwDepartamentos(dps)
                    If dxwd.ShowDialog Then
                        _idDepartamento = dxwd.Seleccionado
                    Else
                        tsWPF.Comun.dm.DockController.RemovePanel(docpanel)
                        Estado = tsWPF.Comun.EstadosAplicacion.Cancelado
                    End If
                End If
            Else
                If bdCOASVD.Utilidades.idDepartamentos Is Nothing OrElse bdCOASVD.Utilidades.idDepartamentos.Count = 0 Then
                    If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
                    DevExpress.Xpf.Core.DXMessageBox.Show("Debe pertenecer a un departamento para poder acceder a este programa", "Atención")
                    tsWPF.Comun.dm.DockController.RemovePanel(docpanel)
                    Estado = tsWPF.Comun.EstadosAplicacion.Cancelado
                Else
                    If Not _idDepartamento.HasValue Then
                        If bdCOASVD.Utilidades.idDepartamentos.Count = 1 Then
                            _idDepartamento = bdCOASVD.Utilidades.idDepartamentos.First
                        Else
                            Dim dps As List(Of bdCOASVD.Departamentos) = (From x In bd.Departamentos Where bdCOASVD.Utilidades.idDepartamentos.Contains(x.idDepartamento) Order By x.Nombre).ToList
                            Dim dxwd As New dxwDepartamentos(dps)
                            If dxwd.ShowDialog Then
                                _idDepartamento = dxwd.Seleccionado
                            Else
                                tsWPF.Comun.dm.DockController.RemovePanel(docpanel)
                                Estado = tsWPF.Comun.EstadosAplicacion.Cancelado
                            End If
                        End If
                    End If
                End If
            End If
        End If
        If Not Estado = tsWPF.Comun.EstadosAplicacion.Cancelado Then
            ' Cargar Datos.
            If FuerzaNuevo OrElse Not _idDepartamento.HasValue Then
                ra = New bdCOASVD.Departamentos
                DataContext = ra
                _idDepartamento = Nothing
                Estado = tsWPF.Comun.EstadosAplicacion.Nuevo
            Else
                ra = (From x In bd.Departamentos Where x.idDepartamento = _idDepartamento).First
                Estado = tsWPF.Comun.EstadosAplicacion.Lectura
            End If
            DataContext = ra

            EstableceItsExcepcionesHorarios()

            ' A fresh list is filled on every load, so records from a previously shown department
            ' or an earlier refresh do not linger.
            RegistrosAgenda = New BindingList(Of CustomEvent)()

            Agenda.ObtieneAgenda(bd, ra.idDepartamento, cbIncluirCitasCanceladas.IsChecked.Value, RegistrosAgenda, schctrl)

            ranc = (From x In RegistrosAgenda Where Not x.CancelTime.HasValue).ToList
            schctrl.Storage.AppointmentStorage.DataSource = ranc

            Dim lCorreos As List(Of bdCOASVD.Correos) = (From x In bd.Correos Where x.idAplicacion = ra.idDepartamento AndAlso x.Tipo.StartsWith("DEPARTAMENTO_") Order By x.idCorreo Descending).ToList

            EstableceISgcAgenda()
        End If
        Return Estado
    End Function


    ''' <summary>
    ''' Only a checked box (True) limits the list to exceptions whose FechaFin is today or later,
    ''' because an unset nullable value does not satisfy the test. Assigning the WithEvents field
    ''' re-attaches ExHorarios_AddingNew to the new list.
    ''' </summary>
    Private Sub EstableceItsExcepcionesHorarios()
        If cbHorariosActuales.IsChecked <> False Then
            ExHorarios = New BindingList(Of excepcioneshorariosdepartamentos)((From x In ra.excepcioneshorariosdepartamentos Where x.FechaFin >= Today).ToList)
        Else
            ExHorarios = New BindingList(Of excepcioneshorariosdepartamentos)((From x In ra.excepcioneshorariosdepartamentos).ToList)
        End If
        gcExcepcionesH.ItemsSource = ExHorarios
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The parent-department choices exclude this department and any department that already
        ' has a parent.
        cbDepartamentoPadre.ItemsSource = (From x In bd.Departamentos Where x.idDepartamento <> ra.idDepartamento AndAlso Not x.idDepartamentoPadre.HasValue Order By x.Nombre).ToList
        Dim lac As New List(Of tsWPF.Accion)
        If lac.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = lac(0).idAccion
        Dim lap As New List(Of tsWPF.Plantilla)
        If lap.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = lap(0).idPlantilla
    End Sub
    Private Sub ap_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
    End Sub
    Public Overrides Sub EstableceTitulo()
        Dim d As bdCOASVD.Departamentos = DataContext
        docpanel.Caption = "Departamento " & d.Codigo
    End Sub
    ''' <summary>
    ''' Key for the record currently shown, e.g. "Departamentos.12", or "Departamentos.Nuevo" while
    ''' in the Nuevo state.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "Departamentos.Nuevo"
            Else
                Dim a As bdCOASVD.Departamentos = DataContext
                Return $"Departamentos.{a.idDepartamento.ToString()}"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "Departamentos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Departamento"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Loads the agenda permissions for the current user and reads the OPAR parameter. In
    ''' current-department mode, the Nuevos and Eliminar permissions are switched off.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ModoDepartamentoActual = tsWPF.Rutinas.Ttagi(OtrosParametros, "OPAR", "|") = "ACTUAL"
        Dim permisos As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.AGENDA", bdCOASVD.Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucDepartamento.xaml.vb")
        If ModoDepartamentoActual Then
            permisos.Nuevos = False
            permisos.Eliminar = False
        End If
        Return permisos
    End Function

    ''' <summary>
    ''' Stores the saved department's id, so a new record, whose _idDepartamento was cleared, is
    ''' reloaded by id afterwards.
    ''' </summary>
    Private Sub uc_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idDepartamento = CType(DataContext, Departamentos).idDepartamento
    End Sub

    Private Sub ucEleccion_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        Select Case idPlantilla
            Case 1

        End Select
    End Sub

    Private Sub uc_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
    End Sub

    Private Sub schctrl_AppointmentResizing(sender As Object, e As AppointmentResizeEventArgs) Handles schctrl.AppointmentResizing
        ' Resizing is allowed according to the appointment's Modificable custom field. A missing
        ' or non-Boolean value makes the cast throw.
        e.Allow = DirectCast(e.EditedAppointment.CustomFields("Modificable"), Boolean)
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Replaces the built-in editor with ucRegistroAgenda, which calls DespuesEditarCita when the
    ''' edit is finished.
    ''' </summary>
    Private Sub schctrl_EditAppointmentFormShowing(ByVal sender As Object, ByVal e As EditAppointmentFormEventArgs)
        ' Show a custom editor.
        e.Form = New ucRegistroAgenda(schctrl, e.Appointment, AddressOf DespuesEditarCita)
    End Sub

    ''' <summary>
    ''' Copies the edited appointment into a citasprevias entity. A new appointment gets the next
    ''' negative temporary id, both on the scheduler item and as id_TMP, and joins ListaNuevasCitas.
    ''' An existing one is found among the stored appointments when its id is positive, and in
    ''' ListaNuevasCitas otherwise.
    ''' </summary>
    Private Sub DespuesEditarCita(Ap As Appointment, EsNuevo As Boolean)

        Dim ita As citasprevias

        If EsNuevo Then
            ContEventos -= 1
            DirectCast(Ap, DevExpress.XtraScheduler.IIdProvider).SetId(ContEventos)
            Dim d As Departamentos = DataContext
            ita = New citasprevias
            ita.id_TMP = ContEventos
            ListaNuevasCitas.Add(ita)
        Else
            Dim chq As Integer = Ap.Id
            If Ap.Id > 0 Then
                ita = (From x In ra.citasprevias Where x.idCita = chq).First
            Else
                ita = (From x In ListaNuevasCitas Where x.id_TMP = chq).First
            End If
        End If
        ita.FechaHoraInicio = Ap.Start
        ita.FechaHoraFin = Ap.End
        ' Saving through the editor always clears FechaCancelacion and sets Tipo to 2.
        ita.FechaCancelacion = Nothing
        ita.Asunto = Ap.Description
        ita.Departamentos = ra
        ita.Tipo = 2
        If EsNuevo Then ita.FechaCreacion = Now
        ita.CitaTelefonica = Ap.CustomFields("CitaTelefonica")
        ' A missing NumeroExpediente becomes an empty string. Persona, by contrast, is converted
        ' without a null check.
        ita.NumeroExpediente = If(Ap.CustomFields("NumeroExpediente") Is Nothing, "", Ap.CustomFields("NumeroExpediente").ToString)
        ita.Persona = Ap.CustomFields("Persona").ToString
    End Sub

    ''' <summary>
    ''' The resize is kept only if the new end is after now. In that case the item is flagged as
    ''' modified, and its start and end are copied to the stored or pending entity, using the same
    ''' id rule as DespuesEditarCita.
    ''' </summary>
    Private Sub schctrl_AppointmentResized(sender As Object, e As AppointmentResizeEventArgs) Handles schctrl.AppointmentResized
        e.Allow = e.EditedAppointment.End > Now
        If e.Allow Then
            e.EditedAppointment.CustomFields("Modificado") = True
            Dim ap As Appointment = e.EditedAppointment
            Dim chq As Integer = ap.Id
            Dim ita As citasprevias
            If chq > 0 Then
                ita = (From x In ra.citasprevias Where x.idCita = chq).First
            Else
                ita = (From x In ListaNuevasCitas Where x.id_TMP = chq).First
            End If
            ita.FechaHoraInicio = ap.Start
            ita.FechaHoraFin = ap.End
        End If
        EstableceISgcAgenda()
    End Sub

    ''' <summary>
    ''' Runs before saving. It first adds the pending new appointments and deletes the queued ids in
    ''' the context, then checks the department's rules and collects the error messages in a
    ''' Hashtable.
    ''' </summary>
    Private Sub ucDepartamento_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        For Each i As citasprevias In ListaNuevasCitas
            bd.citasprevias.AddObject(i)
        Next
        For Each chc As Integer In ListaCitasEliminadas
            Dim idCita As Integer = chc
            bd.DeleteObject((From y In bd.citasprevias Where y.idCita = idCita).First)
        Next
        Dim mepd As New Hashtable
        ' A department visible in appointments must have both HoraInicioCitas and HoraFinCitas.
        If (Not ra.HoraInicioCitas.HasValue OrElse Not ra.HoraFinCitas.HasValue) AndAlso ra.VisibleEnCitas Then _
            mepd.Add("Almacenar-HORASCITASOBLIGATORIAS", "Las horas de inicio y fin son obligatorias si el departamento es visible en citas.")
        Dim lXEx As List(Of excepcioneshorariosdepartamentos) = ra.excepcioneshorariosdepartamentos.ToList
        If lXEx.Any(Function(x) x.FechaFin < x.FechaInicio) Then _
            mepd.Add("Almacenar-FECHASINCOHERENTES", "Las fecha de fin de excepciones deben de ser posteriores o igual a la de inicio.")
        ' An exception is rejected when exactly one of its two hours is set, or when the start is
        ' later than the end. For example, 10:00 to 09:00 fails, 09:00 to 10:00 passes, and
        ' neither hour set passes.
        If lXEx.Any(Function(x) If(Not x.HoraInicio.HasValue OrElse x.HoraFin.HasValue, If(Not x.HoraFin.HasValue OrElse x.HoraInicio.HasValue, If(x.HoraInicio.HasValue AndAlso x.HoraFin.HasValue, x.HoraInicio.Value > x.HoraFin.Value, False), True), True)) _
            Then mepd.Add("Almacenar-HORASINCOHERENTES", "Si se especifica hora de inicio también debe especificar la hora de fin, además la de fin debe ser posterior a la de inicio.")
        For Each ex1 As excepcioneshorariosdepartamentos In lXEx
            Dim ex11 As excepcioneshorariosdepartamentos = ex1
            ' Each exception is compared with every other one, skipping only itself. Exit For
            ' keeps the key from being added twice, since Hashtable.Add throws on a duplicate key.
            If lXEx.Any(Function(x) x IsNot ex11 AndAlso tsl5.Utilidades.IntervalosFechasCoincidentes(x.FechaInicio, x.FechaFin, ex11.FechaInicio, ex11.FechaFin, False)) Then
                mepd.Add("Almacenar-HORARIOSSOLAPADOS", "Hay excepciones en los horarios que se solapan.")
                Exit For
            End If
            '  Si la entrada ya existe es normal que se concidan los intervalos con él mismo, me estoy refiriendo a estos casos.
        Next
        ' On error the save is cancelled and the pending lists are kept. On success both lists are
        ' reset.
        If mepd.Count > 0 Then
            MensajesError = mepd
            Cancelar = True
        Else
            ListaNuevasCitas = New List(Of citasprevias)
            ListaCitasEliminadas = New List(Of Integer)
        End If
    End Sub

    ''' <summary>
    ''' In the appointment menu, every item except indexes 0 and 7 is removed. Going backwards keeps
    ''' the indexes still to be visited stable while items are removed.
    ''' </summary>
    Private Sub schctrl_PopupMenuShowing(sender As Object, e As SchedulerMenuEventArgs) Handles schctrl.PopupMenuShowing
        Debug.WriteLine(e.Menu.GetType.ToString)
        If e.Menu.Name.ToLower() = "appointmentmenu" Then
            Dim col As DevExpress.Xpf.Bars.CommonBarItemCollection = e.Menu.Items
            For u As Integer = col.Count - 1 To 0 Step -1
                If u <> 0 And u <> 7 Then e.Menu.Items.Remove(col(u))
            Next u
        End If
    End Sub

    ''' <summary>
    ''' A drop is accepted only when the appointment still ends after now.
    ''' </summary>
    Private Sub schctrl_AppointmentDrop(sender As Object, e As AppointmentDragEventArgs) Handles schctrl.AppointmentDrop
        e.EditedAppointment.CustomFields("Modificado") = True
        e.Allow = e.EditedAppointment.End > Now
    End Sub

    ''' <summary>
    ''' Deletion follows the same Modificable custom field as resizing and dragging.
    ''' </summary>
    Private Sub schctrl_AllowAppointmentDelete(sender As Object, e As AppointmentOperationEventArgs) Handles schctrl.AllowAppointmentDelete
        e.Allow = DirectCast(e.Appointment.CustomFields("Modificable"), Boolean)

    End Sub

    Private Sub Storage_AppointmentDeleting(sender As Object, e As PersistentObjectCancelEventArgs)
        Dim ap As Appointment = DirectCast(e.Object, Appointment)
        If ap.Id IsNot Nothing Then
            Dim cit As Integer = ap.Id

            ' Only stored appointments (positive id) are queued for deletion, and each id only
            ' once, so DeleteObject never runs twice for the same row. New ones leave the pending list.
            If cit > 0 And Not ListaCitasEliminadas.Any(Function(x) x = cit) Then ListaCitasEliminadas.Add(cit)
            If cit <= 0 Then ListaNuevasCitas.RemoveAll(Function(x) x.id_TMP = cit)
        End If
    End Sub

    Private Sub schctrl_AppointmentDrag(sender As Object, e As AppointmentDragEventArgs) Handles schctrl.AppointmentDrag
        e.Allow = DirectCast(e.EditedAppointment.CustomFields("Modificable"), Boolean)
    End Sub

    ''' <summary>
    ''' After any state change, the three filter checkboxes are enabled and editable again, whatever
    ''' the old and new states are.
    ''' </summary>
    Private Sub ucDepartamento_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        cbIncluirCitasCanceladas.IsEnabled = True
        cbPendientes.IsEnabled = True
        cbHorariosActuales.IsEnabled = True
        cbPendientes.IsReadOnly = False
        cbIncluirCitasCanceladas.IsReadOnly = False
        cbHorariosActuales.IsReadOnly = False

    End Sub

    Private Sub cbPendientes_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cbPendientes.Checked

        EstableceISgcAgenda()

    End Sub

    ''' <summary>
    ''' The grid leaves out records with idTipo 3 and cancelled records unless
    ''' cbIncluirCitasCanceladas is True. It keeps only unfinished appointments when cbPendientes is
    ''' checked. The local ra shadows the department field and leaves it untouched.
    ''' </summary>
    Private Sub EstableceISgcAgenda()

        Dim ra As List(Of CustomEvent) = (From b In RegistrosAgenda Where b.idTipo <> 3).ToList

        If cbIncluirCitasCanceladas.IsChecked <> True Then ra = (From b In ra Where Not b.CancelTime.HasValue).ToList

        If cbPendientes.IsChecked Then ra = (From b In ra Where b.EndTime > Now).ToList

        gcAgenda.ItemsSource = ra
    End Sub

    Private Sub cbPendientes_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles cbPendientes.Unchecked

        EstableceISgcAgenda()

    End Sub

    ''' <summary>
    ''' Fills the grid the first time its tab gets focus, if nothing has bound it yet.
    ''' </summary>
    Private Sub DXTabItem_GotFocus(sender As Object, e As RoutedEventArgs)
        If gcAgenda.ItemsSource Is Nothing Then EstableceISgcAgenda()
    End Sub

    ''' <summary>
    ''' New exceptions get an idTMP of one more than that of the last exception with a positive
    ''' idTMP, or 1 if there is none. They are attached to the department and added to the context
    ''' at once, so the next save includes them.
    ''' </summary>
    Private Sub ExHorarios_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles ExHorarios.AddingNew
        Dim ex As New excepcioneshorariosdepartamentos
        Dim maxm As excepcioneshorariosdepartamentos = (From x In ra.excepcioneshorariosdepartamentos Where x.idTMP > 0).LastOrDefault
        If maxm Is Nothing Then
            ex.idTMP = 1
        Else
            ex.idTMP = maxm.idTMP + 1
        End If
        ex.Departamentos = ra
        bd.excepcioneshorariosdepartamentos.AddObject(ex)
        e.NewObject = ex

    End Sub

    ''' <summary>
    ''' Rebuilds the exception list whenever the current-hours filter changes.
    ''' </summary>
    Private Sub cbHorariosActuales_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        EstableceItsExcepcionesHorarios()
    End Sub

    ''' <summary>
    ''' Filters the grid again without reloading, so changing this box alone does not bring back
    ''' cancelled records that the last load left out.
    ''' </summary>
    Private Sub cbIncluirCitasCanceladas_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)
        EstableceISgcAgenda()
    End Sub

End Class
