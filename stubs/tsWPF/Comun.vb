' Working replacement of tsWPF's Comun, written from its callers in VelreRex: the states a screen
' can be in, the dock manager of the open tabs and the attached properties that XAML sets on grids.
' A class (not a namespace) so that VelreRex.Comun can inherit it and reach EstadosAplicacion.
Imports System.Windows

Namespace tsWPF

    Public Class Comun

        ''' <summary>
        ''' State of a screen. EstableceDCPrincipal returns one and Estado keeps it. Each screen
        ''' names its states in its own words, so the names that stand for the same state share its
        ''' number: 1 a record not saved yet (ucColegiado returns 1 and tests Insertando and Nuevo),
        ''' 2 a stored record (ucColegiado returns 2 and tests Edicion and Consulta; ucDocumento
        ''' returns Editar and tests Modificacion; ucRegistroEnt returns Visualizando and tests
        ''' campos_editable and Editar). A name EstadosCablin also has keeps its number there (but
        ''' Modificado), because ucCuenta and ucDiario handle EstadoCambiado with EstadosCablin parameters.
        ''' </summary>
        Public Enum EstadosAplicacion
            ''' <summary>Nothing loaded yet (the default).</summary>
            NoDefinido = 0
            Nuevo = 1
            Alta = 1
            Insertando = 1
            Insertar = 1
            DatosNuevos = 1
            campos_nuevo = 1
            Sel_Nueva = 1
            Edicion_Nuevo = 1
            EnModificacion = 1
            Edicion = 2
            Edición = 2
            Consulta = 2
            Consultar = 2
            ''' <summary>ucCuenta's stored account; reaches its handler as EstadosCablin.Cargado.</summary>
            Inicial = 2
            Cargado = 2
            Modificacion = 2
            Modificar = 2
            Modificando = 2
            Editar = 2
            Editando = 2
            EnEdicion = 2
            campos_editable = 2
            Visualizacion = 2
            Visualizando = 2
            Normal = 2
            Lectura = 2
            Abierto = 2
            HojaCargada = 2
            DatosAntiguos = 2
            ''' <summary>
            ''' The stored record of ucSerieFactura, ucTramite and ucComunicacionInterna (ucTramite goes from
            ''' Nuevo to it on the first save). EstadosCablin.Modificado, which ucCuenta tells from Cargado, is another state.
            ''' </summary>
            Modificado = 2
            ''' <summary>ucSociedad's stored firm, as udtSociedad's title tests it (four lists return it too).</summary>
            Buscando = 2
            ''' <summary>While the framework opens the screen, before its record is loaded.</summary>
            Cargando = 3
            ''' <summary>The record on screen was deleted.</summary>
            Borrar = 5
            ''' <summary>The screen closed itself while loading (ucModificacionOC, ucRegistroEnt, ucDepartamento).</summary>
            Cancelado = 6
            Cerrando = 6
            Refrescando = 6
            ' The states of list screens and dialogs, which nothing compares.
            ModificadoDC = 10
            EditandoDatos
            Editable
            ModoEdicion
            LecturaEscritura
            EnConsulta
            Consultando
            Leer
            Leido
            SoloLectura
            VisualizacionUnica
            Mostrar
            MostrandoRegistro
            Buscar
            Busqueda
            Cargada
            CargadoCorrectamente
            CargandoDatos
            Correcto
            Datos
            DatosCargados
            DatosEnlazados
            DatosPrincipalesCargados
            DesActivo
            EsperandoSeleccion
            ESTA_OK
            Explorador
            Generico
            Grid
            Libre
            Lista
            ListaRegistros
            AplicacionSinIndice
            Navegacion
            navegando
            Ninguno
            OK
            Reposo
            sinCambios
            SinFiltrosIniciales
            Standby
            terminado
        End Enum

        ''' <summary>True for the state of a record that is not saved yet (1, whatever the screen calls it).</summary>
        Public Shared Function EsNuevo(Estado As EstadosAplicacion) As Boolean
            Return Estado = EstadosAplicacion.Nuevo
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
