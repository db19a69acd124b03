' A user control that edits a model journal entry (asientosmodelos) and its model lines
' (apuntesmodelo) in a grid. ObtieneBD creates the data context and keeps it in bd, so it must run
' before EstableceDCPrincipal, ObtienePermisos or the concept button query it.
' EstableceDCPrincipal loads or creates the entry and binds it to DataContext and to the grid.
' Before saving, the control checks that debits balance credits over at least two lines. The
' concept button copies a predefined concept's text into the current line.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports bdCOASVD
Imports tsWPF

Public Class ucAsientoModelo
    Inherits tsUserControl

#Region "Control Estándar de BD"

    Private bd As COASVDEntities
#End Region

#Region "Instancia"

    ''' <summary>
    ''' Id of the entry to edit; Nothing opens the control on a new entry.
    ''' </summary>
    Friend _idAsiento As Integer?

    Public Sub New(Optional idAsiento As Integer? = Nothing)

        MyBase.New()

        'Esta llamada es exigida por el diseñador.

        InitializeComponent()

        'Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _idAsiento = idAsiento

    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "AsientosModelo.Nuevo"
            Else
                ' Outside the new state, DataContext must already hold an asientosmodelos or the
                ' cast fails.
                Return "AsientosModelo." & CType(Me.DataContext, asientosmodelos).idAsientoModelo.ToString
            End If
        End Get
    End Property


    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "AsientosModelo"
        End Get
    End Property


    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asientosmodelos"
        End Get
    End Property


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

#End Region

#Region "Operaciones"

    Public Overrides Sub EstableceTitulo()

        docpanel.Caption = "Asiento Modelo"

    End Sub

    Public Overrides Sub Cargado()

        Me.tvApuntesModelo.ShowSearchPanel(False)

    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim Estado As Comun.EstadosAplicacion
        Dim asiento As asientosmodelos
        ' FuerzaNuevo wins over a supplied id and always starts a blank entry.
        If FuerzaNuevo OrElse Not _idAsiento.HasValue Then
            asiento = New asientosmodelos
            Estado = Comun.EstadosAplicacion.Nuevo
        Else
            ' First throws if no entry has this id.
            asiento = (From X In bd.asientosmodelos Where X.idAsientoModelo = _idAsiento.Value).First
            Estado = Comun.EstadosAplicacion.Modificando
        End If
        DataContext = asiento
        ' The grid edits the entry's own line collection, so row changes land on the entity that
        ' gets saved.
        Me.gcApuntesModelos.ItemsSource = asiento.apuntesmodelo

        Return Estado

    End Function


    Public Overrides Function ObtieneBD() As Object

        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function


    Public Overrides Function ObtienePermisos() As tsWPF.Permisos

        Return bdCOASVD.Permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucAsientoModelo.xaml.vb")


    End Function

#End Region

#Region "Eventos"

    Private Sub ucAsientoModelo_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar

        Dim asiento As asientosmodelos = Me.DataContext
        Dim lista As New Hashtable

        ' Both sums are rounded to two decimals before comparing, so float residue such as
        ' 100.30000000000001 against 100.3 still balances.
        Dim debe As Double = Math.Round(asiento.apuntesmodelo.Sum(Function(x) x.Debe), 2, MidpointRounding.AwayFromZero)
        Dim haber As Double = Math.Round(asiento.apuntesmodelo.Sum(Function(x) x.Haber), 2, MidpointRounding.AwayFromZero)
        If Not debe = haber Then
            lista.Add("Almacenar-SUMA", "La suma del Debe no coincide con la suma del Haber")
        Else
            ' Only checked when the sums match; an empty entry balances at 0 = 0 and is caught
            ' here.
            If asiento.apuntesmodelo.Count < 2 Then
                lista.Add("Almacenar-0Apuntes", "Es obligatorio meter al menos 2 apuntes")
            End If
        End If

        ' MensajesError is replaced and saving cancelled only when a check failed.
        If lista.Count > 0 Then
            MensajesError = lista
            Cancelar = True
        End If

    End Sub

    Private Sub BtConcepto_DefaultButtonClick(sender As Object, e As Windows.RoutedEventArgs) Handles btConcepto.DefaultButtonClick

        Dim asiento As asientosmodelos = Me.DataContext
        ' With no current row, a new one is added so the chosen concept has a target line.
        If Me.gcApuntesModelos.CurrentItem Is Nothing Then
            Me.tvApuntesModelo.AddNewRow()
        End If
        Dim ApM As bdCOASVD.apuntesmodelo = Me.gcApuntesModelos.CurrentItem
        Dim wincp As New VelreRex.dxwConceptosPredefinidos(bd)

        If wincp.ShowDialog Then
            ' The concept is looked up in the same context by the id picked in the dialog.
            Dim cp As bdCOASVD.conceptosapuntes = (From x In bd.conceptosapuntes Where x.idConcepto = wincp.idConcepto).First
            ApM.Concepto = cp.Concepto
            ' Moving on and refreshing the row makes the grid show the new concept text.
            Me.tvApuntesModelo.MoveNextCell()
            Me.gcApuntesModelos.RefreshRow(tvApuntesModelo.FocusedRowHandle)
        End If

    End Sub

#End Region


End Class
