' Opens application screens in the main window's document group, either building them by
' reflection from a type name or taking them ready-built, and wires in the shared Comun.Diseño
' layout callback and one of Comun's unhandled-error handlers. Entry points that take a type name
' resolve it with tsl5.Utilidades.FindType and invoke its public parameterless constructor. They
' then pass the instance to Comun or to the tsWPF ApLineas/ApCabLin openers. AbrirApEnPestaña
' decides whether FuncionBloqueo is attached, and FuncionBloqueo maps each lock action to a
' bdCOASVD.Sesiones call.
Imports System.Windows
Imports System.Windows.Controls
Imports tsWPF
Imports tsl5
Imports System.Reflection
Imports VelreRex.Comun
Imports tsWPF.Rutinas
Imports System.Reflection.MethodInfo

Public Class FuncionesDinamicas
    Friend Shared Function AbrirVentanaAP(VentanaPrincipal As System.Windows.DependencyObject, uc As tsWPF.tsUserControl) As tsWPF.dxwGenerica
        ' The returned generic window uses Comun.Diseño for layout and routes unhandled errors to
        ' Comun.ErrorNoControladoAp.
        Return uc.AbreVentanaGenerica(Nothing,
                                      AddressOf Comun.Diseño,
                                      New tsUserControl.ErrorNoControlado(AddressOf Comun.ErrorNoControladoAp), "", Nothing)
    End Function
    ''' <summary>
    ''' Cierra y sale de la aplicación exitosamente
    ''' </summary>
    Public Shared Sub Salir(ByVal VentanaContenedor As Window, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, dsc As tsl5.Datos.DatosSesionCliente, ByVal OtrosParametros As String)
        ' Exit code 0 reports successful termination to the operating system and ends the whole
        ' process immediately.
        Environment.Exit(0)
    End Sub

    Public Shared Sub AbrirAp(Tipo As String, VentanaContenedor As dxwInicio, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String)
        Dim datost As Type = tsl5.Utilidades.FindType(Tipo)
        ' The resolved type must expose a public parameterless constructor, otherwise
        ' GetConstructor yields Nothing and the Invoke call fails.
        Dim ObjetoAP As Object = datost.GetConstructor(New System.Type() {}).Invoke(New Object() {})
        ' Opens the instance as a header-lines screen with database number 0, no tags to refresh,
        ' no index value and SoloUnNuevo set to True.
        Comun.AbrirUcCL(ObjetoAP, VentanaContenedor.grupodoc, Nothing, dcfg, dcn, 0, dsc, OtrosParametros, Nothing, True)
    End Sub

    Friend Shared Sub AbrirUcL(uc As tsWPF.IApLineas, DocumentGroup As DevExpress.Xpf.Docking.DocumentGroup, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, Optional EditarEnDobleClick As Boolean = True, Optional FuncionAyuda As tsWPF.ApLineas.Ayuda = Nothing, Optional FuncionDiseño As tsWPF.ApCabLin.Diseño = Nothing)
        ' Overload without a database number, forwarding with NumeroBD fixed at 0.
        AbrirUcL(uc, DocumentGroup, dcfg, dcn, 0, dsc, OtrosParametros, EditarEnDobleClick, FuncionAyuda, FuncionDiseño)
    End Sub

    Friend Shared Sub AbrirUcL(uc As tsWPF.IApLineas, DocumentGroup As DevExpress.Xpf.Docking.DocumentGroup, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, NumeroBD As Integer, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, Optional EditarEnDobleClick As Boolean = True, Optional FuncionAyuda As tsWPF.ApLineas.Ayuda = Nothing, Optional FuncionDiseño As tsWPF.ApCabLin.Diseño = Nothing)
        ' When no design delegate is supplied, Comun.Diseño is substituted, so the tsWPF opener
        ' always receives one together with Comun.ErrorNoControladoApL.
        tsWPF.ApLineas.AbrirUcL(uc, DocumentGroup, dcfg, dcn, dsc, OtrosParametros,
                                EditarEnDobleClick, FuncionAyuda, If(FuncionDiseño, New tsWPF.ApCabLin.Diseño(AddressOf Comun.Diseño)), AddressOf Comun.ErrorNoControladoApL, Nothing)
    End Sub

    Friend Shared Sub AbrirUcCL(Aplicacion As tsWPF.IApCabLin, DocumentGroup As DevExpress.Xpf.Docking.DocumentGroup, TagsApARefrescar As String(), dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, NumeroBD As Integer, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String, ValorCampoIndice As Object, Optional ByVal SoloUnNuevo As Boolean = True)
        tsWPF.ApCabLin.AbrirUcCL(Aplicacion, DocumentGroup, TagsApARefrescar, dcfg, dcn, NumeroBD, dsc, OtrosParametros, ValorCampoIndice, SoloUnNuevo,
                                 Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoApCL)
    End Sub

    Public Shared Sub AbrirAplicacion(Tipo As String, VentanaContenedor As dxwInicio, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String)
        Dim IDAp As String
        ' OtrosParametros must not be Nothing here. If it contains the "IDAP" marker, Ttagi reads
        ' the tab identifier from it using "|" as the separator. Otherwise the type name itself
        ' identifies the tab.
        If OtrosParametros.Contains("IDAP") Then
            IDAp = tsWPF.Rutinas.Ttagi(OtrosParametros, "IDAP", "|")
        Else
            IDAp = Tipo
        End If

        ' A new instance is built and opened only when ActivaPestaña returns False for this
        ' identifier in the shared document group.
        If Not tsUserControl.ActivaPestaña(dwi.grupodoc, IDAp) Then
            Dim datost As Type = tsl5.Utilidades.FindType(Tipo)
            Dim ObjetoAP As Object = datost.GetConstructor(New System.Type() {}).Invoke(New Object() {})
            Comun.AbrirAP(ObjetoAP, IDAp, OtrosParametros)
        End If
    End Sub

    Public Shared Function AbrirApL(Tipo As String, VentanaContenedor As dxwInicio, dcfg As tsl5.Datos.DatosConfiguracionCliente, dcn As tsl5.Datos.DatosConexionCliente, dsc As tsl5.Datos.DatosSesionCliente, OtrosParametros As String)

        Dim datost As Type = tsl5.Utilidades.FindType(Tipo)

        'Si es un Aplicación Libro de Registro
        If datost Is GetType(ucRegistrosEntrada) Or datost Is GetType(ucRegistrosSalida) Or datost Is GetType(ucColegiados) Then

            Dim ObjetoAP As Object = datost.GetConstructor(New System.Type() {}).Invoke(New Object() {})
            Comun.AbrirAP(ObjetoAP, Tipo, OtrosParametros)

            Return Nothing
        Else
            'Si es un Aplicación Libro
            Dim ObjetoAP As Object = datost.GetConstructor(New System.Type() {}).Invoke(New Object() {})
            ' Every other type goes through the lines opener with double-click editing off, no
            ' help function and Comun.Diseño, and the created instance is returned to the caller.
            Comun.AbrirUcL(ObjetoAP, VentanaContenedor.grupodoc, dcfg, dcn, 0, dsc, OtrosParametros, False, Nothing, AddressOf Comun.Diseño)

            Return ObjetoAP
        End If
    End Function

    ''' <summary>
    ''' Lock handling is attached only for ucTrabajoTramitacionGUMA, ucGrupoEnumeraciones and
    ''' ucDocumento; every other screen opens without a lock function.
    ''' </summary>
    Public Shared Sub AbrirApEnPestaña(uc As tsWPF.tsUserControl, OtrosParametros As String)
        ' Example: for ucDocumento the OrElse operand is True. For ucGrupoEnumeraciones the
        ' parenthesised AndAlso is False, so Not makes the condition True.
        If Not (uc.GetType IsNot GetType(ucTrabajoTramitacionGUMA) AndAlso uc.GetType IsNot GetType(ucGrupoEnumeraciones)) _
            OrElse uc.GetType Is GetType(ucDocumento) Then
            uc.AbreAplicacionEnPestaña(dwi.grupodoc, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoAp, OtrosParametros, AddressOf FuncionBloqueo, True)
        Else
            uc.AbreAplicacionEnPestaña(dwi.grupodoc, Nothing, AddressOf Comun.Diseño, AddressOf Comun.ErrorNoControladoAp, OtrosParametros, Nothing, True)
        End If
    End Sub

    ''' <summary>
    ''' Dispatches each lock action to bdCOASVD.Sesiones for the given screen. Desbloquear and any
    ''' unlisted action return Nothing, and every non-Nothing result is marked to allow saving with
    ''' changes.
    ''' </summary>
    Public Shared Function FuncionBloqueo(Aplicacion As tsWPF.tsUserControl, Accion As tsl5.tsBloqueo.AccionBloqueEnum) As tsl5.tsBloqueo
        Try
            'BLOQUEO DE REGISTROS
            Dim bloqueo As tsl5.tsBloqueo = Nothing
            Select Case Accion
                Case tsl5.tsBloqueo.AccionBloqueEnum.Bloquear
                    bloqueo = bdCOASVD.Sesiones.BloqueaRegistro(Aplicacion, Nothing)
                Case tsl5.tsBloqueo.AccionBloqueEnum.Desbloquear
                    bdCOASVD.Sesiones.DesbloBloqueaRegistro(Aplicacion)
                Case tsl5.tsBloqueo.AccionBloqueEnum.ComprobarVersiones
                    bloqueo = bdCOASVD.Sesiones.CompruebaVersionBloqueada(Aplicacion)
                Case tsl5.tsBloqueo.AccionBloqueEnum.AceptarCambios
                    bloqueo = bdCOASVD.Sesiones.ActualizaVersionBloqueada(Aplicacion)
            End Select
            If bloqueo IsNot Nothing Then
                bloqueo.PermitirGuardarConCambios = True
            End If
            Return bloqueo
        Catch ex As Exception
            ' The screen's own error delegate is notified first. The exception is then rethrown,
            ' wrapped with the same message, so callers still see the failure.
            If Aplicacion.DelegadoErrorNoControlado IsNot Nothing Then Aplicacion.DelegadoErrorNoControlado(Aplicacion, ex)
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

End Class
