' Edits one journal entry (asientos) together with its lines (apuntes). The base control calls
' ObtieneBD to open the data context, and EstableceDCPrincipal then either builds a new entry in
' an open fiscal year or loads the entry whose id the constructor received. It also binds that
' entry's invoices, cheques, cash movements and lines to grids. Grid and button handlers fill each
' line's temporary account number and description, and AntesGuardar checks that the entry
' balances, turns those numbers into account ids and numbers new entries. An attachment path
' chosen by the user waits in RutaFichero until DespuesGuardar uploads the file over FTP.
Imports bdCOASVD
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.LayoutControl
Imports VelreRex.Comun
Imports tsWPF
Imports tsFluentFTP.ftp
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports DevExpress.Xpf.Editors
Imports tsl5.Extensiones
Imports Microsoft.Win32
Imports tsl5
Imports System.IO
Imports PKICOAS
Imports DevExpress.Xpf.Core
Imports tsWPF.Comun
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class ucDiario
    Inherits tsUserControl

#Region " CONSTRUCTOR "
    ''' <summary>
    ''' Local path of an attachment picked in this session and not yet uploaded. It is emptied each
    ''' time the data context is set, which is how DespuesGuardar and BiVer tell a fresh pick apart
    ''' from a file already stored on the server.
    ''' </summary>
    Dim RutaFichero As String

    ''' <summary>
    ''' A missing idAsiento means a new entry. The value is only stored here and is read later, when
    ''' EstableceDCPrincipal runs.
    ''' </summary>
    Public Sub New(Optional idAsiento As Integer? = Nothing)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Me._idAsiento = idAsiento
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub
#Region " PROPIEDADES "
    ''' <summary>
    ''' Gives "Asiento.&lt;id&gt;" for a stored entry and "Asiento.Nuevo" otherwise, the same keys
    ''' EstableceTitulo puts in the panel Tag.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            ' A new entry has no stored id yet, so a fixed key is returned instead of reading the
            ' DataContext.
            If Me.Estado = EstadosAplicacion.Nuevo Then Return "Asiento.Nuevo"
            Dim ctx As bdCOASVD.asientos = Me.DataContext
            Return "Asiento." & ctx.idAsiento.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Asientos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asientos"
        End Get
    End Property

    ''' <summary>
    ''' No secondary contexts are loaded here; the related document lists are bound inside
    ''' EstableceDCPrincipal.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
#End Region
    ''' <summary>
    ''' Without a document panel the control is hosted in a dxwGenerica window, and the window title
    ''' always gets the new-entry text whatever the state.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Me.docpanel Is Nothing Then
            Dim w As dxwGenerica = Window.GetWindow(Me)
            w.Title = "Agregar nuevo asiento"
            Return
        End If
        If Me.Estado = EstadosAplicacion.Modificacion Then
            Dim ctx As asientos = Me.DataContext
            Me.docpanel.Caption = "Asiento " & ctx.NumeroAsiento
            Me.docpanel.Tag = "Asiento." & ctx.idAsiento.ToString
        Else
            Me.docpanel.Caption = "Asiento Nuevo"
            Me.docpanel.Tag = "Asiento.Nuevo"
        End If
    End Sub
    Public Overrides Sub Cargado()
        Me.tvApuntes.ShowSearchPanel(False)
    End Sub

    ''' <summary>
    ''' Shared by every query and by the bound entry, so accounts and fiscal years attached to the
    ''' entry come from this same context; ObtieneBD must run before any handler uses it.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Returns Nuevo when a fresh entry was built and Modificacion when a stored one was loaded, so
    ''' the caller knows which of the two is bound.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False,
                                                   Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As EstadosAplicacion
        Dim e As asientos
        Dim estadoDC As EstadosAplicacion
        Dim ejerc As ejercicioscontables
        If FuerzaNuevo OrElse _idAsiento Is Nothing Then
            ' New entries cannot choose the opening types (ApertDefecto, ApertManual, ApertLeido),
            ' Indeterminado or Asignacion. Stored entries get the full list instead, so an
            ' existing entry of one of those types still shows its type.
            Me.cbDiario.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValorAmpliado(GetType(bdCOASVD.asientos.TipoAsiento)) _
