' Lists the processes of one type and runs the selected one. EstableceDCPrincipal turns the OPAR
' value of OtrosParametros into an enumeration code and fills gcProcesos; ObtieneBD must have set
' bd before that and before any permission check. Running a process either calls a Shared method
' named in its Accion tags by reflection or, when Accion is empty, compiles its stored VB source
' in memory and calls its entry point. The New button and opening a row both open a ucProceso
' through AbrirApEnPestaña with the same OtrosParametros.
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class ucProcesos

    Private bd As bdCOASVD.COASVDEntities


    Public Overrides Sub Cargado()
        AddHandler CType(MyBase.ContenedorAplicacion.btNuevo, DevExpress.Xpf.Bars.BarItem).ItemClick, AddressOf Nuevo
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' If Ttagi returns mensual for OPAR, the code looked up is TIPPROC.MENSUAL; First throws
        ' when no enumeration has that code.
        Dim tipo = "TIPPROC." & Rutinas.Ttagi(OtrosParametros, "OPAR").ToUpper

        Dim idenum As Integer = (From x As bdCOASVD.Enumeraciones In bd.Enumeraciones Where x.Codigo = tipo).First.idEnumeracion

        gcProcesos.ItemsSource = bdCOASVD.procesos.ObtieneProcesos(bd, idenum)
        Return tsWPF.Comun.EstadosAplicacion.Lista

    End Function


    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Procesos"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual() As String
        Get
            ' Includes OtrosParametros, so each process type gets its own identifier.
            Return "Procesos" & "-" & OtrosParametros
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase() As String
        Get
            Return "PROCESOS"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro() As String
        Get
            Return "Procesos"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.PROCESOS", bdCOASVD.Utilidades.dsc.idUsuario)
    End Function

    Private Sub btEjecutar_Click(sende As Object, e As System.Windows.RoutedEventArgs)

        ' Every failure, including compiler errors and a missing type or method, ends in the Catch
        ' and is shown as a message.
        Try
            Dim win As dxwInicio = System.Windows.Window.GetWindow(Me)
            Dim pro As bdCOASVD.procesos = gcProcesos.CurrentItem


            If pro.Accion <> "" Then

                Dim clase As String = tsl5.Utilidades.Ttagi(pro.Accion, "CLASE")
                ' With an empty CLASE tag the click does nothing.
                If clase <> "" Then
                    Dim objType As Type

                    Dim ens As String = tsl5.Utilidades.Ttagi(pro.Accion, "ENS")

                    If ens <> "" Then
                        ' ENS names an assembly file: its bytes are loaded through a separate
                        ' domain, the SUB method is called without arguments, and the domain is
                        ' unloaded in Finally even when the call fails; PAR is not used on this
                        ' path.
                        Dim app1 As AppDomain = AppDomain.CreateDomain("prueba2", Nothing)
                        Try
                            Dim ensamblado As Byte() = IO.File.ReadAllBytes(ens)

                            ' GetType ignores case and returns Nothing instead of throwing for an
                            ' unknown class; the next line then fails and the Catch reports it.
                            objType = app1.Load(ensamblado).GetType(clase, False, True)


                            objType.GetMethod(tsl5.Utilidades.Ttagi(pro.Accion, "SUB")).Invoke(Nothing, Nothing)
                            objType = Nothing

                        Finally
                            AppDomain.Unload(app1)
                        End Try
                        Exit Sub

                    Else

                        objType = tsl5.Utilidades.FindType(clase)

                    End If

                    Dim sub_ As String = tsl5.Utilidades.Ttagi(pro.Accion, "SUB")
                    Dim param As String = tsl5.Utilidades.Ttagi(pro.Accion, "PAR")

                    ' A PAR containing uccambiocontrasenna in any case opens the password change
                    ' control and skips the reflected call.
                    If param.ToLower.Contains("uccambiocontrasenna") Then
                        FuncionesDinamicas.AbrirUcCL(New ucCambioContrasenna, win.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, "", bdCOASVD.Utilidades.dsc.idUsuario, True)
                        Exit Sub
                    End If

                    ' The call is chosen by parameter count: none gets no arguments; otherwise an
                    ' empty PAR passes window, dcfg, dcn, dsc and Accion, and a non-empty PAR is
                    ' put in front of those five, so the target must accept exactly that list.
                    If objType.GetMethod(sub_).GetParameters.Count = 0 Then
                        objType.GetMethod(sub_).Invoke(Nothing, Nothing)
                    Else
                        If param = "" Then
                            objType.GetMethod(sub_).Invoke(Nothing, {win, Comun.dcfg, Comun.dcn, bdCOASVD.Utilidades.dsc, pro.Accion})
                        Else
                            objType.GetMethod(sub_).Invoke(Nothing, {param, win, Comun.dcfg, Comun.dcn, bdCOASVD.Utilidades.dsc, pro.Accion})
                        End If
                    End If

                End If

            Else
                Dim proveedorVB As VBCodeProvider = New VBCodeProvider()
                Dim codeCompiler As System.CodeDom.Compiler.CodeDomProvider = proveedorVB
                Dim compilerParams As New System.CodeDom.Compiler.CompilerParameters
                compilerParams.GenerateInMemory = True

                Dim mainAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
                ' Every non-dynamic assembly already loaded is referenced by its file, so the
                ' stored source can use the application's types; dynamic ones are left out because
                ' they have no file location.
                compilerParams.ReferencedAssemblies.AddRange(System.AppDomain.CurrentDomain.GetAssemblies().Where(Function(x) Not x.IsDynamic).Select(Function(x) x.Location).ToArray)

                Dim CodigoFuente As String = System.Text.Encoding.UTF8.GetString(pro.Ficheros.Fichero)
                Dim resultados As CodeDom.Compiler.CompilerResults = codeCompiler.CompileAssemblyFromSource(compilerParams, CodigoFuente)
                Dim cadenaerrores As String = ""
                ' All compiler messages are joined with --- into one exception, which the Catch
                ' shows.
                If resultados.Errors.Count > 0 Then
                    For Each errorCompilacion As CodeDom.Compiler.CompilerError In resultados.Errors
                        cadenaerrores += errorCompilacion.ErrorText.ToString + " --- "
                    Next
                    Throw New Exception(cadenaerrores)
                End If
                Dim assemblyCompilado As System.Reflection.Assembly = resultados.CompiledAssembly
                ' The stored source must declare RutinasJalberen outside any namespace, with a
                ' parameterless Shared Ejecutar.
                Dim t As Type = assemblyCompilado.GetType("RutinasJalberen")
                t.GetMethod("Ejecutar").Invoke(Nothing, Nothing)
            End If

        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try

    End Sub

    Private Sub Nuevo(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)

        Dim pro As New ucProceso
        AbrirApEnPestaña(pro, OtrosParametros)

    End Sub

    Private Sub ap_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) Handles Me.Enlazar

        ' Permissions are read again on each row open; without Consultar nothing opens.
        Dim permisosAp As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.PROCESOS", bdCOASVD.Utilidades.dsc.idUsuario)
        If permisosAp.Consultar Then
            Dim id As Integer = CType(gcProcesos.CurrentItem, bdCOASVD.procesos).idProceso
            Dim pa As New ucProceso(id)
            AbrirApEnPestaña(pa, OtrosParametros)
        End If
    End Sub
End Class
