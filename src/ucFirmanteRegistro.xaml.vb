' Hosts the editing form for a signer record inside the ApCabLin framework, which calls into it
' through the IApCabLin members. ObtieneContexto creates the COASVD context kept in bd, which
' every later query uses, so it has to run before the data and auxiliary-source methods.
' ObtieneDataContext loads or creates the signer, fills the person list, seeds a default date
' range and fills the grid of outgoing registry entries the signer validated. The two date editors
' re-run that grid query once loading has finished. Clicking a grid link either shows an entry's
' document or opens the entry in its own form.
Imports System.ComponentModel
Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Bars
Imports ComunSOLDEREL
Imports ComunSolderel.Documentos
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors

Public Class ucFirmanteRegistro
    Implements tsWPF.IApCabLin
    ''' <summary>
    ''' Assigned only by ObtieneContexto; every query in this form goes through it.
    ''' </summary>
    Dim bd As COASVDEntities

    Private WithEvents apCL As ApCabLin

    ''' <summary>
    ''' Stays False until the first load finishes, so the date editors' change handlers do not query
    ''' while ObtieneDataContext is still setting default dates.
    ''' </summary>
    Dim DataContextEstablecido As Boolean

#Region "IApCabLin"
    'Parámetro a devolver para apertura de ventanas de detalle
    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Firmante"
        End Get
    End Property
    'Establece cual es el CampoIndice que utiliza el formulario
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idFirmante"
        End Get
    End Property
    'Establece cual es la tabla que se va a bloquear genéricamente
    'Antiguamente gestionado en el TableView
    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "FirmantesRegistro"
        End Get
    End Property
    'Establece los orígenes de datos auxiliares al formulario
    Public Sub EstableceOrigenDatosAuxiliares(Optional Background As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        Dim c As FirmantesRegistro = apCL.DataContext
        ' Email account choices are reloaded from the database, sorted by Codigo.
        cbCuentaCorreo.ItemsSource = (From x In bd.cuentascorreo Order By x.Codigo).ToList

    End Sub
    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        Me.apCL = ApCabLin
    End Sub
    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function
    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional Background As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim ds As FirmantesRegistro = Nothing
        Try
            ' No key value means a new signer, created with idFirmante 0 and not attached to the
            ' context here.
            If ValorCampoIndice Is Nothing Then
                ds = New FirmantesRegistro
                ds.idFirmante = 0
            Else
                Dim idFirmante As Integer = ValorCampoIndice
                ' First throws if no signer has this id; the Catch below then shows the error and
                ' returns Nothing.
                ds = (From r In bd.FirmantesRegistro Where r.idFirmante = idFirmante).First

            End If

            ' Only persons without a leaving date are offered, plus the person already assigned,
            ' so a record whose person has since left still shows its value.
            Dim pp As List(Of Personas) = (From x In bd.Personas
                       Where x.FechaBaja Is Nothing OrElse x.idPersona = ds.idPersona
                       ).ToList

            cbPersona.ItemsSource = pp

            ' Defaults the range to the last 30 days only when the editors are empty, so a range
            ' chosen earlier is kept between loads.
            If deFechaInicioSalida.EditValue Is Nothing Then deFechaInicioSalida.EditValue = Date.Now.AddDays(-30)
            If deFechaFinalSalida.EditValue Is Nothing Then deFechaFinalSalida.EditValue = Date.Now

            ObtieneRegistrosSalida(ds)

            DataContextEstablecido = True
            Return (ds)
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Error en EstableceDataContext")
            Return ds
        End Try

    End Function

    ''' <summary>
    ''' Lists the outgoing registry entries on which this signer appears as a validator, limited to
    ''' whole days of the chosen range and sorted by creation date; it also sets the form's
    ''' DataContext to the signer.
    ''' </summary>
    Private Sub ObtieneRegistrosSalida(reg As FirmantesRegistro)
        Dim registros = (From x In bd.ValidadoresRegistroSalida Where x.idFirmante = reg.idFirmante).Select(Function(x) x.RegistroSalida).OrderBy(Function(x) x.FechaCreacion)
        If deFechaInicioSalida.EditValue IsNot Nothing Then
            Dim Fecha As Date = deFechaInicioSalida.EditValue
            ' The start is cut to midnight so the first day counts in full.
            Fecha = New Date(Fecha.Year, Fecha.Month, Fecha.Day, 0, 0, 0)
            registros = (From x In registros Where x.FechaCreacion >= Fecha).OrderBy(Function(x) x.FechaCreacion)
        End If
        If deFechaFinalSalida.EditValue IsNot Nothing Then
            Dim Fecha As Date = deFechaFinalSalida.EditValue
            ' The end bound is the exclusive midnight of the following day: an end value of day D
            ' at 14:30 becomes day D+1 at 00:00, so every entry created on day D is included.
            Fecha = New Date(Fecha.Year, Fecha.Month, Fecha.Day, 0, 0, 0).AddDays(1)
            registros = (From x In registros Where x.FechaCreacion < Fecha).OrderBy(Function(x) x.FechaCreacion)
        End If

        DataContext = reg

        ' Users without permission for confidential items never see entries marked Confidencial.
        If Not Utilidades.PermisoConfidenciales Then
            registros = (From x In registros Where x.Confidencial = False)
        End If
        ' ToList runs the composed query against the database at this point.
        gcRegistrosSalida.ItemsSource = registros.ToList
    End Sub

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim c As FirmantesRegistro = apCL.DataContext
        ' A new signer shows 0 as the tab title.
        Return c.idFirmante.ToString
    End Function
    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        ' Deletion is turned off after the stored permissions for AP.ADMINISTRATIVOS are read, so
        ' signers can never be deleted from this form.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucFirmanteRegistro.xaml.vb")
        p.Eliminar = False
        Return p
    End Function
    Private Sub apCL_AntesEliminar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar

    End Sub
    Private Sub apCL_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesGuardar

    End Sub
    Private Sub apCL_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        ' Reacts to link clicks on cells; only the registry grid is handled, matched by
        ' lower-cased control and field names.
        Select Case DirectCast(Celda.View.DataControl, System.Windows.FrameworkElement).Name.ToLower
            Case "gcregistrossalida"
                Select Case Celda.Column.FieldName.ToLower
                    Case "verdocumento"
                        ' The verdocumento column shows the entry's document directly, using this
                        ' form's context.
                        Dim r As RegistroSalida = gcRegistrosSalida.CurrentItem
                        ucRegistroSalida.VisualizaDocumento(bd, r)
                    Case Else
                        Dim reg As RegistroSalida = gcRegistrosSalida.CurrentItem
                        ' Any other column opens the entry in its own ucRegistroSalida form,
                        ' reusing this form's configuration and connection from apCL and expecting
                        ' the host window to be a dxwInicio.
                        Dim uc As New ucRegistroSalida
                        Dim dxt As dxwInicio = Window.GetWindow(Me)
                        Comun.AbrirUcCL(uc, dxt.grupodoc, Nothing, apCL.dcfg, apCL.dcn, Nothing, apCL.dsc, apCL.OtrosParametros, reg.idRegistroSalida, True)

                End Select
        End Select
    End Sub

    Private Sub ucEntidad_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Try
            ' The late-bound lookup of the sender's parent properties throws for controls without
            ' them; that case is reported and the edit is marked invalid.
            Dim pts As PropiedadesTS = sender.parent.propiedadests
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            e.IsValid = False
        End Try

    End Sub

    Private Sub deFechaFinalSalida_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles deFechaFinalSalida.EditValueChanged
        ' Before the first load, changes come from ObtieneDataContext seeding the defaults and are
        ' ignored; afterwards the grid is refreshed for the current signer.
        If DataContextEstablecido Then
            Dim reg As FirmantesRegistro = DataContext
            ObtieneRegistrosSalida(reg)
        End If
    End Sub

    Private Sub deFechaInicioSalida_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles deFechaInicioSalida.EditValueChanged
        ' Follows the same rule as the end-date handler.
        If DataContextEstablecido Then
            Dim reg As FirmantesRegistro = DataContext
            ObtieneRegistrosSalida(reg)
        End If
    End Sub

    Private Sub apCL_Cargado() Handles apCL.Cargado

    End Sub
#End Region

End Class
