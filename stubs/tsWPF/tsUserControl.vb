' Working replacement of tsWPF's tsUserControl, written from its callers in VelreRex: the base of
' every screen. It opens the screen as a tab of a DocumentGroup (or in dxwGenerica) with a toolbar,
' gets its context and permissions, loads its record, runs new / save / delete / cancel / refresh /
' print / actions and raises the events the screens handle, in the order their handlers expect.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base

Namespace tsWPF

    Public Class tsUserControl
        Inherits UserControl
        Implements IAplicacionTS

#Region "Delegados"
        ''' <summary>Reports an error nobody handled (VelreRex mails it with a screenshot).</summary>
        Public Delegate Sub ErrorNoControlado(Aplicacion As tsUserControl, ex As Exception)
        ''' <summary>Locks, checks, updates and frees the lock of the record on screen.</summary>
        Public Delegate Function DelegadoBloqueo(Aplicacion As tsUserControl, Accion As tsl5.tsBloqueo.AccionBloqueEnum) As tsl5.tsBloqueo
#End Region

#Region "Eventos"
        ''' <summary>A cell of a grid of the screen was opened (double click). Defecto: opened from the row, not from a link column.</summary>
        Public Event Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean)
        ''' <summary>Before SaveChanges. Cancelar stops the save; MensajesError (key, message) is shown.</summary>
        Public Event AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer)
        ''' <summary>After a successful SaveChanges.</summary>
        Public Event DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer)
        ''' <summary>SaveChanges failed.</summary>
        Public Event ErrorGuardando(sender As Object, ex As Exception, OpcionGuardado As Integer)
        ''' <summary>AntesGuardar cancelled the save.</summary>
        Public Event DespuesCancelarGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer)
        ''' <summary>Before deleting. Cancelar stops it; OmitirPreguntaContinuar: the screen already asked and deleted.</summary>
        Public Event AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByRef OmitirPreguntaContinuar As Boolean)
        Public Event DespuesEliminar(sender As Object)
        Public Event EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer)
        Public Event ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer)
        Public Event BotonNuevoPulsado()
        ''' <summary>A bound editor of the screen validates its value (sender: Pantallas.Remitente); an ErrorValidacion set here keeps the screen from saving.</summary>
        Public Event ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object)
        Public Event EstadoCambiado(EstadoAnterior As Comun.EstadosAplicacion, EstadoNuevo As Comun.EstadosAplicacion)
        ''' <summary>A binding of the screen wrote its value to the record (sender: Pantallas.Remitente).</summary>
        Public Event CampoActualizado(sender As Object, e As DataTransferEventArgs)
        ''' <summary>F1..F24 pressed on the screen.</summary>
        Public Event TeclaFuncionPulsada(sender As Object, e As KeyEventArgs)
#End Region

#Region "Propiedades"
        Public Shared ReadOnly EstadoProperty As DependencyProperty = DependencyProperty.Register("Estado", GetType(Comun.EstadosAplicacion), GetType(tsUserControl),
            New FrameworkPropertyMetadata(Comun.EstadosAplicacion.NoDefinido, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf EstadoModificado))
        ''' <summary>State of the screen; a change raises EstadoCambiado and updates the toolbar.</summary>
        Public Property Estado As Comun.EstadosAplicacion
            Get
                Return CType(GetValue(EstadoProperty), Comun.EstadosAplicacion)
            End Get
            Set(value As Comun.EstadosAplicacion)
                SetValue(EstadoProperty, value)
            End Set
        End Property
        Private Shared Sub EstadoModificado(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(d, tsUserControl).CambiaEstado(CType(e.OldValue, Comun.EstadosAplicacion), CType(e.NewValue, Comun.EstadosAplicacion))
        End Sub
        Private Sub CambiaEstado(Anterior As Comun.EstadosAplicacion, Nuevo As Comun.EstadosAplicacion)
            AplicaPermisos()
            RaiseEvent EstadoCambiado(Anterior, Nuevo)
        End Sub

        Public Shared ReadOnly docPanelProperty As DependencyProperty = DependencyProperty.Register("docPanel", GetType(DocumentPanel), GetType(tsUserControl),
            New PropertyMetadata(Nothing, Nothing, AddressOf PanelConservado))
        Private _PanelConservado As DocumentPanel
        ''' <summary>A binding that finds no panel on the record (ucSerieFactura binds docPanel to its DataContext) keeps the tab's panel.</summary>
        Private Shared Function PanelConservado(d As DependencyObject, Valor As Object) As Object
            Dim uc = DirectCast(d, tsUserControl)
            If Valor IsNot Nothing Then uc._PanelConservado = DirectCast(Valor, DocumentPanel)
            Return uc._PanelConservado
        End Function
        ''' <summary>The tab that shows the screen (set by AbreAplicacionEnPestaña, or given in XAML).</summary>
        Public Property docPanel As DocumentPanel
            Get
                Return CType(GetValue(docPanelProperty), DocumentPanel)
            End Get
            Set(value As DocumentPanel)
                SetValue(docPanelProperty, value)
            End Set
        End Property

        Public Shared ReadOnly AccesoDenegadoProperty As DependencyProperty = DependencyProperty.Register("AccesoDenegado", GetType(Boolean), GetType(tsUserControl),
            New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))
        ''' <summary>True when the user may not see the screen (no Consultar right).</summary>
        Public Property AccesoDenegado As Boolean
            Get
                Return CBool(GetValue(AccesoDenegadoProperty))
            End Get
            Set(value As Boolean)
                SetValue(AccesoDenegadoProperty, value)
            End Set
        End Property

        Public Shared ReadOnly CodigoProperty As DependencyProperty = DependencyProperty.Register("Codigo", GetType(Object), GetType(tsUserControl))
        ''' <summary>Code of the record on screen, as the XAML binds it.</summary>
        Public Property Codigo As Object
            Get
                Return GetValue(CodigoProperty)
            End Get
            Set(value As Object)
                SetValue(CodigoProperty, value)
            End Set
        End Property

        ''' <summary>The content of the screen, as XAML gives it through this property.</summary>
        Public Property ContenidoPrincipal As Object
            Get
                Return Content
            End Get
            Set(value As Object)
                Content = value
            End Set
        End Property

        ''' <summary>A resource dictionary merged into the screen's resources.</summary>
        Public Property RecursosLocales As ResourceDictionary
            Get
                Return _RecursosLocales
            End Get
            Set(value As ResourceDictionary)
                If _RecursosLocales IsNot Nothing Then Resources.MergedDictionaries.Remove(_RecursosLocales)
                _RecursosLocales = value
                If value IsNot Nothing Then Resources.MergedDictionaries.Add(value)
            End Set
        End Property
        Private _RecursosLocales As ResourceDictionary

        ''' <summary>Tab caption used until EstableceTitulo sets one.</summary>
        Public Property Caption As String
        ''' <summary>Office the screen works for, as XAML sets it.</summary>
        Public Property IdOficina As String
        ''' <summary>Whether the tab shows its caption.</summary>
        Public Property MostrarTitulo As Boolean = True
        ''' <summary>Visibility of the toolbar's new button.</summary>
        Public Property BotonNuevoVisible As Visibility
            Get
                Return _BotonNuevoVisible
            End Get
            Set(value As Visibility)
                _BotonNuevoVisible = value
                If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.btNuevo.IsVisible = (value = Visibility.Visible)
            End Set
        End Property
        Private _BotonNuevoVisible As Visibility = Visibility.Visible

        ''' <summary>Toolbar and frame of the screen; exists from AbreAplicacionEnPestaña / AbreVentanaGenerica on.</summary>
        Public ReadOnly Property ContenedorAplicacion As ContenedorAp
        ''' <summary>The context ObtieneBD returned.</summary>
        Public Property Contexto As Object
        ''' <summary>The rights ObtienePermisos returned.</summary>
        Public ReadOnly Property PermisosConcedidos As Permisos = New Permisos
        ''' <summary>The state of the screen (Estado).</summary>
        Public ReadOnly Property EstadoAplicacion As Comun.EstadosAplicacion
            Get
                Return Estado
            End Get
        End Property
        ''' <summary>Show a message box when another session holds the record (otherwise only the state item tells).</summary>
        Public Property FuerzaMensajesBloqueos As Boolean
        ''' <summary>Parameter text of the menu entry or of the screen that opened this one.</summary>
        Public Property OtrosParametros As String = ""
        Public ReadOnly Property ErroresValidacion As New ListaErroresValidacion
        ''' <summary>List screen type opened by the toolbar's search button.</summary>
        Public Property Tipo_ucControlBusqueda As Type
            Get
                Return _Tipo_ucControlBusqueda
            End Get
            Set(value As Type)
                _Tipo_ucControlBusqueda = value
                If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.btBuscar.IsVisible = value IsNot Nothing
            End Set
        End Property
        Private _Tipo_ucControlBusqueda As Type
        ''' <summary>Grid whose rows are the search results of the screen.</summary>
        Public Property GridBusqueda As tsGridControl
        ''' <summary>Grid whose rows the selection button lets the user tick.</summary>
        Public Property GridSeleccion As tsGridControl
            Get
                Return _GridSeleccion
            End Get
            Set(value As tsGridControl)
                _GridSeleccion = value
                If value IsNot Nothing AndAlso ContenedorAplicacion IsNot Nothing Then value.SeleccionMultiple = ContenedorAplicacion.btSeleccionar.IsChecked.GetValueOrDefault
            End Set
        End Property
        Private _GridSeleccion As tsGridControl
        ''' <summary>Shows the refresh button; lists of the same table are refreshed after a save elsewhere.</summary>
        Public Property HabilitarRefresco As Boolean
            Get
                Return _HabilitarRefresco
            End Get
            Set(value As Boolean)
                _HabilitarRefresco = value
                If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.btRefrescar.IsVisible = value
            End Set
        End Property
        Private _HabilitarRefresco As Boolean
        ''' <summary>New may be pressed while a new record is on screen.</summary>
        Public Property PermitirVariosNuevos As Boolean
        ''' <summary>Run each time the tab becomes visible again.</summary>
        Public Property DelegadoActivacion As Action
        ''' <summary>Error function given when the screen was opened (a field, so that callers can invoke it directly).</summary>
        Public DelegadoErrorNoControlado As ErrorNoControlado
        Public Property DelegadoDiseño As ApCabLin.Diseño
        Public Property DelegadoAyuda As ApCabLin.Ayuda
        Public Property FuncionBloqueoRegistro As DelegadoBloqueo
        ''' <summary>The lock taken on the record on screen.</summary>
        Public Property Bloqueo As tsl5.tsBloqueo
        ''' <summary>Window that shows the screen when it was opened with AbreVentanaGenerica.</summary>
        Public Property VentanaGenerica As dxwGenerica
        Private _SoloLectura As Boolean
        Private _Grupo As DocumentGroup
        ''' <summary>Group of tabs the screen was opened in (Nothing in a window).</summary>
        Public ReadOnly Property GrupoDocumentos As DocumentGroup
            Get
                Return _Grupo
            End Get
        End Property
