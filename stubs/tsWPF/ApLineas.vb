' Working replacement of tsWPF's ApLineas, written from its callers in VelreRex: hosts a list
' screen built as a plain UserControl that implements IApLineas. It opens it as a tab, gets its
' context and permissions, lets it fill its grid, and runs the toolbar: new asks the screen to open
' a new record, a double click on the grid raises Enlazar (the screen opens that record).
Imports System.Data.Objects
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking

Namespace tsWPF

    ''' <summary>A list screen hosted by ApLineas.</summary>
    Public Interface IApLineas
        ReadOnly Property Titulo As String
        ReadOnly Property NombreTablaBase As String
        Sub EstableceApLin(ApLin As ApLineas)
        Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As ObjectContext
        Function ObtienePermisos() As Permisos
        ''' <summary>Loads the rows (into the grid and DataContext).</summary>
        Sub EstableceDataContext(ByRef DataContext As Object, Optional BackGround As Boolean = False)
        ''' <summary>Opens a new record.</summary>
        Sub Nuevo()
        Function ObtieneRejilla() As tsGridControl
        Function ObtieneCampoIndice() As String
    End Interface

    Public Class ApLineas
        Implements IAplicacionTS

        Public Delegate Sub Ayuda(CodigoAplicacion As String)
        Public Delegate Sub ErrorNoControlado(Aplicacion As ApLineas, ex As Exception)

        ''' <summary>A row of the grid was double clicked: the screen opens its record.</summary>
        Public Event Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean)

        Public ReadOnly Property Aplicacion As IApLineas
        ''' <summary>The screen itself.</summary>
        Public ReadOnly Property uc As UserControl
        Public ReadOnly Property ContenedorL As ContenedorAp
        Public Property DocPanel As DocumentPanel
        Public Property dcfg As tsl5.Datos.DatosConfiguracionCliente
        Public Property dcn As tsl5.Datos.DatosConexionCliente
        Public Property dsc As tsl5.Datos.DatosSesionCliente
        Public Property OtrosParametros As String
        Public Property Contexto As ObjectContext
        Public ReadOnly Property Permisos As Permisos = New Permisos
        ''' <summary>Editing of the grid's cells on double click, as the opener gives it; a double click opens the row through Enlazar either way.</summary>
        Public Property EditarEnDobleClick As Boolean
        Public Property DelegadoDiseño As ApCabLin.Diseño
        Public DelegadoErrorNoControlado As ErrorNoControlado
        ''' <summary>The rows the screen loaded.</summary>
        Public Property DataContext As Object
        Private _Grupo As DocumentGroup

        Private Sub New(Aplicacion As IApLineas)
            Me.Aplicacion = Aplicacion
            uc = DirectCast(Aplicacion, UserControl)
            _ContenedorL = New ContenedorAp(Me, uc)
        End Sub

        ''' <summary>Opens the list screen uc as a tab of Grupo (or activates the tab that already shows it).</summary>
        Public Shared Sub AbrirUcL(uc As IApLineas, Grupo As DocumentGroup, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente,
                                   dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, Optional EditarEnDobleClick As Boolean = True,
                                   Optional FuncionAyuda As Ayuda = Nothing, Optional FuncionDiseño As ApCabLin.Diseño = Nothing,
                                   Optional FuncionError As ErrorNoControlado = Nothing, Optional Tag As String = Nothing)
            Dim Id = If(Tag, uc.GetType.Name)
            If tsUserControl.ActivaPestaña(Grupo, Id) Then Exit Sub
            Dim ap As New ApLineas(uc) With {.dcfg = dcfg, .dcn = dcn, .dsc = dsc, .OtrosParametros = If(OtrosParametros, ""), .EditarEnDobleClick = EditarEnDobleClick,
                                             .DelegadoDiseño = FuncionDiseño, .DelegadoErrorNoControlado = FuncionError}
            ap.DocPanel = New DocumentPanel With {.Caption = uc.Titulo, .Content = ap.ContenedorL, .Tag = Id}
            AddHandler ap.ContenedorL.PreviewKeyDown, Sub(s, e) If e.Key = Input.Key.F1 AndAlso FuncionAyuda IsNot Nothing Then FuncionAyuda(uc.GetType.Name)
            Try
                uc.EstableceApLin(ap)
                ap.Contexto = uc.ObtieneContexto(dcn)
                ap._Permisos = If(uc.ObtienePermisos(), New Permisos)
                If Not ap.Permisos.Consultar Then
                    DXMessageBox.Show("No tiene permiso para acceder a " & uc.Titulo, "Acceso denegado", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Exit Sub
                End If
                ap.ContenedorL.btNuevo.IsEnabled = ap.Permisos.Nuevos
                ap.ContenedorL.btGuardar.IsEnabled = ap.Permisos.Modificar
                ap.ContenedorL.btEliminar.IsEnabled = ap.Permisos.Eliminar
                ap.ContenedorL.btImprimir.IsEnabled = ap.Permisos.Impresion
                ap.ContenedorL.btRefrescar.IsVisible = True
                ap._Grupo = Grupo
                tsUserControl.AñadePestaña(Grupo, ap.DocPanel)
                ap.Refresca(False)
                Pantallas.RestauraDiseños(ap.uc, ap.Contexto, FuncionDiseño)
            Catch ex As Exception
                ap.NotificaError(ex, True)
            End Try
        End Sub

        ''' <summary>Has the screen load its rows again.</summary>
        Public Sub Refresca(BackGround As Boolean)
            Dim dc As Object = DataContext
            Aplicacion.EstableceDataContext(dc, BackGround)
            DataContext = dc
        End Sub

        ''' <summary>Deletes the focused row after the user's confirmation.</summary>
        Private Sub Eliminar()
            Dim Fila = Aplicacion.ObtieneRejilla()?.CurrentItem
            If Fila Is Nothing OrElse Not Permisos.Eliminar Then Exit Sub
            If DXMessageBox.Show("¿Desea eliminar el registro seleccionado?", Aplicacion.Titulo, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Exit Sub
            Contexto.DeleteObject(Fila)
            Contexto.SaveChanges()
            Refresca(False)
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
                        If Permisos.Nuevos Then Aplicacion.Nuevo()
                    Case ContenedorAp.Botones.Guardar
                        If Permisos.Modificar Then Contexto.SaveChanges()
                    Case ContenedorAp.Botones.Eliminar : Eliminar()
                    Case ContenedorAp.Botones.Cancelar, ContenedorAp.Botones.Refrescar
                        Contexto = Aplicacion.ObtieneContexto(dcn)
                        Refresca(False)
                    Case ContenedorAp.Botones.Cerrar
                        tsUserControl.QuitaPestaña(_Grupo, DocPanel)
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
        End Sub

        Private ReadOnly Property IAplicacionTS_Diseño As ApCabLin.Diseño Implements IAplicacionTS.Diseño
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
