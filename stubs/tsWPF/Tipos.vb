' Working replacement of tsWPF's small types, written from their callers in VelreRex: the actions
' and templates a screen offers on its toolbar, validation errors, saved grid layouts, the answers
' of the start dialogs and the progress of a long task.
Namespace tsWPF

    ''' <summary>An entry of the screen's action list (ContenedorAplicacion.cbAcciones); EjecutarAccion receives idAccion.</summary>
    Public Class Accion
        Public Property idAccion As Integer
        Public Property Descripcion As String
    End Class

    ''' <summary>A printable template offered in ContenedorAplicacion.cbPlantillaAImprimir; ImprimirPlantilla receives idPlantilla.</summary>
    Public Class Plantilla
        Public Property idPlantilla As Integer
        Public Property Descripcion As String
    End Class

    ''' <summary>A saved grid layout offered by dxwDiseñoColumnas.</summary>
    Public Class DiseñoGuardado
        Public Property idDiseño As Integer?
        Public Property Descripcion As String
        Public Property TodosLosUsuarios As Boolean
    End Class

    ''' <summary>What the layout function (Diseño delegate) is asked to do with a grid layout.</summary>
    Public Enum OperacionDiseñoEnum
        ''' <summary>Returns the user's stored layout, Nothing when there is none.</summary>
        DiseñoPorDefecto
        ''' <summary>Lets the user pick a stored layout and returns it.</summary>
        ViewDialogLoad
        ''' <summary>Stores the current layout as the user's default.</summary>
        ViewDialogoOk
        ''' <summary>Stores the current layout under a name.</summary>
        ViewDialogoSaveAs
        ''' <summary>Removes the user's default layout.</summary>
        EliminaDiseño
    End Enum

    ''' <summary>Answer of a start dialog of a screen (dxwInicioDiario, dxwiniciocuentas).</summary>
    Public Enum RespuestaInicioAplicacion
        Buscar
        BusquedaPorDefecto
        BusquedaAvanzada
        Nuevo
        NuevoRegistro
        OtrosNuevos
        OtrasOpciones
    End Enum

    ''' <summary>Commands of the screens' toolbar, as EjecutarAccion handlers name them.</summary>
    Public Class tsDevApplication
        ''' <summary>Negative, so that they never match the ids of a screen's own actions.</summary>
        Public Enum AcccionesComandos
            Guardar = -1
        End Enum
    End Class

    ''' <summary>
    ''' State of a record screen hosted by ApCabLin: 1 a record not saved yet (ucEntidad calls it
    ''' Añadiendo, ucPersona and ucRegistroSalida Nuevo), 2 a stored record (ucPersona calls it
    ''' Mostrando, ucRegistroSalida Modificacion, ucEntidad Editando). Each name keeps the number
    ''' it has in Comun.EstadosAplicacion, whose values reach the tsUserControl screens (ucCuenta,
    ''' ucDiario) that handle EstadoCambiado with these parameters; but Modificado, which ucCuenta
    ''' tells from Cargado (a stored account), while ucTramite's Modificado is its stored record.
    ''' </summary>
    Public Enum EstadosCablin
        Nuevo = 1
        Añadiendo = 1
        Cargado = 2
        Mostrando = 2
        Editando = 2
        Modificacion = 2
        Cargando = 3
        Modificado = 4
    End Enum

    ''' <summary>How tsInputBox shows its text box.</summary>
    Public Enum InputBoxMultilineMode
        Linea
        Memo
    End Enum

    ''' <summary>A step of a long task reported to a progress delegate.</summary>
    Public Class TareaProgreso
        Public Property id As Integer
        Public Property Tipo As Integer
        Public Property Descripcion As String
        Public Property Progreso As Integer
        Public Property FechaInicio As Date
    End Class

    ''' <summary>
    ''' A validation error of a field. Clave identifies it (screens use "validando-" and the field
    ''' name) so that the next validation of the same field can remove it.
    ''' </summary>
    Public Class ErrorValidacion
        Public ReadOnly Property Clave As String
        Public ReadOnly Property Control As Object
        Public ReadOnly Property Mensaje As String
        Public ReadOnly Property Excepcion As Exception
        Public ReadOnly Property Tipo As DevExpress.XtraEditors.DXErrorProvider.ErrorType

        Public Sub New(Clave As String, Control As Object, Mensaje As String, Excepcion As Exception, Optional Tipo As DevExpress.XtraEditors.DXErrorProvider.ErrorType = DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            Me.Clave = Clave
            Me.Control = Control
            Me.Mensaje = Mensaje
            Me.Excepcion = Excepcion
            Me.Tipo = Tipo
        End Sub
    End Class

    ''' <summary>The validation errors pending on a screen; a screen with errors is not saved.</summary>
    Public Class ListaErroresValidacion
        Private ReadOnly _Errores As New Dictionary(Of String, ErrorValidacion)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Adds the error, replacing an earlier one with the same key.</summary>
        Public Sub AgregaError(ev As ErrorValidacion)
            _Errores(If(ev.Clave, "")) = ev
        End Sub

        Public Sub EliminaError(Clave As String)
            _Errores.Remove(If(Clave, ""))
        End Sub

        Public Sub Limpia()
            _Errores.Clear()
            _Claves.Clear()
        End Sub

        ''' <summary>The key of the error each editor left last.</summary>
        Private ReadOnly _Claves As New Dictionary(Of Object, String)

        ''' <summary>
        ''' The result of validating Control: the error it left before goes (unless another editor
        ''' still holds the same key), and ev, when there is one, is kept under its key.
        ''' </summary>
        Public Sub ValidaControl(Control As Object, ev As ErrorValidacion)
            Dim Anterior As String = Nothing
            If _Claves.TryGetValue(Control, Anterior) AndAlso _Claves.Remove(Control) AndAlso Not _Claves.Values.Contains(Anterior, StringComparer.OrdinalIgnoreCase) Then EliminaError(Anterior)
            If ev Is Nothing Then Exit Sub
            AgregaError(ev)
            _Claves(Control) = If(ev.Clave, "")
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _Errores.Count
            End Get
        End Property

        ''' <summary>The messages of the pending errors, one a line.</summary>
        Public Function Mensajes() As String
            Return String.Join(vbCrLf, _Errores.Values.Select(Function(x) x.Mensaje))
        End Function
    End Class

End Namespace