#End Region

        ''' <summary>The list as a BindingList for the screen's grids; additions and removals reach the list.</summary>
        Public Function Obtienebl(Of T)(Lista As IList(Of T)) As System.ComponentModel.BindingList(Of T)
            Return New System.ComponentModel.BindingList(Of T)(Lista)
        End Function

#Region "Miembros que las aplicaciones sobrescriben"
        ''' <summary>Creates the screen's context (kept in Contexto).</summary>
        Public Overridable Function ObtieneBD() As Object
            Return Nothing
        End Function
        ''' <summary>The user's rights on the screen. By default every right.</summary>
        Public Overridable Function ObtienePermisos() As Permisos
            Return New Permisos With {.Consultar = True, .Nuevos = True, .Modificar = True, .Eliminar = True, .Exportar = True, .Impresion = True, .Otros = True}
        End Function
        Public Overridable ReadOnly Property NombreTablaBase As String
            Get
                Return ""
            End Get
        End Property
        ''' <summary>Identifies the tab (and the locked record), e.g. "Colegiados" or "partidojudicial.12".</summary>
        Public Overridable ReadOnly Property idRegistroAplicacionActual As String
            Get
                Return [GetType].Name
            End Get
        End Property
        Public Overridable ReadOnly Property DescripcionRegistro As String
            Get
                Return ""
            End Get
        End Property
        Public Overridable Sub EstableceTitulo()
            If docPanel IsNot Nothing Then
                docPanel.Caption = If(Caption, DescripcionRegistro)
            ElseIf VentanaGenerica IsNot Nothing Then
                VentanaGenerica.Title = If(Caption, DescripcionRegistro)
            End If
        End Sub
        ''' <summary>Loads the record (or starts a new one with FuerzaNuevo) and returns the state.</summary>
        Public Overridable Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
            Return Estado
        End Function
        Public Overridable Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        End Sub
        ''' <summary>Runs once the screen is loaded, with its toolbar and permissions in place.</summary>
        Public Overridable Sub Cargado()
        End Sub
