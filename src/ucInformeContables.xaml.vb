' A WPF editor for one accounting-report record (informescontables), built on the tsUserControl
' lifecycle. ObtieneBD creates the Entity Framework context in bd. EstableceDCPrincipal then loads
' the record, or creates a blank one, and binds its cells grid. Choosing a cell shows that cell's
' accounts in a second grid, where account numbers are checked for length at both cell and row
' level. An .xlsx template can be attached to the record and later opened. CampoInforme supplies
' the fixed field codes listed in the cbCampos combo.
Imports DevExpress.Mvvm.Native
Imports DevExpress.Spreadsheet
Imports DevExpress.Utils.Extensions
Imports DevExpress.Xpf.Core.Command
Imports DevExpress.Xpf.Grid
Imports System.Data.Objects.SqlClient.SqlFunctions
Imports System.Data.Objects
Imports Microsoft.Win32
Imports System.IO
Imports tsWPF.Comun
Imports tsWPF
Imports System.Linq.Dynamic
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid.Themes
Imports DevExpress.Xpf.Core

Public Class ucInformeContables
    Inherits tsUserControl

    ''' <summary>
    ''' Context is assigned only in ObtieneBD, yet EstableceDCPrincipal, ObtienePermisos and the
    ''' attachment picker all query it, so ObtieneBD has to run before them.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities
    ''' <summary>
    ''' Id of the record being edited; Nothing means a new record. It is set by the constructor and
    ''' cleared whenever a new record is forced.
    ''' </summary>
    Friend _idInforme As Integer?

    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucInformesContables)
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim resul As tsWPF.Comun.EstadosAplicacion
        Dim pDC As bdCOASVD.informescontables
        ' FuerzaNuevo wins over a stored id, and clearing _idInforme makes later calls treat the
        ' control as new too.
        If FuerzaNuevo OrElse Not _idInforme.HasValue Then
            pDC = New bdCOASVD.informescontables()
            Me.DataContext = (pDC)
            _idInforme = Nothing
            resul = EstadosAplicacion.Nuevo
        Else
            ' First throws if no row has this id, so the id must exist in the database.
            pDC = (From x As bdCOASVD.informescontables In bd.informescontables Where x.idInforme = _idInforme).First
            resul = EstadosAplicacion.Modificar
        End If

        Me.DataContext = pDC
        ' Binds the cell grid to the record's cell collection; gcCeldas_CurrentItemChanged then
        ' feeds the accounts grid from the current cell.
        gcCeldas.ItemsSource = pDC.celdasinformescontables
        Return resul

    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "informescontables"
        End Get
    End Property

    ''' <summary>
    ''' Key for the open record, for example idInforme 7 gives "informescontables.7", with a fixed
    ''' key for new records.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.Nuevo Then
                Return "informescontables.Nuevo"
            Else
                Dim dc As bdCOASVD.informescontables = Me.DataContext
                Return "informescontables." & dc.idInforme.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Informe Contable"
        End Get
    End Property

    Public Sub New(Optional ByVal idInforme As Nullable(Of Integer) = Nothing)
        InitializeComponent()
        _idInforme = idInforme
    End Sub

    Public Overrides Sub EstableceTitulo()
        ' With no docpanel the control sits in a dxwGenerica window, so the window title is set
        ' instead of a panel caption.
        If docpanel Is Nothing Then
            Dim win As dxwGenerica = Window.GetWindow(Me)
            win.Title = "Agregar nuevo informe"
        Else
            If Estado = EstadosAplicacion.Modificar Then
                Dim pci As bdCOASVD.informescontables = Me.DataContext
                ' For Descripcion "Balance" the caption becomes "Informe Balance" and the tag
                ' "Informe.Balance".
                docpanel.Caption = "Informe " & pci.Descripcion
                Me.docpanel.Tag = "Informe." & pci.Descripcion
            Else
                docpanel.Caption = "Informe Nuevo"
                Me.docpanel.Tag = "Informe.Nuevo"
            End If
        End If
    End Sub

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p As Permisos
        p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.CONTABILIDAD", bdCOASVD.Utilidades.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Contabilidad\ucInformeContables.xaml.vb")
        ' Deleting is turned off here whatever the stored permissions grant.
        p.Eliminar = False
        Return p
    End Function

    Private Sub ap_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Dim p As PropiedadesTS = sender.parent.propiedadests
        If Not p Is Nothing Then
            Dim pDC As bdCOASVD.informescontables = DataContext
        End If
    End Sub


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' The action list stays empty, so cbAcciones gets no entries and no default action is
        ' selected below.
        Dim pAcciones As New List(Of Accion)
        cbCampos.ItemsSource = CampoInforme.ObtieneCamposInformes()
        ContenedorAplicacion.cbAcciones.ItemsSource = pAcciones

        If pAcciones.Count > 0 Then
            ContenedorAplicacion.beAcciones.EditValue = pAcciones.First.idAccion
        End If

    End Sub

    Private Sub ap_Enlazar(ByVal Celda As EditGridCellData, ByVal Defecto As Boolean) Handles Me.Enlazar
        Dim Column As String = Celda.Column.FieldName.ToLower
    End Sub

    Private Sub ap_DespuesGuardar(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles Me.DespuesGuardar
    End Sub

    Private Sub ap_EjecutarAccion(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
    End Sub


    ''' <summary>
    ''' Makes a spreadsheet range bold, fills it light cyan and gives it dash-dot borders;
    ''' Begin/EndUpdateFormatting apply all these changes as one update.
    ''' </summary>
    Private Sub EstableceEstiloGrupo(ByVal rg As CellRange)
        Dim f As Formatting = rg.BeginUpdateFormatting()
        f.Font.Bold = True
        f.Fill.BackgroundColor = System.Drawing.Color.LightCyan
        f.Borders.BottomBorder.LineStyle = BorderLineStyle.DashDot
        f.Borders.TopBorder.LineStyle = BorderLineStyle.DashDot
        f.Borders.LeftBorder.LineStyle = BorderLineStyle.DashDot
        f.Borders.RightBorder.LineStyle = BorderLineStyle.DashDot
        rg.EndUpdateFormatting(f)
    End Sub

    ''' <summary>
    ''' Reads the chosen .xlsx into the record's Ficheros entity. It reuses an existing entity, so
    ''' picking again replaces the stored bytes and name.
    ''' </summary>
    Private Sub RutaDocumentoAdjunto_DefaultButtonClick(sender As Object, e As RoutedEventArgs) Handles RutaDocumentoAdjunto.DefaultButtonClick
        Dim pagDC As bdCOASVD.informescontables = Me.DataContext
        Dim OpenFileDialog As New OpenFileDialog
        OpenFileDialog.CheckPathExists = True
        OpenFileDialog.Filter = "Documento .xlsx|*.xlsx"
        Dim ret As Boolean? = OpenFileDialog.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and this is True only when the user confirmed a
        ' file.
        If ret = True Then
            Dim pDoc As bdCOASVD.Ficheros
            If pagDC.Ficheros Is Nothing Then
                pDoc = New bdCOASVD.Ficheros
                pagDC.Ficheros = pDoc
            Else
                pDoc = pagDC.Ficheros
            End If
            pDoc.NombreFichero = Path.GetFileName(OpenFileDialog.FileName)
            pDoc.Fichero = File.ReadAllBytes(OpenFileDialog.FileName)
            pDoc.FechaCreacion = Now
            ' Marks the file as a template by looking up the TIPFIC.PLANTILLA enumeration; First
            ' throws if that row is absent.
            pDoc.idTipo = (From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = "TIPFIC.PLANTILLA").First.idEnumeracion
            RutaDocumentoAdjunto.Text = Path.GetFileName(OpenFileDialog.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Writes the stored bytes under their original file name in a directory from
    ''' ObtieneDirectorioAleatorio, then opens the file with the program the shell associates with
    ''' it.
    ''' </summary>
    Private Sub BiVerFichero_Click(sender As Object, e As RoutedEventArgs)
        Dim pDCP As bdCOASVD.informescontables = Me.DataContext
        If Not pDCP.Ficheros Is Nothing AndAlso Not pDCP.Ficheros.Fichero Is Nothing Then
            Dim Fichero As String = tsl5.Utilidades.ObtieneDirectorioAleatorio & "\" & pDCP.Ficheros.NombreFichero
            File.WriteAllBytes(Fichero, pDCP.Ficheros.Fichero)
            Process.Start(Fichero)
        Else
            DXMessageBox.Show("No se ha asignado ningún documento externo", "Atención")
        End If
    End Sub

    ''' <summary>
    ''' Keeps the accounts grid in step with the selected cell and empties it when no cell is
    ''' current.
    ''' </summary>
    Private Sub gcCeldas_CurrentItemChanged(sender As Object, e As CurrentItemChangedEventArgs) Handles gcCeldas.CurrentItemChanged
        Dim pDCP As bdCOASVD.celdasinformescontables = gcCeldas.CurrentItem
        If Not pDCP Is Nothing Then
            gcCuentasCeldas.ItemsSource = pDCP.cuentasceldasinformescontables
        Else
            gcCuentasCeldas.ItemsSource = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Row rule: a Nothing NumeroCuenta counts as empty, and only lengths 1 to 4 or exactly 8 pass.
    ''' For example "4300" passes, "43000" fails at length 5 and "43000001" passes. Failures are
    ''' collected under the key "CuentasCeldas" and handed to AgregaErroresTSGC.
    ''' </summary>
    Private Sub tvCuentasCeldas_ValidateRow(sender As Object, e As GridRowValidationEventArgs) Handles tvCuentasCeldas.ValidateRow
        Dim ht As New Hashtable
        Dim pCCell As bdCOASVD.cuentasceldasinformescontables = e.Row
        Dim numcta As String = If(pCCell.NumeroCuenta, "")
        If numcta.Length = 0 OrElse (numcta.Length > 4 And numcta.Length < 8) OrElse numcta.Length > 8 Then
            ht.Add("CuentasCeldas", "El numero de cuenta tiene que tener longitud de 1,2,3,4 u 8 caratéres")
            e.IsValid = False
        End If

        If ht.Count > 0 Then
            If ht.Count > 0 Then
                AgregaErroresTSGC(gcCuentasCeldas, ht, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same length rule while a NumeroCuenta cell is being edited, so the message
    ''' appears before the row is committed.
    ''' </summary>
    Private Sub tvCuentasCeldas_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles tvCuentasCeldas.ValidateCell
        If e.Cell.Property = "NumeroCuenta" Then
            Dim numcta As String = e.Value
            If numcta.Length = 0 OrElse (numcta.Length > 4 And numcta.Length < 8) OrElse numcta.Length > 8 Then
                e.ErrorContent = "El numero de cuenta tiene que tener longitud de 1,2,3,4 u 8 caratéres"
                e.IsValid = False
            End If
        End If
    End Sub

End Class

''' <summary>
''' A pair of field code and display text used to fill the report field combo.
''' </summary>
Public Class CampoInforme

    Public Sub New()

    End Sub

    Public Property Campo As String
    Public Property Descripcion As String


    ''' <summary>
    ''' Builds a new list on each call with six fixed codes: the account balance for the current and
    ''' previous year, their before-closing variants, and the current and previous year values.
    ''' </summary>
    Public Shared Function ObtieneCamposInformes() As List(Of CampoInforme)
        Dim res As New List(Of CampoInforme)

        res.Add(New CampoInforme With {.Campo = "TOTALSALDO", .Descripcion = "TOTAL SALDO CUENTA"})
        res.Add(New CampoInforme With {.Campo = "TOTALSALDOEJANT", .Descripcion = "TOTAL SALDO CUENTA EJERCICIO ANTERIOR"})

        res.Add(New CampoInforme With {.Campo = "TOTALSALDOAC", .Descripcion = "TOTAL SALDO CUENTA (ANTES DE CIERRE)"})
        res.Add(New CampoInforme With {.Campo = "TOTALSALDOACEJANT", .Descripcion = "TOTAL SALDO CUENTA EJERCICIO ANTERIOR (ANTES DE CIERRE)"})


        res.Add(New CampoInforme With {.Campo = "EJERCICIO", .Descripcion = "EJERCICIO ACTUAL"})
        res.Add(New CampoInforme With {.Campo = "EJERCICIOANT", .Descripcion = "EJERCICIO ANTERIOR"})

        Return res
    End Function

End Class
