' Lists model journal entries in a grid and opens any of them for editing in its own tab.
' ObtieneBD creates the entity context kept in bd, which the search queries later read. The search
' button and EstableceDCPrincipal both go through ObtieneAsientosAsync, which reads the search
' box, runs ObtieneAsientosModelos and binds the result to the grid and DataContext. A non-empty
' search matches entries by their own fields, by their lines' fields and by account numbers, then
' merges the three sets.
Imports System.Linq.Dynamic
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Xpf.Core

Public Class ucAsientosModelos
    Inherits tsWPF.tsUserControl
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Field names passed to GeneraExpresionBusqueda, split by whether the search text is compared
    ''' to them as numbers or as text.
    ''' </summary>
    Private _CamposBusquedaNumericos() As String = {"idAsientoModelo"}
    Private _CamposBusquedaAlfabeticos() As String = {"Codigo", "Descripcion"}


    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "AsientosModelos"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Asientos Modelos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asientosmodelos"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Asientos Modelos"
    End Sub

    Public Overrides Sub Cargado()

    End Sub

    ''' <summary>
    ''' Reloads only when Background or Refrescar is set, and then always in foreground mode with
    ''' the splash screen; the returned state is Buscando either way.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        If Background Or Refrescar Then
            ObtieneAsientosAsync(bd, False)
        End If
        Return tsWPF.Comun.EstadosAplicacion.Buscando
    End Function
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario)
    End Function
    Private Sub ucAsientosModelos_BotonNuevoPulsado() Handles Me.BotonNuevoPulsado
        AbrirApEnPestaña(New ucAsientoModelo(Nothing), OtrosParametros)
    End Sub
    Private Sub ucAsientosModelos_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        ' Opens the first selected row; Celda and Defecto are not used.
        Dim idAsientoModelo As Integer = CType(gc.SelectedItems(0), asientosmodelos).idAsientoModelo
        AbrirApEnPestaña(New ucAsientoModelo(idAsientoModelo), OtrosParametros)
    End Sub

    Private Sub BtBuscar_Click(sender As Object, e As RoutedEventArgs)
        ObtieneAsientosAsync(bd, False)
    End Sub
    ''' <summary>
    ''' Tries the whole query up to four times: each failure increments Intentos and loops, and the
    ''' fourth failure rethrows. The queries read the bd field, not the DataContext argument.
    ''' </summary>
    Public Function ObtieneAsientosModelos(ByRef DataContext As Object, BackGround As Boolean, TextoBusqueda As String) As List(Of asientosmodelos)
        Dim Resultado As List(Of asientosmodelos) = New List(Of asientosmodelos)
        Dim Intentos As Integer = 0
        Do
            Try
                Dim parameterValues(0) As Object


                If TextoBusqueda <> "" Then
                    Dim expresionbusquedacuentas As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, _CamposBusquedaNumericos, _CamposBusquedaAlfabeticos, Nothing, Nothing, "and")
                    Resultado = bd.asientosmodelos.Where(expresionbusquedacuentas, parameterValues).ToList
                    Dim campos() = {"Concepto"}
                    Dim camposNumericos() = {"Debe", "Haber"}
                    Dim BusquedaAsientosModelo As String = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, camposNumericos, campos, Nothing, Nothing, "and")
                    Dim w As IQueryable(Of apuntesmodelo) = bd.apuntesmodelo.Where(BusquedaAsientosModelo, parameterValues)
                    Dim q As List(Of asientosmodelos) = (From r In w Select r.asientosmodelos).ToList

                    ' Words of the search text whose length equals the final account length are
                    ' taken as account numbers; with a length of 10, "venta 4300000001" yields
                    ' only "4300000001".
                    Dim palabras = TextoBusqueda.Split(" ").Where(Function(x) x.Length = bdCOASVD.cuentas.LongitudCuentaFinal).ToArray
                    Dim qqq = (From r In bd.apuntesmodelo Where palabras.Contains(r.NumeroCuenta)).Select(Function(Y) Y.asientosmodelos).ToList


                    ' Union drops duplicates, so an entry matched by more than one criterion
                    ' appears once.
                    Resultado = Resultado.Union(q).Union(qqq).ToList()


                Else
                    ' An empty search loads every entry.
                    Resultado = bd.asientosmodelos.ToList


                End If
                Exit Do



            Catch ex As Exception
                Intentos += 1
                If Intentos > 3 Then
                    Throw
                End If
            End Try
        Loop
        Return Resultado
    End Function
    Public Async Sub ObtieneAsientosAsync(ByVal bd As COASVDEntities, Background As Boolean)
        Try
            Dim TextoBusqueda As String = teBusqueda.Text.Trim
            Dim AsientosModelo As List(Of asientosmodelos) = New List(Of asientosmodelos)
            ' In background mode the query runs on a worker thread while the container is
            ' disabled; the Finally block re-enables it on every path.
            If Background Then
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() AsientosModelo = ObtieneAsientosModelos(bd, Background, TextoBusqueda))
            Else
                ' An already open splash screen is reused; it is closed on error before the
                ' message box and again in Finally.
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Buscando Asientos Modelos ...")
                AsientosModelo = ObtieneAsientosModelos(bd, Background, TextoBusqueda)
            End If
            gc.ItemsSource = AsientosModelo
            Me.DataContext = AsientosModelo
        Catch ex As Exception
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
        End Try


    End Sub
End Class
