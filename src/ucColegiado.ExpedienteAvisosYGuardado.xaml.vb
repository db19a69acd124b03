' Code-behind for the member control's state handling, its history and notices grids, and what
' happens after a save. When the control enters query state, it either unlocks the whole form or
' locks only the member-number field, depending on _idLog and a permission lookup. Modal dialogs
' fill the history row's subtype and the notice row's municipality. After a save, it queues update
' records and history entries for a changed number or NIF, commits them in one SaveChanges, asks
' the internal WCF service to generate the member directory, and reloads the log grid.
Imports System.Data.Objects.SqlClient
Imports System.Data.SqlClient
Imports bd = bdCOASVD
Imports System.Windows
Imports System.Windows.Threading
Imports System.IO
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports bdt = bdCOASVD.Tablas
Imports DevExpress.Spreadsheet

Imports DevExpress.Xpf.Bars
Imports tsWPF
Imports System.Data.Objects
Imports tsWPF.Comun
Imports bdCOASVD
Imports ComunSolderel

Partial Public Class ucColegiado
    Inherits tsUserControl

    ''' <summary>
    ''' Only the Consulta state is handled. With _idLog set, the form is made editable. Otherwise,
    ''' without the "Otros" permission on "CAMNCO", only liNumeroColegiado is locked.
    ''' </summary>
    Private Sub ucColegiado_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosAplicacion.Consulta
                Dim xPermisos As tsWPF.Permisos
                If _idLog.HasValue Then
                    MyBase.EstableceSoloLectura(False)
                Else
                    xPermisos = bdCOASVD.Permisos.ObtienePermisos(bd, "CAMNCO", bdCOASVD.Utilidades.idUsuario)
                    If Not xPermisos.Otros Then
                        Dim ll As New List(Of tsWPF.tsLayoutItem)
                        ll.Add(liNumeroColegiado)
                        MyBase.EstableceSoloLectura(ll, True)
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Exceptions here, including the ones First throws when no matching item exists, are reported
    ''' by the Catch rather than propagated.
    ''' </summary>
    Private Sub BiBuscarSubtipo_Click(sender As Object, e As RoutedEventArgs)
        Try
            If gcExpediente.CurrentItem Is Nothing Then Exit Sub

            Dim der As expedientescolegiados

            der = gcExpediente.CurrentItem

            If der.idTipo > 0 Then
                Dim det As dxwTiposInformacion
                ' The editor is opened at Render priority, after the current layout pass, so it
                ' can receive the chosen value once the modal dialog closes.
                If tvExpediente.ActiveEditor Is Nothing Then
                    Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                             tvExpediente.ShowEditor()
                                                         End Sub), DispatcherPriority.Render)

                End If
                ' This yields idTipo as text, but only when lTiposInf holds a matching SubCodigo.
                ' For example, idTipo 5 gives "5", and no match throws.
                Dim tipo As String = lTiposInf.First(Function(x) x.SubCodigo = der.idTipo).SubCodigo
                det = New dxwTiposInformacion(lTiposInf, tipo)

                If det.ShowDialog Then
                    Dim tip As Enumeraciones
                    ' The selection is resolved back against lTiposInf, so an enumeration outside
                    ' that list throws.
                    tip = lTiposInf.First(Function(x) x.idEnumeracion = det.Enumeracion.idEnumeracion)
                    der.idSubtipo = tip.idEnumeracion
                    If Not tvExpediente.ActiveEditor Is Nothing Then
                        tvExpediente.ActiveEditor.EditValue = tip.idEnumeracion
                    End If
                    ' Posting before closing commits the editor value to the row. RefreshRow then
                    ' redraws it.
                    tvExpediente.PostEditor()
                    tvExpediente.CloseEditor()
                    gcExpediente.RefreshRow(tvExpediente.FocusedRowHandle)
                End If
            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub
    ''' <summary>
    ''' This has no Try/Catch, so dialog or grid errors reach the caller.
    ''' </summary>
    Private Sub BiBuscarMunicipio_Click(sender As Object, e As RoutedEventArgs)

        If tvAvisos.ActiveEditor Is Nothing Then
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                     tvAvisos.ShowEditor()
                                                 End Sub), DispatcherPriority.Render)

        End If


        Dim dlg As New dxwMunicipios(bd, "41")
        If dlg.ShowDialog Then
            ' The code is written only through the active editor. If no editor is active, the row
            ' keeps its old municipality. The subtype picker, by contrast, also sets the entity
            ' property directly.
            If Not tvAvisos.ActiveEditor Is Nothing Then
                tvAvisos.ActiveEditor.EditValue = dlg.CodigoMunicipio
            End If
            tvAvisos.PostEditor()
            tvAvisos.CloseEditor()
            gcAvisos.RefreshRow(tvAvisos.FocusedRowHandle)
        End If

    End Sub

    ''' <summary>
    ''' New history rows start dated with the current local date and time.
    ''' </summary>
    Private Sub tvExpediente_InitNewRow(sender As Object, e As InitNewRowEventArgs) Handles tvExpediente.InitNewRow
        gcExpediente.SetCellValue(e.RowHandle, "Fecha", Now)
    End Sub

    ''' <summary>
    ''' The field name is compared case-insensitively. The cell is rewritten only when
    ''' CalculoLetraCif returns something different, so an unchanged value is not written back.
    ''' </summary>
    Private Sub tvAvisos_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvAvisos.CellValueChanged
        If e.Column.FieldName.ToLower = "cifpropiedad" Then
            Dim xc As String = tsl5.Utilidades.CalculoLetraCif(e.Value)
            If xc <> e.Value Then
                gcAvisos.SetCellValue(tvAvisos.FocusedRowHandle, gcCIFPropiedad, xc)
            End If
        End If
    End Sub


