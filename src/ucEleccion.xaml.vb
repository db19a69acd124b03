' Edits one election record and runs its postal-vote workflow: building the list of members
' entitled to vote, importing signed PDF requests for a postal vote, recording returned envelopes
' and printing receipts and envelope labels. The base control calls ObtieneBD to create the shared
' context bd, then EstableceDCPrincipal to load or create the election into ra and the
' DataContext, and both grids are filled from that context. Every handler afterwards reads the
' election back from DataContext and persists through bd or Guardar. Imported PDFs flow through
' GeneraSolicitudesvotosporcorreo, which hashes the file, asks the shared CompruebaFirmaPDF to
' judge its signatures, turns the outcome into an integer Estado on a request row and links that
' row to the member's participant record. Requests left at Estado 2 wait for an operator, who
' settles them from the participant grid's context menu as 3 or 10.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.Entity
Imports System.IO
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports tsWPF
Imports tsl5.Extensiones
''' <summary>
''' Fills in the overridable hooks of tsUserControl (Cargado, EstableceDCPrincipal, ObtieneBD,
''' ObtienePermisos, EstableceTitulo) and handles its events (EjecutarAccion, ImprimirPlantilla,
''' DespuesGuardar, Enlazar, TeclaFuncionPulsada).
''' </summary>
Public Class ucEleccion
    Inherits tsUserControl
    ''' <summary>
    ''' Context created by ObtieneBD and Nothing before it runs. All grids, dialogs and saves in
    ''' this class share it, so an entity edited in one handler is the same tracked instance the
    ''' other handlers see.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Key of the election to edit; Nothing means a new one. EstableceDCPrincipal reads it and
    ''' clears it when forced to create, and uc_DespuesGuardar fills it after a save so later
    ''' reloads edit the saved row.
    ''' </summary>
    Private _idEleccion As Integer?
    ''' <summary>
    ''' The election bound as DataContext. EstableceCIFSolicitud and EstableceTitulo read it
    ''' directly while the other handlers cast DataContext; after EstableceDCPrincipal both refer to
    ''' the same object.
    ''' </summary>
    Private ra As elecciones
    ''' <summary>
    ''' One line of the pending-invoice list parsed in IncorporarColegiadosConDerechoAVoto; only NIF
    ''' is read when deciding exclusion.
    ''' </summary>
    Private Class FACTURASPENDIENTES
        Property NumeroFactura As String
        Property NIF As String
    End Class
#Region "Control"
    ''' <summary>
    ''' The key is only stored here; nothing is loaded until EstableceDCPrincipal runs.
    ''' </summary>
    Public Sub New(Optional ByVal idEleccion As Integer? = Nothing)

        MyBase.New()

        _idEleccion = idEleccion

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        ' Registers the search control type and the grid used for selection with the base, then
        ' appends the operator commands to the grids' existing context menus. The first four act
        ' on the focused participant in gcColegiados, the last on the focused request in
        ' gcSolicitudes.
        Tipo_ucControlBusqueda = GetType(ucElecciones)
        GridSeleccion = gcColegiados
        Dim mByRazonSoc As New MenuItem
        mByRazonSoc.Header = "Solicita Voto por Correo Presencialmente"
        AddHandler mByRazonSoc.Click, AddressOf SolicitaVotoPorCorreoPresencial
        ' Items are appended, so each run of Cargado adds the commands again.
        gcColegiados.ContextMenu.Items.Add(mByRazonSoc)

        Dim mByNumCol As New MenuItem
        mByNumCol.Header = "Marca Solicitud de Voto Electrónica Como INCORRECTA"
        AddHandler mByNumCol.Click, AddressOf MarcaSolicitudComoIncorrecta
        gcColegiados.ContextMenu.Items.Add(mByNumCol)

        Dim mByNIF As New MenuItem
        mByNIF.Header = "Marca Solicitud de Voto Electrónica Como CORRECTA ENVIO A DOMICILIO"
        AddHandler mByNIF.Click, AddressOf MarcaSolicitudComoCorrecta
        gcColegiados.ContextMenu.Items.Add(mByNIF)

        Dim mByNIFPres As New MenuItem
        mByNIFPres.Header = "Marca Solicitud de Voto Electrónica Como CORRECTA RECOGIDA PRESENCIAL"
        AddHandler mByNIFPres.Click, AddressOf MarcaSolicitudComoCorrectaRecogidaPresencial
        gcColegiados.ContextMenu.Items.Add(mByNIFPres)

        Dim mCiFSol As New MenuItem
        mCiFSol.Header = "Establece CIF Del Colegiado (En solicitud no detectada)"
        AddHandler mCiFSol.Click, AddressOf EstableceCIFSolicitud
        gcSolicitudes.ContextMenu.Items.Add(mCiFSol)

    End Sub

    ''' <summary>
    ''' Ties a request row that the import could not match to a member chosen by hand. The member
    ''' must be a participant of this election, otherwise the no-right-to-vote message, and must
    ''' have no electronic request or only an in-person one. The focused request is set to Estado 2
    ''' with the member's NIF as signer, which is exactly what MarcaSolicitudComoCorrecta and
    ''' MarcaSolicitudComoIncorrecta search for, so the operator then settles it from the
    ''' participant grid.
    ''' </summary>
    Private Sub EstableceCIFSolicitud(sender As Object, e As RoutedEventArgs)
        Dim dxw As New dxwColegiados(bd)
        If dxw.ShowDialog Then
            Dim p = ra.participanteselecciones.FirstOrDefault(Function(x) x.idColegiado = dxw.idColegiado)
            If p IsNot Nothing Then
                If p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SinSolicitud OrElse p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitadaVotoCorreoPresencial Then
                    ' The row taken is whichever request is focused in gcSolicitudes when the
                    ' member dialog closes.
                    Dim s As solicitudesvotosporcorreo = gcSolicitudes.CurrentItem
                    Dim cif As String = p.Colegiados.NIF
                    s.Estado = 2
                    s.CIFFirmantePDF = cif
                    ' The forced-verification flag is set on every manual decision in this class;
                    ' the request date is filled only when empty, so an earlier date survives.
                    p.VerificacionDigitalForzada = True
                    If Not p.FechaSolicitudVotoPorCorreo.HasValue Then p.FechaSolicitudVotoPorCorreo = Now
                    p.idSolicitudElectronica = s.idSolicitud
                    p.RefrescaExtensiones()
                    gcSolicitudes.RefreshRow(tvSolicitudes.FocusedRowHandle)
                    Guardar(Nothing, Nothing, True, True, 0)
                Else
                    DXMessageBox.Show("El estado de la solicitud del colegiado debe estar como 'SIN SOLICITUD ELECTRÓNICA'", "Atención")
                End If
            Else
                DXMessageBox.Show("El colegiado seleccionado no tiene derecho a voto", "Atención")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records an in-person request for a postal vote for the focused participant. It is refused
    ''' when the participant already has a correct signed request or a digital one; any other state,
    ''' including a pending or rejected electronic request, is overwritten. Action 2 and F9 call it
    ''' with Nothing arguments, which the method does not read.
    ''' </summary>
    Private Sub SolicitaVotoPorCorreoPresencial(sender As Object, e As RoutedEventArgs)
        Dim p As participanteselecciones = gcColegiados.CurrentItem
        If p IsNot Nothing Then
            If Not (p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta Or p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitadaVotoDigital) Then
                Dim dxw As New dxwSolicitudVotoPorCorreoPresencial(p.Colegiados)
                If dxw.ShowDialog Then
                    p.FechaSolicitudVotoPorCorreo = Now
                    p.SolicitudVotoPresencial = True
                    p.SolicitaRecogidaDocumentacionPresencial = dxw.RecogidaPresencial
                    ' The link to any earlier electronic request is cleared and the change saved
                    ' at once with bd.SaveChanges rather than Guardar. Because
                    ' SolicitudVotoPresencial is now set, a PDF imported later for this member is
                    ' filed as a duplicate with Estado 12.
                    p.idSolicitudElectronica = Nothing
                    bd.SaveChanges()
                End If
            Else
                DXMessageBox.Show("Ya solicitó el voto por correo", "Error")
            End If
        Else
            DXMessageBox.Show("Seleccione primero un colegiado", "Atención")
        End If
    End Sub

    ''' <summary>
    ''' Rejects the member's newest electronic request still waiting for manual validation (Estado
    ''' 2) and stores the operator's reason on it with Estado 10, the same code the import uses for
    ''' rejected requests.
    ''' </summary>
    Private Sub MarcaSolicitudComoIncorrecta(sender As Object, e As RoutedEventArgs)
        Try
            If gcColegiados.CurrentItem Is Nothing Then
                DXMessageBox.Show("Seleccione Primero un Colegiado", "Atención")
                Exit Sub
            End If
            Dim p As participanteselecciones = gcColegiados.CurrentItem
            If p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente Then
                Dim strNIF As String = p.Colegiados.NIF
                ' The request may carry the NIF with or without leading zeros, so a nine-character
                ' zero-padded form is tried too, for example "1234567X" also matches "01234567X".
                ' Among this election's Estado 2 requests signed with either form, the one with
                ' the highest idSolicitud is taken.
                Dim strNIF2 As String = strNIF.PadLeft(9, "0")
                Dim ultima As solicitudesvotosporcorreo = p.elecciones.solicitudesvotosporcorreo.Where(Function(x) (x.CIFFirmantePDF = strNIF Or x.CIFFirmantePDF = strNIF2) And x.Estado = 2).OrderByDescending(Function(x) x.idSolicitud).FirstOrDefault
                ' The dialog is seeded with the messages the import stored on that request, so the
                ' operator sees why it was left pending.
                Dim dxw As New dxwMarcaSolicitudComoIncorrecta(ultima.Mensajes)

                If dxw.ShowDialog Then
                    ultima.Estado = 10
                    ' The reason typed by the operator replaces the messages written by the
                    ' import.
                    ultima.Mensajes = dxw._Motivo
                    p.VerificacionDigitalForzada = True
                    p.RefrescaExtensiones()
                    Guardar(Nothing, Nothing, True, True, 0)
                End If
            Else
                DXMessageBox.Show("El colegiado no está pendiente de validación manual", "Atención")
            End If
        Catch ex As Exception
            ' Exceptions are logged through Comun.ErrorNoControladoAp and shown instead of
            ' reaching the menu.
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Accepts the member's newest Estado 2 request as valid (Estado 3) after a yes/no
    ''' confirmation. SolicitaRecogidaDocumentacionPresencial is not touched here, unlike in
    ''' MarcaSolicitudComoCorrectaRecogidaPresencial.
    ''' </summary>
    Private Sub MarcaSolicitudComoCorrecta(sender As Object, e As RoutedEventArgs)
        Try

            If gcColegiados.CurrentItem Is Nothing Then
                DXMessageBox.Show("Seleccione Primero un Colegiado", "Atención")
                Exit Sub
            End If
            Dim p As participanteselecciones = gcColegiados.CurrentItem
            If p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente Then
                If DXMessageBox.Show("¿Está seguro de querer marcar la solicitud de voto por correo de " & p.Colegiados.RazonSocial & " como CORRECTA?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    Dim strNIF As String = p.Colegiados.NIF
                    Dim strNIF2 As String = strNIF.PadLeft(9, "0")
                    ' First, not FirstOrDefault: when no matching Estado 2 request exists, the
                    ' exception goes to the Catch below and is shown.
                    Dim ultima As solicitudesvotosporcorreo = p.elecciones.solicitudesvotosporcorreo.Where(Function(x) (x.CIFFirmantePDF = strNIF Or x.CIFFirmantePDF = strNIF2) And x.Estado = 2).OrderByDescending(Function(x) x.idSolicitud).First
                    ultima.Estado = 3
                    p.VerificacionDigitalForzada = True
                    p.RefrescaExtensiones()
                    Guardar(Nothing, Nothing, True, True, 0)
                End If
            Else
                DXMessageBox.Show("El colegiado no está pendiente de validación manual", "Atención")
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup and acceptance as MarcaSolicitudComoCorrecta, but also marks the member for
    ''' in-person collection, which moves them from the postal lists (RellenarExcelMRW, templates 2
    ''' and 4) to the pickup ones (templates 3 and 5).
    ''' </summary>
    Private Sub MarcaSolicitudComoCorrectaRecogidaPresencial(sender As Object, e As RoutedEventArgs)
        Try

            If gcColegiados.CurrentItem Is Nothing Then
                DXMessageBox.Show("Seleccione Primero un Colegiado", "Atención")
                Exit Sub
            End If
            Dim p As participanteselecciones = gcColegiados.CurrentItem
            If p.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente Then
                If DXMessageBox.Show("¿Está seguro de querer marcar la solicitud de voto por correo de " & p.Colegiados.RazonSocial & " como CORRECTA?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    Dim strNIF As String = p.Colegiados.NIF
                    Dim strNIF2 As String = strNIF.PadLeft(9, "0")
                    Dim ultima As solicitudesvotosporcorreo = p.elecciones.solicitudesvotosporcorreo.Where(Function(x) (x.CIFFirmantePDF = strNIF Or x.CIFFirmantePDF = strNIF2) And x.Estado = 2).OrderByDescending(Function(x) x.idSolicitud).First
                    ultima.Estado = 3
                    p.VerificacionDigitalForzada = True
                    p.SolicitaRecogidaDocumentacionPresencial = True
                    p.RefrescaExtensiones()
                    Guardar(Nothing, Nothing, True, True, 0)
                End If
            Else
                DXMessageBox.Show("El colegiado no está pendiente de validación manual", "Atención")
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new election when FuerzaNuevo is set or no key is stored, otherwise loads the
    ''' stored key with First, which throws if the row no longer exists. The result tells the caller
    ''' whether the control is inserting or editing.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Dim ea As tsWPF.Comun.EstadosAplicacion
        If FuerzaNuevo OrElse Not _idEleccion.HasValue Then
            ra = New elecciones
            Me.DataContext = ra
            ra.CorreoCopiaOculta = ""
            ' The key is cleared so that, until uc_DespuesGuardar runs after a save, reloading
            ' keeps treating the record as new.
            _idEleccion = Nothing
            ea = tsWPF.Comun.EstadosAplicacion.Insertando
        Else
            ra = bd.elecciones.First(Function(x) x.idEleccion = _idEleccion)
            ea = tsWPF.Comun.EstadosAplicacion.Editando
        End If
        ' DataContext must be set before ObtieneColegiados, which reads the election from it
        ' rather than from ra.
        Me.DataContext = ra

        ObtieneColegiados()
        ' Requests are loaded into a materialised list ordered by idSolicitud, so rows added by
        ' the import appear only when IncorporarSolicitudesVotoPorCorreo reassigns ItemsSource.
        gcSolicitudes.ItemsSource = bd.solicitudesvotosporcorreo.Where(Function(x) x.idEleccion = ra.idEleccion).OrderBy(Function(x) x.idSolicitud).ToList
        Return ea
    End Function

    ''' <summary>
    ''' Fills the participant grid with this election's participants, eager-loading Colegiados,
    ''' whose fields the ordering and the handlers read, sorted by surname then first name. The
    ''' result is a List, and both envelope-reception methods cast ItemsSource back to List(Of
    ''' participanteselecciones), so it must stay one.
    ''' </summary>
    Private Sub ObtieneColegiados()
        Dim el As elecciones = Me.DataContext
        gcColegiados.ItemsSource = bd.participanteselecciones.Include(Function(x) x.Colegiados).Where(Function(x) x.idEleccion = el.idEleccion).OrderBy(Function(x) x.Colegiados.Apellidos).ThenBy(Function(x) x.Colegiados.Nombre).ToList
    End Sub

    ''' <summary>
    ''' Publishes the action and print lists to the host container and preselects the first entry of
    ''' each. The idAccion values must match the Select Case in ap_EjecutarAccion and the
    ''' idPlantilla values the one in ucEleccion_ImprimirPlantilla; renumbering one side alone runs
    ''' the wrong command.
    ''' </summary>
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim acciones As New List(Of Accion)
        acciones.Add(New Accion With {.idAccion = 0, .Descripcion = "INCORPORAR COLEGIADOS CON DERECHO A VOTO DESDE EXCEL"})
        acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "INCORPORAR COLEGIADOS CON DERECHO A VOTO"})
        ' The key hints in these descriptions must agree with uc_TeclaFuncionPulsada, which sends
        ' F9 to 2, F10 to 3 and F11 to 4.
        acciones.Add(New Accion With {.idAccion = 2, .Descripcion = "SOLICITAR VOTO POR CORREO PRESENCIAL COLEGIADO ACTUAL (F9)"})
        acciones.Add(New Accion With {.idAccion = 3, .Descripcion = "INCORPORAR SOLICITUDES FIRMADAS DE VOTO POR CORREO (F10)"})
        acciones.Add(New Accion With {.idAccion = 4, .Descripcion = "RECEPCIONAR SOBRE DE VOTO POR CORREO (F11)"})
        acciones.Add(New Accion With {.idAccion = 5, .Descripcion = "RECEPCION DE CONJUNTO DE SOBRES DE VOTO POR CORREO"})
        acciones.Add(New Accion With {.idAccion = 6, .Descripcion = "RELLENAR EXCEL MRW"})
        ContenedorAplicacion.cbAcciones.ItemsSource = acciones
        If acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = acciones.First.idAccion

        Dim plantillas As New List(Of Plantilla)
        plantillas.Add(New Plantilla With {.idPlantilla = 1, .Descripcion = "JUSTIFICANTE DE RECEPCIÓN DE VOTOS"})
        plantillas.Add(New Plantilla With {.idPlantilla = 2, .Descripcion = "SOBRES QR VOTO POR CORREO ENVÍO POSTAL"})
        plantillas.Add(New Plantilla With {.idPlantilla = 3, .Descripcion = "SOBRES QR VOTO POR CORREO RECOGIDA PRESENCIAL"})
        plantillas.Add(New Plantilla With {.idPlantilla = 4, .Descripcion = "RESGUARDO CON QR VOTO POR CORREO ENVÍO POSTAL"})
        plantillas.Add(New Plantilla With {.idPlantilla = 5, .Descripcion = "RESGUARDO CON QR VOTO POR CORREO RECOGIDA PRESENCIAL"})


        ContenedorAplicacion.cbPlantillaAImprimir.ItemsSource = plantillas
        If plantillas.Count > 0 Then ContenedorAplicacion.bePlantilla.EditValue = plantillas.First.idPlantilla

    End Sub

    ''' <summary>
    ''' Maps function keys to actions. WPF reports F10, and keys pressed with Alt, as Key.System
    ''' with the real key in SystemKey, so F10 is matched only there while F11 is accepted either
    ''' way. Each shortcut calls ValidaControlObjetoActual before running its action.
    ''' </summary>
    Private Sub uc_TeclaFuncionPulsada(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.TeclaFuncionPulsada
        Select Case e.Key
            Case Key.F9
                ValidaControlObjetoActual()
                ap_EjecutarAccion(Nothing, Nothing, 2)
            Case Key.F11
                ValidaControlObjetoActual()
                ap_EjecutarAccion(Nothing, Nothing, 4)
            Case Key.System
                Select Case e.SystemKey
                    Case Key.F10
                        ValidaControlObjetoActual()
                        ap_EjecutarAccion(Nothing, Nothing, 3)
                    Case Key.F11
                        ValidaControlObjetoActual()
                        ap_EjecutarAccion(Nothing, Nothing, 4)
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Dispatches an action id from the host's action list or from a shortcut; ids outside 0 to 6
    ''' do nothing. Sender and event arguments are not read, which lets the keyboard handler pass
    ''' Nothing.
    ''' </summary>
    Private Sub ap_EjecutarAccion(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal idAccion As Integer) Handles Me.EjecutarAccion
        Select Case idAccion
            Case 0
                IncorporarColegiadosConDerechoAVotoDesdeExcel()
            Case 1
                IncorporarColegiadosConDerechoAVoto()
            Case 2
                SolicitaVotoPorCorreoPresencial(Nothing, Nothing)
            Case 3
                IncorporarSolicitudesVotoPorCorreo()
            Case 4
                RecepcionarSobreVotoPorCorreo()
            Case 5
                RecepcionConjuntoSobresVotoPorCorreo()
            Case 6
                RellenarExcelMRW()
        End Select
    End Sub
    ''' <summary>
    ''' Builds a spreadsheet for postal delivery from a stored .xls template: one row per member
    ''' whose request is correct and who did not ask for in-person pickup. The template bytes are
    ''' fetched before the save dialog, so a missing template row throws even if the user would
    ''' cancel.
    ''' </summary>
    Private Sub RellenarExcelMRW()
        Dim doc As New DevExpress.Spreadsheet.Workbook
        Dim el As elecciones = Me.DataContext
        Dim bin() As Byte = bd.plantillas.First(Function(x) x.Codigo = "VPCMRV").Ficheros.Fichero
        Dim sfd As New Microsoft.Win32.SaveFileDialog
        sfd.FileName = "Excel MRV " & el.Descripcion & ".xls"
        sfd.Filter = "Archivo xls|*.xls"
        sfd.DefaultExt = ".xls"
        If sfd.ShowDialog Then
            DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            DXSplashScreen.SetState("Rellenando excel ...")
            ' The template is loaded only after the user picks a target file.
            doc.LoadDocument(bin, DevExpress.Spreadsheet.DocumentFormat.Xls)

            ' num is the sheet row, starting at 2 so row 1 of the template is left as it is: the
            ' first member fills A2:H2, the third A4:H4. Column H repeats RazonSocial from column
            ' B.
            Dim num As Integer = 2
            ' The participants are materialised with ToList before filtering, so the filter and
            ' the ordering by ApellidosNombreNumeroColegiado run in memory on the loaded entities.
            For Each p In el.participanteselecciones.ToList.Where(Function(x) x.SolicitudVotoPorCorreoCorrecta And Not x.SolicitaRecogidaDocumentacionPresencial).OrderBy(Function(x) x.Colegiados.ApellidosNombreNumeroColegiado)
                doc.Worksheets(0).Cells("A" + num.ToString).Value = p.Colegiados.NIF
                doc.Worksheets(0).Cells("B" + num.ToString).Value = p.Colegiados.RazonSocial
                doc.Worksheets(0).Cells("C" + num.ToString).Value = p.Colegiados.DomicilioCompleto
                doc.Worksheets(0).Cells("D" + num.ToString).Value = p.Colegiados.Poblacion
                doc.Worksheets(0).Cells("E" + num.ToString).Value = p.Colegiados.CodigoPostal
                doc.Worksheets(0).Cells("F" + num.ToString).Value = p.Colegiados.Provincia
                doc.Worksheets(0).Cells("G" + num.ToString).Value = p.Colegiados.Telefono2
                doc.Worksheets(0).Cells("H" + num.ToString).Value = p.Colegiados.RazonSocial
                num += 1
            Next

            ' If saving fails the splash is closed, the error logged and shown, and the file is
            ' not opened.
            Try
                doc.SaveDocument(sfd.FileName, DevExpress.Spreadsheet.DocumentFormat.Xls)
            Catch ex As Exception
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                Comun.ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
                Exit Sub
            End Try
            DXSplashScreen.Close()
            ' Opens the saved file with the program the system associates with .xls.
            Process.Start(sfd.FileName)
        End If
    End Sub
    ''' <summary>
    ''' Synchronises the election's participants with a spreadsheet of member numbers. Members in
    ''' the sheet but not yet participating are added and saved straight away; participants missing
    ''' from the sheet are listed and removed only if the operator confirms. A summary is queued as
    ''' an e-mail record and shown.
    ''' </summary>
    Private Sub IncorporarColegiadosConDerechoAVotoDesdeExcel()
        Try
            ' Pending edits go through Guardar before anything else; a True result ends the method
            ' here without reading any file.
            If Guardar(Nothing, Nothing, True, True, 0) Then
                Exit Sub
            End If
            Dim nExcluidos As Integer = 0
            Dim nAnyadidos As Integer = 0
            Dim el As elecciones = Me.DataContext
            Dim idTipoColegiado As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion
            Dim hoy As New DateTime(Now.Year, 1, 1)
            ' Current participants' members and all members are loaded from the same context, so
            ' the set differences below compare the same tracked entity instances.
            Dim elegColegiadosDesactualizados As List(Of Colegiados) = bd.participanteselecciones.Where(Function(x) x.idEleccion = el.idEleccion).Select(Function(x) x.Colegiados).ToList
            Dim todosColegiados As List(Of Colegiados) = bd.Colegiados.ToList
            Dim colegiadosExcel As New List(Of Colegiados)
            Dim libro As New DevExpress.Spreadsheet.Workbook
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.CheckPathExists = True
            ofd.Filter = "Ficheros Excel|*.xls;*.xlsx"
            If ofd.ShowDialog Then
                If Not DXSplashScreen.IsActive Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                End If
                DXSplashScreen.SetState("Obteniendo Colegiados con derecho a voto desde fichero excel, por favor espere ...")
                libro.LoadDocument(ofd.FileName)

                ' Reads column A of the first sheet from row 1 down to the first empty cell, so
                ' row 1 is data, not a header. Each value is trimmed and left-padded with zeros to
                ' six characters, so 1234 becomes "001234". First throws for a number with no
                ' member, which aborts the whole import through the Catch before anything is
                ' saved.
                Dim fila As Integer = 1
                Do
                    Dim numColegiado As String = libro.Worksheets(0).Cells("A" & fila.ToString).Value.ToString.Trim.PadLeft(6, "0"c)
                    colegiadosExcel.Add(todosColegiados.First(Function(x) x.NumeroColegiado = numColegiado))
                    fila += 1
                Loop While libro.Worksheets(0).Cells("A" & fila.ToString).Value.ToString <> ""

                ' Except compares entities by reference and returns distinct items, so a number
                ' listed twice yields one participant. colegiadosNuevos are in the sheet but not
                ' participating; separadosEliminados participate but are absent from the sheet.
                Dim colegiadosNuevos As List(Of Colegiados) = colegiadosExcel.Except(elegColegiadosDesactualizados).ToList
                Dim separadosEliminados As List(Of Colegiados) = elegColegiadosDesactualizados.Except(colegiadosExcel).ToList

                nAnyadidos = colegiadosNuevos.Count
                For Each p In colegiadosNuevos
                    Dim p2 As New participanteselecciones
                    p2.idColegiado = p.idColegiado
                    p2.Colegiados = p
                    el.participanteselecciones.Add(p2)
                Next
                ' Additions are committed before the removal prompt, so answering No keeps them.
                bd.SaveChanges()
                If separadosEliminados.Count > 0 Then
                    If DXSplashScreen.IsActive Then
                        DXSplashScreen.Close()
                    End If
                    Dim str As String = String.Join(vbCrLf, separadosEliminados.Select(Function(x) x.RazonSocial & " Nº Colegiado: " & x.NumeroColegiado).ToArray)
                    If DXMessageBox.Show("Atención los siguientes colegiados estaban en la lista y ya no aparecen ¿Desea eliminarlos de la lista de colegiados con derecho a voto?" & str, "Atención", System.Windows.MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                        DXSplashScreen.SetState("Eliminando Colegiados sin derecho a voto, por favor espere ...")
                        nExcluidos = separadosEliminados.Count
                        ' Deletion runs backwards over the list, reusing fila as the index. Each
                        ' participant row is fetched again by election and member and deleted with
                        ' DeleteObject; nExcluidos is set only when the operator answers Yes, so
                        ' the summary reports zero otherwise.
                        For fila = separadosEliminados.Count - 1 To 0 Step -1
                            Dim idColegiado As Integer = separadosEliminados(fila).idColegiado
                            Dim p As participanteselecciones = bd.participanteselecciones.First(Function(x) x.idEleccion = el.idEleccion And x.idColegiado = idColegiado)
                            bd.participanteselecciones.DeleteObject(p)
                        Next
                        bd.SaveChanges()
                    End If
                End If


                If DXSplashScreen.IsActive Then
                    DXSplashScreen.Close()
                End If
                ' The grid is reloaded and the participant count queried again, so the summary and
                ' the e-mail reflect both the additions and any deletions.
                ObtieneColegiados()

                Dim cont As Integer = bd.participanteselecciones.Where(Function(x) x.idEleccion = el.idEleccion).Count()
                Dim mensaje As String = "Se han incluido " & nAnyadidos.ToString & " colegiados nuevos. Se han excluido " & nExcluidos.ToString & " colegiados." & vbCrLf

                Dim em As cuentascorreo = bd.cuentascorreo.First(Function(x) x.Codigo = "JALBEREN")
                ' The e-mail is recorded with the mail account found by code, the total
                ' participant count in the subject and the added and removed figures in the body.
                Correos.CreaRegistroEmail(bd, em, "soporte@proveedor.example", "Incorporación de colegiados a elecciones. Total colegiados con derecho a voto: " & cont.ToString, mensaje, "", "responsable@colegio.example")

                DXMessageBox.Show("Se han incluido " & nAnyadidos.ToString & " colegiados nuevos. Se han excluido " & nExcluidos.ToString & " colegiados.", "Atención")
            End If
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    ''' <summary>
    ''' Synchronises participants with the members the database marks as entitled to vote, minus
    ''' those with too many pending invoices. Entitled means no leaving date, the residence province
    ''' fixed in the query, the member type with enumeration code TIPCOL.RE, and a definitive
    ''' registration date set and earlier than hoy. Additions, optional removals, the e-mail record
    ''' and the message follow the spreadsheet import.
    ''' </summary>
    Private Sub IncorporarColegiadosConDerechoAVoto()
        Try
            If Guardar(Nothing, Nothing, True, True, 0) Then
                Exit Sub
            End If
            Dim nExcluidos As Integer = 0
            Dim nAnyadidos As Integer = 0
            Dim nExcluidosPte As Integer = 0

            If Not DXSplashScreen.IsActive Then
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
            End If
            DXSplashScreen.SetState("Obteniendo Colegiados con derecho a voto, por favor espere ...")

            Dim el As elecciones = Me.DataContext
            Dim idTipoColegiado As Integer = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPCOL.RE").idEnumeracion
            ' hoy is 1 January of the current year, not today: a member whose definitive
            ' registration falls on or after that day is not entitled.
            Dim hoy As New DateTime(Now.Year, 1, 1)
            Dim elegColegiadosDesactualizados As List(Of Colegiados) = bd.participanteselecciones.Where(Function(x) x.idEleccion = el.idEleccion).Select(Function(x) x.Colegiados).ToList

            Dim todosColegiadosConDerechoAVoto As List(Of Colegiados) = bd.Colegiados.Where(Function(x) x.FechaBaja.HasValue = False And x.ProvinciaResidencia = "SEVILLA" And x.idTipoColegiado = idTipoColegiado And x.FechaAltaDefinitiva IsNot Nothing And x.FechaAltaDefinitiva.Value < hoy).OrderBy(Function(x) x.Apellidos).ThenBy(Function(x) x.Nombre).ToList
            ' The pending-invoice list arrives as text from COASVDEntities.EjemacHP. Line feeds
            ' are removed and the rest split on carriage returns, giving one "invoice number|NIF"
            ' line per pending invoice. An empty answer throws, aborting the whole synchronisation
            ' instead of treating every member as up to date.
            Dim rutaFichero As String = bdCOASVD.COASVDEntities.EjemacHP("!FACCUOPEN", "").Replace(vbLf, "")
            Dim facturasPendientes As New List(Of FACTURASPENDIENTES)

            If rutaFichero <> "" Then
                Dim lista() As String = rutaFichero.Split(vbCr)
                For Each p As String In lista
                    p = p.Replace(vbLf, "")
                    If p.Trim() <> "" Then
                        ' A non-blank line without a "|" makes s(1) throw and ends the method
                        ' through the Catch; fields after the second are ignored.
                        Dim s() As String = p.Split("|")
                        Dim numFactura As String = s(0).Trim
                        Dim nif As String = s(1).Trim
                        Dim f As New FACTURASPENDIENTES
                        f.NIF = nif
                        f.NumeroFactura = numFactura
                        facturasPendientes.Add(f)
                    End If
                Next
            Else
                Throw New Exception("Error no se ha obtenido las facturas pendientes")
            End If


            Dim separadosObtenidos As New List(Of Colegiados)
            ' A member is excluded when more than five invoice lines carry exactly their NIF: six
            ' lines exclude, five do not. NIFs are compared as stored, with no padding.
            For Each ps In todosColegiadosConDerechoAVoto
                Dim numFac = facturasPendientes.Where(Function(x) x.NIF = ps.NIF).Count
                If numFac > 5 Then
                    separadosObtenidos.Add(ps)
                End If
            Next

            nExcluidosPte = separadosObtenidos.Count
            ' Removing the excluded members before the set differences has two effects: an
            ' excluded member is never added, and one who already participates ends up in
            ' separadosEliminados and is offered for removal.
            todosColegiadosConDerechoAVoto = todosColegiadosConDerechoAVoto.Except(separadosObtenidos).ToList

            Dim todosColegiadosConDerechoAVotoNuevos As List(Of Colegiados) = todosColegiadosConDerechoAVoto.Except(elegColegiadosDesactualizados).ToList

            Dim separadosEliminados As List(Of Colegiados) = elegColegiadosDesactualizados.Except(todosColegiadosConDerechoAVoto).ToList()

            nAnyadidos = todosColegiadosConDerechoAVotoNuevos.Count
            For Each p In todosColegiadosConDerechoAVotoNuevos
                Dim p2 As New participanteselecciones
                p2.idColegiado = p.idColegiado
                p2.Colegiados = p
                el.participanteselecciones.Add(p2)
            Next
            bd.SaveChanges()
            If separadosEliminados.Count > 0 Then
                If DXSplashScreen.IsActive Then
                    DXSplashScreen.Close()
                End If
                Dim str As String = String.Join(vbCrLf, separadosEliminados.Select(Function(x) x.RazonSocial & " Nº Colegiado: " & x.NumeroColegiado).ToArray)
                If DXMessageBox.Show("Atención los siguientes colegiados estaban en la lista y ya no aparecen ¿Desea eliminarlos de la lista de colegiados con derecho a voto?" & str, "Atención", System.Windows.MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                    DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                    DXSplashScreen.SetState("Eliminando Colegiados sin derecho a voto, por favor espere ...")
                    nExcluidos = separadosEliminados.Count
                    For i As Integer = separadosEliminados.Count - 1 To 0 Step -1
                        Dim idColegiado As Integer = separadosEliminados(i).idColegiado
                        Dim p As participanteselecciones = bd.participanteselecciones.First(Function(x) x.idEleccion = el.idEleccion And x.idColegiado = idColegiado)
                        bd.participanteselecciones.DeleteObject(p)
                    Next
                    bd.SaveChanges()
                End If
            End If


            If DXSplashScreen.IsActive Then
                DXSplashScreen.Close()
            End If
            ObtieneColegiados()

            Dim cont As Integer = bd.participanteselecciones.Where(Function(x) x.idEleccion = el.idEleccion).Count()
            ' After the counts, the body lists the members excluded for unpaid invoices, joined
            ' with an HTML line break while the counts line ends with CR LF.
            Dim mensaje As String = "Se han incluido " & nAnyadidos.ToString & " colegiados nuevos. Se han excluido " & nExcluidos.ToString & " colegiados." & vbCrLf & " Colegiados sin derecho a voto por falta de pago de cuotas: " & vbCrLf & String.Join("<br/>", separadosObtenidos.Select(Function(x) x.RazonSocial & " Nº Colegiado: " & x.NumeroColegiado).ToArray)
            Dim em As cuentascorreo = bd.cuentascorreo.First(Function(x) x.Codigo = "JALBEREN")
            Correos.CreaRegistroEmail(bd, em, "soporte@proveedor.example", "Incorporación de colegiados a elecciones. Total colegiados con derecho a voto: " & cont.ToString, mensaje, "", "responsable@colegio.example")

            DXMessageBox.Show("Se han incluido " & nAnyadidos.ToString & " colegiados nuevos. Se han excluido " & nExcluidos.ToString & " colegiados. Nº de colegiados sin derecho a voto por falta de pago de cuotas: " & nExcluidosPte.ToString, "Atención")
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Lets the operator pick several signed PDF requests and runs each through
    ''' GeneraSolicitudesvotosporcorreo, counting results as correct, pending manual validation, or
    ''' incorrect for any other code. That function saves each file as it goes, so when one throws,
    ''' its name is added to the error and the loop stops, while files processed before it stay
    ''' stored.
    ''' </summary>
    Private Sub IncorporarSolicitudesVotoPorCorreo()
        Try
            Dim el As elecciones = Me.DataContext
            Dim ofd As New Microsoft.Win32.OpenFileDialog
            ofd.CheckPathExists = True
            ofd.Filter = "Documento pdf|*.pdf"
            ofd.Multiselect = True
            If ofd.ShowDialog Then
                Dim listadoFich() As String = ofd.FileNames
                'Cuando se leen los ficheros se generan las solicitudes de los colegiados y se calculan sus hash
                DXSplashScreen.Show(Of SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Comprobando Ficheros ...")
                Dim solicitudesCorrectas As Integer = 0
                Dim solicitudesIncorrectas As Integer = 0
                Dim solicitudesEsWarnning As Integer = 0
                For Each Fichero As String In listadoFich
                    Try
                        DXSplashScreen.SetState("Comprobando " & Fichero)
                        ' The function returns the request's integer Estado converted to
                        ' EstadoSolicitudVotoENUM, so this tally relies on the enum values
                        ' matching the Estado codes set there.
                        Dim r As EstadoSolicitudVotoENUM = GeneraSolicitudesvotosporcorreo(Fichero, el)
                        Select Case r
                            Case EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta : solicitudesCorrectas += 1
                            Case EstadoSolicitudVotoENUM.SolicitudFirmadaPendiente : solicitudesEsWarnning += 1
                            Case Else : solicitudesIncorrectas += 1
                        End Select
                    Catch ex As Exception
                        Throw New Exception("Error incorporando solicitud de voto del fichero " & Fichero, ex)
                    End Try
                Next
                ' Rebuilt from the election's navigation collection, which already holds the
                ' requests just added by ObtieneSolicitudVoto.
                gcSolicitudes.ItemsSource = el.solicitudesvotosporcorreo.Where(Function(x) x.idEleccion = el.idEleccion).OrderBy(Function(x) x.idSolicitud).ToList
                DXSplashScreen.Close()
                DXMessageBox.Show("Se han generado " & solicitudesCorrectas.ToString & " Solicitudes de Correo Correctas, " & solicitudesEsWarnning.ToString & " pendientes de validación manual y " & solicitudesIncorrectas.ToString & "  Incorrectas. Si el colegiado no disponía de un email válido el correo de validación será enviado a secretaria@colegio.example")
            End If
        Catch ex As Exception
            Comun.ErrorNoControladoAp(Me, ex)
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Turns one signed PDF into a request row for this election and returns its Estado. It hashes
    ''' the file, validates the signatures with CompruebaFirmaPDF, identifies the member by the
    ''' signer NIF or the member-number field, picks Estado and messages, stores the PDF and any
    ''' OCSP response, links the participant, saves, and queues a notice for codes 0, 2, 11 and 12.
    ''' Codes set here: 1 valid and on time, 2 pending manual validation, 10 rejected, 11 signer is
    ''' no member, 12 duplicate.
    ''' </summary>
    Private Function GeneraSolicitudesvotosporcorreo(ByVal Fichero As String, el As elecciones) As EstadoSolicitudVotoENUM
        Dim pdfReader As TSpdf.Kernel.Pdf.PdfReader = Nothing
        Try
            Dim cts As cuentascorreo = bd.cuentascorreo.First(Function(x) x.Codigo = "NOTIFICACIONES")
            Dim bin() As Byte = File.ReadAllBytes(Fichero)
            ' The SHA-256 of the file bytes identifies the request: ObtieneSolicitudVoto reuses a
            ' row of this election with the same hash, so importing the same file again updates
            ' that row instead of adding another.
            Dim sha256 As String = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(bin)

            pdfReader = New TSpdf.Kernel.Pdf.PdfReader(Fichero)
            Dim pdfDoc As New TSpdf.Kernel.Pdf.PdfDocument(pdfReader)

            Dim mapaCF As IDictionary(Of String, TSpdf.Forms.Fields.PdfFormField) = Nothing
            Dim Fallo As String = ""
            Dim strDNIFirmante As String = ""
            Dim strNombreFirmante As String = ""
            Dim txt As String = ""
            Dim BinOCSP() As Byte = Nothing
            Dim strProcesada As String = ""
            Dim FirmadoCorrectamente As Boolean = False
            ' FirmadoCorrectamente must start False, because outside its catch CompruebaFirmaPDF
            ' sets it only when it reads a member signature. The check uses the current time as
            ' reference.
            Dim FirmaCorrecta As Boolean = CompruebaFirmaPDF(bd, BinOCSP, pdfDoc, el.NIFAutenticidadSOLDEREL, el.SHA256FicheroPlantilla, Fallo, txt, strDNIFirmante, strNombreFirmante, FirmadoCorrectamente, Now)
            ' The certificate NIF may carry leading zeros the member table lacks; stripping them
            ' gives a second form, so "00123456X" also matches "123456X". Members whose NIF is
            ' empty are left out of the match.
            Dim strDNI2 As String = strDNIFirmante.TrimStart("0"c)
            Dim colegiado As Colegiados = bd.Colegiados.FirstOrDefault(Function(x) x.NIF <> "" AndAlso (x.NIF = strDNIFirmante Or x.NIF = strDNI2))
            Try
                Dim form As TSpdf.Forms.PdfAcroForm = TSpdf.Forms.PdfAcroForm.GetAcroForm(pdfDoc, True)
                mapaCF = form.GetAllFormFields
            Catch ex As Exception
                'Puede que el documento esté aplanado. El colegiado no podrá ser identificado por sus campos
            End Try
            ' When the signer's NIF matches no member and no valid signature was found, the
            ' member-number field of the form is tried. Spaces and dots are removed and the value
            ' padded to six digits, so "1.234" becomes "001234". A match also replaces the signer
            ' NIF with the member's.
            If colegiado Is Nothing AndAlso mapaCF IsNot Nothing AndAlso Not FirmaCorrecta AndAlso Not FirmadoCorrectamente Then
                Try
                    Dim strColegiado As String = mapaCF(el.NombreCampoNumeroColegiado).GetValueAsString.Trim.Replace(" ", "").Replace(".", "").PadLeft(6, "0"c)
                    If strColegiado <> "" Then
                        colegiado = bd.Colegiados.FirstOrDefault(Function(x) x.NumeroColegiado = strColegiado)
                    End If
                    If colegiado IsNot Nothing Then strDNIFirmante = colegiado.NIF
                Catch ex As Exception

                End Try
            End If

            Dim participanteEle As participanteselecciones = Nothing
            ' The participant is searched in the election's loaded collection; a member who does
            ' not participate leaves it Nothing.
            If colegiado IsNot Nothing Then participanteEle = el.participanteselecciones.FirstOrDefault(Function(x) x.idEleccion = el.idEleccion AndAlso x.idColegiado = colegiado.idColegiado)

            Dim solicitud As solicitudesvotosporcorreo
            ' With no participant or no form fields the request is still stored: 11 when no member
            ' was found, otherwise 10 with a reason, the flattened-document reason taking
            ' precedence over no right to vote.
            If participanteEle Is Nothing OrElse mapaCF Is Nothing Then
                solicitud = ObtieneSolicitudVoto(el, sha256, FirmaCorrecta, strDNIFirmante)
                If colegiado Is Nothing Then
                    solicitud.Mensajes = "El DNI del firmante no corresponde con ningún colegiado"
                    solicitud.Estado = 11
                Else
                    If mapaCF Is Nothing Then
                        solicitud.Mensajes = "No se han detectado campos en el fichero firmado. Probablemente se ha aplanado el documento"
                        solicitud.Estado = 10
                    Else
                        solicitud.Mensajes = "El colegiado no tiene derecho a voto"
                        solicitud.Estado = 10
                    End If
                End If
            Else
                ' A participant who already has a digital request, an accepted signed one or an
                ' in-person request gets this row marked 12; the existing link stays because code
                ' 12 is skipped when linking below.
                If participanteEle.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitadaVotoDigital Or participanteEle.EstadoSolicitudVotoDigital = EstadoSolicitudVotoENUM.SolicitudFirmadaCorrecta Or participanteEle.SolicitudVotoPresencial Then
                    solicitud = ObtieneSolicitudVoto(el, sha256, FirmaCorrecta, strDNIFirmante)
                    solicitud.Mensajes = "Solicitud de voto por correo Duplicada"
                    solicitud.Estado = 12
                Else
                    solicitud = ObtieneSolicitudVoto(el, sha256, FirmaCorrecta, strDNIFirmante)
                    ' Fully valid signatures get Estado 1 while the current time is before the
                    ' request deadline and, when one is set, before the home-delivery deadline;
                    ' otherwise 2 with a late-request message, leaving the decision to the
                    ' operator.
                    If solicitud.FirmaCorrecta Then
                        Try
                            solicitud.CIFFirmantePDF = strDNIFirmante
                            solicitud.Mensajes = ""
                            If Now < solicitud.elecciones.FechaFinalizacionSolicitudVotoPorCorreo AndAlso (Not solicitud.elecciones.FechaFinSolicitudesVotoEnvioADomicilio.HasValue OrElse Now < solicitud.elecciones.FechaFinSolicitudesVotoEnvioADomicilio.Value) Then
                                solicitud.Estado = 1
                            Else
                                solicitud.Estado = 2
                                solicitud.Mensajes = "El Plazo de solicitud de voto por correo ha finalizado."
                            End If
                            participanteEle = el.participanteselecciones.FirstOrDefault(Function(x) x.idEleccion = el.idEleccion And (x.Colegiados.NIF = strDNIFirmante Or x.Colegiados.NIF = strDNI2))

                            ' A missing form field throws into the Catch and gives 10. The
                            ' delivery choice is compared with the election's
                            ' ValorCampoEnvioPresencial: equal means in-person pickup, any other
                            ' non-empty value means home delivery, and an empty choice rejects the
                            ' request with 10.
                            Dim strColegiado As String = mapaCF(el.NombreCampoNumeroColegiado).GetValueAsString.Trim.Replace(" ", "").Replace(".", "").PadLeft(6, "0"c)
                            strProcesada = mapaCF(el.NombreCampoEnvioPresencial).GetValueAsString
                            solicitud.SolicitaRecogidaDocumentacionPresencial = strProcesada = el.ValorCampoEnvioPresencial
                            If strProcesada = "" Then
                                solicitud.Mensajes = "Debe elegir entre la Recogida Personal o el Envío al Domicilio"
                                solicitud.Estado = 10
                            End If
                        Catch ex As Exception
                            ' Exception text is cut to 1024 characters by Acortar before being
                            ' stored.
                            solicitud.Mensajes = ex.Message.Acortar(1024)
                            solicitud.Estado = 10
                        End Try
                    Else
                        ' The signature did not pass, so the checker's message is stored. When the
                        ' member's own signature was sound but the template protocol failed, the
                        ' request is marked as correctly signed and set to 2 for manual
                        ' validation; otherwise Estado keeps whatever value the row already had.
                        solicitud.Mensajes = Fallo

                        If FirmadoCorrectamente Then
                            If participanteEle.SolicitudVotoPresencial Then
                                solicitud.Mensajes = "El colegiado solicitó el voto presencialmente"
                                solicitud.Estado = 10
                            Else
                                solicitud.FirmaCorrecta = True
                                solicitud.Estado = 2
                            End If
                        End If
                    End If
                End If
            End If

            ' The PDF reader is closed here on the normal path and in the Catch on failure.
            pdfReader.Close()

            ' TextoOCSP is limited to 4000 characters and the stored name to 251 characters plus
            ' ".pdf", 255 in all.
            solicitud.TextoOCSP = txt.Acortar(4000)
            solicitud.FechaHoraComprobacion = Now
            solicitud.NombreFichero = Path.GetFileNameWithoutExtension(Fichero).Acortar(251) & ".pdf"

            If BinOCSP IsNot Nothing Then
                ' The OCSP response is saved next to the source PDF. Its name carries a 14-digit
                ' time stamp (hour in 24-hour form) and the signature result.
                Dim NombreFicheroOCSP As String = Fichero & "." & Now.ToString("yyyyMMddHHmmss")
                If FirmadoCorrectamente Then
                    NombreFicheroOCSP &= "_FIRMACORRECTA"
                Else
                    NombreFicheroOCSP &= "_FIRMAINCORRECTA"
                End If
                NombreFicheroOCSP &= ".ocsp"
                File.WriteAllBytes(NombreFicheroOCSP, BinOCSP)
            End If

            Dim idEnum0 As Integer = bd.Enumeraciones.First(Function(X) X.Codigo = "TIPFIC.OCSPSVPC").idEnumeracion
            Dim idEnum3 As Integer = bd.Enumeraciones.First(Function(X) X.Codigo = "TIPFIC.PDFSVPC").idEnumeracion
            Dim idEnum1 As Integer = bd.Enumeraciones.First(Function(X) X.Codigo = "TIPFIC.VSVPC").idEnumeracion

            ' Ficheros1 holds the PDF itself: created on the first import of this file and
            ' overwritten on a re-import, its name cut to 55 characters plus the extension.
            If solicitud.Ficheros1 Is Nothing Then
                solicitud.Ficheros1 = New Ficheros
            End If
            solicitud.Ficheros1.NombreFichero = Path.GetFileNameWithoutExtension(Fichero).Acortar(55) & ".pdf"
            solicitud.Ficheros1.Descripcion = "PDF Solicitud Voto por Correo DNI: " & strDNIFirmante
            solicitud.Ficheros1.idTipo = idEnum3
            solicitud.Ficheros1.Fichero = bin

            ' Ficheros holds the OCSP response: deleted when this run obtained none, created and
            ' added when missing, and otherwise overwritten, so any stored response comes from the
            ' latest check.
            If BinOCSP Is Nothing Then
                If solicitud.Ficheros IsNot Nothing Then
                    bd.Ficheros.DeleteObject(solicitud.Ficheros)
                End If
            Else
                If solicitud.Ficheros Is Nothing Then
                    solicitud.Ficheros = New Ficheros
                    bd.Ficheros.AddObject(solicitud.Ficheros)
                End If
                solicitud.Ficheros.NombreFichero = Path.GetFileNameWithoutExtension(Fichero).Acortar(55) & ".ocsp"
                solicitud.Ficheros.Descripcion = "OCSP Solicitud Voto por Correo DNI: " & strDNIFirmante
                solicitud.Ficheros.idTipo = idEnum0
                solicitud.Ficheros.Fichero = BinOCSP
            End If

            ' Duplicates (12) are not linked, so the participant keeps its earlier request. Any
            ' other outcome, rejections included, becomes the participant's request, and the
            ' request date and pickup choice are copied onto it.
            If participanteEle IsNot Nothing AndAlso Not solicitud.Estado = 12 Then
                participanteEle.solicitudesvotosporcorreo = solicitud
                participanteEle.FechaSolicitudVotoPorCorreo = Now
                participanteEle.SolicitaRecogidaDocumentacionPresencial = solicitud.SolicitaRecogidaDocumentacionPresencial
            End If
            ' One SaveChanges per file commits the request, its files and the participant together
            ' before any notice is queued.
            bd.SaveChanges()
            ' Notices are queued as e-mail records for codes 0, 11, 2 and 12; 1, 3 and 10 queue
            ' none here. While the election's FechaFinPruebas is today or later, each notice goes
            ' to a fixed support recipient, afterwards to the election's CorreoCopiaOculta, which
            ' is also passed as the last argument in both cases.
            Select Case solicitud.Estado
                Case 0
                    If solicitud.elecciones.FechaFinPruebas >= Now.Date Then
                        Correos.CreaRegistroEmail(bd, cts, "soporte@proveedor.example", "Validación de solicitud de voto electrónica. El fichero " & solicitud.NombreFichero & " no contiene una firma electrónica o esta no es válida", "Validación de solicitud de voto electrónica. El fichero " & solicitud.NombreFichero & " no contiene una firma electrónica o esta no es válida", "", solicitud.elecciones.CorreoCopiaOculta)
                    Else
                        Correos.CreaRegistroEmail(bd, cts, solicitud.elecciones.CorreoCopiaOculta, "Validación de solicitud de voto electrónica. El fichero " & solicitud.NombreFichero & " no contiene una firma electrónica o esta no es válida", "Validación de solicitud de voto electrónica. El fichero " & solicitud.NombreFichero & " no contiene una firma electrónica o esta no es válida", "", solicitud.elecciones.CorreoCopiaOculta)
                    End If
                Case 11 'No se ha identificado al colegiado por el NIF del certificado
                    If solicitud.elecciones.FechaFinPruebas >= Now.Date Then
                        Correos.CreaRegistroEmail(bd, cts, "soporte@proveedor.example", "Validación de solicitud de voto electrónica. No se ha podido identificar al colegiado del fichero " & solicitud.NombreFichero, "No se ha podido identificar al colegiado del fichero " & solicitud.NombreFichero, "", solicitud.elecciones.CorreoCopiaOculta)
                    Else
                        Correos.CreaRegistroEmail(bd, cts, solicitud.elecciones.CorreoCopiaOculta, "Validación de solicitud de voto electrónica. No se ha podido identificar al colegiado del fichero " & solicitud.NombreFichero, "No se ha podido identificar al colegiado del fichero " & solicitud.NombreFichero, "", solicitud.elecciones.CorreoCopiaOculta)
                    End If
                Case 2

                    If solicitud.elecciones.FechaFinPruebas >= Now.Date Then
                        ' Codes 2 and 12 read the member's name and number; every path that leaves
                        ' either code has found a participant, and so a member.
                        Correos.CreaRegistroEmail(bd, cts, "soporte@proveedor.example", "Validación Manual pendiente de Solicitud Voto por correo del colegiado " & colegiado.ApellidosNombreNumeroColegiado, "Adjunto le remitimos resultado de la validación del colegiado nº " & colegiado.NumeroColegiado & ":" & vbCrLf & solicitud.Mensajes, "", solicitud.elecciones.CorreoCopiaOculta)
                    Else
                        Correos.CreaRegistroEmail(bd, cts, solicitud.elecciones.CorreoCopiaOculta, "Validación Manual pendiente de Solicitud Voto por correo del colegiado " & colegiado.ApellidosNombreNumeroColegiado, "Adjunto le remitimos resultado de la validación del colegiado nº " & colegiado.NumeroColegiado & ":" & vbCrLf & solicitud.Mensajes, "", solicitud.elecciones.CorreoCopiaOculta)
                    End If

                Case 12 'Duplicada
                    If solicitud.elecciones.FechaFinPruebas >= Now.Date Then
                        Correos.CreaRegistroEmail(bd, cts, "soporte@proveedor.example", "Solicitud Rechazada por Duplicidad Colegiado: " & colegiado.ApellidosNombreNumeroColegiado, "Solicitud Rechazada por Duplicidad Colegiado: " & colegiado.ApellidosNombreNumeroColegiado, "", solicitud.elecciones.CorreoCopiaOculta)
                    Else
                        Correos.CreaRegistroEmail(bd, cts, solicitud.elecciones.CorreoCopiaOculta, "Solicitud Rechazada por Duplicidad Colegiado: " & colegiado.ApellidosNombreNumeroColegiado, "Solicitud Rechazada por Duplicidad Colegiado: " & colegiado.ApellidosNombreNumeroColegiado, "", solicitud.elecciones.CorreoCopiaOculta)
                    End If
            End Select
            Return solicitud.Estado
        Catch ex As Exception
            ' On failure the reader is closed and the exception rethrown with the same message,
            ' for the caller to add the file name.
            If pdfReader IsNot Nothing Then pdfReader.Close()
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Finds the request row for a file by hash within the election, or creates one and attaches it
    ''' to the election's collection. Signature result, current user and signer NIF are overwritten
    ''' each time, while Estado, Mensajes and the stored files of a reused row stay until the caller
    ''' replaces them.
    ''' </summary>
    Private Function ObtieneSolicitudVoto(el As elecciones, sha256 As String, FirmaCorrecta As Boolean, DNI_Firmante As String) As solicitudesvotosporcorreo
        Dim solicitud As solicitudesvotosporcorreo = bd.solicitudesvotosporcorreo.FirstOrDefault(Function(x) x.SHA256FicheroPDF = sha256 And x.idEleccion = el.idEleccion)
        If solicitud Is Nothing Then
            solicitud = New solicitudesvotosporcorreo
            solicitud.SHA256FicheroPDF = sha256
            el.solicitudesvotosporcorreo.Add(solicitud)
        End If
        solicitud.FirmaCorrecta = FirmaCorrecta
        solicitud.idUsuario = bdCOASVD.Utilidades.idUsuario
        solicitud.CIFFirmantePDF = DNI_Firmante
        Return solicitud
    End Function

    ''' <summary>
    ''' Opens the envelope-reception dialog over the list shown in the participant grid; the
    ''' participant it returns gets the current time as receipt time, which template 1 requires
    ''' before a receipt is printed.
    ''' </summary>
    Private Sub RecepcionarSobreVotoPorCorreo()
        Dim plDataContext As List(Of participanteselecciones) = gcColegiados.ItemsSource
        Dim dxw As New dxwRecepcionVotoPorCorreo(plDataContext)
        If dxw.ShowDialog Then
            Dim p As participanteselecciones = dxw.ParticipanteEncontrado
            p.FechaHoraRecepcionSobre = Now
            bd.SaveChanges()
            gcColegiados.RefreshData()
        End If
    End Sub

    ''' <summary>
    ''' The batch dialog receives the shared context and the grid's list; the grid is refreshed
    ''' whether or not the dialog was accepted.
    ''' </summary>
    Private Sub RecepcionConjuntoSobresVotoPorCorreo()
        Dim plDataContext As List(Of participanteselecciones) = gcColegiados.ItemsSource
        Dim dxw As New dxwRecepcionVotoPorCorreoMultiple(bd, plDataContext)
        dxw.ShowDialog()
        gcColegiados.RefreshData()
    End Sub

    ''' <summary>
    ''' The caption shows the election description once the record is no longer being inserted.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Insertando Then
            docpanel.Caption = "Elecciones. Nueva"
        Else
            docpanel.Caption = "Elecciones " & ra.Descripcion.ToString
        End If
    End Sub

    ''' <summary>
    ''' Key of the open record for the host: "elecciones.Nuevo" while inserting, otherwise the table
    ''' name and id, for example "elecciones.7".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Insertando Then
                Return "elecciones.Nuevo"
            Else
                Return "elecciones." & CType(Me.DataContext, elecciones).idEleccion.ToString
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "elecciones"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "eleccion"
        End Get
    End Property

    ''' <summary>
    ''' Creates the context that every other member of this control uses and keeps it in bd; the
    ''' base receives the same object.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd

    End Function

    ''' <summary>
    ''' Permissions are read for the key AP.DELEGACIONVOTOS and the current user.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.DELEGACIONVOTOS", bdCOASVD.Utilidades.idUsuario)
    End Function

#End Region

#Region "Comprobar Firma Electrónica"
    ''' <summary>
    ''' Decides whether a PDF request follows the signing protocol: a member's signature plus a
    ''' signature by the holder of NIF_Autenticidad_SOLDEREL over a template revision whose SHA-256
    ''' equals SHA256FicheroPlantilla. It returns True only when both pass. Through ByRef it reports
    ''' the signer's NIF and name, the last OCSP response and its text, the error message, and
    ''' FirmadoCorrectamente, which can be True while the result is False when only the member's
    ''' signature is sound. Any exception becomes a False result with its message.
    ''' </summary>
    Public Shared Function CompruebaFirmaPDF(bd As COASVDEntities,
                                          ByRef RespuestaOCSP() As Byte,
                                          pdfd As TSpdf.Kernel.Pdf.PdfDocument,
                                          NIF_Autenticidad_SOLDEREL As String, SHA256FicheroPlantilla As String,
                                          ByRef MensajesError As String,
                                          ByRef TextoOCSP As String,
                                          ByRef DNI_En_Firma_Pdf As String,
                                          ByRef NombreFirmante_En_Firma_PDF As String,
                                          ByRef FirmadoCorrectamente As Boolean,
                                          FechaReferencia As Date) As Boolean
        Try
            MensajesError = ""

            Dim su As New TSpdf.Signatures.SignatureUtil(pdfd)
            Dim listaNombresFirmas As IList(Of String) = su.GetSignatureNames()
            Dim hoy As DateTime = tsl5.bbdd.AhoraSqlServer(bd)

            Dim caConfianza As Boolean = False

            Dim ccpFirmantes As New List(Of Byte())
            ' Certificates of type OTROS form the candidate issuer list: a signer is rejected
            ' unless BuscarCertPadre finds its issuer here, and the same list is used for the
            ' revocation and chain checks.
            Dim listaContenedoresClaves = (From x In bd.CertificadosPublicos Where x.Tipo = "OTROS").Select(Function(X) New With {X.Codigo, X.ContenedorClaves}).ToList()
            For Each p In listaContenedoresClaves
                ccpFirmantes.Add(p.ContenedorClaves)
            Next
            ' The three authority certificates are loaded by code and checked on every call,
            ' before any signature is read, so a problem with any of them makes every PDF fail
            ' with that message.
            Dim acFnmtUsuariosBin() As Byte = (From x In bd.CertificadosPublicos Where x.Codigo = "FNMT_RAIZ_SHA256").First.ContenedorClaves
            Dim acFnmtUsuarios1Bin() As Byte = (From x In bd.CertificadosPublicos Where x.Codigo = "FNMT_AC_Usuarios").First.ContenedorClaves
            Dim acFnmtUsuarios2Bin() As Byte = (From x In bd.CertificadosPublicos Where x.Codigo = "FNMT_AC_REP").First.ContenedorClaves
            ValidarAutoridadesFNMT(acFnmtUsuariosBin, acFnmtUsuarios1Bin, acFnmtUsuarios2Bin)
            Dim Fallo As String = ""
            ' A PDF with no signature throws and is reported as False with FirmadoCorrectamente
            ' False.
            If listaNombresFirmas.Count = 0 Then
                Throw New PKICOAS.TSException("El documento no contiene ninguna firma digital", "COMPROBANDO_FIRMAS_PDF.PDF_SIN_FIRMAR")
            ElseIf listaNombresFirmas.Count = 1 Then
                'La solicitud sólo la ha firmado el colegiado
                Dim nombreFirma As String = listaNombresFirmas(0)
                ' Single signature: the member signed a document with no template signature.
                ' Integrity, full coverage, a listed issuer and a non-revoked certificate are
                ' required, and each failure throws. If all pass, the protocol failure is
                ' reported, with expiry added when the certificate is out of date, but
                ' FirmadoCorrectamente is set, so the caller files the request for manual
                ' validation. This path never returns True.
                Dim pkcs7 As TSpdf.Signatures.PdfPKCS7 = su.ReadSignatureData(nombreFirma)
                If Not pkcs7.VerifySignatureIntegrityAndAuthenticity() Or Not su.SignatureCoversWholeDocument(nombreFirma) Then
                    Throw New PKICOAS.TSException("El documento fue modificado después de alguna firma", "COMPROBANDO_FIRMAS_PDF.PDF_MODIFICADO")
                End If
                Dim certCol As TSpdf.Commons.Bouncycastle.Cert.IX509Certificate = pkcs7.GetSigningCertificate
                Dim xcertCol As Security.Cryptography.X509Certificates.X509Certificate2 = New Security.Cryptography.X509Certificates.X509Certificate2(certCol.GetEncoded())
                Dim binCertCol() As Byte = xcertCol.Export(Security.Cryptography.X509Certificates.X509ContentType.Cert)

                Dim idxCertCol As Integer = UtilsCert.BuscarCertPadre(binCertCol, ccpFirmantes.ToArray)
                If idxCertCol < 0 Then
                    Throw New PKICOAS.TSException("Certificado no admitido", "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_NO_ADMITIDO")
                End If

                Dim strNombre As String = UtilsCert.ObtenerValorAtributoDN(binCertCol, "2.5.4.4") & ", " & UtilsCert.ObtenerValorAtributoDN(binCertCol, "2.5.4.42")
                Dim strNIF As String = UtilsCert.ObtenerValorAtributoDN(binCertCol, "2.5.4.5")
                ' A value such as "IDCES-ABC123" keeps only the text between the first and second
                ' dash, "ABC123".
                If strNIF.StartsWith("IDCES-") Then
                    strNIF = strNIF.Split("-")(1) 'Quitamos el prefijo "IDCES-"
                End If

                DNI_En_Firma_Pdf = strNIF
                NombreFirmante_En_Firma_PDF = strNombre

                Dim infoRevoc As UtilsCert.InfoRevoc
                infoRevoc = UtilsCert.ConsultarInfoRevoc(binCertCol, ccpFirmantes.ToArray())
                ' An OCSP response, when one was obtained, is returned and summarised in TextoOCSP
                ' with the certificate text and whether certificate and response are consistent at
                ' FechaReferencia. This happens before the revocation check, so even a revoked
                ' certificate's response reaches the caller, which stores it.
                If infoRevoc.RespuestaEfectiva AndAlso infoRevoc.RespuestaOCSPBin IsNot Nothing Then
                    RespuestaOCSP = infoRevoc.RespuestaOCSPBin
                    Dim xcert As Security.Cryptography.X509Certificates.X509Certificate2 = New Security.Cryptography.X509Certificates.X509Certificate2(binCertCol)
                    TextoOCSP = xcert.ToString.Replace(vbCrLf & vbCrLf, vbCrLf) & vbCrLf & vbCrLf &
                                UtilsCert.RespuestaOCSPToString(infoRevoc.RespuestaOCSPBin, vbCrLf) &
                                vbCrLf & vbCrLf & vbCrLf
                    Dim msgIntegros As String = ""
                    Dim integros As Boolean = UtilsCert.IntegrosCertYRespuestaOCSP(binCertCol, ccpFirmantes.ToArray(), infoRevoc.RespuestaOCSPBin, FechaReferencia, Nothing, Nothing, Nothing, Nothing, msgIntegros)
                    TextoOCSP &= "Íntegros certificado y respuesta OCSP: " & integros & vbCrLf
                    If Not integros Then
                        TextoOCSP &= "Mensaje de integridad:" & vbCrLf & UtilsCert.Indent(msgIntegros, 4) & vbCrLf
                    End If
                    TextoOCSP &= vbCrLf
                End If
                If infoRevoc.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
                    Throw New PKICOAS.TSException("No se puede confiar en el certificado. Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevoc.EstadoRevoc), "COMPROBANDO_FIRMAS_PDF.COMPROBANDO_REVOCACION")
                End If
                MensajesError = "El documento no sigue el protocolo de plantilla firmada correcta"
                Try
                    ' Expiry is checked against the local clock, not FechaReferencia, and only
                    ' changes the message.
                    certCol.CheckValidity(Now)
                Catch ex As Exception
                    MensajesError = "El certificado está caducado. Además el documento no sigue el protocolo de plantilla firmada correcta"
                End Try
                FirmadoCorrectamente = True

                Return False
            ElseIf listaNombresFirmas.Count > 2 Then
                Fallo = "EL documento contiene más de 2 firmas"
            End If

            'La primera firma es la del colegiado y la última la de la plantilla
            Dim minimo As Integer = 0
            Dim plantillaComprobada As Boolean = False
            Do
                Dim nombreFirma As String = listaNombresFirmas(minimo)
                Dim pkcs7 As TSpdf.Signatures.PdfPKCS7 = su.ReadSignatureData(nombreFirma)
                Dim cert As TSpdf.Commons.Bouncycastle.Cert.IX509Certificate = pkcs7.GetSigningCertificate
                Dim xcert As Security.Cryptography.X509Certificates.X509Certificate2 = New Security.Cryptography.X509Certificates.X509Certificate2(cert.GetEncoded())
                Dim bin() As Byte = xcert.Export(Security.Cryptography.X509Certificates.X509ContentType.Cert)

                Dim idxCert As Integer = UtilsCert.BuscarCertPadre(bin, ccpFirmantes.ToArray)
                If idxCert < 0 Then
                    Throw New PKICOAS.TSException("Certificado no admitido", "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_NO_ADMITIDO")
                End If

                Dim strNombre As String = UtilsCert.ObtenerValorAtributoDN(bin, "2.5.4.4") & ", " & UtilsCert.ObtenerValorAtributoDN(bin, "2.5.4.42")
                Dim strNIF As String = UtilsCert.ObtenerValorAtributoDN(bin, "2.5.4.5")
                If strNIF.StartsWith("IDCES-") Then
                    strNIF = strNIF.Split("-")(1)
                End If

                ' Signatures are classified by NIF alone: any signer whose NIF differs from
                ' NIF_Autenticidad_SOLDEREL is treated as the member whatever its position, and if
                ' both visited signatures are members', the later one's NIF and name are reported.
                If strNIF <> NIF_Autenticidad_SOLDEREL Then
                    'Firma del colegiado
                    Try
                        ' Expiry, a broken signature and a later change to the document set
                        ' Fallo, and the last one found wins; the last two also leave
                        ' FirmadoCorrectamente False. Revocation and an invalid chain throw
                        ' instead.
                        cert.CheckValidity(Now)
                    Catch ex As Exception
                        Fallo = "El certificado está caducado"
                    End Try
                    Dim firmaIntegra As Boolean = True
                    If Not pkcs7.VerifySignatureIntegrityAndAuthenticity Then
                        Fallo = "La firma es incorrecta"
                        firmaIntegra = False
                    End If
                    If Not su.SignatureCoversWholeDocument(nombreFirma) Then
                        Fallo = "El documento fue modificado después de la segunda firma"
                        firmaIntegra = False
                    End If

                    DNI_En_Firma_Pdf = strNIF
                    NombreFirmante_En_Firma_PDF = strNombre

                    Dim infoRevoc As UtilsCert.InfoRevoc
                    infoRevoc = UtilsCert.ConsultarInfoRevoc(bin, ccpFirmantes.ToArray())
                    If infoRevoc.RespuestaEfectiva AndAlso infoRevoc.RespuestaOCSPBin IsNot Nothing Then
                        RespuestaOCSP = infoRevoc.RespuestaOCSPBin
                        Dim xcert2 As Security.Cryptography.X509Certificates.X509Certificate2 = New Security.Cryptography.X509Certificates.X509Certificate2(bin)
                        TextoOCSP = xcert2.ToString.Replace(vbCrLf & vbCrLf, vbCrLf) & vbCrLf & vbCrLf &
                                    UtilsCert.RespuestaOCSPToString(infoRevoc.RespuestaOCSPBin, vbCrLf) &
                                    vbCrLf & vbCrLf & vbCrLf
                        Dim msgIntegros As String = ""
                        Dim integros As Boolean = UtilsCert.IntegrosCertYRespuestaOCSP(bin, ccpFirmantes.ToArray(), infoRevoc.RespuestaOCSPBin, FechaReferencia, Nothing, Nothing, Nothing, Nothing, msgIntegros)
                        TextoOCSP &= "Íntegros certificado y respuesta OCSP: " & integros & vbCrLf
                        If Not integros Then
                            TextoOCSP &= "Mensaje de integridad:" & vbCrLf & UtilsCert.Indent(msgIntegros, 4) & vbCrLf
                        End If
                        TextoOCSP &= vbCrLf
                    End If
                    If infoRevoc.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
                        Throw New PKICOAS.TSException("No se puede confiar en el certificado. Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevoc.EstadoRevoc), "COMPROBANDO_FIRMAS_PDF.COMPROBANDO_REVOCACION")
                    End If

                    Dim mens As String = ""
                    ' Chain validation uses FechaReferencia converted to UTC, unlike the expiry
                    ' check above.
                    Dim val As Boolean = UtilsCert.ValidoCertSinRevoc(bin, ccpFirmantes.ToArray, FechaReferencia.ToUniversalTime, mens)
                    If Not val Then
                        Throw New PKICOAS.TSException("Certificado Inválido: " & mens, "COMPROBANDO_FIRMAS_PDF.CERTIFICADO_INVALIDO")
                    End If

                    ' FirmadoCorrectamente reflects only integrity and full coverage of this
                    ' signature; an expired certificate leaves it True.
                    FirmadoCorrectamente = firmaIntegra

                Else
                    'Firma de la plantilla: se comprueba la plantilla sin firmar
                    plantillaComprobada = True
                    ' ExtractRevision yields the revision covered by the template signature; its
                    ' hash must equal the stored template hash. A mismatch or an invalid template
                    ' chain sets Fallo instead of throwing, so the member's data are still
                    ' reported.
                    Dim ms As New IO.MemoryStream
                    Dim stream As IO.Stream = su.ExtractRevision(nombreFirma)
                    Dim bin2() As Byte = DevExpress.Xpf.Utils.StreamHelper.CopyAllBytes(stream)
                    Dim shaPlantillaSinFirmar As String = PKICOAS.PKI_SOLDEREL.CalcularHashSHA256(bin2)
                    If shaPlantillaSinFirmar <> SHA256FicheroPlantilla Then
                        Fallo = "El Documento firmado no tiene el mismo Hash que el esperado."
                    End If
                    Dim mens As String = ""
                    Dim val As Boolean = UtilsCert.ValidoCertSinRevoc(bin, ccpFirmantes.ToArray, FechaReferencia.ToUniversalTime, mens)
                    If Not val Then
                        Fallo = "Certificado de plantilla Inválido: " & mens
                    End If
                End If

                If minimo = 0 Then
                    minimo = listaNombresFirmas.Count - 2
                End If
                minimo += 1
            Loop While minimo < listaNombresFirmas.Count
            ' When no visited signature came from the template signer, the protocol fails even if
            ' the member's signature is sound.
            If Not plantillaComprobada Then
                Fallo = "El documento no sigue el protocolo de plantilla firmada correcta"
            End If
            If Fallo <> "" Then
                MensajesError = Fallo
                Return False
            End If
            Return True
        Catch ex As Exception
            FirmadoCorrectamente = False
            MensajesError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the three authority certificates at the current UTC time: the root must validate on
    ''' its own and match a fixed SHA-1 fingerprint, and each intermediate must validate against the
    ''' root and be reported as not revoked. Any failure throws with a message naming the
    ''' certificate.
    ''' </summary>
    Public Shared Sub ValidarAutoridadesFNMT(raizFnmtBin() As Byte, acFnmtUsuariosBin() As Byte, acFnmtRepresentacionBin() As Byte)
        Dim dt As DateTime = DateTime.UtcNow
        Dim msg As String = ""
        Dim ok As Boolean = UtilsCert.ValidoCertSinRevoc(raizFnmtBin, raizFnmtBin, dt, msg)
        If Not ok Then
            Throw New Exception("La Raíz de la FNMT NO es válida." & vbCrLf & msg)
        End If
        'Comprobación de seguridad de la raíz
        Dim sha1Str As String = UtilsCert.CalcularSHA1Str(raizFnmtBin)
        If sha1Str <> "EC503507B215C4956219E2A89A5B42992C4C2C20" Then
            Throw New Exception("Problema de seguridad encontrado.")
        End If
        ok = UtilsCert.ValidoCertSinRevoc(acFnmtUsuariosBin, raizFnmtBin, dt, msg)
        If Not ok Then
            Throw New Exception("La AC FNMT Usuarios NO es válida." & vbCrLf & msg)
        End If
        'Comprobar que no está revocado
        Dim infoRevoc As UtilsCert.InfoRevoc = UtilsCert.ConsultarInfoRevoc(acFnmtUsuariosBin, raizFnmtBin)
        If infoRevoc.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
            Throw New Exception("No se puede confiar en la AC FNMT Usuarios." & vbCrLf &
                                "Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevoc.EstadoRevoc) & vbCrLf &
                                infoRevoc.MsjEstadoRevoc)
        End If
        ok = UtilsCert.ValidoCertSinRevoc(acFnmtRepresentacionBin, raizFnmtBin, dt, msg)
        If Not ok Then
            Throw New Exception("La AC FNMT Representación NO es válida." & vbCrLf & msg)
        End If
        'Comprobar que no está revocado
        infoRevoc = UtilsCert.ConsultarInfoRevoc(acFnmtRepresentacionBin, raizFnmtBin)
        If infoRevoc.EstadoRevoc <> UtilsCert.EstadoRevocEnum.NoRevocado Then
            Throw New Exception("No se puede confiar en la AC FNMT Representación." & vbCrLf &
                                "Estado de revocación: " & UtilsCert.EstadoRevocToString(infoRevoc.EstadoRevoc) & vbCrLf &
                                infoRevoc.MsjEstadoRevoc)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' After each save the key of the bound election is stored, so a later EstableceDCPrincipal
    ''' loads the saved row instead of creating a new one.
    ''' </summary>
    Private Sub uc_DespuesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles Me.DespuesGuardar
        _idEleccion = CType(Me.DataContext, elecciones).idEleccion
    End Sub

    ''' <summary>
    ''' Prints the template chosen in the host list for the selected participants: 1 one receipt for
    ''' handed-in envelopes, 2 and 3 envelope sheets, 4 and 5 stubs, the even ids for postal
    ''' delivery and the odd ones for in-person pickup.
    ''' </summary>
    Private Sub ucEleccion_ImprimirPlantilla(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idPlantilla As Integer) Handles Me.ImprimirPlantilla
        Select Case idPlantilla
            Case 1
                Dim sms As List(Of participanteselecciones) = gcColegiados.ElementosSeleccionados.Cast(Of participanteselecciones).ToList

                ' Every selected participant must have a receipt time; otherwise nothing is
                ' printed.
                If sms.Count = 0 Then
                    DXMessageBox.Show("Seleccione al menos un colegiado que haya entregado el voto", "Atención")
                ElseIf sms.Any(Function(X) X.FechaHoraRecepcionSobre Is Nothing) Then
                    DXMessageBox.Show("Algunos de los colegiados seleccionados no ha entregado el voto", "Atención")
                Else
                    Dim cs As List(Of Colegiados) = sms.Select(Function(x) x.Colegiados).ToList
                    Dim ls As List(Of Colegiados) = cs.OrderBy(Function(x) x.ApellidosNombreNumeroColegiado).ToList
                    Dim dxw As New dxwJustificanteEntregaVoto(ls)
                    If dxw.ShowDialog Then
                        ' The person handing in the votes is stored on each participant and saved
                        ' before printing, so it is kept even if printing fails.
                        For Each s In sms
                            s.PersonaQueEntregaVoto = dxw.PersonaQueEntrega
                        Next
                        bd.SaveChanges()
                        Dim Eleccion As elecciones = Me.DataContext
                        Dim jevo As New JustificanteEntregaVotos With {
                            .PersonaQueEntrega = dxw.PersonaQueEntrega,
                            .Colegiados = ls,
                            .Fecha = Now,
                            .FechaElecciones = tsl5.Utilidades.FechaEnCastellano(Eleccion.FechaEleccion),
                            .NumeroVotos = ls.Count
                        }
                        ' With more than one vote the receipt states that the person acts as an
                        ' authorised person; for a single vote that line is blank.
                        If ls.Count > 1 Then
                            jevo.EnCalidadDe = "En calidad de PERSONA AUTORIZADA"
                        Else
                            jevo.EnCalidadDe = ""
                        End If
                        Dim plantilla As plantillas = bd.plantillas.First(Function(x) x.Codigo = "JUSENTVOT")

                        Dim LjJV As New List(Of JustificanteEntregaVotos)
                        LjJV.Add(jevo)

                        Comun.ImprimirPlantilla(bd, plantilla.idPlantilla, LjJV, False, 1, Nothing)
                    End If
                End If
            Case 2, 3
                Dim lstSel As List(Of participanteselecciones) = gcColegiados.ElementosSeleccionados.Cast(Of participanteselecciones).ToList
                If lstSel.Count = 0 Then
                    DXMessageBox.Show("Seleccione al menos un colegiado", "Atención")
                Else
                    ' The template row is read from a separate new context, but only its
                    ' idPlantilla is used; printing goes through bd.
                    Dim bdPrincipal As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                    Dim plantilla As plantillas = bdPrincipal.plantillas.First(Function(x) x.Codigo = "SOBREELECCIONES")
                    Dim el As elecciones = Me.DataContext
                    Dim colSel As List(Of participanteselecciones)
                    If idPlantilla = 2 Then
                        ' Participants qualify when they have a request date, a correct request
                        ' and a pickup flag matching the template, not pickup for 2 and pickup for
                        ' 3, ordered by ApellidosNombreNumeroColegiado. An empty result only shows
                        ' a message.
                        colSel = lstSel.Where(Function(X) X.FechaSolicitudVotoPorCorreo.HasValue And Not X.SolicitaRecogidaDocumentacionPresencial And X.SolicitudVotoPorCorreoCorrecta).ToList.OrderBy(Function(x) x.Colegiados.ApellidosNombreNumeroColegiado).ToList
                        If colSel.Count = 0 Then
                            DXMessageBox.Show("No existen colegiados con solicitud de voto por correo y Envío Postal.", "Atención")
                        End If
                    Else
                        colSel = lstSel.Where(Function(X) X.FechaSolicitudVotoPorCorreo.HasValue And X.SolicitaRecogidaDocumentacionPresencial And X.SolicitudVotoPorCorreoCorrecta).ToList.OrderBy(Function(x) x.Colegiados.ApellidosNombreNumeroColegiado).ToList
                        If colSel.Count = 0 Then
                            DXMessageBox.Show("No existen colegiados con solicitud de voto por correo y Recogida Presencial", "Atención")
                        End If
                    End If
                    If colSel.Count > 0 Then
                        Comun.ImprimirPlantilla(bd, plantilla.idPlantilla, colSel, False, 1, Nothing)
                    End If
                End If
            ' Same selection as templates 2 and 3, printed with the stub template instead of the
            ' envelope one.
            Case 4, 5
                Dim lstSel As List(Of participanteselecciones) = gcColegiados.ElementosSeleccionados.Cast(Of participanteselecciones).ToList
                If lstSel.Count = 0 Then
                    DXMessageBox.Show("Seleccione al menos un colegiado", "Atención")
                Else
                    Dim bdPrincipal As COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
                    Dim plantilla As plantillas = bdPrincipal.plantillas.First(Function(x) x.Codigo = "RESGUARDOELECCIONES")
                    Dim el As elecciones = Me.DataContext
                    Dim colSel As List(Of participanteselecciones)
                    If idPlantilla = 4 Then
                        colSel = lstSel.Where(Function(X) X.FechaSolicitudVotoPorCorreo.HasValue And Not X.SolicitaRecogidaDocumentacionPresencial And X.SolicitudVotoPorCorreoCorrecta).ToList.OrderBy(Function(x) x.Colegiados.ApellidosNombreNumeroColegiado).ToList
                        If colSel.Count = 0 Then
                            DXMessageBox.Show("No existen colegiados con solicitud de voto por correo y Envío Postal.", "Atención")
                        End If
                    Else
                        colSel = lstSel.Where(Function(X) X.FechaSolicitudVotoPorCorreo.HasValue And X.SolicitaRecogidaDocumentacionPresencial And X.SolicitudVotoPorCorreoCorrecta).ToList.OrderBy(Function(x) x.Colegiados.ApellidosNombreNumeroColegiado).ToList
                        If colSel.Count = 0 Then
                            DXMessageBox.Show("No existen colegiados con solicitud de voto por correo y Recogida Presencial", "Atención")
                        End If
                    End If
                    If colSel.Count > 0 Then
                        Comun.ImprimirPlantilla(bd, plantilla.idPlantilla, colSel, False, 1, Nothing)
                    End If
                End If

        End Select

    End Sub

    Private Sub tvColegiados_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvColegiados.CellValueChanged

    End Sub

    ''' <summary>
    ''' Commits the editor on every change, so the new value reaches the bound row while the user is
    ''' still in the cell.
    ''' </summary>
    Private Sub tvColegiados_CellValueChanging(sender As Object, e As CellValueChangedEventArgs) Handles tvColegiados.CellValueChanging
        tvColegiados.CommitEditing()
    End Sub

    ''' <summary>
    ''' Handles clicks on linked cells: both cases write the stored bytes into a random folder under
    ''' the stored name and open them with the associated program. The first uses the focused
    ''' participant's Ficheros, the second the focused request's PDF in Ficheros1, skipping requests
    ''' without one.
    ''' </summary>
    Private Sub ucEleccion_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Try
            Select Case Celda.Column.FieldName
                Case "VerResguardoVotoPorCorreoRecibido"
                    Dim s As participanteselecciones = gcColegiados.CurrentItem
                    Dim fich As String = tsl5.Utilidades.ObtieneDirectorioAleatorio & "\" & s.Ficheros.NombreFichero
                    IO.File.WriteAllBytes(fich, s.Ficheros.Fichero)
                    System.Diagnostics.Process.Start(fich)
                Case "NombreFichero"
                    Dim ss As solicitudesvotosporcorreo = gcSolicitudes.CurrentItem
                    If ss.Ficheros1 IsNot Nothing Then
                        Dim fich As String = tsl5.Utilidades.ObtieneDirectorioAleatorio & "\" & ss.Ficheros1.NombreFichero
                        IO.File.WriteAllBytes(fich, ss.Ficheros1.Fichero)
                        System.Diagnostics.Process.Start(fich)
                    End If
            End Select
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
