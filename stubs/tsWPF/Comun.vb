' Working replacement of tsWPF's Comun, written from its callers in VelreRex: the states a screen
' can be in, the dock manager of the open tabs and the attached properties that XAML sets on grids.
' A class (not a namespace) so that VelreRex.Comun can inherit it and reach EstadosAplicacion.
Imports System.Windows

Namespace tsWPF

    Public Class Comun

        ''' <summary>
        ''' State of a screen. EstableceDCPrincipal returns one and Estado keeps it. Each screen
        ''' names its states in its own words; EsNuevo tells the ones that stand for a record not
        ''' yet saved, which is what saving and permissions need to know.
        ''' </summary>
        Public Enum EstadosAplicacion
            NoDefinido = 0
            Nuevo
            Alta
            Insertando
            Insertar
            DatosNuevos
            campos_nuevo
            Sel_Nueva
            Edicion_Nuevo
            Modificar
            Modificado
            Modificando
            Modificacion
            ModificadoDC
            Edicion
            Edición
            Editable
            Editando
            EditandoDatos
            Editar
            EnEdicion
            EnModificacion
            ModoEdicion
            campos_editable
            LecturaEscritura
            Consulta
            Consultando
            Consultar
            EnConsulta
            Lectura
            Leer
            Leido
            SoloLectura
            Visualizacion
            VisualizacionUnica
            Visualizando
            Mostrar
            MostrandoRegistro
            Abierto
            Borrar
            Buscando
            Buscar
            Busqueda
            Cancelado
            Cargada
            Cargado
            CargadoCorrectamente
            Cargando
            CargandoDatos
            Cerrando
            Correcto
            Datos
            DatosAntiguos
            DatosCargados
            DatosEnlazados
            DatosPrincipalesCargados
            DesActivo
            EsperandoSeleccion
            ESTA_OK
            Explorador
            Generico
            Grid
            HojaCargada
            Inicial
            Libre
            Lista
            ListaRegistros
            AplicacionSinIndice
            Navegacion
            navegando
            Ninguno
            Normal
            OK
            Refrescando
            Reposo
            sinCambios
            SinFiltrosIniciales
            Standby
            terminado
        End Enum

        ''' <summary>True for the states that stand for a record that is not saved yet.</summary>
        Public Shared Function EsNuevo(Estado As EstadosAplicacion) As Boolean
            Select Case Estado
                Case EstadosAplicacion.Nuevo, EstadosAplicacion.Alta, EstadosAplicacion.Insertando, EstadosAplicacion.Insertar,
                     EstadosAplicacion.DatosNuevos, EstadosAplicacion.campos_nuevo, EstadosAplicacion.Sel_Nueva, EstadosAplicacion.Edicion_Nuevo
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>Dock manager of the tabs opened by AbreAplicacionEnPestaña (screens close their tab through it).</summary>
        Public Shared Property dm As DevExpress.Xpf.Docking.DockLayoutManager
            Get
                Return CType(_dm, DevExpress.Xpf.Docking.DockLayoutManager)
            End Get
            Set(value As DevExpress.Xpf.Docking.DockLayoutManager)
                _dm = value
            End Set
        End Property
        ''' <summary>Kept as Object so that the states and EsNuevo can be used where WPF does not run.</summary>
        Private Shared _dm As Object

#Region "Propiedades adjuntas"
        ''' <summary>Non-zero on a view: a double click on any of its columns opens the cell as a link (Enlazar, Defecto False).</summary>
        Public Shared ReadOnly EnlazarTodasLasColumnasProperty As DependencyProperty = DependencyProperty.RegisterAttached("EnlazarTodasLasColumnas", GetType(Integer), GetType(Comun), New PropertyMetadata(0))
        Public Shared Function GetEnlazarTodasLasColumnas(d As DependencyObject) As Integer
            Return CInt(d.GetValue(EnlazarTodasLasColumnasProperty))
        End Function
        Public Shared Sub SetEnlazarTodasLasColumnas(d As DependencyObject, v As Integer)
            d.SetValue(EnlazarTodasLasColumnasProperty, v)
        End Sub

        ''' <summary>Marks the screen's main grid (the one whose layout the toolbar stores and restores).</summary>
        Public Shared ReadOnly EsGridControlPrincipalProperty As DependencyProperty = DependencyProperty.RegisterAttached("EsGridControlPrincipal", GetType(Boolean), GetType(Comun), New PropertyMetadata(False))
        Public Shared Function GetEsGridControlPrincipal(d As DependencyObject) As Boolean
            Return CBool(d.GetValue(EsGridControlPrincipalProperty))
        End Function
        Public Shared Sub SetEsGridControlPrincipal(d As DependencyObject, v As Boolean)
            d.SetValue(EsGridControlPrincipalProperty, v)
        End Sub

        Public Shared ReadOnly EsVistaPrincipalProperty As DependencyProperty = DependencyProperty.RegisterAttached("EsVistaPrincipal", GetType(Boolean), GetType(Comun), New PropertyMetadata(False))
        Public Shared Function GetEsVistaPrincipal(d As DependencyObject) As Boolean
            Return CBool(d.GetValue(EsVistaPrincipalProperty))
        End Function
        Public Shared Sub SetEsVistaPrincipal(d As DependencyObject, v As Boolean)
            d.SetValue(EsVistaPrincipalProperty, v)
        End Sub

        ''' <summary>Non-zero on a view: Supr alone (not only Ctrl+Supr) deletes the focused row of its tsGridControl.</summary>
        Public Shared ReadOnly RegistroEliminadoProperty As DependencyProperty = DependencyProperty.RegisterAttached("RegistroEliminado", GetType(Integer), GetType(Comun), New PropertyMetadata(0))
        Public Shared Function GetRegistroEliminado(d As DependencyObject) As Integer
            Return CInt(d.GetValue(RegistroEliminadoProperty))
        End Function
        Public Shared Sub SetRegistroEliminado(d As DependencyObject, v As Integer)
            d.SetValue(RegistroEliminadoProperty, v)
        End Sub
#End Region

    End Class

End Namespace
