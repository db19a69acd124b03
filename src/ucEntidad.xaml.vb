' Edits one communicating entity (table Entidades, keyed by idEntidad) inside a generic
' header/line screen run by tsWPF.ApCabLin, which works with this control through IApCabLin. The
' host hands over its ApCabLin and asks for a context, which creates the COASVDEntities that every
' later query uses. It then asks for the data context, which loads the entity, its filtered
' incoming and outgoing registers and the combo sources. ApCabLin events then drive field
' validation, the duplicate-CIF check on save, refusal to delete linked entities and opening
' register rows from the grids. Changing any of the four date pickers reloads the register lists.
Imports System.Windows
Imports bdCOASVD
Imports tsWPF
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Core

Public Class ucEntidad : Implements IApCabLin
    ''' <summary>
    ''' Shared data context, created by ObtieneContexto; permissions, validation, loading and the
    ''' event handlers all query through it, so ObtieneContexto must run before any of them.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' Set by EstableceApCabLin; WithEvents routes its AntesEliminar, AntesGuardar, Enlazar and
    ''' ValidarControl events to the handlers below, and each handler reads the current entity from
    ''' its DataContext.
    ''' </summary>
    Private WithEvents apCL As tsWPF.ApCabLin
    Dim _TipoEntidad As String
    Public Sub New(TipoEntidad As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        _TipoEntidad = TipoEntidad

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub


    ''' <summary>
    ''' These three constants describe the screen to the host: a fixed title, idEntidad as the key
    ''' field and Entidades as the base table.
    ''' </summary>
    ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Comunicante"
        End Get
    End Property

    ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idEntidad"
        End Get
    End Property

    ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "Entidades"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        ' Each call replaces bd, so entities loaded before the call belong to the previous
        ' context.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        ' Permissions are read for the key "AP.ADMINISTRATIVOS" and the current user through bd.
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)
    End Function


    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        ' The tab is titled with the entity's RazonSocial.
        Dim Entidad = DirectCast(apCL.DataContext(), Entidades)
        Return Entidad.RazonSocial
    End Function

    Private Sub apCL_AntesEliminar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesEliminar
        Dim Entidad = DirectCast(apCL.DataContext(), Entidades)
        ' Deletion is refused while the entity has rows in any of the five related collections;
        ' Cancelar stops the host from deleting, and the message is keyed "1".
        If Entidad.ArqInter.Any() Or Entidad.Propiedades.Any() Or Entidad.Colaboradores.Any() Or Entidad.RegistroEntrada.Any() Or Entidad.RegistroSalida.Any() Then
            Cancelar = True
            MensajesError = New Hashtable
            MensajesError.Add("1", "No se puede eliminar esta entidad si pertenece a algún documento o a algún registro de entrada/salida")
            Exit Sub
        End If
        ' Removes any error still stored under key "1", the key used for the refusal messages, so
        ' a successful check leaves none behind.
        apCL.ErroresValidacion.EliminaError("1")
        Cancelar = False
    End Sub

    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable) Handles apCL.AntesGuardar
        Dim drg = DirectCast(apCL.DataContext(), Entidades)
        ' Every saved entity is marked as a communicator before the duplicate check runs.
        drg.EsComunicante = True
        If drg.CIF.NothingAVacio <> "" Then
            ' The duplicate check runs only while adding, and only against entities with no
            ' idColegiadoAlta; an empty CIF skips it.
            If apCL.Estado = EstadosCablin.Añadiendo And bd.Entidades.Any(Function(x) x.CIF = drg.CIF And Not x.idColegiadoAlta.HasValue) Then
                Cancelar = True
                MensajesError = New Hashtable
                ' The message names the RazonSocial of the first such entity so the user can find
                ' the existing record.
                MensajesError.Add("1", "Ya existe una entidad con ese mismo cif (" & bd.Entidades.First(Function(x) x.CIF = drg.CIF And Not x.idColegiadoAlta.HasValue).RazonSocial & ")")
            End If
        End If

    End Sub


    Private Sub apCL_Cargado() Handles apCL.Cargado

    End Sub
    Private Sub apCL_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        ' Finds the grid that owns the clicked cell; the grid name and the column's FieldName,
        ' both compared in lower case, pick the action.
        Dim GridControl = DirectCast(DirectCast(Celda.View, DevExpress.Xpf.Grid.TableView).DataControl, tsWPF.tsGridControl)
        Select Case GridControl.Name.ToLower
            Case "gcregistrosentrada"
                Select Case Celda.Column.FieldName.ToLower
                    Case "verdocumento"
                        Dim drh As RegistroEntrada = gcRegistrosEntrada.CurrentItem
                        ' Only the first attachment of the incoming register is shown; when there
                        ' is none the user is told and nothing opens.
                        Dim drd = bd.archivosadjuntosre.FirstOrDefault(Function(x) x.idRegistroEntrada = drh.idRegistroEntrada)
                        If drd Is Nothing Then
                            DXMessageBox.Show("El registro no tiene ningún documento adjunto", "Atención")
                        Else
                            ucRegistroEnt.VisualizaArchivoAdjunto(bd, drd, drh.FechaRegistro.HasValue)
                        End If
                    Case Else
                        Dim dr As RegistroEntrada = gcRegistrosEntrada.CurrentItem
                        ' Any other column opens the selected incoming register in its own tab.
                        Dim ap As New ucRegistroEnt(dr.idRegistroEntrada, Nothing, Nothing)
                        FuncionesDinamicas.AbrirApEnPestaña(ap, "")
                End Select
            Case "gcregistrossalida"
                Select Case Celda.Column.FieldName.ToLower
                    Case "verdocumento"
                        Dim dr As RegistroSalida = gcRegistrosSalida.CurrentItem
                        ucRegistroSalida.VisualizaDocumento(bd, dr)
                    Case Else
                        Dim dr2 As RegistroSalida = gcRegistrosSalida.CurrentItem
                        Dim ap As New ucRegistroSalida()
                        ' The host window must be a dxwInicio, since its grupodoc is passed on;
                        ' the host's configuration, connection and extra parameters are reused to
                        ' open the outgoing register by id.
                        Dim inicio As dxwInicio = Window.GetWindow(Me)
                        Comun.AbrirUcCL(ap, inicio.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, dr2.idRegistroSalida, True)
                End Select
        End Select
    End Sub

    Private Sub ucEntidad_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Try
            ' The field's metadata is reached late-bound through the sender's parent; when it is
            ' Nothing, no field rule applies.
            Dim Prop As PropiedadesTS = sender.parent.propiedadests
            If Prop IsNot Nothing Then
                Dim Entidad = DirectCast(apCL.DataContext(), Entidades)
                Select Case Prop.NombreCampo.ToLower
                    Case "codigopostal"
                        If e.Value IsNot Nothing Then
                            Dim CodigoPostal = e.Value.ToString
                            ' A postcode is matched exactly first; if nothing matches, its first
                            ' three characters plus "00" are tried, so "28013" falls back to
                            ' "28000". A code of two or fewer characters is retried unchanged.
                            Dim qr = (From c In bd.CodigosPostales Where c.CodigoPostal = CodigoPostal Select c.Municipios).ToArray
                            If qr.Count = 0 Then
                                If CodigoPostal.Length > 2 Then CodigoPostal = CodigoPostal.Substring(0, 3) & "00"
                                qr = (From c In bd.CodigosPostales Where c.CodigoPostal = CodigoPostal Select c.Municipios).ToArray
                            End If
                            If qr.Count > 0 Then
                                ' On a match, town and province are filled from the first
                                ' municipality found.
                                Entidad.Poblacion = qr.First.Nombre
                                Entidad.Provincia = qr.First.Provincias.Nombre
                            End If
                        End If
                    Case "poblacion"
                        If e.Value IsNot Nothing Then
                            Dim Poblacion = e.Value.ToString
                            ' Typing a town fills only the province, taken from the first
                            ' municipality with exactly that name.
                            Dim qr = (From p In bd.Municipios Where p.Nombre = Poblacion)
                            If qr.Count > 0 Then
                                Entidad.Provincia = qr.First.Provincias.Nombre
                            End If
                        End If
                    Case "cif"
                        ' Any earlier CIF error is cleared before the new value is checked.
                        apCL.ErroresValidacion.EliminaError("cif")
                        If e.Value IsNot Nothing Then
                            Dim CIF As String = tsl5.Utilidades.CalculoLetraCif(CStr(e.Value))
                            ' When CalculoLetraCif returns something other than the upper-cased
                            ' input, the result is written to the entity and returned through
                            ' ValorOriginalCambiado, so the editor shows the corrected value.
                            If CIF <> e.Value.ToString.ToUpper Then
                                Entidad.CIF = CIF
                                ValorOriginalCambiado = CIF
                            End If
                            'Si estamos añadiendo, puede ser que ya exista la entidad con ese cif
                            If apCL.Estado = EstadosCablin.Añadiendo Then
                                If bd.Entidades.Any(Function(x) x.CIF = CIF AndAlso Not x.idColegiadoAlta.HasValue) Then
                                    Dim E2 = bd.Entidades.First(Function(x) x.CIF = CIF AndAlso Not x.idColegiadoAlta.HasValue)
                                    ' An existing communicator with this CIF is a hard stop; the
                                    ' exception is caught below, shown to the user, and marks the
                                    ' value invalid.
                                    If E2.EsComunicante = True Then Throw New Exception("Ya existe un comunicante con el mismo cif")
                                    If DXMessageBox.Show("Ya existen datos de la persona/sociedad con este cif. ¿Desea Recuperar dichos datos?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                                        ' Accepting rebinds the screen to the existing record and
                                        ' switches to editing; Exit Select skips the exception
                                        ' that otherwise rejects the CIF.
                                        apCL.EstableceDataContext(E2.idEntidad, False)
                                        apCL.Estado = EstadosCablin.Editando
                                        Exit Select
                                    End If
                                    Throw New Exception("Ya existe una persona/sociedad con el mismo cif")
                                End If

                            End If
                        End If
                    Case "cifrepresentante"
                        apCL.ErroresValidacion.EliminaError("cifrepresentante")
                        If e.Value IsNot Nothing Then
                            ' The representative's CIF gets the same correction, with no duplicate
                            ' search.
                            Dim CIF As String = tsl5.Utilidades.CalculoLetraCif(CStr(e.Value))
                            If CIF <> e.Value.ToString.ToUpper Then
                                Entidad.CIFRepresentante = CIF
                                ValorOriginalCambiado = CIF
                            End If

                        End If
                End Select
            End If
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Error")
            ' Every failure in this handler, whether a rule thrown above or a query error, ends as
            ' a message plus an invalid value, never an unhandled exception.
            e.IsValid = False
        End Try
    End Sub

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
    End Sub


    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim drd As Entidades = Nothing
        Try
            ' Nothing asks for a new entity with no idColegiadoAlta; otherwise the key is
            ' converted with CInt, and First throws when no entity has that id.
            If ValorCampoIndice Is Nothing Then
                drd = New Entidades
                drd.idColegiadoAlta = Nothing
            Else
                Dim idEntidad = CInt(ValorCampoIndice)
                drd = (From r In bd.Entidades Where r.idEntidad = idEntidad).First
            End If
            ' The queries are only composed here and run at ToList, so the date and
            ' confidentiality filters added below all reach the database as one query per grid.
            Dim RegEnt = bd.RegistroEntrada.Where(Function(x) x.idComunicante = drd.idEntidad).OrderBy(Function(x) x.FechaEntrada)
            Dim RegSal = bd.RegistroSalida.Where(Function(x) x.idEntidad = drd.idEntidad).OrderBy(Function(x) x.FechaCreacion)
            If deFechaInicioEntrada.EditValue IsNot Nothing Then
                Dim fechaincio = CDate(deFechaInicioEntrada.EditValue)
                ' The start date is inclusive and the end date exclusive: a start at midnight of
                ' one day and an end at midnight of the next keep just that day's entries.
                RegEnt = RegEnt.Where(Function(x) x.FechaEntrada >= fechaincio).OrderBy(Function(x) x.FechaEntrada)
            End If
            If deFechaFinalEntrada.EditValue IsNot Nothing Then
                Dim fechafin = CDate(deFechaFinalEntrada.EditValue)
                RegEnt = RegEnt.Where(Function(x) x.FechaEntrada < fechafin).OrderBy(Function(x) x.FechaEntrada)
            End If
            If deFechaInicioSalida.EditValue IsNot Nothing Then
                Dim fechaincio = CDate(deFechaInicioSalida.EditValue)
                RegSal = RegSal.Where(Function(x) x.FechaCreacion >= fechaincio).OrderBy(Function(x) x.FechaCreacion)
            End If
            If deFechaFinalSalida.EditValue IsNot Nothing Then
                Dim fechafin = CDate(deFechaFinalSalida.EditValue)
                RegSal = RegSal.Where(Function(x) x.FechaCreacion < fechafin).OrderBy(Function(x) x.FechaCreacion)
            End If
            ' The address-type combo lists the enumerations of group "TD"; both combo sources are
            ' reloaded on every call.
            Dim lsttd = (From t In bd.Enumeraciones Where t.GruposEnumeraciones.Grupo = "TD").ToList
            cbTipoDomicilio.ItemsSource = lsttd
            cbPoblacion.ItemsSource = bd.ObtieneMunicipios
            Me.DataContext = drd
            ' Users without the confidential permission never receive confidential registers in
            ' either grid.
            If Not Utilidades.PermisoConfidenciales Then
                RegEnt = RegEnt.Where(Function(x) x.Confidencial = False)
                RegSal = RegSal.Where(Function(x) x.Confidencial = False)
            End If

            gcRegistrosEntrada.ItemsSource = RegEnt.ToList
            gcRegistrosSalida.ItemsSource = RegSal.ToList
            Return drd

        Catch ex As Exception
            ' Any failure is rethrown with the same message, keeping the original exception as the
            ' inner one.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function

    Private Sub deFechaInicioEntrada_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles deFechaInicioEntrada.EditValueChanged
        ' The entity's id is passed when one is bound. Otherwise DataContext itself is passed, and
        ' Nothing yields a new empty entity. In those cases both lists are rebuilt with the new dates;
        ' an unsaved entity (id zero) has no entries and is left as it is.
        If TypeOf DataContext Is Entidades AndAlso DirectCast(DataContext, Entidades).idEntidad = 0 Then Exit Sub
        ObtieneDataContext(If(TypeOf DataContext Is Entidades, DirectCast(DataContext, Entidades).idEntidad, DataContext))
    End Sub

    ''' <summary>
    ''' Same reload as the start-of-entries picker, for the end of the entries range.
    ''' </summary>
    Private Sub deFechaFinalEntrada_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles deFechaFinalEntrada.EditValueChanged
        If TypeOf DataContext Is Entidades AndAlso DirectCast(DataContext, Entidades).idEntidad = 0 Then Exit Sub
        ObtieneDataContext(If(TypeOf DataContext Is Entidades, DirectCast(DataContext, Entidades).idEntidad, DataContext))
    End Sub

    ''' <summary>
    ''' Same reload, for the end of the outgoing range; it also rebuilds the entries list.
    ''' </summary>
    Private Sub deFechaFinalSalida_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles deFechaFinalSalida.EditValueChanged
        If TypeOf DataContext Is Entidades AndAlso DirectCast(DataContext, Entidades).idEntidad = 0 Then Exit Sub
        ObtieneDataContext(If(TypeOf DataContext Is Entidades, DirectCast(DataContext, Entidades).idEntidad, DataContext))
    End Sub

    ''' <summary>
    ''' Same reload, for the start of the outgoing range.
    ''' </summary>
    Private Sub deFechaInicioSalida_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles deFechaInicioSalida.EditValueChanged
        If TypeOf DataContext Is Entidades AndAlso DirectCast(DataContext, Entidades).idEntidad = 0 Then Exit Sub
        ObtieneDataContext(If(TypeOf DataContext Is Entidades, DirectCast(DataContext, Entidades).idEntidad, DataContext))
    End Sub


End Class
