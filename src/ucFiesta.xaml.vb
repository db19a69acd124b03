' Edits a single holiday record (Fiestas), chosen by _idFiesta. When there is no id, or
' FuerzaNuevo is set, a new record dated today is bound in Nuevo state. Otherwise the stored
' record is loaded through bd in Modificacion state. Before saving, a separate context refuses a
' date already used by another holiday. After saving, the record's id is copied into _idFiesta, so
' the next EstableceDCPrincipal loads the stored record instead of creating a new one. The bd
' field is assigned only by ObtieneBD, which must run before loading or checking permissions.
Imports DevExpress.Xpf.Bars
Imports tsWPF

Public Class ucFiesta
    Inherits tsWPF.tsUserControl
    Dim bd As bdCOASVD.COASVDEntities

    Private _idFiesta As Integer?

    Public Overrides Sub Cargado()
        MyBase.Tipo_ucControlBusqueda = GetType(ucFiestas)
    End Sub


    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Dim Actual As bdCOASVD.Fiestas
        Dim EstadoRetorno As Comun.EstadosAplicacion

        ' FuerzaNuevo takes precedence even when an id is held. Clearing _idFiesta below keeps
        ' later reloads in new mode until a save stores an id.
        If FuerzaNuevo OrElse Not _idFiesta.HasValue Then
            Actual = New bdCOASVD.Fiestas
            Actual.Fecha = Date.Today
            Me.DataContext = Actual

            _idFiesta = Nothing
            EstadoRetorno = Comun.EstadosAplicacion.Nuevo

        Else
            ' First throws InvalidOperationException if no holiday with that id exists.
            Actual = (From Fiesta In bd.Fiestas
                Where Fiesta.idFiesta = _idFiesta).First

            EstadoRetorno = Comun.EstadosAplicacion.Modificacion

        End If
        Me.DataContext = Actual

        Return EstadoRetorno
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Public Overrides Sub EstableceTitulo()
        ' In Modificacion, the caption shows the record's date in the current culture's short
        ' format, and the tag carries its id.
        If Estado = Comun.EstadosAplicacion.Modificacion Then
            Dim dl As bdCOASVD.Fiestas = Me.DataContext
            docpanel.Caption = "fiesta " & dl.Fecha.ToShortDateString
            docpanel.Tag = "fiesta." & dl.idFiesta.ToString
        Else
            docpanel.Caption = "Fiesta nueva"
            docpanel.Tag = "Fiesta.Nuevo"
        End If
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Me.Estado = Comun.EstadosAplicacion.Nuevo Then
                Return "Fiesta.Nuevo"
            Else
                ' This assumes DataContext holds a Fiestas entity, as EstableceDCPrincipal sets
                ' it.
                Return "Fiesta." & DirectCast(Me.DataContext, bdCOASVD.Fiestas).idFiesta.ToString()
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Fiestas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "fiesta"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        ObtieneBD = bd
    End Function


    Public Overrides Function ObtienePermisos() As Permisos
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.FIESTAS", bdCOASVD.Utilidades.idUsuario)
    End Function

    Public Sub New(Optional idFiesta As Integer? = Nothing)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        Me._idFiesta = idFiesta

    End Sub


    Private Sub ucFiesta_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, EliminacionManual As Integer) Handles MyBase.AntesGuardar
        Dim MensajesRetorno As Hashtable = New Hashtable
        ' The check uses its own context, so it sees stored rows and not pending changes in bd.
        ' Using disposes that context on exit.
        Using bdComprobacion As bdCOASVD.COASVDEntities = bdCOASVD.Utilidades.NuevoContextoCOASVD()
            Dim dlf As bdCOASVD.Fiestas = Me.DataContext

            ' Records with the same id are excluded, so re-saving a holiday with its own unchanged
            ' date passes. For example, if holiday 7 is edited to a date that holiday 3 already
            ' has, the message is added.
            If bdComprobacion.Fiestas.Any(Function(x) x.Fecha = dlf.Fecha AndAlso x.idFiesta <> dlf.idFiesta) Then
                MensajesRetorno.Add("ALMACENAR-FECHA_YA_EXISTENTE", "La fecha introducida ya estaba dada de alta")
            End If
        End Using

        ' The ByRef outputs are written only when a message exists, so a clean check leaves the
        ' caller's values untouched.
        If MensajesRetorno.Count > 0 Then
            MensajesError = MensajesRetorno
            Cancelar = True
        End If
    End Sub

    Private Sub ucFiesta_DespuesGuardar(ByVal sender As Object, ByVal e As ItemClickEventArgs, ByVal OpcionGuardado As Integer) Handles MyBase.DespuesGuardar
        Dim dlf As bdCOASVD.Fiestas = Me.DataContext

        ' Copying the saved entity's id lets a record created as new reload in Modificacion state
        ' afterwards.
        _idFiesta = dlf.idFiesta
    End Sub

End Class
