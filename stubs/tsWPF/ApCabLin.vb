' Working replacement of tsWPF's ApCabLin, written from its callers in VelreRex: hosts a record
' screen built as a plain UserControl that implements IApCabLin. It opens it as a tab, gets its
' context, permissions and record (by the value of its index field, or a new one), fills its lists,
' runs the toolbar and raises the events the screen handles through its apCL variable.
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking

Namespace tsWPF

    ''' <summary>A record screen hosted by ApCabLin.</summary>
    Public Interface IApCabLin
        ReadOnly Property Titulo As String
        ''' <summary>Name of the record's key property (e.g. "idCuenta").</summary>
        ReadOnly Property CampoIndice As String
        ReadOnly Property NombreTablaBase As String
        Sub EstableceApCabLin(ApCabLin As ApCabLin)
        Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As ObjectContext
        Function ObtienePermisos() As Permisos
        Function ObtieneTituloPestaña() As String
        ''' <summary>Fills the lists the record's editors choose from; runs after the record is loaded.</summary>
        Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False)
        ''' <summary>The record whose key is ValorCampoIndice, or a new one when it is Nothing.</summary>
        Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object
    End Interface

    Public Class ApCabLin
        Implements IAplicacionTS

        ''' <summary>Shows the help of a screen.</summary>
        Public Delegate Sub Ayuda(CodigoAplicacion As String)
        ''' <summary>Reads, stores or drops the grid layouts of a screen (see OperacionDiseñoEnum).</summary>
        Public Delegate Function Diseño(bd As ObjectContext, Operacion As OperacionDiseñoEnum, CodigoAplicacion As String, ByRef DescripcionDiseño As String, ByRef TodosUsuarios As Boolean, DiseñoActual As Byte()) As Byte()
        Public Delegate Sub ErrorNoControlado(Aplicacion As ApCabLin, ex As Exception)

        Public Event Cargado()
        Public Event AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable)
        ''' <summary>After a successful save; RegistroNuevo tells whether the record was new.</summary>
        Public Event DespuesGuardar(sender As Object, e As ItemClickEventArgs, RegistroNuevo As Boolean)
        Public Event AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable)
        Public Event EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer)
        Public Event ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer)
        Public Event Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean)
        Public Event ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object)
        Public Event EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin)
        Public Event CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs)

        Public ReadOnly Property Aplicacion As IApCabLin
        ''' <summary>The screen itself.</summary>
        Public ReadOnly Property uc As UserControl
        Public ReadOnly Property ContenedorCL As ContenedorAp
        Public Property DocPanel As DocumentPanel
        Public Property dcfg As tsl5.Datos.DatosConfiguracionCliente
        Public Property dcn As tsl5.Datos.DatosConexionCliente
        Public Property dsc As tsl5.Datos.DatosSesionCliente
        Public Property NumeroBD As Integer
        Public Property OtrosParametros As String
        Public Property Contexto As ObjectContext
        Public ReadOnly Property Permisos As Permisos = New Permisos
        Public ReadOnly Property ErroresValidacion As New ListaErroresValidacion
        ''' <summary>Tags of other tabs refreshed after a save.</summary>
        Public Property TagsApARefrescar As String()
        Public Property DelegadoDiseño As Diseño
        Public DelegadoErrorNoControlado As ErrorNoControlado
        Private _Grupo As DocumentGroup
        Private _SoloLectura As Boolean

        Private _Estado As EstadosCablin = EstadosCablin.Cargando
        Public Property Estado As EstadosCablin
            Get
                Return _Estado
            End Get
            Set(value As EstadosCablin)
                If value = _Estado Then Exit Property
                Dim Anterior = _Estado
                _Estado = value
                AplicaPermisos()
                RaiseEvent EstadoCambiado(Anterior, value)
            End Set
        End Property

        ''' <summary>The record on screen (also the screen's DataContext).</summary>
        Public Property DataContext As Object
            Get
                Return uc.DataContext
            End Get
            Set(value As Object)
                uc.DataContext = value
            End Set
        End Property

        Private Sub New(Aplicacion As IApCabLin)
            Me.Aplicacion = Aplicacion
            uc = DirectCast(Aplicacion, UserControl)
            _ContenedorCL = New ContenedorAp(Me, uc)
            AddHandler uc.SourceUpdated, Sub(s, e) RaiseEvent CampoActualizado(Pantallas.Remitente(e.TargetObject, e.Property), e)
        End Sub

        ''' <summary>
        ''' Opens the record screen Aplicacion as a tab of Grupo with the record whose key is
        ''' ValorCampoIndice (a new one when Nothing). A tab already showing that record (or, with
        ''' SoloUnNuevo, another new record of the same screen) is activated instead.
        ''' </summary>
        Public Shared Sub AbrirUcCL(Aplicacion As IApCabLin, Grupo As DocumentGroup, Optional TagsApARefrescar As String() = Nothing,
                                    Optional dcfg As tsl5.Datos.DatosConfiguracionCliente = Nothing, Optional dcn As tsl5.Datos.DatosConexionCliente = Nothing,
                                    Optional NumeroBD As Integer = 0, Optional dsc As tsl5.Datos.DatosSesionCliente = Nothing, Optional OtrosParametros As String = "",
                                    Optional ValorCampoIndice As Object = Nothing, Optional SoloUnNuevo As Boolean = True, Optional FuncionAyuda As Ayuda = Nothing,
                                    Optional FuncionDiseño As Diseño = Nothing, Optional FuncionError As ErrorNoControlado = Nothing)
            Dim Id = IdPestaña(Aplicacion, ValorCampoIndice)
            If (ValorCampoIndice IsNot Nothing OrElse SoloUnNuevo) AndAlso tsUserControl.ActivaPestaña(Grupo, Id) Then Exit Sub
            Dim ap As New ApCabLin(Aplicacion) With {.dcfg = dcfg, .dcn = dcn, .dsc = dsc, .NumeroBD = NumeroBD, .OtrosParametros = If(OtrosParametros, ""),
                                                     .TagsApARefrescar = TagsApARefrescar, .DelegadoDiseño = FuncionDiseño, .DelegadoErrorNoControlado = FuncionError}
            ap._Grupo = Grupo
            ap.DocPanel = New DocumentPanel With {.Caption = Aplicacion.Titulo, .Content = ap.ContenedorCL, .Tag = Id}
            AddHandler ap.ContenedorCL.PreviewKeyDown, Sub(s, e) If e.Key = Input.Key.F1 AndAlso FuncionAyuda IsNot Nothing Then FuncionAyuda(Aplicacion.GetType.Name)
            Try
                Aplicacion.EstableceApCabLin(ap)
                ap.Contexto = Aplicacion.ObtieneContexto(dcn)
                ap._Permisos = If(Aplicacion.ObtienePermisos(), New Permisos)
                If Not ap.Permisos.Consultar Then
                    DXMessageBox.Show("No tiene permiso para acceder a " & Aplicacion.Titulo, "Acceso denegado", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If
                tsUserControl.AñadePestaña(Grupo, ap.DocPanel)
                ap.Carga(ValorCampoIndice, False)
                Pantallas.ConectaCampos(ap.uc)
                Pantallas.RestauraDiseños(ap.uc, ap.Contexto, FuncionDiseño)
                ap.LanzaCargado()
            Catch ex As Exception
                ap.NotificaError(ex, True)
            End Try
        End Sub

        Private Sub LanzaCargado()
            RaiseEvent Cargado()
        End Sub

        Private Shared Function IdPestaña(Aplicacion As IApCabLin, ValorCampoIndice As Object) As String
            Return Aplicacion.GetType.Name & "." & If(ValorCampoIndice Is Nothing, "Nuevo", ValorCampoIndice.ToString)
        End Function

        ''' <summary>Loads the record with key ValorCampoIndice (a new one when Nothing), its lists and the tab title.</summary>
        Private Sub Carga(ValorCampoIndice As Object, BackGround As Boolean)
            ErroresValidacion.Limpia()
            Dim Registro = Aplicacion.ObtieneDataContext(ValorCampoIndice, BackGround)
            If Registro IsNot Nothing Then DataContext = Registro
            Aplicacion.EstableceOrigenDatosAuxiliares(BackGround)
            _Estado = EstadosCablin.Cargando
            Estado = If(ValorCampoIndice Is Nothing, EstadosCablin.Nuevo, EstadosCablin.Modificacion)
            DocPanel.Caption = Aplicacion.Titulo & " " & Aplicacion.ObtieneTituloPestaña()
        End Sub

        ''' <summary>Shows the record whose key is ValorCampoIndice in this tab.</summary>
        Public Sub EstableceDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False)
            Carga(ValorCampoIndice, BackGround)
            DocPanel.Tag = IdPestaña(Aplicacion, ValorCampoIndice)
        End Sub

        ''' <summary>Key of the record on screen (its CampoIndice property); Nothing for a record not saved yet.</summary>
        Private Function ValorIndiceActual() As Object
            If DataContext Is Nothing OrElse String.IsNullOrEmpty(Aplicacion.CampoIndice) Then Return Nothing
            Dim p = DataContext.GetType.GetProperty(Aplicacion.CampoIndice)
            Dim v = If(p Is Nothing, Nothing, p.GetValue(DataContext, Nothing))
            If v Is Nothing OrElse (TypeOf v Is Integer AndAlso CInt(v) = 0) Then Return Nothing
            Return v
        End Function

        ''' <summary>Reloads the record on screen; RecrearContexto drops pending changes by asking for a new context.</summary>
        Public Sub RefrescaUC(Optional RecrearContexto As Boolean = False, Optional BackGround As Boolean = False)
            Dim v = ValorIndiceActual()
            If RecrearContexto Then Contexto = Aplicacion.ObtieneContexto(dcn)
            EstableceDataContext(v, BackGround)
        End Sub

        ''' <summary>
        ''' Saves: permissions and pending validation errors, a new record joins the context,
        ''' AntesGuardar (Cancelar stops it), SaveChanges, a new record becomes Modificacion, DespuesGuardar,
        ''' then the tabs in TagsApARefrescar and the lists on the same table are refreshed. True
        ''' when nothing was saved.
        ''' </summary>
        Public Function Guardar(Optional sender As Object = Nothing, Optional e As ItemClickEventArgs = Nothing, Optional SinRefrescar As Boolean = False, Optional MostrarErrores As Boolean = True) As Boolean
            Dim RegistroNuevo = (Estado = EstadosCablin.Nuevo OrElse Estado = EstadosCablin.Añadiendo)
            If _SoloLectura OrElse Not Permisos.PermiteGuardar(RegistroNuevo) Then
                If MostrarErrores Then DXMessageBox.Show("No tiene permiso para guardar este registro", "Atención")
                Return True
            End If
            If ErroresValidacion.Count > 0 Then
                If MostrarErrores Then DXMessageBox.Show(ErroresValidacion.Mensajes, "Errores de validación")
                Return True
            End If
            ' A new record joins the context before AntesGuardar, whose handlers may act on it through the context.
            Try
                tsUserControl.AgregaRegistroNuevo(Contexto, DataContext)
            Catch ex As Exception
                NotificaError(ex, MostrarErrores)
                Return True
            End Try
            Dim Cancelar As Boolean = False
            Dim MensajesError As Hashtable = Nothing
            RaiseEvent AntesGuardar(sender, e, Cancelar, MensajesError)
            If Cancelar Then
                If MostrarErrores Then tsUserControl.MuestraMensajes(MensajesError, "No se ha guardado")
                Return True
            End If
            Try
                Contexto.SaveChanges()
            Catch ex As Exception
                NotificaError(ex, MostrarErrores)
                Return True
            End Try
            If RegistroNuevo Then
                Estado = EstadosCablin.Modificacion
                DocPanel.Tag = IdPestaña(Aplicacion, ValorIndiceActual())
            End If
            RaiseEvent DespuesGuardar(sender, e, RegistroNuevo)
            If Not SinRefrescar Then DocPanel.Caption = Aplicacion.Titulo & " " & Aplicacion.ObtieneTituloPestaña()
            RefrescaOtras()
            Return False
        End Function

        ''' <summary>Refreshes the tabs whose tag is in TagsApARefrescar and the lists (ApLineas) on the same table.</summary>
        Private Sub RefrescaOtras()
            If _Grupo Is Nothing Then Exit Sub
            For Each Panel In _Grupo.Items.OfType(Of DocumentPanel)().ToList
                If Panel Is DocPanel Then Continue For
                Dim Tag = CStr(Panel.Tag)
                Dim Pedido = TagsApARefrescar IsNot Nothing AndAlso Tag IsNot Nothing AndAlso TagsApARefrescar.Any(Function(t) Tag.Contains(t))
                Dim c = TryCast(Panel.Content, ContenedorAp)
                If c Is Nothing Then Continue For
                Try
                    If TypeOf c.Aplicacion Is ApLineas Then
                        Dim apl = DirectCast(c.Aplicacion, ApLineas)
                        If Pedido OrElse String.Equals(apl.Aplicacion.NombreTablaBase, Aplicacion.NombreTablaBase, StringComparison.OrdinalIgnoreCase) Then apl.Refresca(True)
                    ElseIf Pedido AndAlso TypeOf c.Aplicacion Is ApCabLin Then
                        DirectCast(c.Aplicacion, ApCabLin).RefrescaUC(False, True)
                    ElseIf Pedido AndAlso TypeOf c.Aplicacion Is tsUserControl Then
                        DirectCast(c.Aplicacion, tsUserControl).RefrescaUC(False, True)
                    End If
                Catch ex As Exception
                    NotificaError(ex, False)
                End Try
            Next
        End Sub

        ''' <summary>Deletes the record on screen after AntesEliminar and the user's confirmation, then closes the tab.</summary>
        Private Sub Eliminar(sender As Object, e As ItemClickEventArgs)
            Dim RegistroNuevo = (Estado = EstadosCablin.Nuevo OrElse Estado = EstadosCablin.Añadiendo)
            If _SoloLectura OrElse Not Permisos.PermiteEliminar(RegistroNuevo) Then
                DXMessageBox.Show("No tiene permiso para eliminar este registro", "Atención")
                Exit Sub
            End If
            Dim Cancelar As Boolean = False
            Dim MensajesError As Hashtable = Nothing
            RaiseEvent AntesEliminar(sender, e, Cancelar, MensajesError)
            If Cancelar Then
                tsUserControl.MuestraMensajes(MensajesError, "No se ha eliminado")
                Exit Sub
            End If
            If DXMessageBox.Show("¿Desea eliminar el registro?", Aplicacion.Titulo, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
            Try
                Contexto.DeleteObject(DataContext)
                Contexto.SaveChanges()
            Catch ex As Exception
                NotificaError(ex, True)
                Exit Sub
            End Try
            RefrescaOtras()
            Cierra()
        End Sub

        ''' <summary>Makes the record read-only: its editors, and no save, delete or new.</summary>
        Public Sub EstableceSoloLectura()
            _SoloLectura = True
            Pantallas.EstableceSoloLectura(uc, True)
            AplicaPermisos()
        End Sub

        Private Sub AplicaPermisos()
            Dim RegistroNuevo = (Estado = EstadosCablin.Nuevo OrElse Estado = EstadosCablin.Añadiendo)
            ContenedorCL.btNuevo.IsEnabled = Permisos.Nuevos AndAlso Not _SoloLectura
            ContenedorCL.btGuardar.IsEnabled = Permisos.PermiteGuardar(RegistroNuevo) AndAlso Not _SoloLectura
            ContenedorCL.btEliminar.IsEnabled = Permisos.PermiteEliminar(RegistroNuevo) AndAlso Not _SoloLectura
            ContenedorCL.btImprimir.IsEnabled = Permisos.Impresion
            ContenedorCL.siEstado.Content = Estado.ToString
        End Sub

        Private Sub Cierra()
            tsUserControl.QuitaPestaña(_Grupo, DocPanel)
        End Sub

        Friend Sub NotificaError(ex As Exception, Mostrar As Boolean) Implements IAplicacionTS.NotificaError
            Try
                If DelegadoErrorNoControlado IsNot Nothing Then DelegadoErrorNoControlado(Me, ex)
            Catch
            End Try
            If Mostrar Then DXMessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

        Private Sub BotonPulsado(Boton As ContenedorAp.Botones, sender As Object, e As ItemClickEventArgs) Implements IAplicacionTS.BotonPulsado
            Try
                Select Case Boton
                    Case ContenedorAp.Botones.Nuevo
                        ' A new record starts from a fresh context, as Cancel does: nothing a refused save left there is stored with it.
                        If Permisos.Nuevos Then
                            Contexto = Aplicacion.ObtieneContexto(dcn)
                            EstableceDataContext(Nothing)
                        End If
                    Case ContenedorAp.Botones.Guardar : Guardar(sender, e, False, True)
                    Case ContenedorAp.Botones.Eliminar : Eliminar(sender, e)
                    Case ContenedorAp.Botones.Cancelar, ContenedorAp.Botones.Refrescar : RefrescaUC(True, False)
                    Case ContenedorAp.Botones.Imprimir
                        If Permisos.Impresion AndAlso ContenedorCL.bePlantilla.EditValue IsNot Nothing Then RaiseEvent ImprimirPlantilla(sender, e, CInt(ContenedorCL.bePlantilla.EditValue))
                    Case ContenedorAp.Botones.Accion
                        If ContenedorCL.beAcciones.EditValue IsNot Nothing Then RaiseEvent EjecutarAccion(sender, e, CInt(ContenedorCL.beAcciones.EditValue))
                    Case ContenedorAp.Botones.Cerrar : Cierra()
                End Select
            Catch ex As Exception
                NotificaError(ex, True)
            End Try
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

        Private ReadOnly Property IAplicacionTS_Diseño As Diseño Implements IAplicacionTS.Diseño
            Get
                Return DelegadoDiseño
            End Get
        End Property

        Private ReadOnly Property ContextoEF As ObjectContext Implements IAplicacionTS.ContextoEF
            Get
                Return Contexto
            End Get
        End Property
    End Class

End Namespace