.Where(Function(x) x.Valor <> bdCOASVD.asientos.TipoAsiento.ApertDefecto AndAlso x.Valor <> bdCOASVD.asientos.TipoAsiento.ApertManual AndAlso x.Valor <> bdCOASVD.asientos.TipoAsiento.ApertLeido _
                                                     AndAlso x.Valor <> bdCOASVD.asientos.TipoAsiento.Indeterminado AndAlso x.Valor <> bdCOASVD.asientos.TipoAsiento.Asignacion).ToList

            ' Uses the most recent open fiscal year that has already started, or else the most
            ' recent open one. First throws if every year is closed.
            Dim hoy As Date = Now.Date
            ejerc = bd.ejercicioscontables.Where(Function(x) x.FechaCierre Is Nothing AndAlso x.FechaInicio <= hoy).OrderByDescending(Function(x) x.FechaInicio).FirstOrDefault
            If ejerc Is Nothing Then ejerc = bd.ejercicioscontables.Where(Function(x) x.FechaCierre Is Nothing).OrderByDescending(Function(x) x.FechaInicio).First
            ' The date is today unless the chosen year has already ended, in which case it is the
            ' year's FechaFin. For example, an open year whose end is past gets its last day, so
            ' the date stays inside the year.
            e = New bdCOASVD.asientos With {.Fecha = If(ejerc.FechaFin > Now.Date, Now.Date, ejerc.FechaFin),
                                            .ejercicioscontables = ejerc, .idEjercicio = ejerc.idEjercicio, .Tipo = bdCOASVD.asientos.TipoAsiento.AsientoNormal}
            estadoDC = EstadosAplicacion.Nuevo

        Else
            Me.cbDiario.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.asientos.TipoAsiento), Nothing).ToList
            e = bd.asientos.First(Function(x) x.idAsiento = _idAsiento)
            estadoDC = EstadosAplicacion.Modificacion
        End If
        ' Cleared here so that a file picked for a previously bound entry is never uploaded under
        ' this entry's id.
        RutaFichero = ""
        Me.DataContext = e
        ' Grouping by id and taking the first item shows each document once, even when the related
        ' collection holds several items with the same id.
        Me.gcFacturasEmitidas.ItemsSource = e.facturasemitidas.GroupBy(Function(x) x.idFactura).Select(Function(x) x.First).ToList
        Me.gcFacturasRecibidas.ItemsSource = e.FacturasRecibidas.GroupBy(Function(x) x.idFactura).Select(Function(x) x.First).ToList
        Me.gcTalones.ItemsSource = e.talones.GroupBy(Function(x) x.idTalon).Select(Function(x) x.First).ToList
        Me.gcMovimientosCaja.ItemsSource = e.movimientoscaja.GroupBy(Function(x) x.idMovimiento).Select(Function(x) x.First).ToList
        ' Runs before the lines are bound because the grid's account column is NumeroCuentaTmp,
        ' which AntesGuardar later turns back into idCuenta.
        e.RellenaCuentaTmp()


        ' Unlike the copied lists above, the lines collection itself is bound, so rows added or
        ' edited in the grid are the same rows that AntesGuardar sums and saves.
        Me.gcApuntes.ItemsSource = e.apuntes
        Return estadoDC

    End Function
    ''' <summary>
    ''' A new context is created on every call, and ObtienePermisos and all the handlers read the bd
    ''' field it sets.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are read for the "AP.CONTABILIDAD" key and the current user.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", dsc.idUsuario)
    End Function

    ''' <summary>
    ''' Cancels the save with messages when the entry does not balance or has fewer than two lines;
    ''' otherwise it resolves accounts, sets Importe and numbers new entries.
    ''' </summary>
    Private Sub ucDiario_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim ctx As asientos = Me.DataContext
        Dim t As New Hashtable
        ' Both sums are rounded to 2 decimals away from zero before they are compared. For
        ' example, a debit total of 10.005 becomes 10.01 and matches a credit total of 10.01.
        Dim nDebe = Math.Round(ctx.apuntes.Sum(Function(x) x.Debe), 2, MidpointRounding.AwayFromZero)
        Dim nHaber = Math.Round(ctx.apuntes.Sum(Function(x) x.Haber), 2, MidpointRounding.AwayFromZero)

        If nDebe <> nHaber Then
            t.Add("Almacenar-SUMA", "La suma del Debe no coincide con la suma del Haber")
        Else
            ' This check only runs when the sums match, so at most one message is added. With no
            ' lines both sums are 0, and this check is what rejects the entry.
            If ctx.apuntes.Count() < 2 Then t.Add("Almacenar-0Apuntes", "Es obligatorio meter al menos 2 apuntes")
        End If
        If Me.Estado = EstadosAplicacion.Nuevo Then

            ' For new entries the server time and current user are stamped before the error check,
            ' so they are set even when the save is then cancelled.
            ctx.FechaIntroduccion = AhoraSqlServer(bd)
            ctx.idUsuario = dsc.idUsuario
        End If
        If t.Count > 0 Then
            MensajesError = t
            Cancelar = True
        Else
            ' Each line's account is looked up by number within the entry's fiscal year; First
            ' throws if no account with that number exists there.
            For Each l In ctx.apuntes
                l.idCuenta = bd.cuentas.First(Function(x) x.idEjercicio = ctx.idEjercicio AndAlso x.NumeroCuenta = l.NumeroCuentaTmp).idCuenta
            Next

            ' The entry amount is the debit total, which equals the credit total at this point.
            ctx.Importe = nDebe
            If Me.Estado = EstadosAplicacion.Nuevo Then
                ' Numbering is reached only for new entries and only after every check has passed.
                ctx.EstableceNumeroAsiento(bd)
            End If

        End If
    End Sub




    ''' <summary>
    ''' Only the fecha field is handled. When the date moves into a different open fiscal year, the
    ''' entry is switched to that year, but only if every account used by its lines also exists
    ''' there.
    ''' </summary>
    Private Sub ucDiario_ValidarControl(sender As Object, e As ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Try
            ' The late-bound parent must carry PropiedadesTS; a control without it is not
            ' validated.
            Dim pTS As PropiedadesTS = sender.parent.propiedadests
            If pTS Is Nothing Then Return


            Dim ctx As bdCOASVD.asientos = Me.DataContext
            Select Case pTS.NombreCampo.ToLower
                Case "fecha"
                    Dim d As Date = e.Value
                    ' A date equal to the current one skips all the lookups.
                    If d <> ctx.Fecha Then
                        Dim ejercicios = bd.ejercicioscontables.ToList
                        ' The target year must contain the new date and must still be open, with
                        ' no FechaCierre.
                        Dim ejr = ejercicios.FirstOrDefault(Function(x) x.FechaInicio <= d And x.FechaFin >= d And x.FechaCierre Is Nothing)
                        If ejr Is Nothing Then
                            ev = New ErrorValidacion(CType(sender.parent.propiedadests, PropiedadesTS).NumeroObjeto, sender, "No existe ningún ejercicio abierto con la fecha indicada", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                        Else
                            ' e2 is the year of the current date and is searched among all years,
                            ' open or closed.
                            Dim e2 = ejercicios.First(Function(x) x.FechaInicio <= ctx.Fecha And x.FechaFin >= ctx.Fecha)
                            Dim cta As String = ""
                            If e2.idEjercicio <> ejr.idEjercicio Then
                                ' Collects every account number that is missing from the target
                                ' year as a comma-separated string, for example "572,430,", which
                                ' is then shown in the error.
                                For Each a In ctx.apuntes
                                    Dim s As String = a.cuentas.NumeroCuenta
                                    If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = s AndAlso x.idEjercicio = ejr.idEjercicio) Then
                                        cta &= s & ","
                                    End If
                                Next
                                If cta <> "" Then
                                    ev = New ErrorValidacion(CType(sender.parent.propiedadests, PropiedadesTS).NumeroObjeto, sender, "En el ejercicio de la fecha indicada, no existen las cuentas " & cta, Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)

                                Else
                                    ' The year is switched and the lines' temporary fields
                                    ' refilled; the line accounts themselves are resolved again
                                    ' within the new year on save.
                                    ctx.ejercicioscontables = ejr
                                    ctx.idEjercicio = ejr.idEjercicio
                                    ctx.RellenaCuentaTmp()
                                End If


                            End If
                        End If

                    End If
            End Select
        Catch ex As Exception
            ' An unexpected error is logged and shown, and no validation error is set.
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    Private Sub BtCuenta_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Try

            ' A row that is in error has its edit cancelled first, so the picked account is not
            ' written into a rejected row.
            If Me.tvApuntes.HasValidationError Then Me.tvApuntes.CancelRowEdit()
            Dim ctx As asientos = Me.DataContext
            ' When no row is current, a new one is added so the chosen account has a row to go
            ' into.
            If Me.gcApuntes.CurrentItem Is Nothing Then Me.tvApuntes.AddNewRow(False)
            ' The picker is limited to the entry's fiscal year.
            Dim w As New dxwCuentas(bd, ctx.idEjercicio)


            If w.ShowDialog Then
                Dim aA As apuntes = Me.gcApuntes.CurrentItem
                Dim cta = bd.cuentas.First(Function(x) x.idCuenta = w.idCuenta)
                ' The number, description and account entity are set together, so the row is
                ' complete without passing through CellValueChanged.
                aA.NumeroCuentaTmp = cta.NumeroCuenta
                aA.DescripcionCuentaTmp = cta.Denominacion
                aA.cuentas = cta

                ' Moves to the next cell and refreshes the row so the grid shows the values set in
                ' code.
                Me.tvApuntes.MoveNextCell()
                Me.gcApuntes.RefreshRow(tvApuntes.FocusedRowHandle)
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' A typed account number is looked up in the entry's year to fill the description and account.
    ''' An unknown number makes First throw, and that error is shown by the catch.
    ''' </summary>
    Private Sub tvApuntes_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvApuntes.CellValueChanged
        Try
            Dim ctx As asientos = Me.DataContext
            Dim p As apuntes = e.Row

            Select Case e.Column.FieldName.ToLower
                Case "numerocuentatmp"
                    Dim ct = bd.cuentas.First(Function(x) x.NumeroCuenta = p.NumeroCuentaTmp AndAlso x.idEjercicio = ctx.idEjercicio)
                    p.DescripcionCuentaTmp = ct.Denominacion
                    p.cuentas = ct


            End Select

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


    Private Sub BtConcepto_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Try

            Dim ctx As asientos = Me.DataContext
            ' Same rule as the account button: a row is added when none is current, so the concept
            ' has a row to go into.
            If Me.gcApuntes.CurrentItem Is Nothing Then Me.tvApuntes.AddNewRow(False)
            Dim a As apuntes = Me.gcApuntes.CurrentItem
            Me.tvApuntes.ActiveEditor.EditValue = Nothing
            Dim w As New dxwConceptosPredefinidos(bd)

            If w.ShowDialog Then

                Dim cp = bd.conceptosapuntes.First(Function(x) x.idConcepto = w.idConcepto)

                ' Only the concept text is copied into the line; no link to the predefined concept
                ' is kept.
                a.Concepto = cp.Descripcion
                Me.tvApuntes.MoveNextCell()
                Me.gcApuntes.RefreshRow(tvApuntes.FocusedRowHandle)
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' A line may hold a debit or a credit but not both; a line with both at zero passes this
    ''' check.
    ''' </summary>
    Private Sub tvApuntes_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles tvApuntes.ValidateRow
        Try
            Dim ctx As asientos = Me.DataContext
            Dim aP As apuntes = e.Row
            Dim s = ""
            If aP.Debe <> 0 And aP.Haber <> 0 Then s &= "No puede tener valor en la columna Debe y en la columna Haber" & vbCrLf
            If s <> "" Then
                e.SetError(s)
                e.IsValid = False
                DXMessageBox.Show(s, "Error")
            End If


        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' On entering modification, an entry in a closed fiscal year calls EstableceSoloLectura. The
    ''' alert is refreshed on every state change.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As tsWPF.EstadosCablin, EstadoNuevo As tsWPF.EstadosCablin) Handles Me.EstadoCambiado
        Try
            Select Case EstadoNuevo
                Case EstadosCablin.Modificacion
                    Dim ctx As bdCOASVD.asientos = Me.DataContext
                    If ctx.ejercicioscontables.FechaCierre.HasValue Then Me.EstableceSoloLectura(False)
            End Select
            EstableceAlerta()
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Asks once for each kind of linked document, naming only the first document of that kind. Any
    ''' No answer cancels the delete; the entry is deleted only when every question gets Yes.
    ''' </summary>
    Private Sub apCL_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, ByRef EliminacionManual As Boolean) Handles Me.AntesEliminar
        Try

            Dim ctx As asientos = Me.DataContext
            ' b stays True only when the entry has no linked documents of any of the four kinds.
            Dim b As Boolean = True
            If ctx.facturasemitidas.Count > 0 Then
                Dim f As facturasemitidas = ctx.facturasemitidas.First()
                If DXMessageBox.Show("Atención si elimina este asiento la Factura Emitida " & f.NumeroFactura & " se marcará como no contabilizada. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    Cancelar = True
                Else
                    b = False
                End If

            End If
            If ctx.FacturasRecibidas.Count > 0 Then
                Dim f As FacturasRecibidas = ctx.FacturasRecibidas.First()
                If DXMessageBox.Show("Atención si elimina este asiento la Factura recibida " & f.Codigo & " se marcará como no contabilizada. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    Cancelar = True
                Else
                    b = False
                End If

            End If
            If ctx.movimientoscaja.Count > 0 Then
                Dim f As movimientoscaja = ctx.movimientoscaja.First()
                If DXMessageBox.Show("Atención si elimina este asiento el movimiento de caja " & f.Codigo & " se marcará como no contabilizado. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    Cancelar = True
                Else
                    b = False
                End If

            End If
            If ctx.talones.Count > 0 Then
                Dim f As talones = ctx.talones.First()
                If DXMessageBox.Show("Atención si elimina este asiento el Talón " & f.NumeroTalon & " se marcará como no contabilizado. ¿Desea continuar?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.No Then
                    Cancelar = True
                Else
                    b = False
                End If

            End If
            ' Without linked documents, a single generic question decides the delete.
            If b Then
                If DXMessageBox.Show("¿Está seguro de querer eliminar el asiento?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    ' The row is deleted with a store command, and EliminacionManual tells the
                    ' base control that the delete is already done.
                    bd.ExecuteStoreCommand("DELETE FROM asientos where idAsiento=" & ctx.idAsiento.ToString)
                    EliminacionManual = True
                Else
                    Cancelar = True
                End If
            Else
                ' Cancelar is already True here if any earlier question was answered No.
                If Not Cancelar Then
                    bd.ExecuteStoreCommand("DELETE FROM asientos where idAsiento=" & ctx.idAsiento.ToString)
                    EliminacionManual = True
                End If

            End If

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Holds the alert text block once it has loaded; EstableceAlerta does nothing while it is
    ''' Nothing.
    ''' </summary>
    Dim tbAlerta As TextBlock
    Private Sub TbAlerta_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Only the first Loaded event captures the block and shows the alert.
            If Me.tbAlerta Is Nothing Then
                Me.tbAlerta = sender
                EstableceAlerta()
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub EstableceAlerta()
        Try

            If Me.tbAlerta IsNot Nothing Then
                Dim asi As asientos = Me.DataContext

                ' Shows a blinking warning when the fiscal year starts in a different calendar
                ' year from today. For example, a year started last calendar year triggers the
                ' warning even if it is still open.
                If asi.ejercicioscontables IsNot Nothing AndAlso asi.ejercicioscontables.FechaInicio.Year <> Now.Year Then

                    Me.tbAlerta.Visibility = Visibility.Visible
                    Dim s As String = asi.ejercicioscontables.Descripcion
                    Me.tbAlerta.Text = "Atención: Ejercicio " & s
                    ' The sbBlink resource is aimed at the text block before it starts.
                    Dim sb As Storyboard = FindResource("sbBlink")
                    Storyboard.SetTarget(sb, tbAlerta)
                    BeginStoryboard(sb)
                Else
                    Me.tbAlerta.Visibility = Visibility.Hidden
                End If
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try


    End Sub

    ''' <summary>
    ''' The upload runs after saving, so the entry has its idAsiento for the remote name.
    ''' </summary>
    Private Sub ucDiario_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Try
            Dim asi As asientos = Me.DataContext
            ' Both values are needed: a stored name alone, with no new path, means the file is
            ' already on the server, and a removed attachment has both cleared.
            If asi.NombreFichero.NothingAVacio <> "" And RutaFichero <> "" Then
                Dim year As String = asi.Fecha.Year.ToString
                ' The remote name is built from the year and id plus the original extension. For
                ' example, entry 125 with "recibo.pdf" goes to
                ' CONTABILIDAD/ASIENTOS/<year>/125.pdf.
                Dim rutaRemota = "CONTABILIDAD/ASIENTOS/" & year & "/" & asi.idAsiento.ToString & IO.Path.GetExtension(RutaFichero)
                Dim rComp As Integer = 0
                EnviaFicheroFTP(bd, RutaFichero, rutaRemota)

            End If

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

#End Region


#Region "FICHEROS_ADJUNTOS"
    ''' <summary>
    ''' Id given to the constructor; Nothing means a new entry.
    ''' </summary>
    Dim _idAsiento As Integer?
    ''' <summary>
    ''' Picking a file only records its path and name; the upload waits for DespuesGuardar, so
    ''' nothing is sent if the entry is not saved.
    ''' </summary>
    Private Sub BeDocumentoAdjunto_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Try

            Dim o As OpenFileDialog = New OpenFileDialog()

            If o.ShowDialog Then
                RutaFichero = o.FileName

                Dim asi As asientos = Me.DataContext
                asi.NombreFichero = Path.GetFileName(RutaFichero)

            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub BiEliminar_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim asi As asientos = Me.DataContext
            ' A message is shown only when there is neither a stored name nor a new path;
            ' otherwise both are cleared.
            If asi.NombreFichero.NothingAVacio = "" And RutaFichero = "" Then
                DXMessageBox.Show("Al asiento actual no contiene ningún documento adjunto.", "Atención")
            Else
                asi.NombreFichero = ""
                RutaFichero = ""
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub BiVer_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' A file picked in this session is opened from its local path; otherwise the stored
            ' file is downloaded first.
            If RutaFichero.NothingAVacio <> "" Then
                Process.Start(RutaFichero)
            Else
                Dim ca As asientos = Me.DataContext
                If ca.NombreFichero.NothingAVacio <> "" Then
                    Dim year As String = ca.Fecha.Year.ToString
                    Dim rutaLocal As String = RutaTemporal & ca.NombreFichero
                    ' The remote path is rebuilt the same way as on upload, from the year, id and
                    ' extension of the stored name.
                    Dim rutaRemota = "CONTABILIDAD/ASIENTOS/" & year & "/" & ca.idAsiento.ToString & IO.Path.GetExtension(ca.NombreFichero)
                    ' The old temporary copy is deleted first; if it cannot be deleted, it is
                    ' treated as already open and a TSException is raised.
                    If File.Exists(rutaLocal) Then
                        Try
                            File.Delete(rutaLocal)
                        Catch
                            Throw New TSException("El fichero que quiere visualizar ya está abierto. Ciérrelo e inténtelo de nuevo", "FICHERO_ABIERTO", Nothing)
                        End Try
                    End If

                    Dim FTPS = ConfiguraFTP(bd)
                    ' The download runs with FtpVerify.None, so the file is not verified after it
                    ' arrives.
                    DescargaFichero(rutaLocal, rutaRemota, FTPS, Nothing, FluentFTP.FtpVerify.None)
                    Process.Start(rutaLocal)
                Else
                    DXMessageBox.Show("Al asiento actual no contiene ningún documento adjunto.", "Atención")
                End If
            End If
        Catch ex2 As TSException
            ' TSException messages are only shown, not logged as unhandled errors.
            DXMessageBox.Show(ex2.Message, "Error")

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' An account number is valid only if it exists in the entry's fiscal year and is a final
    ''' account (EsCuentaFinal).
    ''' </summary>
    Private Sub GcNumeroCuenta_Validate(sender As Object, e As GridCellValidationEventArgs)
        Try
            Dim ctx As asientos = Me.DataContext
            Dim s As String = e.Value.ToString
            If Not bd.cuentas.Any(Function(x) x.NumeroCuenta = s AndAlso x.EsCuentaFinal AndAlso x.idEjercicio = ctx.idEjercicio) Then
                e.SetError("Nº de cuenta incorrecto")
            End If

        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Opens the record behind the clicked link cell in a new tab, choosing the record type from
    ''' the column name.
    ''' </summary>
    Private Sub ucDiario_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Try
            Select Case CType(Celda, DevExpress.Xpf.Grid.GridColumnData).Column.FieldName.ToLower
                Case "numerofactura"
                    Dim ff As facturasemitidas = CType(Me.gcFacturasEmitidas.CurrentItem, facturasemitidas)
                    Dim idf As Integer = ff.idFactura
                    Dim uc As New ucFacturaEmitida(idf)
                    FuncionesDinamicas.AbrirApEnPestaña(uc, Me.OtrosParametros)

                Case "codigo"

                    ' The "codigo" column is used by both received invoices and cash movements, so
                    ' the view name tells them apart.
                    If CType(Celda, DevExpress.Xpf.Grid.GridColumnData).View.Name = "tvFacturasRecibidas" Then
                        Dim ff As FacturasRecibidas = CType(Me.gcFacturasRecibidas.CurrentItem, FacturasRecibidas)
                        Dim idf As Integer = ff.idFactura
                        Dim uc As New ucFacturaRecibida(idf)
                        FuncionesDinamicas.AbrirApEnPestaña(uc, Me.OtrosParametros)
                    Else

                        Dim ff As movimientoscaja = CType(Me.gcMovimientosCaja.CurrentItem, movimientoscaja)
                        Dim idf As Integer = ff.idMovimiento
                        Dim uc As New ucMovimientoCaja(idf)
                        FuncionesDinamicas.AbrirApEnPestaña(uc, Me.OtrosParametros)
                    End If

                Case "codigohp"
                    Dim ff As talones = CType(Me.gcTalones.CurrentItem, talones)
                    Dim idf As Integer = ff.idTalon
                    Dim uc As New ucTalon(idf)
                    FuncionesDinamicas.AbrirApEnPestaña(uc, Me.OtrosParametros)
                Case "idconciliacion"
                    Dim f As apuntes = CType(Me.gcApuntes.CurrentItem, apuntes)
                    ' Only lines that belong to a bank reconciliation open one.
                    If f.idConciliacion IsNot Nothing Then
                        Dim idf As Integer = f.idConciliacion
                        Dim uc As New ucConciliacionBancaria(idf)
                        FuncionesDinamicas.AbrirApEnPestaña(uc, Me.OtrosParametros)

                    End If
            End Select
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

#End Region

End Class
