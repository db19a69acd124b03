' Handles the postal-code and procedure buttons of the entry-register control. The two postal-code
' handlers open either a picker or a new-municipality dialog. They clear the validation error of
' the field named by the sender's parent PropiedadesTS, then look up the chosen municipality in
' bd. They copy its code, town and province into either the main or the billing fields of the
' first consultasaarchivo row. The procedure handlers link, unlink, open or create the procedure
' referenced by ra.idTramite, picking the screen from ra.Tipo. The recipients grid vetoes every
' selection change.
Imports System.Windows
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsWPF

Partial Public Class ucRegistroEnt
    Inherits tsWPF.tsUserControl

#Region "FUNCIONES"
    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        ' The enabled state of the save button serves as the edit-mode guard, so nothing is
        ' written while the record is read-only.
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Dim dxwCP As New dxwCodigosPostales(Me.bd, "")
            If dxwCP.ShowDialog Then
                ' The error key is "validando-" plus the field name; for field CodigoPostal it
                ' becomes "validando-CodigoPostal".
                Me.ErroresValidacion.EliminaError("validando-" & CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo)
                ' First throws if no municipality carries the returned code.
                Dim munic As Municipios = Me.bd.Municipios.First(Function(x) x.CodigoMunicipio = dxwCP.CodigoMunicipio)
                ' The name is lowercased before matching, and every name other than "codigopostal"
                ' fills the billing (Factura) fields.
                Select Case CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo.ToLower
                    Case "codigopostal"
                        ' First throws when consultasaarchivo is empty, so the record needs at
                        ' least one row.
                        Me.ra.consultasaarchivo.First.CodigoPostal = dxwCP.CodigoPostal
                        Me.ra.consultasaarchivo.First.CodigoMunicipio = dxwCP.CodigoMunicipio
                        Me.ra.consultasaarchivo.First.PoblacionTMP = munic.Nombre
                        Me.ra.consultasaarchivo.First.ProvinciaTMP = munic.Provincias.Nombre
                    Case Else
                        Me.ra.consultasaarchivo.First.CodigoPostalFactura = dxwCP.CodigoPostal
                        Me.ra.consultasaarchivo.First.CodigoMunicipioFactura = dxwCP.CodigoMunicipio
                        Me.ra.consultasaarchivo.First.PoblacionFacturaTMP = munic.Nombre
                        Me.ra.consultasaarchivo.First.ProvinciaFacturaTMP = munic.Provincias.Nombre
                End Select
            End If
        End If
    End Sub

    Private Sub BtAñadirCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            ' Same flow as the picker above, but the dialog creates the municipality. Its code is
            ' then looked up with First, so the new municipality must already be visible in
            ' bd.Municipios or the call throws.
            Dim dxw As New dxwAgregarNuevoMunicipio("")
            If dxw.ShowDialog Then
                Me.ErroresValidacion.EliminaError("validando-" & CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo)
                Dim munic As Municipios = Me.bd.Municipios.First(Function(x) x.CodigoMunicipio = dxw._CodigoMunicipio)
                Select Case CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo.ToLower
                    Case "codigopostal"
                        Me.ra.consultasaarchivo.First.CodigoPostal = dxw._CodigoPostal
                        Me.ra.consultasaarchivo.First.CodigoMunicipio = dxw._CodigoMunicipio
                        Me.ra.consultasaarchivo.First.PoblacionTMP = munic.Nombre
                        Me.ra.consultasaarchivo.First.ProvinciaTMP = munic.Provincias.Nombre
                    Case Else
                        Me.ra.consultasaarchivo.First.CodigoPostalFactura = dxw._CodigoPostal
                        Me.ra.consultasaarchivo.First.CodigoMunicipioFactura = dxw._CodigoMunicipio
                        Me.ra.consultasaarchivo.First.PoblacionFacturaTMP = munic.Nombre
                        Me.ra.consultasaarchivo.First.ProvinciaFacturaTMP = munic.Provincias.Nombre
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the postal-code buttons, this has no edit-mode guard; a cancelled dialog leaves
    ''' idTramite unchanged.
    ''' </summary>
    Private Sub beTramite_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        Dim dxw As New dxwTramites(bd)
        If dxw.ShowDialog Then
            Me.ra.idTramite = dxw.Tramite.idTramite
        End If
    End Sub

    Private Sub btiVerTramite_Click(sender As Object, e As RoutedEventArgs)
        If Me.ra.idTramite IsNot Nothing Then
            ' ra.Tipo is cast to TipoTramiteEnum to choose the screen: ucTramiteCA, ucTramiteTL or
            ' the generic ucTramite. Each receives the existing procedure id as its first
            ' argument.
            Select Case CType(Me.ra.Tipo, bdCOASVD.tramites.TipoTramiteEnum)
                Case bdCOASVD.tramites.TipoTramiteEnum.RepresentacionMixta
                    FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteCA(Me.ra.idTramite, Nothing, Nothing, Nothing), Me.OtrosParametros)
                Case bdCOASVD.tramites.TipoTramiteEnum.TarjetaProfesional
                    FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteTL(Me.ra.idTramite, Nothing, Nothing, Nothing), Me.OtrosParametros)
                Case Else
                    FuncionesDinamicas.AbrirApEnPestaña(New ucTramite(Me.ra.idTramite, Nothing, Nothing, Nothing), Me.OtrosParametros)
            End Select
        End If


    End Sub

    Private Sub btiDesasignarTramite_Click(sender As Object, e As RoutedEventArgs)
        ' Only the in-memory link on ra is cleared; nothing is saved here.
        Me.ra.idTramite = Nothing
    End Sub

    Private Sub btiNuevoTramite_Click(sender As Object, e As RoutedEventArgs)

        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            ' Guardar runs first so the register's idRegistroEntrada can be passed on. The new
            ' procedure screen opens only when Guardar returns False, and it gets no procedure id,
            ' only the register id.
            If Not Me.Guardar(sender, Nothing, False, True, 0) Then
                Select Case CType(Me.ra.Tipo, bdCOASVD.tramites.TipoTramiteEnum)
                    Case bdCOASVD.tramites.TipoTramiteEnum.RepresentacionMixta
                        FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteCA(Nothing, Me.ra.idRegistroEntrada, Nothing, Nothing), Me.OtrosParametros)
                    Case bdCOASVD.tramites.TipoTramiteEnum.TarjetaProfesional
                        FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteTL(Nothing, Me.ra.idRegistroEntrada, Nothing, Nothing), Me.OtrosParametros)
                    Case Else
                        FuncionesDinamicas.AbrirApEnPestaña(New ucTramite(Nothing, Me.ra.idRegistroEntrada, Nothing, Nothing), Me.OtrosParametros)
                End Select
            End If
        End If
    End Sub

    Private Sub tvDestinatarios_CanSelectRow(sender As Object, e As CanSelectRowEventArgs) Handles tvDestinatarios.CanSelectRow
        ' Together with the unselect handler below, this keeps the grid's selection fixed.
        e.CanSelectRow = False
    End Sub

    Private Sub tvDestinatarios_CanUnselectRow(sender As Object, e As CanUnselectRowEventArgs) Handles tvDestinatarios.CanUnselectRow
        e.CanUnselectRow = False
    End Sub


#End Region

End Class
