' Edits a procesos record together with a linked file whose bytes hold routine text shown in
' teRutina. EstableceDCPrincipal either builds a blank record with a new routine-type file or
' loads the stored one by id, decoding its bytes as UTF-8 into the editor. Before saving, the
' editor text is encoded back into the file bytes. After saving, the file name is built from the
' newly known id and persisted with a second SaveChanges. The bd field is set only in ObtieneBD,
' so every other member relies on it having been called first.
Imports bdCOASVD
Imports tsWPF
Imports System.Data.Entity
Imports System.ComponentModel
Imports System.Text

Public Class ucProceso
    Inherits tsUserControl
    Private bd As COASVDEntities
    ''' <summary>
    ''' Id of the record to load; Nothing means a new record.
    ''' </summary>
    Private _idProceso As Integer?

    Public Overrides Sub Cargado()
        Tipo_ucControlBusqueda = GetType(ucProcesos)
    End Sub
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim Estado As Comun.EstadosAplicacion
        Dim prc As bdCOASVD.procesos
        ' Clearing _idProceso below makes later calls without FuerzaNuevo also start a blank
        ' record.
        If FuerzaNuevo OrElse Not _idProceso.HasValue Then
            prc = New bdCOASVD.procesos
            Dim f As New bdCOASVD.Ficheros
            ' First throws if no enumeration has code TIPFIC.RUTINA.
            f.idTipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.RUTINA").idEnumeracion
            prc.Ficheros = f
            DataContext = prc
            _idProceso = Nothing
            Estado = Comun.EstadosAplicacion.Nuevo
        Else
            prc = bd.procesos.First(Function(x) x.idProceso = _idProceso)
            Estado = Comun.EstadosAplicacion.Modificar
            ' Gives older records without a file a routine-type file, so the save handlers can
            ' write to prc.Ficheros without a null check.
            If Not prc.idFichero.HasValue Then
                Dim f As New bdCOASVD.Ficheros
                f.idTipo = bd.Enumeraciones.First(Function(x) x.Codigo = "TIPFIC.RUTINA").idEnumeracion
                prc.Ficheros = f
            End If
            ' Only stored bytes are decoded, since GetString rejects Nothing.
            If prc.Ficheros.Fichero IsNot Nothing Then
                teRutina.EditValue = System.Text.Encoding.UTF8.GetString(prc.Ficheros.Fichero)

            End If

        End If
        DataContext = prc
        Return Estado
    End Function
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Only enumerations of group TIPPROC are offered as process types.
        Dim ListadoTipos = From enumeracion In bd.Enumeraciones Where enumeracion.GruposEnumeraciones.Grupo = "TIPPROC" Select enumeracion
        cbTipo.ItemsSource = ListadoTipos.ToList
        cbPermiso.ItemsSource = From permiso In bd.permisos Select permiso
    End Sub
    Public Overrides Sub EstableceTitulo()
        If Estado = Comun.EstadosAplicacion.Modificar Then
            Dim prc As bdCOASVD.procesos = DataContext
            ' A new record has no id until it is saved, so it is titled "Nuevo" instead.
            docpanel.Caption = "Proceso " + prc.idProceso.ToString
            docpanel.Tag = "Proceso." + prc.idProceso.ToString

        Else
            docpanel.Caption = "Proceso Nuevo"
            docpanel.Tag = "Proceso.Nuevo"

        End If
    End Sub
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Proceso.Nuevo"
            Else
                Dim prc As bdCOASVD.procesos = DataContext
                Return "Proceso." + prc.idProceso.ToString
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "procesos"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Proceso"
        End Get
    End Property
    Public Overrides Function ObtieneBD() As Object
        ' Builds a fresh context on every call and replaces the shared one.
        bd = Utilidades.NuevoContextoCOASVD
        Return bd

    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Return bdCOASVD.permisos.ObtienePermisos(bd, "AP.PROCESOS", Utilidades.dsc.idUsuario)
    End Function
    Public Sub New(Optional idProceso As Integer? = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _idProceso = idProceso
    End Sub
    Private Sub ap_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As Hashtable, OpcionGuardado As Integer) Handles Me.AntesGuardar
        Dim prc As bdCOASVD.procesos = DataContext
        If teRutina.EditValue IsNot Nothing Then
            ' An empty editor stores an empty byte array, while a Nothing value stores Nothing.
            ' For example, "Sub X" is stored as 5 bytes.
            prc.Ficheros.Fichero = System.Text.Encoding.UTF8.GetBytes(teRutina.EditValue.ToString)
        Else
            prc.Ficheros.Fichero = Nothing
        End If
        ' Reset on every save, not only the first.
        prc.Ficheros.FechaCreacion = Now()
    End Sub

    Private Sub ap_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        Dim prc As bdCOASVD.procesos = DataContext
        ' The id exists only after the first save, so the name is set here. For example, id 42
        ' gives "RUTINA42.vb", and SaveChanges then persists that name.
        prc.Ficheros.NombreFichero = System.String.Concat("RUTINA", prc.idProceso.ToString, ".vb")
        bd.SaveChanges()
    End Sub
End Class