#End Region

#Region "Apertura"
        Public Sub New()
            AddHandler PreviewKeyDown, AddressOf TeclaPulsada
            AddHandler IsVisibleChanged, AddressOf VisibilidadCambiada
            AddHandler SourceUpdated, AddressOf FuenteActualizada
        End Sub

        ''' <summary>
        ''' Opens the screen as a tab of Grupo: context, permissions, record, title, then Cargado.
        ''' With ActivarSiYaAbierta a tab already showing the same record is activated instead.
        ''' </summary>
        Public Sub AbreAplicacionEnPestaña(Grupo As DocumentGroup, FuncionAyuda As ApCabLin.Ayuda, FuncionDiseño As ApCabLin.Diseño, FuncionError As ErrorNoControlado,
                                          OtrosParametros As String, Optional FuncionBloqueo As DelegadoBloqueo = Nothing, Optional ActivarSiYaAbierta As Boolean = False)
            Try
                ConfiguraApertura(FuncionAyuda, FuncionDiseño, FuncionError, OtrosParametros, FuncionBloqueo)
                _Grupo = Grupo
                If docPanel Is Nothing Then docPanel = New DocumentPanel
                docPanel.Caption = If(Caption, DescripcionRegistro)
                docPanel.Content = ContenedorAplicacion
                ' A menu entry's IDAP names the tab, so one screen type can stand in several tabs.
                If Rutinas.Ttagi(OtrosParametros, "IDAP") <> "" Then docPanel.Tag = Rutinas.Ttagi(OtrosParametros, "IDAP")
                AñadePestaña(Grupo, docPanel)
                If Comun.dm IsNot Nothing Then AddHandler Comun.dm.DockItemClosing, AddressOf PestañaCerrando
                If Not Inicia() Then Exit Sub
                If ActivarSiYaAbierta Then
                    Dim Otra = BuscaPestaña(Grupo, idRegistroAplicacionActual, docPanel)
                    If Otra IsNot Nothing Then
                        Cierra()
                        Activa(Grupo, Otra)
                    End If
                End If
            Catch ex As Exception
                NotificaError(ex, True)
            End Try
        End Sub

        ''' <summary>Opens the screen in its own window (dxwGenerica) and returns it, not yet shown.</summary>
        Public Function AbreVentanaGenerica(FuncionAyuda As ApCabLin.Ayuda, FuncionDiseño As ApCabLin.Diseño, FuncionError As ErrorNoControlado,
                                            OtrosParametros As String, Optional FuncionBloqueo As DelegadoBloqueo = Nothing) As dxwGenerica
            ConfiguraApertura(FuncionAyuda, FuncionDiseño, FuncionError, OtrosParametros, FuncionBloqueo)
            VentanaGenerica = New dxwGenerica(ContenedorAplicacion)
            Try
                Inicia()
            Catch ex As Exception
                NotificaError(ex, True)
            End Try
            Return VentanaGenerica
        End Function

        Private Sub ConfiguraApertura(FuncionAyuda As ApCabLin.Ayuda, FuncionDiseño As ApCabLin.Diseño, FuncionError As ErrorNoControlado, OtrosParametros As String, FuncionBloqueo As DelegadoBloqueo)
            Me.OtrosParametros = If(OtrosParametros, "")
            DelegadoAyuda = FuncionAyuda
            DelegadoDiseño = FuncionDiseño
            DelegadoErrorNoControlado = FuncionError
            FuncionBloqueoRegistro = FuncionBloqueo
            _ContenedorAplicacion = New ContenedorAp(Me, Me)
            ContenedorAplicacion.btNuevo.IsVisible = (_BotonNuevoVisible = Visibility.Visible)
            ContenedorAplicacion.btRefrescar.IsVisible = _HabilitarRefresco
            ContenedorAplicacion.btBuscar.IsVisible = _Tipo_ucControlBusqueda IsNot Nothing
        End Sub

        ''' <summary>Context, permissions and record. False when the screen may not be shown or closed itself.</summary>
        Private Function Inicia() As Boolean
            Contexto = ObtieneBD()
            _PermisosConcedidos = If(ObtienePermisos(), New Permisos)
            If Not PermisosConcedidos.Consultar Then
                AccesoDenegado = True
                DXMessageBox.Show("No tiene permiso para acceder a " & If(Caption, DescripcionRegistro), "Acceso denegado", MessageBoxButton.OK, MessageBoxImage.Warning)
                Cierra()
                Return False
            End If
            ' The record loads in state Cargando (ucSociedad's EstadoCambiado acts on it).
            Estado = Comun.EstadosAplicacion.Cargando
            Estado = EstableceDCPrincipal(False, False, False)
            If Estado = Comun.EstadosAplicacion.Cancelado OrElse Estado = Comun.EstadosAplicacion.Cerrando Then Return False
            EstableceDataContextSecundarios(False)
            Pantallas.ConectaCampos(Me)
            Bloquea()
            EstableceTitulo()
            AplicaPermisos()
            RestauraDiseños()
            Cargado()
            Return True
        End Function

        ''' <summary>Activates the tab of Grupo that shows the screen IdAplicacion (tab id or type name). False when there is none.</summary>
        Public Shared Function ActivaPestaña(Grupo As DocumentGroup, IdAplicacion As String) As Boolean
            Dim Panel = BuscaPestaña(Grupo, IdAplicacion, Nothing)
            If Panel Is Nothing Then Return False
            Activa(Grupo, Panel)
            Return True
        End Function

        Private Shared Function BuscaPestaña(Grupo As DocumentGroup, IdAplicacion As String, Excepto As DocumentPanel) As DocumentPanel
            If Grupo Is Nothing OrElse String.IsNullOrEmpty(IdAplicacion) Then Return Nothing
            For Each Panel In Grupo.Items.OfType(Of DocumentPanel)()
                If Panel Is Excepto Then Continue For
                Dim uc = AplicacionDe(Panel)
                If String.Equals(CStr(Panel.Tag), IdAplicacion, StringComparison.OrdinalIgnoreCase) Then Return Panel
                ' The type's name finds only a tab that no IDAP names.
                If uc IsNot Nothing AndAlso (String.Equals(uc.idRegistroAplicacionActual, IdAplicacion, StringComparison.OrdinalIgnoreCase) OrElse
                                             Rutinas.Ttagi(uc.OtrosParametros, "IDAP") = "" AndAlso
                                             (String.Equals(uc.GetType.FullName, IdAplicacion, StringComparison.OrdinalIgnoreCase) OrElse
                                              String.Equals(uc.GetType.Name, IdAplicacion, StringComparison.OrdinalIgnoreCase))) Then Return Panel
            Next
            Return Nothing
        End Function

        Private Shared Function AplicacionDe(Panel As DocumentPanel) As tsUserControl
            Dim c = TryCast(Panel.Content, ContenedorAp)
            If c Is Nothing Then Return Nothing
            Return TryCast(c.Aplicacion, tsUserControl)
        End Function

        ''' <summary>Adds Panel to Grupo as its active tab; Comun.dm becomes the group's dock manager.</summary>
        Friend Shared Sub AñadePestaña(Grupo As DocumentGroup, Panel As DocumentPanel)
            Grupo.Items.Add(Panel)
            Comun.dm = DockLayoutManager.GetDockLayoutManager(Grupo)
            Activa(Grupo, Panel)
        End Sub

        ''' <summary>Removes Panel from Grupo (through the dock manager when there is one).</summary>
        Friend Shared Sub QuitaPestaña(Grupo As DocumentGroup, Panel As DocumentPanel)
            If Grupo Is Nothing OrElse Panel Is Nothing OrElse Not Grupo.Items.Contains(Panel) Then Exit Sub
            If Comun.dm IsNot Nothing Then Comun.dm.DockController.RemovePanel(Panel) Else Grupo.Items.Remove(Panel)
        End Sub

        Private Shared Sub Activa(Grupo As DocumentGroup, Panel As DocumentPanel)
            Dim i = Grupo.Items.IndexOf(Panel)
            If i >= 0 Then Grupo.SelectedTabIndex = i
        End Sub
#End Region

#Region "Barra de herramientas"
        Private Sub BotonPulsado(Boton As ContenedorAp.Botones, sender As Object, e As ItemClickEventArgs) Implements IAplicacionTS.BotonPulsado
            Try
                Select Case Boton
                    Case ContenedorAp.Botones.Nuevo : Nuevo()
                    Case ContenedorAp.Botones.Guardar : Guardar(sender, e, False, True, 0)
                    Case ContenedorAp.Botones.Eliminar : Eliminar(sender, e)
                    Case ContenedorAp.Botones.Cancelar : RefrescaUC(True, False)
                    Case ContenedorAp.Botones.Refrescar : RefrescaUC(True, False)
                    Case ContenedorAp.Botones.Buscar : AbreBusqueda()
                    Case ContenedorAp.Botones.Imprimir
                        If Not PermisosConcedidos.Impresion Then Exit Sub
                        If ContenedorAplicacion.bePlantilla.EditValue Is Nothing Then
                            DXMessageBox.Show("Seleccione primero la plantilla a imprimir", "Atención")
                        Else
                            RaiseEvent ImprimirPlantilla(sender, e, CInt(ContenedorAplicacion.bePlantilla.EditValue))
                        End If
                    Case ContenedorAp.Botones.Accion
                        If ContenedorAplicacion.beAcciones.EditValue Is Nothing Then
                            DXMessageBox.Show("Seleccione primero la acción a ejecutar", "Atención")
                        Else
                            RaiseEvent EjecutarAccion(sender, e, CInt(ContenedorAplicacion.beAcciones.EditValue))
                        End If
                    Case ContenedorAp.Botones.Seleccionar
                        If GridSeleccion IsNot Nothing Then GridSeleccion.SeleccionMultiple = ContenedorAplicacion.btSeleccionar.IsChecked.GetValueOrDefault
                    Case ContenedorAp.Botones.Cerrar : Cierra()
                End Select
            Catch ex As Exception
                NotificaError(ex, True)
            End Try
        End Sub

        ''' <summary>
        ''' New: a screen that handles BotonNuevoPulsado opens the new record itself (lists);
        ''' otherwise the screen starts a new record in place.
        ''' </summary>
        Private Sub Nuevo()
            If Not PermisosConcedidos.Nuevos Then Exit Sub
            If BotonNuevoPulsadoEvent IsNot Nothing Then
                RaiseEvent BotonNuevoPulsado()
                Exit Sub
            End If
            If Comun.EsNuevo(Estado) AndAlso Not PermitirVariosNuevos Then
                DXMessageBox.Show("Ya está dando de alta un registro nuevo", "Atención")
                Exit Sub
            End If
            Desbloquea()
            ' A new record starts from a fresh context, as Cancel does: nothing a refused save left there is stored with it.
            Contexto = ObtieneBD()
            Estado = EstableceDCPrincipal(False, True, False)
            EstableceDataContextSecundarios(False)
            EstableceTitulo()
        End Sub

        ''' <summary>
        ''' Saves the screen: permissions, pending validation errors and the lock are checked, then
        ''' a new record joins the context, AntesGuardar (Cancelar stops here and DespuesCancelarGuardar
        ''' follows), SaveChanges on the context (ErrorGuardando on failure), a new record becomes
        ''' a stored one (2), DespuesGuardar, and the screen is reloaded unless SinRefrescar: it shows
        ''' what its own reload gives, and a new record is locked when that is still it. Returns True when nothing was saved.
        ''' </summary>
        Public Function Guardar(Optional sender As Object = Nothing, Optional e As ItemClickEventArgs = Nothing, Optional SinRefrescar As Boolean = False,
                                Optional MostrarErrores As Boolean = True, Optional OpcionGuardado As Integer = 0) As Boolean
            Dim RegistroNuevo = Comun.EsNuevo(Estado)
            If _SoloLectura OrElse Not PermisosConcedidos.PermiteGuardar(RegistroNuevo) Then
                If MostrarErrores Then DXMessageBox.Show("No tiene permiso para guardar este registro", "Atención")
                Return True
            End If
            If ErroresValidacion.Count > 0 Then
                If MostrarErrores Then DXMessageBox.Show(ErroresValidacion.Mensajes, "Errores de validación")
                Return True
            End If
            If Not RegistroNuevo AndAlso Not CompruebaBloqueo(MostrarErrores) Then Return True

            ' A new record joins the context before AntesGuardar, whose handlers may act on it through the context;
            ' a refused or failed save leaves it there, so the next save stores it as corrected.
            Try
                AgregaRegistroNuevo(Contexto, DataContext)
            Catch ex As Exception
                RaiseEvent ErrorGuardando(sender, ex, OpcionGuardado)
                NotificaError(ex, MostrarErrores)
                Return True
            End Try
            Dim Cancelar As Boolean = False
            Dim MensajesError As Hashtable = Nothing
            RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError, OpcionGuardado)
            If Cancelar Then
                If MostrarErrores Then MuestraMensajes(MensajesError, "No se ha guardado")
                RaiseEvent DespuesCancelarGuardar(sender, e, OpcionGuardado)
                Return True
            End If

            Try
                GuardaContexto(Contexto)
            Catch ex As Exception
                RaiseEvent ErrorGuardando(sender, ex, OpcionGuardado)
                NotificaError(ex, MostrarErrores)
                Return True
            End Try

            If RegistroNuevo Then Estado = Comun.EstadosAplicacion.Modificacion
            If FuncionBloqueoRegistro IsNot Nothing AndAlso Not RegistroNuevo Then Bloqueo = FuncionBloqueoRegistro.Invoke(Me, tsl5.tsBloqueo.AccionBloqueEnum.AceptarCambios)
            RaiseEvent DespuesGuardar(sender, e, OpcionGuardado)
            If SinRefrescar Then EstableceTitulo() Else RefrescaUC(False, False)
            ' The new record is locked only if the screen still shows it; Bloquea skips a blank new one.
            If RegistroNuevo Then Bloquea()
            RefrescaRelacionadas()
            Return False
        End Function

        ''' <summary>
        ''' Deletes the record on screen (or the current row of a list): AntesEliminar may cancel or
        ''' do the deletion itself (OmitirPreguntaContinuar); otherwise the user confirms and the
        ''' record is deleted from the context and saved. DespuesEliminar follows.
        ''' </summary>
        Private Sub Eliminar(sender As Object, e As ItemClickEventArgs)
            If _SoloLectura OrElse Not PermisosConcedidos.PermiteEliminar(RegistroNuevoEnPantalla()) Then
                DXMessageBox.Show("No tiene permiso para eliminar este registro", "Atención")
                Exit Sub
            End If
            Dim Cancelar As Boolean = False
            Dim MensajesError As Hashtable = Nothing
            Dim OmitirPreguntaContinuar As Boolean = False
            RaiseEvent AntesEliminar(sender, e, Cancelar, MensajesError, OmitirPreguntaContinuar)
            If Cancelar Then
                MuestraMensajes(MensajesError, "No se ha eliminado")
                Exit Sub
            End If
            If Not OmitirPreguntaContinuar Then
                Dim Registro As Object = DataContext
                If Registro Is Nothing OrElse TypeOf Registro Is IEnumerable Then Registro = If(GridSeleccion, GridBusqueda)?.CurrentItem
                If Registro Is Nothing Then Exit Sub
                If DXMessageBox.Show("¿Desea eliminar " & If(DescripcionRegistro = "", "el registro", DescripcionRegistro) & "?", "Atención", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
                Try
                    CType(Contexto, ObjectContext).DeleteObject(Registro)
                    GuardaContexto(Contexto)
                Catch ex As Exception
                    NotificaError(ex, True)
                    Exit Sub
                End Try
                If Registro IsNot DataContext Then
                    RaiseEvent DespuesEliminar(Me)
                    RefrescaUC(False, False)
                    Exit Sub
                End If
            End If
            Desbloquea()
            Estado = Comun.EstadosAplicacion.Borrar
            RaiseEvent DespuesEliminar(Me)
            RefrescaRelacionadas()
        End Sub

        ''' <summary>Reloads the screen; RecrearContexto drops pending changes by asking for a new context.</summary>
        Public Sub RefrescaUC(Optional RecrearContexto As Boolean = False, Optional Background As Boolean = False)
            If RecrearContexto Then Contexto = ObtieneBD()
            ErroresValidacion.Limpia()
            Estado = EstableceDCPrincipal(Background, False, True)
            EstableceDataContextSecundarios(Background)
            EstableceTitulo()
        End Sub

        ''' <summary>Refreshes in the background the other open screens on the same table that allow it.</summary>
        Private Sub RefrescaRelacionadas()
            If _Grupo Is Nothing OrElse NombreTablaBase = "" Then Exit Sub
            For Each Panel In _Grupo.Items.OfType(Of DocumentPanel)().ToList
                Dim uc = AplicacionDe(Panel)
                If uc IsNot Nothing AndAlso uc IsNot Me AndAlso uc.HabilitarRefresco AndAlso String.Equals(uc.NombreTablaBase, NombreTablaBase, StringComparison.OrdinalIgnoreCase) Then
                    Try
                        uc.EstableceDCPrincipal(True, False, False)
                    Catch ex As Exception
                        uc.NotificaError(ex, False)
                    End Try
                End If
            Next
        End Sub

        ''' <summary>Opens (or activates) the list screen given by Tipo_ucControlBusqueda in the same group.</summary>
        Private Sub AbreBusqueda()
            If Tipo_ucControlBusqueda Is Nothing Then Exit Sub
            If _Grupo IsNot Nothing AndAlso ActivaPestaña(_Grupo, Tipo_ucControlBusqueda.FullName) Then Exit Sub
            Dim uc = DirectCast(Activator.CreateInstance(Tipo_ucControlBusqueda), tsUserControl)
            If _Grupo IsNot Nothing Then
                uc.AbreAplicacionEnPestaña(_Grupo, DelegadoAyuda, DelegadoDiseño, DelegadoErrorNoControlado, OtrosParametros)
            Else
                uc.AbreVentanaGenerica(DelegadoAyuda, DelegadoDiseño, DelegadoErrorNoControlado, OtrosParametros).Show()
            End If
        End Sub

        ''' <summary>A record not saved yet is on screen; Delete on a list acts on a stored row, whatever the list's state.</summary>
        Private Function RegistroNuevoEnPantalla() As Boolean
            Return Comun.EsNuevo(Estado) AndAlso DataContext IsNot Nothing AndAlso Not TypeOf DataContext Is IEnumerable
        End Function

        ''' <summary>Enables the toolbar buttons the permissions and the state allow.</summary>
        Private Sub AplicaPermisos()
            If ContenedorAplicacion Is Nothing Then Exit Sub
            Dim RegistroNuevo = Comun.EsNuevo(Estado)
            With ContenedorAplicacion
                .btNuevo.IsEnabled = PermisosConcedidos.Nuevos AndAlso Not _SoloLectura
                .btGuardar.IsEnabled = PermisosConcedidos.PermiteGuardar(RegistroNuevo) AndAlso Not _SoloLectura AndAlso Estado <> Comun.EstadosAplicacion.Borrar
                .btEliminar.IsEnabled = PermisosConcedidos.PermiteEliminar(RegistroNuevoEnPantalla()) AndAlso Not _SoloLectura AndAlso Estado <> Comun.EstadosAplicacion.Borrar
                .btImprimir.IsEnabled = PermisosConcedidos.Impresion
                .siEstado.Content = Estado.ToString
            End With
        End Sub
