' Backs an editing screen for one Sociedades record held in ra and read through the context bd.
' EstableceDCPrincipal either creates the record or loads it, then binds the partner grids,
' notices and log grid. The partners are split into two binding lists, blColegiados and
' blOtrosSocios, and the before-save handler checks both of them. The postal-code handlers fill or
' clear one of five address slots, and they act only while the container's save button is enabled.
#Region "Imports"

Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports bdCOASVD
Imports ComunSolderel.Comun
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Scheduler
Imports Microsoft.Web.WebView2.Wpf
Imports tsl5
Imports tsWPF
Imports tsWPF.Comun

#End Region

Partial Public Class ucSociedad
    Inherits tsWPF.tsUserControl

#Region "Variables Privadas"




#End Region

#Region "Inicialización de la aplicación"

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False,
                             Optional FuerzaNuevo As Boolean = False,
                             Optional Refrescar As Boolean = False) As EstadosAplicacion

        Try

            Dim Estado As EstadosAplicacion

            ' A new record is made only when no log id is set and either FuerzaNuevo is True or
            ' there is no society id. For example, _idLog Nothing, _idSociedad 5 and FuerzaNuevo
            ' False loads society 5 in Modificar state. When _idLog has a value, ra is left as it
            ' is and the state is still Modificar.
            If Not _idLog.HasValue AndAlso (FuerzaNuevo OrElse Not _idSociedad.HasValue) Then
                ' Nuevo registro
                ra = New Sociedades
                DataContext = ra
                _idSociedad = Nothing
                Estado = EstadosAplicacion.Nuevo
            Else
                If Not _idLog.HasValue Then
                    ' First throws when no row matches; the Catch below reports it.
                    ra = bd.Sociedades.First(Function(x) x.idSociedad = _idSociedad)
                End If
                Estado = EstadosAplicacion.Modificar
            End If

            ' The action list is built only once per container, and its first entry (11) is
            ' preselected. Later calls, such as refreshes, keep the user's choice.
            If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing
                Dim Acciones As New List(Of Accion)()
                Acciones.Add(New Accion() With {.idAccion = 11, .Descripcion = "ELIMINA DATOS DE DOMICILIO 1"})
                Acciones.Add(New Accion() With {.idAccion = 12, .Descripcion = "ELIMINA DATOS DE DOMICILIO 2"})
                Acciones.Add(New Accion() With {.idAccion = 13, .Descripcion = "ELIMINA DATOS DE DOMICILIO 3"})
                Acciones.Add(New Accion() With {.idAccion = 14, .Descripcion = "ELIMINA DATOS DE DOMICILIO 4"})

                ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
                If Acciones.Count > 0
                    ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion
                End If
            End If


			' Partners with an idColegiado are sorted by the Colegiados name and the rest by the
			' Entidades name. Each query is materialized before sorting, so OrderBy runs over the
			' in-memory list.
			Dim Asociados = ra.Asociados.Where(Function(x) x.idColegiado.HasValue).ToList.OrderBy(Function(x) x.Colegiados.RazonSocial).ToList
			Dim AsociadosOtrosSocios = ra.Asociados.Where(Function(x) Not x.idColegiado.HasValue).ToList.OrderBy(Function(x) x.Entidades.RazonSocial).ToList

			bdCOASVD.Asociados.RellenaCamposTemporales(Asociados)
			bdCOASVD.Asociados.RellenaCamposTemporales(AsociadosOtrosSocios)

			' These binding lists are the ones the before-save handler reads, so rows changed in
			' either grid take part in the duplicate check.
			blColegiados = Obtienebl(Of Asociados)(Asociados)
			blOtrosSocios = Obtienebl(Of Asociados)(AsociadosOtrosSocios)

			gcColegiados.ItemsSource = blColegiados
			gcOtrosSocios.ItemsSource = blOtrosSocios

			gcAvisos.ItemsSource = ra.avisossociedades

            ' The logs are matched on both the record id and the application tag "SOCIEDADES".
            gcLogs.ItemsSource = bd.Logs.Where(Function(x) x.id = ra.idSociedad And x.Aplicacion = "SOCIEDADES").ToList

            ' DataContext is assigned again so that bindings see the loaded record in the
            ' Modificar case, where it was not set above.
            DataContext = ra

			Return Estado

		Catch ex As Exception
			' The splash is closed first so that the error box is not hidden behind it. After the
			' Catch, the function reaches its end and returns the enum's default value.
			If DXSplashScreen.IsActive
				DXSplashScreen.Close()
			End If

			ErrorNoControladoAp(Me, ex)
			DXMessageBox.Show(ex.Message, "Error")
		End Try

	End Function

	''' <summary>
	''' Each call builds a fresh context and replaces bd, and every query and save in this control
	''' goes through it.
	''' </summary>
	Public Overrides Function ObtieneBD() As Object

		bd = NuevoContextoCOASVD(False, Nothing, Nothing)

		Return bd

	End Function

	''' <summary>
	''' Permissions are looked up for the current user under the key "AP.COLEGIADOS".
	''' </summary>
	Public Overrides Function ObtienePermisos() As tsWPF.Permisos

		Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\Secretaria\ucSociedad.xaml.vb")

	End Function

#End Region

    ''' <summary>
    ''' Activating an idlog cell opens another instance of this control in a new tab, with no
    ''' society id and the selected log's id. That instance therefore takes the _idLog branch of
    ''' EstableceDCPrincipal.
    ''' </summary>
    Private Sub ucSociedad_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        Select Case Celda.Column.FieldName.ToLower
            Case "idlog"
                Dim log As Logs = CType(gcLogs.CurrentItem, Logs)
                Dim frmSociedades As New ucSociedad(Nothing, log.idLog)
                FuncionesDinamicas.AbrirApEnPestaña(frmSociedades, "")
        End Select

    End Sub

    ''' <summary>
    ''' Errors are collected in tsRes. Only when at least one is found are MensajesError replaced
    ''' and the save cancelled. A NIF that validates but is not of CIF type is also rejected.
    ''' </summary>
    Private Sub ucSociedad_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, EliminacionManual As Integer) Handles Me.AntesGuardar
        Dim tsRes As New Hashtable

        Dim comprobar As ValidarDocumentoIdentidad
        comprobar = ValidarDocumentoIdentidad.CompruebaNif(ra.NIF)
        If Not comprobar.EsCorrecto OrElse comprobar.TipoDocumento <> ValidarDocumentoIdentidad.TiposDocumentosEnum.eCif Then
            tsRes.Add("ALMACENAR-CIF", "El CIF de las sociedad no es correcto")
        End If

        ' Any NIF present in both lists blocks the save. For example, colegiados {A, B} and other
        ' partners {B} give a count of 1, so the error is added.
        Dim lCol As List(Of String) = (From x In blColegiados Select x.NIF_TMP).ToList
        Dim lOts As List(Of String) = (From x In blOtrosSocios Select x.NIF_TMP).ToList
        If (From x In lCol Where lOts.Contains(x)).Count > 0
            tsRes.Add("Almacenar-Duplicados", "Existen colegiados y otros socios duplicados. Elimine el incorrecto")
        End If

        If tsRes.Count > 0 Then
            MensajesError = tsRes
            Cancelar = True
        End If
    End Sub


    ''' <summary>
    ''' While the save button is disabled the dialog is not even opened. The ButtonEdit's name
    ''' selects which of the five address slots receives the chosen postal code, town and province.
    ''' </summary>
    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        Dim frm As New dxwCodigosPostales(bd, String.Empty)
        If frm.ShowDialog Then

            ' The validation error is keyed by the field name taken from the sender's parent, so
            ' only the error for this field is removed.
            ErroresValidacion.EliminaError($"validando-{CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo}")

            ' First throws when the chosen municipality code has no row in bd.
            Dim MunicipioOrt As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = frm.CodigoMunicipio)

            Dim beCodigoPostal As ButtonEdit = CType(sender, ButtonEdit)

            ' A sender whose name is not one of these five leaves the record untouched, and the
            ' dialog result is discarded.
            Select Case beCodigoPostal.Name.ToLower
                Case "becodigopostal"
                    ra.CodigoPostal = frm.CodigoPostal
                    ra.Poblacion = MunicipioOrt.Nombre
                    ra.Provincia = MunicipioOrt.Provincias.Nombre
                Case "becodigopostal1"
                    ra.CodigoPostal1 = frm.CodigoPostal
                    ra.Poblacion1 = MunicipioOrt.Nombre
                    ra.Provincia1 = MunicipioOrt.Provincias.Nombre
                Case "becodigopostal2"
                    ra.CodigoPostal2 = frm.CodigoPostal
                    ra.Poblacion2 = MunicipioOrt.Nombre
                    ra.Provincia2 = MunicipioOrt.Provincias.Nombre
                Case "becodigopostal3"
                    ra.CodigoPostal3 = frm.CodigoPostal
                    ra.Poblacion3 = MunicipioOrt.Nombre
                    ra.Provincia3 = MunicipioOrt.Provincias.Nombre
                Case "becodigopostal4"
                    ra.CodigoPostal4 = frm.CodigoPostal
                    ra.Poblacion4 = MunicipioOrt.Nombre
                    ra.Provincia4 = MunicipioOrt.Provincias.Nombre
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Only the postal code is cleared; the town and province of this slot keep their values. The
    ''' handlers below do the same for slots 1 to 4.
    ''' </summary>
    Private Sub BtCancelarCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        ra.CodigoPostal = ""
    End Sub

    Private Sub BtCancelarCodigoPostal1_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        ra.CodigoPostal1 = ""
    End Sub

    Private Sub BtCancelarCodigoPostal2_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        ra.CodigoPostal2 = ""
    End Sub

    Private Sub BtCancelarCodigoPostal3_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        ra.CodigoPostal3 = ""
    End Sub

    Private Sub BtCancelarCodigoPostal4_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        ra.CodigoPostal4 = ""
    End Sub

    ''' <summary>
    ''' After a new municipality is added through the dialog, it is read back from bd by its code.
    ''' This relies on the dialog having stored the municipality where this context can see it,
    ''' otherwise First throws.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        Dim frm As New dxwAgregarNuevoMunicipio("")

        If frm.ShowDialog Then
            Dim OrtMunicipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = frm._CodigoMunicipio)

            ' The postal code comes from the dialog; town and province from the new municipality.
            ra.CodigoPostal = frm._CodigoPostal
            ra.Poblacion = OrtMunicipio.Nombre
            ra.Provincia = OrtMunicipio.Provincias.Nombre
        End If
    End Sub

    ''' <summary>
    ''' Same as the handler above, but the result fills address slot 1.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal1_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        Dim frm As New dxwAgregarNuevoMunicipio("")

        If frm.ShowDialog Then
            Dim OrtMunicipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = frm._CodigoMunicipio)

            ra.CodigoPostal1 = frm._CodigoPostal
            ra.Poblacion1 = OrtMunicipio.Nombre
            ra.Provincia1 = OrtMunicipio.Provincias.Nombre
        End If
    End Sub

    ''' <summary>
    ''' Same again, filling address slot 2.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal2_Click(sender As Object, e As RoutedEventArgs)
        If Not ContenedorAplicacion.btGuardar.IsEnabled Then
            Return
        End If

        Dim frm As New dxwAgregarNuevoMunicipio("")

        If frm.ShowDialog Then
            Dim OrtMunicipio = bd.Municipios.First(Function(x) x.CodigoMunicipio = frm._CodigoMunicipio)

            ra.CodigoPostal2 = frm._CodigoPostal
            ra.Poblacion2 = OrtMunicipio.Nombre
            ra.Provincia2 = OrtMunicipio.Provincias.Nombre
        End If
    End Sub

End Class
