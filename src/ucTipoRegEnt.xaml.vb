' A WPF user control for editing a single entry-register type record (TiposRegistroEntrada) held
' in an Entity Framework context, together with grids of person and department recipients.
' ObtieneBD creates the context kept in bd, and every query here runs against it.
' EstableceDCPrincipal either builds a new record or loads the one whose id was given to the
' constructor, fills both recipient grids and the colegiado and action lists, and binds the record
' as DataContext. ObtieneDatosAuxiliares loads the communicant entities and the class options, on
' a background thread if asked. Field edits keep communicant and colegiado mutually exclusive.
Imports System.ComponentModel
Imports System.Data.Objects.SqlClient
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports tsl5
Imports tsWPF

Public Class ucTipoRegEnt
    Inherits tsUserControl

    ''' <summary>
    ''' Nothing means the control starts on a new record; set only by the constructor and read by
    ''' EstableceDCPrincipal.
    ''' </summary>
    Private _idTipoRegistro As Integer?


    Public Sub New(Optional ByVal idTipoRegistro As Integer? = Nothing)
        _idTipoRegistro = idTipoRegistro
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Key for the open record, e.g. an open record with id 7 gives "TipoRegEnt.7"; reading ra here
    ''' means the record must already be loaded unless the state is Nuevo.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "TipoRegEnt.Nuevo"
            Else
                Return "TipoRegEnt." & ra.idTipoRegistroEntrada.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Tipo Registro Entrada"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "TiposRegistroEntrada"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ObtieneDatosAuxiliares(Background)
    End Sub

    ''' <summary>
    ''' Only entities flagged EsComunicante, ordered by RazonSocial and reduced through
    ''' ListadoEntidadesReducidas; the result is cached in Ents for the combo and the search dialog.
    ''' </summary>
    Private Function ObtieneEntidades() As List(Of bdCOASVD.EntidadReducida)
        Return bdCOASVD.EntidadReducida.ListadoEntidadesReducidas(From x In
                                                              bd.Entidades Where x.EsComunicante Order By x.RazonSocial)

    End Function

    ''' <summary>
    ''' Returns the types with no FechaBaja; when an id is given, that type is also returned even if
    ''' it has a FechaBaja, so a record already pointing at it still finds it.
    ''' </summary>
    Private Function ObtieneTipos(ByVal idTipoRegistroEntrada As Integer?) As List(Of bdCOASVD.TiposRegistroEntrada)

        If idTipoRegistroEntrada.HasValue Then ' PARA QUE NO APAREZCA EL PERMISO INFORMACION (X EJEMPLO QUE UN USUARIO CON PER-INF NO PUEDA APUNTAR UN REG. ENT.) Y EN UN PREV EXISTA 

            Return (From x In bd.TiposRegistroEntrada Where (x.FechaBaja.HasValue = False OrElse x.idTipoRegistroEntrada = idTipoRegistroEntrada)).ToList

        Else

            Return (From x In bd.TiposRegistroEntrada Where x.FechaBaja.HasValue = False).ToList

        End If
    End Function

    ''' <summary>
    ''' The dialog searches the cached Ents list, so ObtieneDatosAuxiliares must have filled it; on
    ''' acceptance both the id and the navigation entity are set, and the colegiado is cleared
    ''' because only one origin may be kept.
    ''' </summary>
    Private Sub btBuscarEntidad_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        Dim frm As dxwSeleccionaEntidad = New dxwSeleccionaEntidad(bd, Ents)
        If frm.ShowDialog() Then
            ra.idComunicante = frm.Ent.idEntidad
            ra.Entidades = (From x In bd.Entidades Where x.idEntidad = frm.Ent.idEntidad).First
            ra.idColegiado = Nothing
        End If
    End Sub

    Private bd As COASVDEntities

    ''' <summary>
    ''' An open record shows its id in caption and tag; any other state is labelled as new.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = Comun.EstadosAplicacion.Abierto Then
            docpanel.Caption = "Tipo Reg. Entrada " & ra.idTipoRegistroEntrada.ToString
            docpanel.Tag = "Tipo Reg. Entrada" & ra.idTipoRegistroEntrada.ToString
        Else
            docpanel.Caption = "Tipo Reg. Entrada Nuevo"
            docpanel.Tag = "Tipo Reg. Entrada.Nuevo"
        End If

    End Sub

    Public Overrides Sub Cargado()

    End Sub


    ''' <summary>
    ''' The record bound as DataContext, replaced on each call to EstableceDCPrincipal.
    ''' </summary>
    Dim ra As bdCOASVD.TiposRegistroEntrada

    Dim Ents As List(Of bdCOASVD.EntidadReducida)

    ''' <summary>
    ''' Returns Nuevo when a blank record is built and Abierto when an existing one is loaded; the
    ''' caller receives the state.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional ByVal Background As Boolean = False, Optional ByVal FuerzaNuevo As Boolean = False, Optional ByVal Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Try
            Dim NewEstado As Comun.EstadosAplicacion
            Dim DestinatariosUsu As List(Of DestinatarioRegEnt) = New List(Of DestinatarioRegEnt)
            Dim DestinatariosDep As List(Of DepDestinatarioRegEnt) = New List(Of DepDestinatarioRegEnt)

            ' FuerzaNuevo wins over a supplied id, giving a blank record even when _idTipoRegistro
            ' has a value.
            If FuerzaNuevo OrElse Not _idTipoRegistro.HasValue Then

                NewEstado = Comun.EstadosAplicacion.Nuevo
                ra = New bdCOASVD.TiposRegistroEntrada
                ra.Email = ""
                ra.FechaAlta = Today
                ra.Tipo = 0

                ' For a new record, every person flagged ReceptorRegistroEntrada becomes a grid
                ' row, in the order the query returns them.
                Dim DestinatariosDefecto As List(Of bdCOASVD.Personas) = (From x In bd.Personas Where x.ReceptorRegistroEntrada).ToList

                For Each dest In DestinatariosDefecto
                    Dim nd As DestinatarioRegEnt = New DestinatarioRegEnt
                    With nd
                        .idPersona = dest.idPersona
                        .ApellidosNombre = dest.ApellidosNombre
                        .CorreoElectronico = dest.CorreoElectronico
                    End With
                    DestinatariosUsu.Add(nd)
                Next
                gcDestinatarios.ItemsSource = DestinatariosUsu

                ' The query is deferred and runs again for each Any call. Index i follows
                ' DestinatariosDefecto, which matches the order of the ItemsSource list, and
                ' GetRowHandleByListIndex maps it to the grid's row handle; e.g. if only the
                ' second person is a habitual receptor with no FechaBaja, i = 1 and just that row
                ' is selected.
                Dim PersonasPorDefecto = (From x In bd.Personas Where x.ReceptorHabitualRegistroEntrada And x.FechaBaja.HasValue = False)
                Dim i As Integer = 0
                For Each dest In DestinatariosDefecto
                    If PersonasPorDefecto.Any(Function(x) x.idPersona = dest.idPersona) Then
                        Dim RowHandle As Integer = gcDestinatarios.GetRowHandleByListIndex(i)
                        gcDestinatarios.SelectItem(RowHandle)
                    End If
                    i += 1
                Next
                ' All departments are listed, with no filter on withdrawal.
                Dim ddt As List(Of bdCOASVD.Departamentos) = bd.Departamentos.ToList
                For Each dep In ddt
                    Dim nd As DepDestinatarioRegEnt = New DepDestinatarioRegEnt
                    With nd
                        .idDepartamento = dep.idDepartamento
                        .Nombre = dep.Nombre
                        .CorreoElectronico = dep.email
                    End With
                    DestinatariosDep.Add(nd)
                Next

                gcDepDestinatarios.ItemsSource = DestinatariosDep
            Else
                NewEstado = Comun.EstadosAplicacion.Abierto
                ' First throws if the id no longer exists; the Catch below rethrows it wrapped.
                ra = (From r In bd.TiposRegistroEntrada Where r.idTipoRegistroEntrada = _idTipoRegistro.Value).First
                Dim DestinatariosCurrentUsu = (From x In ra.DestinatariosTipoRegEnt Where x.idPersona.HasValue).ToList
                Dim DesUsuBD = DestinatariosCurrentUsu.Select(Function(x) x.Personas).ToList
                Dim Usuarios2a1 = (From x In bd.Personas Where x.ReceptorRegistroEntrada).ToList

                ' Union puts the stored recipients first, then adds flagged receptors not already
                ' present, so a person in both lists gets one row.
                Dim TodosDestUsu As List(Of bdCOASVD.Personas) = DesUsuBD.Union(Usuarios2a1).ToList

                For Each dest In TodosDestUsu
                    Dim nd As DestinatarioRegEnt = New DestinatarioRegEnt
                    With nd
                        .idPersona = dest.idPersona
                        .ApellidosNombre = dest.ApellidosNombre
                        .EnviarACorreoDirecto = False
                        .CorreoElectronico = dest.CorreoElectronico
                        ' Only people already stored as recipients keep their EnviarACorreoDirecto
                        ' value; everyone else starts at False.
                        If DestinatariosCurrentUsu.Any(Function(DC) DC.idPersona = dest.idPersona) Then
                            Dim DedCur As bdCOASVD.DestinatariosTipoRegEnt = DestinatariosCurrentUsu.First(Function(DC) DC.idPersona = dest.idPersona)
                            .EnviarACorreoDirecto = DedCur.EnviarACorreoDirecto
                        End If
                    End With
                    DestinatariosUsu.Add(nd)
                Next
                gcDestinatarios.ItemsSource = DestinatariosUsu

                Dim DestinatariosCurrentDep = (From x In ra.DestinatariosTipoRegEnt Where x.idDepartamento.HasValue).ToList

                Dim idsDepartamentos = DestinatariosCurrentDep.Select(Function(x) x.idDepartamento).ToList

                Dim DesDepBD = (From x In DestinatariosCurrentDep).Select(Function(x) x.Departamentos).ToList

                Dim Deptos2a1 = (From x In bd.Departamentos).ToList

                ' Same merge as for people: the record's departments first, then every other
                ' department once.
                Dim TodosDep = DesDepBD.Union(Deptos2a1).ToList

                For Each dep In TodosDep
                    Dim nd As DepDestinatarioRegEnt = New DepDestinatarioRegEnt
                    With nd
                        .idDepartamento = dep.idDepartamento
                        .Nombre = dep.Nombre
                        .EnviarACorreoDirecto = False
                        .CorreoElectronico = dep.email
                        If DestinatariosCurrentDep.Any(Function(c) c.idDepartamento = dep.idDepartamento) Then
                            Dim DedCur As bdCOASVD.DestinatariosTipoRegEnt = DestinatariosCurrentDep.First(Function(c) c.idDepartamento = dep.idDepartamento)
                            .EnviarACorreoDirecto = DedCur.EnviarACorreoDirecto
                        End If
                    End With
                    DestinatariosDep.Add(nd)
                Next

                gcDepDestinatarios.ItemsSource = DestinatariosDep
            End If

            ' Colegiado combo source, ordered by surname, then name, then number.
            Dim Colegiados As List(Of bdCOASVD.ColegiadoReducido) = bdCOASVD.ColegiadoReducido.ListadoColegiadoReducido((From x In bd.Colegiados Order By x.Apellidos, x.Nombre, x.NumeroColegiado))
            cbColegiado.ItemsSource = Colegiados

            ' Fixed action list with ids 1 and 2; the container's editor is preselected to the
            ' first, id 1.
            Dim Acciones As List(Of Accion) = New List(Of Accion)
            Acciones.Add(New Accion With {.idAccion = 1, .Descripcion = "AÑADIR DOCUMENTOS"})
            Acciones.Add(New Accion With {.idAccion = 2, .Descripcion = "ANULAR REGISTRO ACTUAL CON UN REGISTRO NUEVO"})

            ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
            ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion

            DataContext = ra

            Return NewEstado
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Each call makes a new context and replaces bd, so entities loaded earlier belong to the
    ''' previous context.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Permissions for "AP.REGISTROENTRADA" for the current user, with Eliminar always forced off
    ''' whatever the stored permission says.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim per = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROENTRADA", bdCOASVD.Utilidades.idUsuario)
        per.Eliminar = False
        Return per

    End Function

    ''' <summary>
    ''' sender.parent is resolved late-bound and must be a tsLayoutItem. Field names are compared in
    ''' lower case. Setting one origin clears the other's id and navigation entity, so a record
    ''' never keeps both a communicant and a colegiado.
    ''' </summary>
    Private Sub ucTipoRegEnt_CampoActualizado(sender As Object, e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Dim tscontrol As tsLayoutItem = sender.parent

        Select Case tscontrol.PropiedadesTS.NombreCampo.ToLower
            Case "idcomunicante"
                If ra.idComunicante IsNot Nothing Then
                    ra.idColegiado = Nothing
                    ra.Colegiados = Nothing
                End If
            Case "idcolegiado"
                If ra.idColegiado IsNot Nothing Then
                    ra.idComunicante = Nothing
                    ra.Entidades = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' With Background set, the entity query runs on the thread pool while the container is
    ''' disabled. Finally re-enables the container on every path, including failures.
    ''' </summary>
    Public Async Sub ObtieneDatosAuxiliares(ByVal Background As Boolean)

        Dim t As List(Of DescripcionValor)

        Try
            If Background Then
                IsEnabled = True
                ContenedorAplicacion.IsEnabled = False
                Await Task.Run(Sub() Ents = ObtieneEntidades())
            Else
                Ents = ObtieneEntidades()
            End If

            cbEntidad.ItemsSource = Ents


            t = (DescripcionValor.EnumADescripcionValor(GetType(bdCOASVD.RegistroEntrada.TipoRegistroEntradaEnum), Nothing)).ToList

            ' The option with Valor 2 is dropped from the class list; First throws if the enum has
            ' no such value.
            Dim OpUndefine As DescripcionValor = t.First(Function(x) x.Valor = 2)

            t.Remove(OpUndefine)

            cbClase.ItemsSource = t

        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        Finally
            ContenedorAplicacion.IsEnabled = True
        End Try

    End Sub

End Class