#Region "Funciones Locales"
    Private Sub ucColegiado_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Try
            _idColegiado = ra.idColegiado
            Dim idComunicacionesflash As Integer
            Dim requiereGenerarDirectorio As Boolean

            ' First throws if no enumeration has code "TIPCOL.PV". The Catch below then shows the
            ' message.
            idComunicacionesflash = (From x In bd.Enumeraciones Where x.Codigo = "TIPCOL.PV").First.idEnumeracion
            requiereGenerarDirectorio = False
            ' Change tracking is skipped for members whose type equals that enumeration. A null
            ' type still goes through the checks.
            If ra.idTipoColegiado Is Nothing OrElse ra.idTipoColegiado <> idComunicacionesflash Then

                ' Both values must be non-empty and differ. For example, NumColAnt "120" and
                ' NumeroColegiado "135" queue a "CAMNCOSQL" update carrying "120", and a history
                ' entry "de 120 a 135".
                If NumColAnt <> "" AndAlso ra.NumeroColegiado <> "" AndAlso NumColAnt <> ra.NumeroColegiado Then
                    requiereGenerarDirectorio = True
                    Dim acth As New actualizacioneshp
                    bd.actualizacioneshp.AddObject(acth)
                    With acth
                        .Aplicacion = "CAMNCOSQL"
                        .idAplicacion = ra.idColegiado
                        .FechaActualizacion = Now
                        .Parametros = NumColAnt
                    End With

                    Dim er As New bdCOASVD.expedientescolegiados
                    bd.expedientescolegiados.AddObject(er)
                    With er
                        .idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIN.MODDAT").First.idEnumeracion
                        .idSubtipo = (From x In bd.Enumeraciones Where x.Codigo = "TIN.NCO").First.idEnumeracion
                        .idColegiado = ra.idColegiado
                        .Descripcion = "de " & NumColAnt & " a " & ra.NumeroColegiado
                        .Fecha = Now
                    End With
                End If

                ' The NIF follows the same rule, queuing a "MODCIFCOL" update that carries nifA,
                ' plus a history entry.
                If nifA <> "" AndAlso ra.NIF <> "" AndAlso nifA <> ra.NIF Then
                    requiereGenerarDirectorio = True
                    Dim acth As New actualizacioneshp
                    bd.actualizacioneshp.AddObject(acth)
                    With acth
                        .Aplicacion = "MODCIFCOL"
                        .idAplicacion = ra.idColegiado
                        .FechaActualizacion = Now
                        .Parametros = nifA
                    End With
                    Dim er As New bdCOASVD.expedientescolegiados
                    bd.expedientescolegiados.AddObject(er)
                    With er
                        .idTipo = (From x In bd.Enumeraciones Where x.Codigo = "TIN.MODDAT").First.idEnumeracion
                        .idSubtipo = (From x In bd.Enumeraciones Where x.Codigo = "TIN.CIF").First.idEnumeracion
                        .idColegiado = ra.idColegiado
                        .Descripcion = "de " & nifA & " a " & ra.NIF
                        .Fecha = Now
                    End With
                End If
            End If

            ' When neither change was recorded, a plain "COLEGIADOS" update without Parametros is
            ' queued instead.
            If Not requiereGenerarDirectorio Then
                Dim acth As New actualizacioneshp
                bd.actualizacioneshp.AddObject(acth)
                With acth
                    .Aplicacion = "COLEGIADOS"
                    .idAplicacion = ra.idColegiado
                    .FechaActualizacion = Now
                End With
            End If
            ' A single SaveChanges writes every update and history row added above.
            bd.SaveChanges()

            ' The service call depends only on that local directory being absent, not on
            ' requiereGenerarDirectorio. It runs after the save has committed.
            If Not System.IO.Directory.Exists("c:\jalberen.tfs") Then
                Dim wcl As ServicioWCFInterno.BrineTorClient
                wcl = WCFInterno.ObtieneBrineTor
                Dim aut() As Byte
                aut = WCFInterno.ObtieneAutenticador(wcl, 3)
                wcl.GeneraDirectorioColegiado(aut, ra.idColegiado, ra.NIF)
            End If


            ' The logs are reloaded after saving, so the grid shows entries for this member.
            gcLogs.ItemsSource = (From x In bd.Logs Where x.id = ra.idColegiado And x.Aplicacion = "COLEGIADOS").ToList

        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' Clears the subtype directly on the entity, without going through the grid editor, and
    ''' redraws the row.
    ''' </summary>
    Private Sub biCancelarSubTipo_Click(sender As Object, e As RoutedEventArgs)
        Try
            If gcExpediente.CurrentItem Is Nothing Then Exit Sub

            Dim der As bd.expedientescolegiados
            der = gcExpediente.CurrentItem
            der.idSubtipo = Nothing
            gcExpediente.RefreshRow(tvExpediente.FocusedRowHandle)

        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
End Class