#End Region

#Region "Solo lectura"
        ''' <summary>Makes the whole screen read-only: no save, no delete, no new; printing and actions stay unless BloquearImpresionYAcciones.</summary>
        Public Sub EstableceSoloLectura(Optional BloquearImpresionYAcciones As Boolean = False)
            _SoloLectura = True
            Pantallas.EstableceSoloLectura(Me, True)
            AplicaPermisos()
            If BloquearImpresionYAcciones AndAlso ContenedorAplicacion IsNot Nothing Then
                ContenedorAplicacion.btImprimir.IsEnabled = False
                ContenedorAplicacion.btAccion.IsEnabled = False
            End If
        End Sub
        ''' <summary>Makes the given elements (layout items, grids, editors) read-only or editable again.</summary>
        Public Sub EstableceSoloLectura(Elementos As IEnumerable(Of FrameworkElement), SoloLectura As Boolean)
            For Each el In Elementos
                Pantallas.EstableceSoloLectura(el, SoloLectura)
            Next
        End Sub
        Public Sub EstableceSoloLectura(Elemento As FrameworkElement, SoloLectura As Boolean)
            Pantallas.EstableceSoloLectura(Elemento, SoloLectura)
        End Sub
#End Region

#Region "Bloqueo del registro"
        Private Sub Bloquea()
            If FuncionBloqueoRegistro Is Nothing OrElse Comun.EsNuevo(Estado) Then Exit Sub
            Dim Mensaje As String
            Try
                Bloqueo = FuncionBloqueoRegistro.Invoke(Me, tsl5.tsBloqueo.AccionBloqueEnum.Bloquear)
                If Bloqueo Is Nothing OrElse Bloqueo.Bloqueado Then Exit Sub
                Mensaje = If(Bloqueo.Mensaje, "El registro está bloqueado por " & Bloqueo.UsuarioBloqueo)
                Bloqueo = Nothing
            Catch ex As Exception
                Mensaje = ex.Message
            End Try
            ' Another session holds the record: it is shown read-only.
            If FuerzaMensajesBloqueos Then DXMessageBox.Show(Mensaje, "Registro bloqueado", MessageBoxButton.OK, MessageBoxImage.Warning)
            EstableceSoloLectura()
            If ContenedorAplicacion IsNot Nothing Then ContenedorAplicacion.siEstado.Content = Mensaje
        End Sub

        ''' <summary>Asks the lock whether the record changed elsewhere since it was loaded. False stops the save.</summary>
        Private Function CompruebaBloqueo(MostrarErrores As Boolean) As Boolean
            If FuncionBloqueoRegistro Is Nothing Then Return True
            Try
                Dim b = FuncionBloqueoRegistro.Invoke(Me, tsl5.tsBloqueo.AccionBloqueEnum.ComprobarVersiones)
                If b IsNot Nothing AndAlso b.HayCambios AndAlso Not b.PermitirGuardarConCambios Then
                    If MostrarErrores Then DXMessageBox.Show("Otro usuario ha modificado el registro. Refresque antes de guardar.", "Atención")
                    Return False
                End If
                Return True
            Catch ex As Exception
                NotificaError(ex, MostrarErrores)
                Return False
            End Try
        End Function

        Private Sub Desbloquea()
            If FuncionBloqueoRegistro Is Nothing OrElse Bloqueo Is Nothing Then Exit Sub
            Try
                FuncionBloqueoRegistro.Invoke(Me, tsl5.tsBloqueo.AccionBloqueEnum.Desbloquear)
            Catch ex As Exception
                NotificaError(ex, False)
            End Try
            Bloqueo = Nothing
        End Sub
#End Region

#Region "Cierre"
        Private Sub PestañaCerrando(sender As Object, e As ItemCancelEventArgs)
            If e.Item IsNot docPanel Then Exit Sub
            If HayCambios(Contexto) AndAlso Not _SoloLectura Then
                Select Case DXMessageBox.Show("¿Desea guardar los cambios?", If(Caption, DescripcionRegistro), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                    Case MessageBoxResult.Cancel
                        e.Cancel = True
                        Exit Sub
                    Case MessageBoxResult.Yes
                        If Guardar(Nothing, Nothing, True, True, 0) Then
                            e.Cancel = True
                            Exit Sub
                        End If
                End Select
            End If
            Libera()
        End Sub

        ''' <summary>Closes the screen: frees the lock and removes its tab or closes its window.</summary>
        Public Sub Cierra()
            Libera()
            QuitaPestaña(_Grupo, docPanel)
            If VentanaGenerica IsNot Nothing AndAlso VentanaGenerica.IsVisible Then VentanaGenerica.Close()
        End Sub

        Friend Sub Libera()
            Desbloquea()
            If Comun.dm IsNot Nothing Then RemoveHandler Comun.dm.DockItemClosing, AddressOf PestañaCerrando
        End Sub
