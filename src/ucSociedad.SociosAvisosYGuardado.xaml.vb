' Code-behind for the notices grid, the two associate grids (registered members and other
' professionals) and the post-save steps of the society editor. The lookup buttons open a modal
' search dialog and write the chosen code into the focused grid editor, then commit it. Committing
' a NIF runs the cell validation handlers, which normalise it with CalculoLetraCif and link the
' Asociados row to a Colegiados or Entidades record. All of these handlers share the bd context
' and the current society record ra. After a save, the society id is stored, an update row is
' recorded unless the society is pending validation, and the log grid is reloaded.
Imports System.Windows
Imports System.Data.Entity
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports tsl5.tsDBGridHelper
Partial Public Class ucSociedad
    Inherits tsWPF.tsUserControl

    Private Sub ucSociedad_EstadoCambiado(EstadoAnterior As tsWPF.Comun.EstadosAplicacion, EstadoNuevo As tsWPF.Comun.EstadosAplicacion) Handles Me.EstadoCambiado
        Select Case EstadoNuevo
            Case tsWPF.Comun.EstadosAplicacion.Cargando
                ' Reacts only to entering the Cargando state, and only when a log id is set.
                If _idLog.HasValue Then
                    EstableceSoloLectura(False)
                End If
        End Select
    End Sub

    Private Sub BiBuscarMunicipio_Click(sender As Object, e As RoutedEventArgs)
        If tvAvisos.ActiveEditor Is Nothing Then
            Dispatcher.BeginInvoke(Sub()
                                       tvAvisos.ShowEditor()
                                   End Sub,
                                   System.Windows.Threading.DispatcherPriority.Render)
        End If

        Dim NuevoMunicipio As New dxwMunicipios(bd, "41")
        ' If the dialog is cancelled, nothing is written and the row is left unchanged.
        If NuevoMunicipio.ShowDialog Then

            If tvAvisos.ActiveEditor IsNot Nothing Then
                tvAvisos.ActiveEditor.EditValue = NuevoMunicipio.CodigoMunicipio
            End If
            ' Posting and then closing commits the editor value to the row before the focused row
            ' is redrawn.
            tvAvisos.PostEditor()
            tvAvisos.CloseEditor()


            gcAvisos.RefreshRow(tvAvisos.FocusedRowHandle)
        End If

    End Sub

    Private Sub tvAvisos_CellValueChanged(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvAvisos.CellValueChanged
        If e.Column Is gcCIFPropiedad Then
            Dim NewValue = tsl5.Utilidades.CalculoLetraCif(e.Value)
            ' SetCellValue raises CellValueChanged again. On that second pass the value is already
            ' normalised, so this comparison ends the cycle.
            If NewValue <> e.Value Then
                gcAvisos.SetCellValue(tvAvisos.FocusedRowHandle, gcCIFPropiedad, NewValue)
            End If
        End If
    End Sub


    Private Sub ucSociedad_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ' The id is read from ra after the save completes, so a newly inserted society supplies
        ' its id here.
        _idSociedad = ra.idSociedad

        ' An actualizacioneshp row is added only for societies not pending validation. It needs
        ' its own SaveChanges because the main save has already finished.
        If Not (ra.PendienteValidacion) Then
            Dim ap As New bdCOASVD.actualizacioneshp
            With ap
                .Aplicacion = "SOCIEDADES"
                .idAplicacion = ra.idSociedad
                .FechaActualizacion = Now
            End With
            bd.actualizacioneshp.AddObject(ap)
            bd.SaveChanges()
        End If

        ' The log list is re-queried after every save, so new entries for this society appear at
        ' once.
        gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = ra.idSociedad And x.Aplicacion = "SOCIEDADES").ToList

    End Sub

    Private Sub ucSociedad_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado

    End Sub

    Private Sub blColegiados_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles blColegiados.AddingNew
        Dim Nuevo As New bdCOASVD.Asociados
        ' Each new grid row is attached to the society being edited, so the row belongs to it when
        ' saved.
        Nuevo.Sociedades = ra

        e.NewObject = Nuevo

    End Sub

    Private Sub blOtrosSocios_AddingNew(sender As Object, e As System.ComponentModel.AddingNewEventArgs) Handles blOtrosSocios.AddingNew
        Dim Nuevo As New bdCOASVD.Asociados
        ' Same as the registered-members grid: the new associate points to ra.
        Nuevo.Sociedades = ra
        e.NewObject = Nuevo

    End Sub

    Private Sub biBuscarColegiado_Click(sender As Object, e As RoutedEventArgs)
        If tvColegiados.ActiveEditor Is Nothing Then
            Dispatcher.BeginInvoke(Sub()
                                       tvColegiados.ShowEditor()
                                   End Sub,
                                   System.Windows.Threading.DispatcherPriority.Render)
        End If

        Dim VentanaColegiados As New dxwColegiados(bd)

        If VentanaColegiados.ShowDialog Then
            If tvColegiados.ActiveEditor IsNot Nothing Then
                ' First throws if no Colegiados row has the chosen id. The editor receives the
                ' member's NIF rather than the id, so posting it runs the NIF_TMP validation
                ' below.
                Dim colegiado = bd.Colegiados.First(Function(x) x.idColegiado = VentanaColegiados.idColegiado)
                tvColegiados.ActiveEditor.EditValue = colegiado.NIF
            End If

            tvColegiados.PostEditor()
            tvColegiados.CloseEditor()


            gcColegiados.RefreshRow(tvColegiados.FocusedRowHandle)

        End If
    End Sub

    Private Sub tvColegiados_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles tvColegiados.CellValueChanged

    End Sub

    Private Sub tvColegiados_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles tvColegiados.ValidateCell
        Select Case e.Column.FieldName.ToUpper
            Case "NIF_TMP"
                ' The typed value is normalised first, and every lookup and stored value uses that
                ' normalised form.
                Dim NifCalculado = tsl5.Utilidades.CalculoLetraCif(e.Value)

                'llegamos el campo cif resumido NIF_TMP 
                Dim Socio = DirectCast(gcColegiados.CurrentItem, bdCOASVD.Asociados)

                Dim ColegiadoLocalizado = bd.Colegiados.FirstOrDefault(Function(x) x.NIF = NifCalculado)

                ' Marking the cell invalid keeps the editor open, so no unmatched NIF is committed
                ' to the row.
                If ColegiadoLocalizado Is Nothing Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("Colegiado no encontrado", "Error")
                    e.SetError("Colegiado no encontrado")
                    e.IsValid = False
                Else
                    Socio.Colegiados = ColegiadoLocalizado
                    Socio.NIF_TMP = NifCalculado

                    ' The editor is rewritten only when normalisation changed the text the user
                    ' typed.
                    If NifCalculado <> e.Value Then
                        tvColegiados.ActiveEditor.EditValue = NifCalculado
                    End If
                End If
        End Select


    End Sub

    Private Sub tvOtrosProfesionales_ValidateCell(sender As Object, e As GridCellValidationEventArgs) Handles tvOtrosProfesionales.ValidateCell
        Select Case e.Column.FieldName.ToUpper
            Case "NIF_TMP"
                Dim NifCalculado = tsl5.Utilidades.CalculoLetraCif(e.Value)

                'llegamos el campo cif resumido NIF_TMP 
                Dim Socio = DirectCast(gcOtrosSocios.CurrentItem, bdCOASVD.Asociados)

                ' First throws if no enumeration has code TASO.PRPJ. Its id is the only associate
                ' type allowed to carry a CIF-type document.
                Dim idTipoEntEnum = bd.Enumeraciones.First(Function(x) x.Codigo = "TASO.PRPJ").idEnumeracion

                'comprobamos que el NIF no sea de un colegiado
                If bd.Colegiados.Any(Function(x) x.NIF = NifCalculado AndAlso x.FechaBaja = Nothing) Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("El nif introducido pertenece a un colegiado, introduzcalo en la pestaña de colegiados", "Error")
                    e.SetError("El nif introducido pertenece a un colegiado, introduzcalo en la pestaña de colegiados")
                    e.IsValid = False
                    Exit Sub
                End If

                If tsl5.ValidarDocumentoIdentidad.CompruebaNif(NifCalculado).TipoDocumento = tsl5.ValidarDocumentoIdentidad.TiposDocumentosEnum.CIF AndAlso Socio.idTipo <> idTipoEntEnum Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("El nif introducido debe ser de una persona física", "Error")
                    e.SetError("El nif introducido debe ser de una persona física")
                    e.IsValid = False
                    Exit Sub
                End If


                ' Only entities flagged EsAsociado are reused. If an entity with this CIF lacks
                ' the flag, a new flagged entity is created instead.
                Dim NifLocalizado = bd.Entidades.FirstOrDefault(Function(x) x.CIF = NifCalculado AndAlso x.EsAsociado.HasValue AndAlso x.EsAsociado.Value)

                Dim Sociedad As bdCOASVD.Sociedades = bd.Sociedades.FirstOrDefault(Function(x) x.NIF = NifCalculado AndAlso x.Baja = Nothing)


                If NifLocalizado Is Nothing Then
                    NifLocalizado = New bdCOASVD.Entidades
                    ' If the NIF belongs to an active society, its RazonSocial is copied onto the
                    ' entity and into the row. Otherwise the new entity has only its CIF and the
                    ' flag.
                    If Sociedad IsNot Nothing Then
                        NifLocalizado.RazonSocial = Sociedad.RazonSocial
                        Socio.RazonSocial_TMP = Sociedad.RazonSocial
                    End If
                    NifLocalizado.EsAsociado = True
                    NifLocalizado.CIF = NifCalculado
                Else
                    ' An existing entity's name is overwritten with the active society's name,
                    ' keeping the two consistent.
                    If Sociedad IsNot Nothing Then
                        NifLocalizado.RazonSocial = Sociedad.RazonSocial
                    End If
                    Socio.RazonSocial_TMP = NifLocalizado.RazonSocial
                End If
                Socio.Entidades = NifLocalizado

                If NifCalculado <> e.Value Then
                    tvOtrosProfesionales.ActiveEditor.EditValue = NifCalculado
                End If

            Case "RAZONSOCIAL_TMP"
                Dim Socio = DirectCast(gcOtrosSocios.CurrentItem, bdCOASVD.Asociados)

                ' When the row has no NIF yet, the society lookup matches nothing and the name can
                ' be edited freely.
                Dim NifSocio = tsl5.Extensiones.StringExtensions.NothingAVacio(Socio.NIF_TMP)

                Dim Sociedad As bdCOASVD.Sociedades = bd.Sociedades.FirstOrDefault(Function(x) NifSocio <> "" AndAlso x.NIF = NifSocio AndAlso x.Baja = Nothing)

                ' For a NIF that belongs to an active society, the name must match the registered
                ' one exactly, or the edit is rejected.
                If Sociedad IsNot Nothing AndAlso Sociedad.RazonSocial <> e.Value Then
                    DevExpress.Xpf.Core.DXMessageBox.Show("La razón social al ser de una sociedad no puede ser diferente a la registrada en la aplicación de sociedades", "Error")
                    e.SetError("La razón social al ser de una sociedad no puede ser diferente a la registrada en la aplicación de sociedades")
                    e.IsValid = False
                Else
                    Dim Entidad = Socio.Entidades
                    If Entidad Is Nothing Then
                        ' An entity created here has only the flag and the name. Its CIF is set
                        ' once a NIF is validated in the NIF_TMP case.
                        Entidad = New bdCOASVD.Entidades With {.EsAsociado = True}
                    End If

                    Socio.Entidades = Entidad
                    Entidad.RazonSocial = e.Value
                End If

        End Select


    End Sub

End Class
