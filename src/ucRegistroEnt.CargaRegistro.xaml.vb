' Prepares the entry-register screen by choosing one of three sources for the entry: a new blank
' entry, a stored change-log snapshot, or the live database row. It then fills the recipient grids
' and the layout that depend on that entry. EstableceDCPrincipal runs the whole sequence. It
' decides the mode from _idLog, _idRegistro and FuerzaNuevo, loads or builds the entry into ra
' through ruEnt, and fills the person and department grids with preselected rows. It then sets the
' type-specific layout, the member combo and the action list, and binds the entry as DataContext
' last. The returned state tells the caller whether the screen is new, viewing, or was abandoned.
Imports tsWPF
Imports tsWPF.Comun
Imports bdCOASVD
Imports System.Data.Objects
Imports System.Data.Objects.DataClasses
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Data.Entity
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.Office.Utils
Imports DevExpress.RichEdit.Forms
Imports DevExpress.RichEdit.Export.Rtf
Imports DevExpress.Data.Mask
Imports DevExpress.RichEdit.Import.Rtf
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.Charts.Model
Imports System.Data.SqlClient


Partial Public Class ucRegistroEnt
    Inherits tsUserControl

    ''' <summary>
    ''' The entry on screen (ra), under the name the code below uses.
    ''' </summary>
    Private Property ruEnt As RegistroEntrada
        Get
            Return ra
        End Get
        Set(value As RegistroEntrada)
            ra = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nuevo, Visualizando or Refrescando. Refrescando comes only from cancelling the type
    ''' dialog, and in that case every later UI setup step is skipped. Grid preselection depends on
    ''' a list order: each selection loop walks the same collection, in the same order, that was
    ''' used to build the grid's ItemsSource, so a list index matches a grid row.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As EstadosAplicacion
        Try
            Dim Dest As New List(Of DestinatarioRegEnt)
            Dim DepDest As New List(Of DepDestinatarioRegEnt)
            Dim estado As EstadosAplicacion
            Dim IdxSeleccion As Integer
            ' A new entry is created only when no log item is being viewed and either the caller
            ' forces it or no existing record id is set. A log id always wins, even if FuerzaNuevo
            ' is true.
            If Not _idLog.HasValue AndAlso (FuerzaNuevo OrElse Not _idRegistro.HasValue) Then

                If Not perm.Nuevos Then Throw New Exception("No tiene permisos parara agregar nuevos registros")

                ' The type dialog comes before any entry is built. Cancelling it closes the whole
                ' dock panel instead of leaving an empty form.
                Dim FormSelTip As New dxwClaseRegistroEntrada()
                If Not FormSelTip.ShowDialog() = True Then
                    dm.DockController.RemovePanel(docpanel)
                    estado = EstadosAplicacion.Refrescando
                Else

                    estado = EstadosAplicacion.Nuevo

                    ruEnt = New RegistroEntrada()
                    ruEnt.RecibidoPorVentanillaUnica = False
                    ruEnt.EmailAcuseRecibo = ""
                    ruEnt.SolicitaCopiaRegistrada = False
                    ' Both dates come from the database server clock rather than the local
                    ' machine, so a new entry starts with identical entry and document dates.
                    ruEnt.FechaEntrada = Utilidades.AhoraSqlServer(bd)
                    ruEnt.FechaDocumento = ruEnt.FechaEntrada
                    ruEnt.PosicionSello = 3
                    ' New entries start at Version 2. Later, that value makes the per-person
                    ' recipient grid (Version <= 1 only) get skipped when viewing them.
                    ruEnt.Version = 2

                    ' _idTramite is consumed once and cleared, so a later call without a new
                    ' procedure id does not reuse it.
                    If _idTramite.HasValue Then
                        ruEnt.idTramite = _idTramite
                        _idTramite = Nothing
                        ' Contact data is copied from the earliest outgoing record of the same
                        ' procedure, ordered by FechaCreacion. Only when there is none does it
                        ' fall back to the earliest incoming record, ordered by FechaPreparacion.
                        ' A linked member takes precedence over an entity in both cases.
                        Dim RegSal = (From x In bd.RegistroSalida Where x.idTramite = ruEnt.idTramite Order By x.FechaCreacion).FirstOrDefault
                        If Not RegSal Is Nothing Then
                            If RegSal.idColegiado IsNot Nothing Then
                                ruEnt.EmailAcuseRecibo = RegSal.Colegiados.Email
                                ruEnt.idColegiado = RegSal.idColegiado
                                ruEnt.Telefono = RegSal.Colegiados.Telefono1
                            Else
                                ruEnt.idComunicante = RegSal.idEntidad
                                ruEnt.EmailAcuseRecibo = RegSal.Entidades.Email
                                ruEnt.Telefono = RegSal.Entidades.Telefono1
                            End If
                        Else
                            Dim RegEnt = (From x In bd.RegistroEntrada Where x.idTramite = ruEnt.idTramite Order By x.FechaPreparacion).FirstOrDefault
                            If Not RegEnt Is Nothing Then
                                If RegEnt.idColegiado IsNot Nothing Then
                                    ruEnt.idColegiado = RegEnt.idColegiado
                                    ruEnt.EmailAcuseRecibo = RegEnt.Colegiados.Email
                                    ruEnt.Telefono = RegEnt.Colegiados.Telefono1
                                Else
                                    ruEnt.idComunicante = RegEnt.idComunicante
                                    ruEnt.EmailAcuseRecibo = RegEnt.Entidades.Email
                                    ruEnt.Telefono = RegEnt.Entidades.Telefono1
                                End If

                            End If
                        End If
                    End If

                    ruEnt.Tipo = FormSelTip.Seleccionado

                    ' The new-entry department grid lists every department sorted by name. Rows
                    ' are marked as destinations only when another entry of the same procedure
                    ' already had that department as a recipient.
                    Dim l = bd.Departamentos.OrderBy(Function(x) x.Nombre).ToList

                    For Each Lb In l

                        Dim dd As New DepDestinatarioRegEnt
                        With dd
                            .idDepartamento = Lb.idDepartamento
                            .Nombre = Lb.Nombre
                            .CorreoElectronico = Lb.email

                        End With
                        DepDest.Add(dd)

                    Next
                    gcDepDestinatarios.ItemsSource = DepDest


                    If ruEnt.idTramite.HasValue Then
                        ' Collects the department ids that earlier entries of this procedure were
                        ' sent to; rows with no department are excluded before .Value is read.
                        Dim LR = (From x In bd.DestinatariosRegEnt Where x.RegistroEntrada.idTramite = ruEnt.idTramite And x.idDepartamento IsNot Nothing).ToList.Select(Function(x) x.idDepartamento.Value).ToList
                        IdxSeleccion = 0
                        ' Example: if DepDest holds departments A, B, C in that order and LR
                        ' contains only B's id, IdxSeleccion is 1 at B. The grid row for list
                        ' index 1 gets selected.
                        For Each Registro In DepDest
                            If LR.Contains(Registro.idDepartamento) Then
                                Dim row = gcDepDestinatarios.GetRowHandleByListIndex(IdxSeleccion)
                                Me.gcDepDestinatarios.SelectItem(row)

                            End If
                            IdxSeleccion += 1
                        Next
                    End If
                    ' An archive consultation gets one empty consultation child at creation. The
                    ' later binding of tiConsultaAArchivo relies on consultasaarchivo having an
                    ' item.
                    If ruEnt.Tipo = RegistroEntrada.TipoRegistroEntradaEnum.ConsultaAArchivo Then
                        Dim c As New consultasaarchivo
                        ruEnt.consultasaarchivo.Add(c)
                    End If
                End If

            Else ' (Ficha ya existente)


                ' Existing entries open in viewing mode, whether they come from a log snapshot or
                ' from the database.
                estado = EstadosAplicacion.Visualizando
                ' FICHEROS DE UN LOG ITEM
                If _idLog.HasValue Then
                    ' Any failure while rebuilding the snapshot is replaced by one generic
                    ' message, and the original exception is not kept.
                    Try
                        Dim Mi = (From x In bd.Logs Where x.idLog = Me._idLog).First
                        ' The log stores the entry as XML. Its recipients and attachments are
                        ' stored in separate related logs tagged DESTINATARIOSRE and
                        ' ARCHIVOSADJUNTOSRE, and are added back to the deserialized entry here.
                        ruEnt = tsl5.Utilidades.deserializar(Mi.LogXML, GetType(RegistroEntrada))
                        If (From x In bd.Logs Where x.idRelacionado = Mi.idLog And x.Aplicacion = "DESTINATARIOSRE").Any Then
                            Dim Mi_DestinatariosRE = (From x In bd.Logs Where x.idRelacionado = Mi.idLog And x.Aplicacion = "DESTINATARIOSRE").First
                            For Each fRE In tsl5.Utilidades.deserializar(Mi_DestinatariosRE.LogXML, GetType(List(Of DestinatariosRegEnt)))
                                ruEnt.DestinatariosRegEnt.Add(fRE)
                            Next
                            ' The deserialized entry does not come with its entity loaded from the
                            ' context, so the communicating entity is fetched again by id. The
                            ' same lookup is repeated after attachments, and First throws if the
                            ' id no longer exists.
                            If ruEnt.idComunicante IsNot Nothing Then
                                ruEnt.Entidades = (From x In bd.Entidades Where x.idEntidad = ruEnt.idComunicante).First
                            End If
                        End If
                        If (From x In bd.Logs Where x.idRelacionado = Mi.idLog And x.Aplicacion = "ARCHIVOSADJUNTOSRE").Any Then
                            Dim Mi_archivosajuntosre = (From x In bd.Logs Where x.idRelacionado = Mi.idLog And x.Aplicacion = "ARCHIVOSADJUNTOSRE").First
                            For Each fs In tsl5.Utilidades.deserializar(Mi_archivosajuntosre.LogXML, GetType(List(Of archivosadjuntosre)))
                                ruEnt.archivosadjuntosre.Add(fs)
                            Next
                            If ruEnt.idComunicante IsNot Nothing Then
                                ruEnt.Entidades = (From x In bd.Entidades Where x.idEntidad = ruEnt.idComunicante).First
                            End If
                        End If
                    Catch ex As Exception
                        Throw New Exception("No ha sido posible mostrar el registro del cambio.")
                    End Try
                    ' Confidentiality is checked only after the snapshot is rebuilt, because the
                    ' flag is read from the deserialized data.
                    If ruEnt.Confidencial And Not Utilidades.PermisoConfidenciales Then Throw New Exception("No tiene permisos para visualizar este registro")
                Else
                    ruEnt = (From r In bd.RegistroEntrada Select r Where r.idRegistroEntrada = _idRegistro.Value).First

                    ' The confidentiality check runs on live records and on logged versions.
                    If ruEnt.Confidencial And Not Utilidades.PermisoConfidenciales Then Throw New Exception("No tiene permisos para visualizar este registro")

                    ' Entries below Version 2 with no attachment rows get one synthetic attachment
                    ' named after the registration number. Example: an entry numbered 1234 with
                    ' Version 1 and no attachments shows "1234.pdf" with Tipo 0.
                    If (ruEnt.Version Is Nothing OrElse ruEnt.Version < 2) AndAlso ruEnt.archivosadjuntosre.Count = 0 Then
                        Dim fichero As New archivosadjuntosre
                        With fichero
                            .Descripcion = "Archivo Adjunto"
                            .NombreArchivo = ruEnt.NumeroRegistro.ToString & ".pdf"
                            .Tipo = 0

                        End With
                        ruEnt.archivosadjuntosre.Add(fichero)
                    End If

                End If

                ' The per-person recipient grid is built only for Version Nothing or 1. For
                ' Version 2 entries gcDestinatarios keeps no items source from this method, and
                ' only departments are shown.
                If ruEnt.Version Is Nothing OrElse ruEnt.Version <= 1 Then
                    Dim leidos = (From x In ruEnt.DestinatariosRegEnt Where x.idPersona IsNot Nothing Select x.idPersona).ToList
                    Dim ListadoPersonas As List(Of Personas)
                    ' Snapshot recipients come from XML, so their people are looked up in the
                    ' database by id. Live recipients use the loaded navigation property directly.
                    If _idLog.HasValue Then
                        ListadoPersonas = (From x In bd.Personas Where leidos.Contains(x.idPersona)).ToList
                    Else
                        ListadoPersonas = (From x In ruEnt.DestinatariosRegEnt Where x.idPersona IsNot Nothing Select x.Personas).ToList
                    End If

                    ' Past recipients are merged with everyone currently marked as an entry
                    ' receiver and not withdrawn. Union removes repeated entries, so a current
                    ' receiver who was also a recipient is not listed twice.
                    Dim ListadoPersonasVigentes As List(Of Personas) = (From x In bd.Personas Where x.ReceptorRegistroEntrada AndAlso x.FechaBaja Is Nothing).ToList
                    Dim favs As List(Of Personas) = ListadoPersonas.Union(ListadoPersonasVigentes).ToList
                    For Each f In favs
                        Dim persDest As New DestinatarioRegEnt
                        With persDest
                            .idPersona = f.idPersona
                            .ApellidosNombre = f.ApellidosNombre
                            .EnviarACorreoDirecto = False
                            .CorreoElectronico = f.CorreoElectronico
                            ' A person without a matching recipient row keeps the defaults: no
                            ' direct mail and their own address. A matching row supplies the
                            ' direct-mail flag and, if a mail was sent, the mail's actual address
                            ' and send date.
                            If ruEnt.DestinatariosRegEnt.Any(Function(x) x.idPersona.Equals(f.idPersona)) Then
                                Dim dre As DestinatariosRegEnt = ruEnt.DestinatariosRegEnt.First(Function(x) x.idPersona.Equals(f.idPersona))

                                .EnviarACorreoDirecto = dre.EnviarACorreoDirecto
                                If dre.idCorreo IsNot Nothing Then
                                    .idCorreo = dre.idCorreo
                                    ' In a snapshot the recipient's mail has to be read from
                                    ' Correos by id, since navigation properties are not available
                                    ' there. First throws if that mail row is missing.
                                    If _idLog.HasValue Then
                                        Dim Cor = (From X In bd.Correos Where X.idCorreo = dre.idCorreo).First
                                        .CorreoElectronico = Cor.Destinatario
                                        .FechaEnvio = Cor.FechaEnvio
                                    Else
                                        .CorreoElectronico = dre.Correos.Destinatario
                                        .FechaEnvio = dre.Correos.FechaEnvio
                                    End If
                                End If
                            End If
                        End With
                        Dest.Add(persDest)
                    Next
                    gcDestinatarios.ItemsSource = Dest


                    IdxSeleccion = 0
                    ' This loop walks favs, the same list and order used to build Dest, so
                    ' IdxSeleccion points at the matching grid row.
                    For Each Registro In favs
                        If ruEnt.DestinatariosRegEnt.Any(Function(x) x.idPersona.Equals(Registro.idPersona)) Then
                            Dim row = gcDestinatarios.GetRowHandleByListIndex(IdxSeleccion)
                            Me.gcDestinatarios.SelectItem(row)

                        End If
                        IdxSeleccion += 1
                    Next

                End If

                ' Cargamos departamentos
                Dim LeidosD As List(Of Integer) = (From x In ruEnt.DestinatariosRegEnt Where x.idDepartamento IsNot Nothing).ToList.Select(Function(x) x.idDepartamento.Value).ToList
                Dim ListadoDepartamentos As List(Of Departamentos)

                If _idLog.HasValue Then
                    ListadoDepartamentos = (From x In bd.Departamentos Where LeidosD.Contains(x.idDepartamento)).ToList
                Else
                    ListadoDepartamentos = (From x In ruEnt.DestinatariosRegEnt Where x.idDepartamento IsNot Nothing Select x.Departamentos).ToList
                End If
                ' Every department is merged in, so the grid offers all departments, not just past
                ' recipients. The result follows the order of the union, not sorted by name.
                Dim lProces As List(Of Departamentos) = (From x In bd.Departamentos).ToList


                Dim fd As List(Of Departamentos) = ListadoDepartamentos.Union(lProces).ToList

                For Each D In fd

                    Dim DepDestRE As New DepDestinatarioRegEnt
                    With DepDestRE
                        .idDepartamento = D.idDepartamento
                        .Nombre = D.Nombre
                        .EnviarACorreoDirecto = False
                        .CorreoElectronico = D.email
                        ' Besides mail data, a matched department carries the date it viewed the
                        ' entry. Unmatched departments get Nothing for that date.
                        If ruEnt.DestinatariosRegEnt.Any(Function(x) x.idDepartamento.Equals(D.idDepartamento)) Then

                            Dim dre As DestinatariosRegEnt = ruEnt.DestinatariosRegEnt.First(Function(x) x.idDepartamento.Equals(D.idDepartamento))

                            .EnviarACorreoDirecto = dre.EnviarACorreoDirecto
                            If dre.idCorreo IsNot Nothing Then
                                .idCorreo = dre.idCorreo
                                ' Same snapshot rule as for people: mail data is fetched by id
                                ' from Correos when viewing a log, and through the navigation
                                ' property otherwise.
                                If _idLog.HasValue Then
                                    Dim Cor = (From X In bd.Correos Where X.idCorreo = dre.idCorreo).First
                                    .CorreoElectronico = Cor.Destinatario
                                    .FechaEnvio = Cor.FechaEnvio
                                Else
                                    .CorreoElectronico = dre.Correos.Destinatario
                                    .FechaEnvio = dre.Correos.FechaEnvio
                                End If
                            End If
                            .FechaVistoDepartamento = dre.FechaVistoDepartamento
                        Else
                            .FechaVistoDepartamento = Nothing
                        End If

                    End With
                    DepDest.Add(DepDestRE)

                Next
                ' DepDest is empty here in this branch, since only the new-entry branch filled it.
                ' Its order therefore equals fd, and the index-based selection below lines up.
                IdxSeleccion = 0
                gcDepDestinatarios.ItemsSource = DepDest

                For Each Registro In fd

                    If ruEnt.DestinatariosRegEnt.Any(Function(x) x.idDepartamento.Equals(Registro.idDepartamento)) Then
                        Dim row = gcDepDestinatarios.GetRowHandleByListIndex(IdxSeleccion)
                        Me.gcDepDestinatarios.SelectItem(row)

                    End If
                    IdxSeleccion += 1
                Next

                ' The history grid shows every log stored for this entry id under the
                ' REGISTROENTRADA application tag. Selecting one is what leads back here with
                ' _idLog set.
                Me.gcLogs.ItemsSource = (From x In bd.Logs Where (x.id = Me.ruEnt.idRegistroEntrada And x.Aplicacion = "REGISTROENTRADA"))

            End If

            ' Rellenamos el CBA.F
            If estado <> EstadosAplicacion.Refrescando Then

                ' Entries with no type are treated as Normal. This assignment changes the entity,
                ' not just the display.
                If ruEnt.Tipo Is Nothing Then
                    ruEnt.Tipo = RegistroEntrada.TipoRegistroEntradaEnum.Normal
                End If

                ' Normal and NoNormativo share the same layout. Only an archive consultation shows
                ' its tab, relabels the subject field, and hides the expone and solicita fields.
                Select Case ruEnt.Tipo
                    Case RegistroEntrada.TipoRegistroEntradaEnum.Normal
                        Me.tiConsultaAArchivo.Visibility = Windows.Visibility.Collapsed
                        Me.liAsunto.Label = "Asunto"
                        Me.liExpone.Visibility = Windows.Visibility.Visible
                        Me.liSolicita.Visibility = Windows.Visibility.Visible
                    Case RegistroEntrada.TipoRegistroEntradaEnum.NoNormativo
                        Me.tiConsultaAArchivo.Visibility = Windows.Visibility.Collapsed
                        Me.liAsunto.Label = "Asunto"
                        Me.liExpone.Visibility = Windows.Visibility.Visible
                        Me.liSolicita.Visibility = Windows.Visibility.Visible
                    Case RegistroEntrada.TipoRegistroEntradaEnum.ConsultaAArchivo
                        Me.tiConsultaAArchivo.Visibility = Windows.Visibility.Visible

                        Me.liAsunto.Label = "Objeto de la consulta"
                        Me.liExpone.Visibility = Windows.Visibility.Collapsed
                        Me.liSolicita.Visibility = Windows.Visibility.Collapsed
                End Select

                Me.gcFicheros.ItemsSource = ruEnt.archivosadjuntosre

                ' Only the first consultation child is bound. Its temporary data is filled only
                ' when viewing, not for a freshly created blank consultation.
                If Me.ruEnt.consultasaarchivo.Any Then
                    Dim consulta = Me.ruEnt.consultasaarchivo.First

                    Me.tiConsultaAArchivo.DataContext = consulta
                    ' Si estamos entodo el caso cargamos la ficha temporal
                    If estado = EstadosAplicacion.Visualizando Then consulta.RellenaDatosTmp()

                End If

                ' Ponemos posibles Acciones

                Dim oAcciones As New List(Of Accion)
                ' First throws if the CBA.F enumeration does not exist, and that error is
                ' rewrapped by the outer catch.
                Dim idEnumeracioncba = (From x In bd.Enumeraciones Where x.Codigo = "CBA.F").First.idEnumeracion
                Dim idCBA As Integer?
                idCBA = Nothing
                If ruEnt.idColegiado IsNot Nothing Then idCBA = ruEnt.idColegiado
                ' Members whose leaving cause is CBA.F are excluded, except the member already
                ' linked to this entry. Without that exception an existing link would point at an
                ' item missing from the combo.
                Dim lcolegiados = ColegiadoReducido.ListadoColegiadoReducido((From x In bd.Colegiados Where (x.idCausaBaja Is Nothing OrElse x.idCausaBaja <> idEnumeracioncba) OrElse (idCBA IsNot Nothing AndAlso x.idColegiado = idCBA) Order By x.Apellidos, x.Nombre, x.NumeroColegiado))
                cbColegiado.ItemsSource = lcolegiados

                ' Adding documents is offered for every type except archive consultations.
                ' Replacing the entry with a new one is always offered, so oAcciones is never
                ' empty and First is safe to call.
                If ruEnt.Tipo <> RegistroEntrada.TipoRegistroEntradaEnum.ConsultaAArchivo Then oAcciones.Add(New Accion With {.idAccion = 1, .Descripcion = "AÑADIR DOCUMENTOS"})
                oAcciones.Add(New Accion With {.idAccion = 2, .Descripcion = "ANULAR REGISTRO ACTUAL CON UN REGISTRO NUEVO"})
                ContenedorAplicacion.cbAcciones.ItemsSource = oAcciones
                ContenedorAplicacion.beAcciones.EditValue = oAcciones.First.idAccion

                ' The DataContext is set last, so bindings see the entry only after its type,
                ' children and defaults are final.
                Me.DataContext = ruEnt

            End If

            Return estado

        Catch ex As Exception
            ' Every failure is rethrown with the same message and the original exception attached
            ' as the inner exception, so callers can show the message directly.
            Throw New Exception(ex.Message, ex)
        End Try

    End Function


End Class
