Imports bdCOASVD
Imports DevExpress.Data.Filtering
Imports System.Linq.Dynamic
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf.Core
Imports System.Windows

Public Class ucInventarioTDA
    Inherits tsWPF.tsUserControl
    Dim bd As COASVDEntities
    Private _CamposBusquedaAlfabeticos() As String = {"", ""}
    Private _CamposBusquedaNumericos() As String = {""}
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "InventarioTDA"
        End Get
    End Property
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "InventarioTDA"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "InventarioArchivo"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub


    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Inventario TDA"
    End Sub

    ''' <summary>
    ''' Si se han definido las variables _CamposBusquedaNumericos y _CamposBusquedaAlfabéticos, se puede mostrar por defecto un panel 
    ''' arriba del GridControl principal con opciones de búsqueda.
    ''' </summary>
    Public Overrides Sub Cargado()
        Dim tpTabla As Type = GetType(InventarioArchivo)
        gc.AgregaTodosCampos(tpTabla, False, True)
        HabilitarRefresco = True
    End Sub

    ''' <summary>
    ''' Esta función de búsqueda principal se llama para obtener los datos del GridControl. Se debe definir una función similar 
    ''' en los controles maestro. Como ejemplo, esta función también se puede ver en el control secundario. Se define 
    ''' esta función principal, a parte de poder ser llamada en el proceso de refresco general, porque en el proceso 
    ''' de búsqueda se quiere filtrar de forma distinta dependiendo de las circunstancias, por ello se prefiere tener 
    ''' una función aparte.
    ''' El proceso de filtrado debe estar pensado para que sea claro y puede estar compuesto por al menos dos partes 1) la 
    ''' parte descargará todos los datos en función del criterio definido en el control (últimos días, registros no éxitosos, tipo error...)
    ''' en una primera consulta y 2) con los datos de la anterior consulta usar una expresión de filtrado según el criterio del 
    ''' control de búsqueda asociado.
    ''' </summary>
    ''' <param name="DataContext">Recibe la bd</param>
    ''' <param name="BackGround">Indica si es la hilo principal o secundario</param>
    ''' <param name="FechaInicio">Criterio fecha inicio</param>
    ''' <param name="FechaFin">Criterio de fecha fin</param>
    ''' <param name="TextoBusqueda">Indica el texto del filtro, este se puede usar para extraer en un arreglo de String los valores limpios a buscar.</param>
    ''' <returns></returns>
    Public Function ObtieneInventarioArchivo(ByRef DataContext As Object, BackGround As Boolean, FechaInicio As Nullable(Of Date), FechaFin As Nullable(Of Date), TextoBusqueda As String) As List(Of InventarioArchivo)
        Dim intentos As Integer = 0
        Dim Resultados As List(Of InventarioArchivo) = Nothing
        'Obtener todos los datos de la búsqueda principal
        Dim Lista = bd.InventarioArchivo.AsQueryable
        ' Only a background call retries. A foreground failure is rethrown at once. A background
        ' call tries up to four times (the fourth failure makes intentos 4, which is greater than
        ' 3) and then returns Nothing, which the caller puts in the grid. Lista is built outside
        ' the loop, so a retry adds the same conditions again and the result does not change.
        Do
            Try
                If FechaInicio.HasValue Then
                    ' With either date set, rows without FechaVisado are left out, because a
                    ' comparison with a null date is never true in the query. Both bounds are
                    ' inclusive.
                    Lista = Lista.Where(Function(x) x.FechaVisado >= FechaInicio)
                End If
                If FechaFin.HasValue Then
                    Lista = Lista.Where(Function(x) x.FechaVisado <= FechaFin)
                End If
                ' Aplicar filtros generales definidos en los parámetros de la función.
                '' formatea las expresiones
                Dim parameters() As Object = Nothing

                ' The caller trims the text, so blank or whitespace-only input applies no text
                ' filter. Nothing also compares equal to "" here.
                If TextoBusqueda <> "" Then
                    Dim camposDeTexto() = {"NCLI", "NumeroExpediente", "NombreCalle", "Poblacion", "NombreProyecto", "NombreArquitecto1", "ApellidosArquitecto1", "NombreArquitecto2", "ApellidosArquitecto2", "NombreArquitecto3", "ApellidosArquitecto3", "NombreArquitecto4", "ApellidosArquitecto4", "NombreArquitecto5", "ApellidosArquitecto5", "NombreArquitecto6", "ApellidosArquitecto6"}
                    Dim search = tsWPF.Utilidades.Varias.GeneraExpresionBusqueda(TextoBusqueda, Nothing, Nothing, camposDeTexto, Nothing, parameters, Nothing, "and")
                    ' System.Linq.Dynamic parses the expression against InventarioArchivo. Every
                    ' name in camposDeTexto must be an exact property name of that entity, or the
                    ' query fails when it runs. The list should also stay in line with the fields
                    ' named in tbCamposBusqueda.
                    Lista = Lista.Where(search, parameters)
                End If

                'Obtener datos en cliente
                Resultados = Lista.ToList

                Exit Do
            Catch ex As Exception
                If BackGround = False Then
                    Throw New Exception(ex.Message, ex)
                Else
                    intentos = intentos + 1
                    If intentos > 3 Then
                        Lista = Nothing
                        Exit Do
                    Else
                        Continue Do
                    End If
                End If
            End Try
        Loop

        Return Resultados
    End Function

    ''' <summary>
    ''' Esta función se vuelve a llamar en el este proceso de búsqueda, pero también es llamada cuando 
    ''' se hace refresco total en Cargado()
    ''' </summary>
    ''' <param name="Background">Indica si es el proceso en background o no</param>
    ''' <param name="FuerzaNuevo">Indica que se quiere forzar un nuevo contexto.</param>
    ''' <param name="Refrescar">Indica si se quiere forzar a obtener los datos por completo para los DataContext de background, de esta manera independientemente de el valor de Background, si Refrescar=True volverá a consultar la información, ante Refrescar lógicamente tiene prioridad</param>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        ' The data is reloaded only for a background refresh once the grid already has data, or
        ' when Refrescar forces it.
        If (Background AndAlso gc.ItemsSource IsNot Nothing) Or Refrescar Then
            ObtieneInventarioArchivoAsync(Background)
        End If
        ' The action list is built only while cbAcciones has no items, so permissions are read for
        ' it only at that moment.
        If ContenedorAplicacion.cbAcciones.ItemsSource Is Nothing Then
            Dim Acciones As New List(Of tsWPF.Accion)
            Dim pm = permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)
            ' The id 1 must match the Case in ApLineas_EjecutarAccion, which starts the import.
            ' The import deletes and rewrites every row, so it is offered only with the Modificar
            ' permission.
            If pm.Modificar Then Acciones.Add(New tsWPF.Accion With {.idAccion = 1, .Descripcion = "IMPORTAR INVENTARIO ARCHIVO"})
            ContenedorAplicacion.cbAcciones.ItemsSource = Acciones
            If Acciones.Count > 0 Then ContenedorAplicacion.beAcciones.EditValue = Acciones.First.idAccion
        End If
        Return tsWPF.Comun.EstadosAplicacion.Correcto
    End Function

    ''' <summary>
    ''' Siempre que haya un cambio de usuario para la aplicación en tiempo de ejecución, esta función será llamada para establecer el nuevo contexto.
    ''' </summary>
    Public Overrides Function ObtieneBD() As Object
        ' Each call replaces the context used by the searches, the permission checks and the
        ' import.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Private Sub BtBuscar_Click(sender As Object, e As Windows.RoutedEventArgs)
        ObtieneInventarioArchivoAsync(False)
    End Sub
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim p = permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", Utilidades.idUsuario)
        Return p
    End Function

    Private Sub ApLineas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    ImportarInventarioArchivo(bd)
            End Select
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
    Private Sub ImportarInventarioArchivo(bd As COASVDEntities)
        Dim workbook As New Workbook()
        Dim Abrirdialog As New System.Windows.Forms.OpenFileDialog()
        Try
            Dim EntidadGeneral As New InventarioArchivo
            Abrirdialog.Filter = "Archivos de Excel|*.xls;*.xlsx;*.xlsm"
            ' Answering No or cancelling the file dialog leaves the table unchanged.
            If DXMessageBox.Show("Este proceso eliminará los registros existentes ¿Desea realizar la acción? (La importación dura bastante. Unos 1000 registros por minuto.)", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                If Abrirdialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                    Dim ListaIncidencias As New List(Of IncidenciaInventario)
                    Dim route As String = Abrirdialog.FileName

                    ' Cargar el documento de Excel
                    workbook.LoadDocument(route)
                    ' Only the first worksheet is read.
                    Dim worksheet As Worksheet = workbook.Worksheets(0)
                    Dim contadorLineas As Integer = 1

                    ' The file was already loaded above, so a file that cannot be opened fails
                    ' before this point and leaves the existing rows untouched.
                    DXSplashScreen.SetState("Eliminando registros anteriores ...")
                    ' The old rows are removed with direct SQL and each row below is saved on its
                    ' own, all inside one transaction. If the first data row has a blank column
                    ' B, or a row fails, nothing is committed and the previous rows stay.
                    bd.Connection.Open()
                    Using transaccion = bd.Connection.BeginTransaction()
                    bd.ExecuteStoreCommand("DELETE FROM InventarioArchivo")
                    ' Sheet row 0 holds the headers, so reading starts at index 1. The loop stops
                    ' at the first row whose column B (index 1) is blank, so a gap in column B
                    ' ends the import even if rows follow it.
                    While worksheet.Cells(contadorLineas, 1).Value.ToString.Trim <> ""
                        Try
                            Dim idx As New InventarioArchivo
                            bd.InventarioArchivo.AddObject(idx)
                            With idx
                                Try
                                    If worksheet.Cells(contadorLineas, 0).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 0).Value.ToString <> "" Then
                                        ' Doubled slashes are collapsed before CDate, which parses
                                        ' with the current culture. A value that still fails is
                                        ' reported against column A, and the row is imported
                                        ' anyway.
                                        .FechaSalidaDeDocumentos = CDate(worksheet.Cells(contadorLineas, 0).Value.ToString.Replace("//", "/"))
                                    Else
                                        .FechaSalidaDeDocumentos = Nothing
                                    End If
                                Catch ex As Exception
                                    Dim icd As New IncidenciaInventario
                                    ListaIncidencias.Add(icd)
                                    icd.Columna = "A"
                                    ' Cells are zero-based while Excel numbers rows from 1, so
                                    ' contadorLineas + 1 is the row the user sees. Index 1 is
                                    ' reported as row 2.
                                    icd.Linea = contadorLineas + 1
                                    icd.Incidencia = "Formato no reconocido."
                                End Try
                                Try
                                    If worksheet.Cells(contadorLineas, 1).Value.IsNumeric Then
                                        ' CInt rounds halves to even, so 2.5 becomes 2 and 3.5
                                        ' becomes 4. A value beyond the Integer range throws and
                                        ' is reported against column B.
                                        .idArcus = CInt(worksheet.Cells(contadorLineas, 1).Value.NumericValue)
                                    Else
                                        .idArcus = 0
                                        Throw New FormatException()
                                    End If
                                Catch ex As Exception
                                    Dim icd As New IncidenciaInventario
                                    ListaIncidencias.Add(icd)
                                    icd.Columna = "B"
                                    icd.Linea = contadorLineas + 1
                                    icd.Incidencia = "Formato no reconocido."
                                End Try

                                ' Empty text cells are stored as "" rather than Nothing. The same
                                ' rule holds for every text column up to index 21 (column V).
                                If worksheet.Cells(contadorLineas, 2).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 2).Value.ToString <> "" Then
                                    .NCLI = worksheet.Cells(contadorLineas, 2).Value.ToString
                                Else
                                    .NCLI = ""
                                End If

                                If worksheet.Cells(contadorLineas, 3).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 3).Value.ToString <> "" Then
                                    .NumeroExpediente = worksheet.Cells(contadorLineas, 3).Value.ToString
                                Else
                                    .NumeroExpediente = ""
                                End If
                                Try
                                    If worksheet.Cells(contadorLineas, 4).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 4).Value.ToString <> "" Then
                                        ' Same rule as column A, reported against column E.
                                        .FechaVisado = CDate(worksheet.Cells(contadorLineas, 4).Value.ToString.ToString.Replace("//", "/"))
                                    Else
                                        .FechaVisado = Nothing
                                    End If
                                Catch ex As Exception
                                    Dim icd As New IncidenciaInventario
                                    ListaIncidencias.Add(icd)
                                    icd.Columna = "E"
                                    icd.Linea = contadorLineas + 1
                                    icd.Incidencia = "Formato no reconocido."
                                End Try

                                If worksheet.Cells(contadorLineas, 5).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 5).Value.ToString <> "" Then
                                    .TipoCalle = worksheet.Cells(contadorLineas, 5).Value.ToString
                                Else
                                    .TipoCalle = ""
                                End If

                                If worksheet.Cells(contadorLineas, 6).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 6).Value.ToString <> "" Then
                                    .NombreCalle = worksheet.Cells(contadorLineas, 6).Value.ToString
                                Else
                                    .NombreCalle = ""
                                End If

                                If worksheet.Cells(contadorLineas, 7).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 7).Value.ToString <> "" Then
                                    .NumeroCalle = worksheet.Cells(contadorLineas, 7).Value.ToString
                                Else
                                    .NumeroCalle = ""
                                End If

                                If worksheet.Cells(contadorLineas, 8).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 8).Value.ToString <> "" Then
                                    .Poblacion = worksheet.Cells(contadorLineas, 8).Value.ToString
                                Else
                                    .Poblacion = ""
                                End If

                                If worksheet.Cells(contadorLineas, 9).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 9).Value.ToString <> "" Then
                                    .NombreProyecto = worksheet.Cells(contadorLineas, 9).Value.ToString
                                Else
                                    .NombreProyecto = ""
                                End If

                                If worksheet.Cells(contadorLineas, 10).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 10).Value.ToString <> "" Then
                                    .NombreArquitecto1 = worksheet.Cells(contadorLineas, 10).Value.ToString
                                Else
                                    .NombreArquitecto1 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 11).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 11).Value.ToString <> "" Then
                                    .ApellidosArquitecto1 = worksheet.Cells(contadorLineas, 11).Value.ToString
                                Else
                                    .ApellidosArquitecto1 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 12).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 12).Value.ToString <> "" Then
                                    .NombreArquitecto2 = worksheet.Cells(contadorLineas, 12).Value.ToString
                                Else
                                    .NombreArquitecto2 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 13).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 13).Value.ToString <> "" Then
                                    .ApellidosArquitecto2 = worksheet.Cells(contadorLineas, 13).Value.ToString
                                Else
                                    .ApellidosArquitecto2 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 14).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 14).Value.ToString <> "" Then
                                    .NombreArquitecto3 = worksheet.Cells(contadorLineas, 14).Value.ToString
                                Else
                                    .NombreArquitecto3 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 15).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 15).Value.ToString <> "" Then
                                    .ApellidosArquitecto3 = worksheet.Cells(contadorLineas, 15).Value.ToString
                                Else
                                    .ApellidosArquitecto3 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 16).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 16).Value.ToString <> "" Then
                                    .NombreArquitecto4 = worksheet.Cells(contadorLineas, 16).Value.ToString
                                Else
                                    .NombreArquitecto4 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 17).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 17).Value.ToString <> "" Then
                                    .ApellidosArquitecto4 = worksheet.Cells(contadorLineas, 17).Value.ToString
                                Else
                                    .ApellidosArquitecto4 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 18).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 18).Value.ToString <> "" Then
                                    .NombreArquitecto5 = worksheet.Cells(contadorLineas, 18).Value.ToString
                                Else
                                    .NombreArquitecto5 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 19).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 19).Value.ToString <> "" Then
                                    .ApellidosArquitecto5 = worksheet.Cells(contadorLineas, 19).Value.ToString
                                Else
                                    .ApellidosArquitecto5 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 20).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 20).Value.ToString <> "" Then
                                    .NombreArquitecto6 = worksheet.Cells(contadorLineas, 20).Value.ToString
                                Else
                                    .NombreArquitecto6 = ""
                                End If

                                If worksheet.Cells(contadorLineas, 21).Value IsNot Nothing AndAlso worksheet.Cells(contadorLineas, 21).Value.ToString <> "" Then
                                    .ApellidosArquitecto6 = worksheet.Cells(contadorLineas, 21).Value.ToString
                                Else
                                    .ApellidosArquitecto6 = ""
                                End If

                            End With
                            ' Saving once per row is why the import is slow, as the confirmation
                            ' message warns. A row is saved even when one of its date or number
                            ' cells was reported as an incidence. That field keeps the default of
                            ' a new InventarioArchivo.
                            bd.SaveChanges()
                            DXSplashScreen.SetState("Importando  " & CStr(contadorLineas + 1) & "...")
                            contadorLineas = contadorLineas + 1
                        Catch ex As Exception
                            ' A row that fails to save stops the whole import, and the outer
                            ' handler reports it. The transaction is not committed, so the table
                            ' keeps its previous rows.
                            Throw New Exception(ex.Message)
                        End Try
                    End While
                    If contadorLineas > 1 Then transaccion.Commit()
                    End Using
                    DXSplashScreen.Close()
                    ' Incidences do not stop the import; they are only reported at the end. They
                    ' are written to a new xlsx under a random name and opened with the program
                    ' associated with that file type.
                    If ListaIncidencias.Count > 0 Then
                        ' Mostrar un mensaje de cuadro emergente en WPF
                        DXMessageBox.Show("Se han encontrado incidencias en la importación de datos. Se abrirá ahora un fichero con los detalles.", "Atención")
                        Dim fn As String = tsl5.Utilidades.ObtieneFicheroAleatorio("xlsx")
                        ExportarListaAExcel(ListaIncidencias, fn)
                        Process.Start(fn)
                    End If
                End If
            End If
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            Comun.ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            bd.Connection.Close()
            workbook.Dispose()
            Abrirdialog.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one header row with the property names of T, then one row per item, with every value
    ''' written as text and Nothing written as "". Column order follows GetProperties, which
    ''' reflection does not guarantee to match declaration order.
    ''' </summary>
    Public Shared Sub ExportarListaAExcel(Of T)(lista As List(Of T), rutaArchivo As String)
        Dim workbook As New Workbook()
        Dim worksheet As Worksheet = workbook.Worksheets(0)

        ' Obtener las propiedades del tipo genérico
        Dim properties() = GetType(T).GetProperties()

        ' Escribir los nombres de las propiedades en la primera fila de Excel
        For i As Integer = 0 To properties.Length - 1
            Dim columna As Integer = i
            Dim adr = worksheet.Cells(0, columna)
            adr.Value = properties(i).Name
        Next

        ' Escribir los valores de los objetos en las filas siguientes
        For i As Integer = 0 To lista.Count - 1
            For j As Integer = 0 To properties.Length - 1
                Dim columna As Integer = j
                Dim valor = properties(j).GetValue(lista(i))
                Dim adr = worksheet.Cells(i + 1, columna)
                adr.Value = If(valor IsNot Nothing, valor.ToString(), "")
            Next
        Next

        ' Guardar el archivo Excel
        workbook.SaveDocument(rutaArchivo, DocumentFormat.Xlsx)
        Console.WriteLine("Archivo Excel guardado en: " & rutaArchivo)
    End Sub
    Public Async Sub ObtieneInventarioArchivoAsync(ByVal Background As Boolean)
        Try
            Dim Resultados As New List(Of InventarioArchivo)
            Dim FechaInicio As Nullable(Of Date) = Nothing
            Dim FechaFin As Nullable(Of Date) = Nothing
            ''Obteniendo y recopilando los campos de búsqueda del panel o del grid filter, aquí se debe poner todos los controles usados para la búsqueda
            Dim TextoBusqueda As String = ""
            If teFechaInicio.EditValue IsNot Nothing Then FechaInicio = teFechaInicio.EditValue
            If teFechaFin.EditValue IsNot Nothing Then FechaFin = teFechaFin.EditValue
            TextoBusqueda = teBusqueda.Text.Trim
            If Background Then
                ''Si es background, se ha llamado desde el lanzamiento de un thread en background y no se debe interrumpir al usuario
                ContenedorAplicacion.IsEnabled = False
                ' The control values are read above on the UI thread because the worker started
                ' here must not touch WPF controls; only the query runs off that thread. In the
                ' background the container is disabled instead of showing a splash screen, and
                ' Finally enables it again on every path.
                Await Task.Run(Sub() Resultados = ObtieneInventarioArchivo(bd, Background, FechaInicio, FechaFin, TextoBusqueda))
            Else
                If DXSplashScreen.IsActive = False Then DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Buscando en inventario ...")

                ' A foreground search runs on the UI thread behind the splash screen. Its errors
                ' arrive in the Catch below with the original message.
                Resultados = ObtieneInventarioArchivo(bd, Background, FechaInicio, FechaFin, TextoBusqueda)
            End If
            gc.ItemsSource = Resultados
            DataContext = Resultados
        Catch ex As Exception
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message, "Error")
        Finally
            ContenedorAplicacion.IsEnabled = True
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
        End Try
    End Sub

End Class