#End Region

#Region "Errores, teclas, campos y enlaces"
        ''' <summary>Hands the error to the error function and, when asked, shows it.</summary>
        Friend Sub NotificaError(ex As Exception, Mostrar As Boolean) Implements IAplicacionTS.NotificaError
            Try
                If DelegadoErrorNoControlado IsNot Nothing Then DelegadoErrorNoControlado(Me, ex)
            Catch
            End Try
            If Mostrar Then DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

        Private Sub TeclaPulsada(sender As Object, e As KeyEventArgs)
            If e.Key = Key.F1 AndAlso DelegadoAyuda IsNot Nothing Then DelegadoAyuda.Invoke([GetType].Name)
            ' F10 (and Alt with a key) arrives as Key.System with the key in SystemKey; the screens read both.
            Dim Tecla = If(e.Key = Key.System, e.SystemKey, e.Key)
            If Tecla >= Key.F1 AndAlso Tecla <= Key.F24 Then RaiseEvent TeclaFuncionPulsada(sender, e)
        End Sub

        Private Sub VisibilidadCambiada(sender As Object, e As DependencyPropertyChangedEventArgs)
            If CBool(e.NewValue) AndAlso DelegadoActivacion IsNot Nothing Then DelegadoActivacion.Invoke()
        End Sub

        Private Sub FuenteActualizada(sender As Object, e As DataTransferEventArgs)
            RaiseEvent CampoActualizado(Pantallas.Remitente(e.TargetObject, e.Property), e)
        End Sub

        Private Sub LanzaEnlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Implements IAplicacionTS.LanzaEnlazar
            Try
                RaiseEvent Enlazar(Celda, Defecto)
            Catch ex As Exception
                NotificaError(ex, True)
            End Try
        End Sub

        Private Sub ValidaControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs) Implements IAplicacionTS.ValidaControl
            Dim ev As ErrorValidacion = Nothing
            Dim ValorOriginalCambiado As Object = Nothing
            RaiseEvent ValidarControl(Pantallas.Remitente(sender, DevExpress.Xpf.Editors.BaseEdit.EditValueProperty), e, ev, ValorOriginalCambiado)
            Pantallas.AplicaValidacion(ErroresValidacion, sender, e, ev, ValorOriginalCambiado)
        End Sub

        Private ReadOnly Property Diseño As ApCabLin.Diseño Implements IAplicacionTS.Diseño
            Get
                Return DelegadoDiseño
            End Get
        End Property

        Private ReadOnly Property ContextoEF As ObjectContext Implements IAplicacionTS.ContextoEF
            Get
                Return TryCast(Contexto, ObjectContext)
            End Get
        End Property

        Private Sub RestauraDiseños()
            Pantallas.RestauraDiseños(Me, ContextoEF, DelegadoDiseño)
        End Sub
#End Region

#Region "Foco y validación"
        ''' <summary>
        ''' The element of the screen that holds the keyboard focus: the grid being edited (not its
        ''' view or cell editor), else the nearest element the screen names, else the nearest named one.
        ''' </summary>
        Public ReadOnly Property ObjetoActual As FrameworkElement
            Get
                Dim d = TryCast(Keyboard.FocusedElement, DependencyObject)
                Dim Nombrado As FrameworkElement = Nothing, Cercano As FrameworkElement = Nothing
                While d IsNot Nothing AndAlso d IsNot Me
                    If TypeOf d Is DevExpress.Xpf.Grid.GridControl Then Return DirectCast(d, FrameworkElement)
                    Dim fe = TryCast(d, FrameworkElement)
                    If fe IsNot Nothing AndAlso Not String.IsNullOrEmpty(fe.Name) Then
                        If Cercano Is Nothing Then Cercano = fe
                        If Nombrado Is Nothing AndAlso FindName(fe.Name) Is fe Then Nombrado = fe
                    End If
                    d = If(TypeOf d Is Media.Visual, Media.VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
                End While
                Return If(Nombrado, Cercano)
            End Get
        End Property

        ''' <summary>Validates and posts the value being edited (the focused editor, or the focused grid's cell), before a shortcut acts on the record.</summary>
        Public Sub ValidaControlObjetoActual()
            Dim d = TryCast(Keyboard.FocusedElement, DependencyObject)
            While d IsNot Nothing AndAlso d IsNot Me
                If TypeOf d Is DevExpress.Xpf.Editors.BaseEdit Then
                    DirectCast(d, DevExpress.Xpf.Editors.BaseEdit).DoValidate()
                    Exit Sub
                End If
                If TypeOf d Is DevExpress.Xpf.Grid.GridControl Then
                    DirectCast(d, DevExpress.Xpf.Grid.GridControl).View?.CommitEditing()
                    Exit Sub
                End If
                d = If(TypeOf d Is Media.Visual, Media.VisualTreeHelper.GetParent(d), LogicalTreeHelper.GetParent(d))
            End While
        End Sub

        ''' <summary>Marks a grid row as not valid with the messages of Errores (key, message).</summary>
        Public Sub AgregaErroresTSGC(Grid As DevExpress.Xpf.Grid.GridControl, Errores As Hashtable, e As DevExpress.Xpf.Editors.ValidationEventArgs)
            If Errores Is Nothing OrElse Errores.Count = 0 Then Exit Sub
            e.IsValid = False
            e.ErrorContent = String.Join(vbCrLf, Errores.Values.Cast(Of Object).Select(Function(m) CStr(m)))
            Grid.View?.Focus()
        End Sub
#End Region

#Region "Contexto"
        ''' <summary>SaveChanges on the screen's context (an ObjectContext or any object with SaveChanges).</summary>
        Friend Shared Sub GuardaContexto(Contexto As Object)
            If Contexto Is Nothing Then Exit Sub
            If TypeOf Contexto Is ObjectContext Then
                DirectCast(Contexto, ObjectContext).SaveChanges()
            Else
                Contexto.SaveChanges()
            End If
        End Sub

        ''' <summary>
        ''' A record the screen built (New X) and the context does not track yet is added to the set
        ''' of its type, so that SaveChanges inserts it with the records it reaches.
        ''' </summary>
        Friend Shared Sub AgregaRegistroNuevo(Contexto As Object, Registro As Object)
            Dim oc = TryCast(Contexto, ObjectContext)
            If oc Is Nothing OrElse Registro Is Nothing Then Exit Sub
            Dim Conjunto = oc.GetType.GetProperties.FirstOrDefault(Function(p) p.PropertyType.IsGenericType AndAlso p.PropertyType.GetGenericTypeDefinition Is GetType(ObjectSet(Of )) AndAlso
                                                                             p.PropertyType.GetGenericArguments(0) Is Registro.GetType)
            Dim Entrada As ObjectStateEntry = Nothing
            If Conjunto Is Nothing OrElse oc.ObjectStateManager.TryGetObjectStateEntry(Registro, Entrada) Then Exit Sub
            Conjunto.GetValue(oc, Nothing).AddObject(Registro)
        End Sub

        Friend Shared Function HayCambios(Contexto As Object) As Boolean
            Dim oc = TryCast(Contexto, ObjectContext)
            If oc Is Nothing Then Return False
            Return oc.ObjectStateManager.GetObjectStateEntries(EntityState.Added Or EntityState.Modified Or EntityState.Deleted).Any
        End Function

        ''' <summary>Shows the messages of a MensajesError table (key, message), one a line.</summary>
        Friend Shared Sub MuestraMensajes(MensajesError As Hashtable, Titulo As String)
            If MensajesError Is Nothing OrElse MensajesError.Count = 0 Then Exit Sub
            DXMessageBox.Show(String.Join(vbCrLf, MensajesError.Values.Cast(Of Object).Select(Function(m) CStr(m))), Titulo, MessageBoxButton.OK, MessageBoxImage.Warning)
        End Sub
#End Region

    End Class

End Namespace
