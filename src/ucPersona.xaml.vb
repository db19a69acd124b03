Option Explicit On
Imports tsWPF
Imports bdCOASVD
Imports System.Data.Objects
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports DevExpress.Xpf.Editors
Imports System.IO
Imports System.Data.Common.CommandTrees.ExpressionBuilder
Imports System.Data.Entity
Imports DevExpress.Xpf.Bars
Imports ComunSolderel
Imports ComunSolderel.ServicioWCFInterno
Imports DevExpress.Xpf.Core
Imports PKICOAS
Imports SelladoPdf


''' <summary>
''' Screen for one person record that plugs into the generic header/detail host ApCabLin through
''' IApCabLin. The host calls ObtieneContexto first to create the shared context bd, then loads
''' lookups and data, and raises the validation, save, state and action events handled here.
''' </summary>
Public Class ucPersona
    Implements IApCabLin

    ''' <summary>
    ''' Context created in ObtieneContexto and reused by the permission checks, lookups, loads and
    ''' save checks, so all of those must run after it.
    ''' </summary>
    Dim bd As COASVDEntities
    Private WithEvents apCL As ApCabLin
    Dim idPersona As Integer
    Dim idUsuario As Integer?
    Dim DatosEstablecidos As Boolean
    ''' <summary>
    ''' Record last loaded or created by ObtieneDataContext; the certificate actions work on this
    ''' instance rather than re-reading DataContext.
    ''' </summary>
    Dim ra As Personas

    Private Sub CambiarContrasenna_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CambiarContrasenna.Click

    End Sub

    ''' <summary>
    ''' Normalizes the identity document: the check letter is recomputed, and if the uppercased
    ''' input differs from the result, both the bound record and the value the host keeps as
    ''' original are replaced with the computed one, so the editor shows the corrected document.
    ''' </summary>
    Private Sub ucpersona_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        ' The parent editor's properties identify which field is being validated; editors without
        ' them are ignored.
        Dim pts As PropiedadesTS = sender.parent.propiedadests
        If IsNothing(pts) Then Exit Sub

        Dim r As Personas = apCL.DataContext
        Select Case pts.NombreCampo.ToLower
            Case "documentoidentidad"
                If IsNothing(e.Value) Then Exit Sub
                Dim niffis As String = tsl5.Utilidades.CalculoLetraCif(e.Value)
                If niffis <> e.Value.ToString.ToUpper Then
                    r.DocumentoIdentidad = niffis
                    ValorOriginalCambiado = niffis
                End If
        End Select
    End Sub

    ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Persona"
        End Get
    End Property

    ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idPersona"
        End Get
    End Property

    ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "Personas"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)

        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        ' Permissions come from the administrative staff profile for the host's user, and delete
        ' is then forced off whatever that profile grants.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", apCL.dsc.idUsuario)
        p.Eliminar = False
        Return p
    End Function

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim r As Personas = apCL.DataContext
        ' The tab title is the name followed by the surname, joined by one space.
        Return r.Nombre + " " + r.Apellidos
    End Function

    Private Sub apCL_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles apCL.Enlazar
        Dim NombreCampo As String = Celda.Column.FieldName.ToLower
        Select Case NombreCampo
            Case "id"

        End Select
    End Sub

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        cbGrupo.ItemsSource = bd.gruposusuarios.OrderBy(Function(x) x.Descripcion).ToList
        ' Certificate actions are offered only when the current user has the Otros right under the
        ' administrators profile; otherwise the action list is left as the host set it.
        If bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRADORES", bdCOASVD.Utilidades.idUsuario).Otros Then
            Dim tipoCert = New List(Of Accion) From {
            New Accion With {.idAccion = 1, .Descripcion = "GENERAR NUEVO CERTIFICADO SOLDEREL (ADMVIS. Y VISADORES)"},
            New Accion With {.idAccion = 2, .Descripcion = "IMPORTAR CERTIFICADO DE LA FNMT (CARGOS)"}
        }

            apCL.ContenedorCL.cbAcciones.ItemsSource = tipoCert 'Añadimos a la lista desplegable las dos opciones
            ' Preselects action 1 so the action button already has a value.
            apCL.ContenedorCL.beAcciones.EditValue = tipoCert.First.idAccion  'Mostramos por defecto la primera
        End If
        Dim lDep As List(Of Departamentos) = (From d In bd.Departamentos Select d).ToList
        cbDepartamento.ItemsSource = lDep
    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        ' Nothing means a new record dated today with no time part; otherwise the key is converted
        ' to Integer and the matching person is loaded, and First throws if no such person exists.
        If ValorCampoIndice Is Nothing Then
            ra = New Personas
            ra.FechaAlta = Now.Date
        Else
            Dim dsr As Integer = ValorCampoIndice
            ra = (From p In bd.Personas Where p.idPersona = dsr).First
            ' Fills the TMP fields that the form binds to; AntesGuardar later reads UsuarioTMP,
            ' idGrupoTMP and FechaBajaUsuarioTMP back from them.
            ra.RellenaDatosTMP()

            ' When this directory exists, the certificate list is skipped and a message is shown,
            ' and any splash screen is closed first so the box is not left behind it.
            If IO.Directory.Exists("c:\jalberen.tfs") Then
                If DXSplashScreen.IsActive Then DXSplashScreen.Close()
                DXMessageBox.Show("No se mostrarán los certificados al ser una instalación externa al SOLDEREL")
            Else
                ' Otherwise the PKI service client is obtained, an authenticator is requested from
                ' it with argument 1, and the certificates for the person's identity document are
                ' listed in the grid.
                Dim WebServicePKI As BrineTorClient = WCFInterno.ObtieneBrineTor()
                Dim ida As Byte() = ComunSolderel.WCFInterno.ObtieneAutenticador(WebServicePKI, 1)
                gcCertificados.ItemsSource = WebServicePKI.ObtieneListaCertificadosPersonal(ida, ra.DocumentoIdentidad)
            End If

        End If
        apCL.DataContext = ra
        DatosEstablecidos = True

        ' The department grid is bound to the loaded person's own collection, so rows edited there
        ' belong to that person.
        gcDepartamentos.ItemsSource = ra.PersonasDepartamento

        Return ra

    End Function

    Private Sub btRotar_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btRotar.Click
        Dim r As Personas = apCL.DataContext
    End Sub

    Private Sub apCL_ImprimirPlantilla(sender As Object, e As ItemClickEventArgs, idPlantilla As Integer) Handles apCL.ImprimirPlantilla
        Dim r As Personas = apCL.DataContext
        Dim lr As New List(Of Personas)
        lr.Add(r)
    End Sub

    Private Sub apCL_DespuesGuardar(sender As Object, e As ItemClickEventArgs, Cancelar As Boolean) Handles apCL.DespuesGuardar
        Dim r As Personas = apCL.DataContext
        idUsuario = r.idUsuario
    End Sub

    ''' <summary>
    ''' Validates the login account fields and applies them to the linked usuarios entity before the
    ''' host saves; any problem is collected into errores instead of being thrown.
    ''' </summary>
    Private Sub apCL_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar
        Dim r As Personas = apCL.DataContext
        Dim errores As New Hashtable
        Dim c1 As String = TryCast(pbeContraseña.EditValue, String)
        Dim c2 As String = TryCast(pbeRepeticion.EditValue, String)
        ' A non-empty user name means the person needs an account; an empty one clears the
        ' account, the group and the name.
        If r.UsuarioTMP <> "" Then
            If IsNothing(r.idGrupoTMP) Then
                errores.Add("Almacenar-Grupo", "El Grupo de usuario es obligatorio")
            Else
                ' The existing account with the typed user name, or Nothing if the name is free.
                Dim rViejo = (From x In bd.usuarios Where x.Usuario = r.UsuarioTMP).FirstOrDefault
                ' Runs when the person has no account, when the name is new, or when the name
                ' belongs to a different account; the Else branch is the case where the person
                ' keeps their own account.
                If IsNothing(r.idUsuario) OrElse IsNothing(rViejo) OrElse r.idUsuario <> rViejo.idUsuario Then
                    If Not IsNothing(rViejo) Then
                        ' A name already tied to an account of another person is rejected.
                        If (From x In bd.Personas Where x.idUsuario = rViejo.idUsuario AndAlso x.idPersona <> r.idPersona).Any Then errores.Add("Almacenar-Usuario", "Código de usuario ya existente usado por otra persona")
                    End If
                    ' A blank password is an error only when no account has that name. Taking over
                    ' an existing name with both boxes blank keeps that account's hash, but typing
                    ' only the repetition is rejected as a mismatch.
                    If c1 = "" Then
                        If IsNothing(rViejo) Then
                            errores.Add("Almacenar-Contraseña", "La contraseña es obligatoria")
                        ElseIf c1 <> c2 Then
                            errores.Add("Almacenar-Contraseña", "La contraseña no coincide con la repetición")
                        End If
                    Else
                        If c1 <> "" OrElse c2 <> "" Then
                            If c1 <> c2 Then
                                errores.Add("Almacenar-Contraseña", "La contraseña no coincide con la repetición")
                            End If
                        End If
                        If errores.Count = 0 Then
                            ' If no account has that name, the person's current account is renamed
                            ' when present; otherwise a new account is created.
                            If rViejo Is Nothing Then
                                If r.usuarios IsNot Nothing Then
                                    rViejo = r.usuarios
                                Else
                                    rViejo = New usuarios
                                End If
                            End If
                            ' The stored hash is SHA1 of a fixed prefix joined to the password.
                            ' The same prefix is used in the other branch, so both give the same
                            ' hash for a given password.
                            Dim sha1pass = crypt.SHA1("GarsaNor." + c1)
                            rViejo.SHA1Passwd = sha1pass
                        End If
                    End If
                Else
                    ' The person keeps their own account: the password changes only when something
                    ' was typed in either box and both match, and blank boxes keep the current
                    ' hash.
                    If c1 <> "" OrElse c2 <> "" Then
                        If c1 <> c2 Then
                            errores.Add("Almacenar-Contraseña", "La contraseña no coincide con la repetición")
                        Else
                            Dim sha1pass = crypt.SHA1("GarsaNor." + c1)
                            r.usuarios.SHA1Passwd = sha1pass
                        End If
                    End If
                End If
                ' With no errors, the chosen account is attached, and its user name, display name,
                ' group and end date are copied from the TMP fields.
                If errores.Count = 0 Then
                    r.usuarios = rViejo
                    r.usuarios.Usuario = r.UsuarioTMP
                    r.usuarios.Nombre = r.ApellidosNombre
                    r.usuarios.idGrupo = r.idGrupoTMP
                    r.usuarios.FechaBaja = r.FechaBajaUsuarioTMP
                End If
            End If
        Else
            r.usuarios = Nothing
            r.idGrupoTMP = Nothing
            r.UsuarioTMP = ""
        End If
        ' Any error cancels the save and hands the messages, keyed by field, back to the host.
        If errores.Count > 0 Then
            Cancelar = True
            MensajesError = errores
        End If
    End Sub

    ''' <summary>
    ''' Keeps idUsuario in step with the host's state: the shown record's account while displaying,
    ''' and none for a new record.
    ''' </summary>
    Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin) Handles apCL.EstadoCambiado
        Select Case EstadoNuevo
            Case EstadosCablin.Mostrando
                Dim r As Personas = apCL.DataContext
                idUsuario = r.idUsuario
            Case EstadosCablin.Nuevo
                idUsuario = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Both actions first save through the host and continue only when Guardar returns False, then
    ''' refresh the view so the new certificate appears in the list.
    ''' </summary>
    Private Sub apCL_EjecutarAccion(sender As Object, e As ItemClickEventArgs, idAccion As Integer) Handles apCL.EjecutarAccion
        Try
            Select Case idAccion
                Case 1 'Generación de un nuevo certificado personal
                    'Tras generar el certificado lo añade automáticamente a la lista de certificados
                    If Not apCL.Guardar(sender, Nothing, False, False) Then
                        ' The PKI link is switched on for action 1 and switched off again in
                        ' Finally, including after errors.
                        Enlace_PKI.aPKI(True)
                        Dim permitirCaracteresEspeciales As Boolean = True
                        Enlace_PKI.CrearCertificadoPersonalSOLDEREL(ra, permitirCaracteresEspeciales)
                        apCL.RefrescaUC(True, False)
                    End If
                Case 2 'Certificado personal
                    If Not apCL.Guardar(sender, Nothing, False, False) Then
                        ' Action 2 imports a certificate for the person using the context and its
                        ' ip member.
                        Enlace_PKI.GuardaCertificadoFNMT(bd, ra, bd.ip)
                        apCL.RefrescaUC(True, False)
                    End If
            End Select
        Catch ex As Exception
            ' Errors whose message contains "cancelado" skip the unhandled-error report, but every
            ' error message is still shown to the user.
            If Not ex.Message.ToLower.Contains("cancelado") Then Comun.ErrorNoControladoApCL(apCL, ex)
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            Enlace_PKI.aPKI(False)
        End Try
    End Sub

End Class
