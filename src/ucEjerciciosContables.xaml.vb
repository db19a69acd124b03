' Shows the accounting years in a grid and opens a detail control in a new tab, either empty for a
' new year or for the selected row. ObtieneBD creates the data context kept in bd.
' EstableceDCPrincipal, ObtienePermisos and the save check all read bd, so ObtieneBD must run
' first. Deletion is always denied. A new year is refused on save when its dates overlap an
' existing one.
Imports bdCOASVD

Public Class ucEjerciciosContables
    Inherits tsWPF.tsUserControl


    Private bd As COASVDEntities


    Public Overrides Sub Cargado()
        ContenedorAplicacion.siEstado.IsVisible = False
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' ToList loads every year into memory, so the grid holds a snapshot that does not follow
        ' later changes in the context.
        gcEjercicios.ItemsSource = bd.ejercicioscontables.ToList

            Return tsWPF.Comun.EstadosAplicacion.Datos

    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        ' Without a dock panel the control sits directly in a window, so the window title is set
        ' instead of a panel caption.
        If docpanel Is Nothing Then
            Dim w = Windows.Window.GetWindow(Me)
            w.Title = "Seleccione Ejercicio Contable"
        Else
            docpanel.Caption = "Ejercicios Contables"
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "EjerciciosContables"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ejercicioscontables"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Ejercicios Contables"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ObtienePermisos = permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucEjerciciosContables.xaml.vb")
        ' Whatever the permission lookup grants, deletion is switched off for this screen.
        ObtienePermisos.Eliminar = False
    End Function

    Private Sub Nuevo() Handles Me.BotonNuevoPulsado
        ' Passing Nothing opens the detail control for a new year rather than an existing one.
        AbrirApEnPestaña(New ucEjercicioContable(Nothing), OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim d As Integer
        ' The year comes from the grid's current item, not from the cell passed in, and the cast
        ' assumes that item is an ejercicioscontables.
        d = CType(gcEjercicios.CurrentItem, ejercicioscontables).idEjercicio

        Dim p As New ucEjercicioContable(d)
        AbrirApEnPestaña(p, OtrosParametros)
    End Sub

    Private Sub ap_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

        Dim csi As ejercicioscontables
        csi = DataContext

        ' Only new records are checked, so changing the dates of an existing year skips the
        ' overlap test.
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            ' An existing year clashes when its date range overlaps the new range, both
            ' bounds inclusive, so a year starting on the new year's last day is refused.
            If bd.ejercicioscontables.Any(Function(x) x.FechaInicio <= csi.FechaFin And x.FechaFin >= csi.FechaInicio) Then
                ' Setting Cancelar stops the save, and no entry is added to MensajesError.
                Cancelar = True
            End If
        End If

    End Sub
End Class
