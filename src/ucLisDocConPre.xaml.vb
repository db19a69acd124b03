' A user control that builds a spreadsheet of documents for a date range. When the user picks a
' workbook, btGenerar_Click calls EjemacHP with the two dates and gets back text. It parses that
' text's pipe-separated lines into DATOS_CONPRE records. It then keeps the records whose CIF
' matches column A of each workbook row and saves them as a new xlsx file. The data context is
' created in ObtieneBD, and ObtienePermisos reads it afterwards.
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports tsl5.Extensiones

Public Class ucLisDocConPre
    Inherits tsWPF.tsUserControl


    ''' <summary>
    ''' Only ObtieneBD assigns this field, so ObtienePermisos depends on ObtieneBD having run first.
    ''' </summary>
    Dim bd As bdCOASVD.COASVDEntities
#Region "Habitual"
    Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "ucLisDocConPre"
        End Get
    End Property

    Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Listado Documentos para Consj. Presidencia"
        End Get
    End Property

    Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Documentos"
        End Get
    End Property

    Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub

    Overrides Sub EstableceTitulo()
        Me.docpanel.Caption = "Listado Documentos para Consj. Presidencia"
    End Sub

    Overrides Sub Cargado()

    End Sub

    ''' <summary>
    ''' Always reports the query state and loads no main data context, because all data is fetched
    ''' inside btGenerar_Click.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion
        Return tsWPF.Comun.EstadosAplicacion.Consultando
    End Function

    Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are looked up under "RSD.SECRETARIA" for the current user through the
        ' context held in bd.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "RSD.SECRETARIA", bdCOASVD.Utilidades.dsc.idUsuario)
        p.Eliminar = False 'Primero le quito a la funcion el derecho a eliminar
        Return p
    End Function
#End Region

#Region "Cargas, Nuevo, Grabar, Eliminar, Historial"


    Sub New()

        ' Llamada necesaria para inicializar los componentes de diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado

        ' Opens a ucCuenta built with Nothing in a new tab, passing along OtrosParametros.
        FuncionesDinamicas.AbrirApEnPestaña(New ucCuenta(Nothing), OtrosParametros)
    End Sub

    ''' <summary>
    ''' Collects the input file and dates, parses the EjemacHP reply, filters it against the
    ''' workbook rows and offers to save the result. Any exception along the way ends in the Catch
    ''' block.
    ''' </summary>
    Private Sub btGenerar_Click(sender As Object, e As RoutedEventArgs)
        Try


            Dim wb As New DevExpress.Spreadsheet.Workbook


            'Capturamos los datos que tenemos 
            Dim ofd As New Microsoft.Win32.OpenFileDialog

            ofd.Filter = "Fichero Excel (*.xls, *.xlsx, *.csv)|*.xls;*.xlsx;*.csv"
            ofd.DefaultExt = ".xlsx"

            'Obtenemos los datos de fechas 

            Dim fdes = CDate(deFechaInicio.EditValue)
            Dim fhas = CDate(deFechaFin.EditValue)

            Dim desde = fdes.ToString("dd-MM-yyyy")
            Dim has = fhas.ToString("dd-MM-yyyy")

            ' If the dialog is cancelled, nothing is fetched or written.
            If ofd.ShowDialog Then

                DXSplashScreen.Show(Of tsWPF.SplashScreenJalberen)(WindowStartupLocation.CenterScreen)
                DXSplashScreen.SetState("Consultando datos con HP ...")

                ' Line feeds are removed here, so records are split on carriage returns alone.
                Dim ret = bdCOASVD.COASVDEntities.EjemacHP("!DVCC", desde & "¡" & has).Replace(vbLf, "")
                Dim datosh As New List(Of DATOS_CONPRE)

                If ret <> "" Then

                    Dim lin = ret.Split(vbCr)

                    DXSplashScreen.SetState("Convirtiendo Datos del HP ...")

                    For Each r In lin
                        r = r.Replace(vbLf, "")
                        If r.Trim <> "" Then
                            ' Each non-blank line needs at least twelve pipe-separated fields,
                            ' otherwise indexing throws. Fields 6 and 7 are joined with ", " and
                            ' fields 8 and 9 with a space.
                            Dim dt = r.Split("|")
                            Dim NumeroExpedienteDocumento = dt(0).Trim
                            Dim CIF = dt(1).Trim
                            Dim FechaVisado = dt(2).Trim
                            Dim DescripcionTrabajo = dt(3).Trim
                            Dim DescripcionTrabajo2 = dt(4).Trim
                            Dim TipoDocumento = dt(5).Trim
                            Dim NombreColegiado = (dt(6).Trim & ", " & dt(7).Trim)
                            Dim Emplazamiento = dt(8).Trim & " " & dt(9).Trim
                            Dim Poblacion = dt(10).Trim
                            Dim Provincia = dt(11).Trim


                            Dim dto As New DATOS_CONPRE
                            With dto
                                .CIF = CIF
                                .NumeroExpedienteDocumento = NumeroExpedienteDocumento
                                ' The parsed date is unwrapped with .Value and stored as a Date.
                                .FechaVisado = FechaVisado.FechaStringADate(True).Value
                                ' The two description parts are joined and trimmed, so an empty
                                ' second part leaves no trailing space.
                                .DescripcionTrabajo = (DescripcionTrabajo & " " & DescripcionTrabajo2).Trim
                                .NombreColegiado = NombreColegiado
                                .TipoDocumento = TipoDocumento
                                .Emplazamiento = Emplazamiento
                                .Poblacion = Poblacion
                                .Provincia = Provincia

                            End With
                            datosh.Add(dto)
                        End If
                    Next

                Else
                    Throw New Exception("Error no se ha obtenido las facturas pendientes")
                End If

                Dim resul As New List(Of DATOS_CONPRE)

                'recorremos el xls
                wb.LoadDocument(ofd.FileName)

                ' Reading starts at cell A1 of the first worksheet.
                Dim fila As Integer = 1
                Do
                    Dim cga = wb.Worksheets.Item(0).Cells.Item("A" & fila.ToString).Value.ToString()
                    ' Matching uses the result of CalculoLetraCif rather than the raw cell text.
                    cga = tsl5.Utilidades.CalculoLetraCif(cga)
                    DXSplashScreen.SetState("Agregando datos del colegiado " & cga & " ...")


                    ' Every record with an equal CIF is added, so a value repeated in the sheet
                    ' adds its records again.
                    Dim parcial = datosh.Where(Function(x) x.CIF = cga).ToList

                    If parcial.Count > 0 Then resul.AddRange(parcial)

                    'Por si no los ha emparejado en la coma podemos mirar colocado en el ultimo hueco 
                    If parcial.Count = 0 And cga.Length < 10 Then
                        cga = cga.PadLeft(10, "0")

                        parcial = datosh.Where(Function(x) x.CIF = cga).ToList

                        If parcial.Count > 0 Then resul.AddRange(parcial)

                    End If

                    fila += 1
                Loop While wb.Worksheets.Item(0).Cells.Item("A" & fila.ToString).Value.ToString <> ""

                'Aqui convertimos a un excel los datos de resul y sacamos 
                Dim ex = tsWPF.Utilidades.Varias.IEnumerableAExcel(resul)
                DXSplashScreen.Close()

                Dim sfd As New Microsoft.Win32.SaveFileDialog
                ' Suggests a name next to the input file, e.g. "C:\x\lista.xls" gives
                ' "C:\x\lista_Relleno.xlsx".
                sfd.FileName = System.IO.Path.GetDirectoryName(ofd.FileName) & "\" & System.IO.Path.GetFileNameWithoutExtension(ofd.FileName) & "_Relleno.xlsx"
                sfd.Filter = "Archivo xlsx|*.xlsx"
                sfd.DefaultExt = ".xlsx"
                If sfd.ShowDialog Then
                    System.IO.File.WriteAllBytes(sfd.FileName, ex)
                End If
            End If


        Catch ex As Exception
            ' Closes the splash screen first so it does not sit over the error box.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            DXMessageBox.Show(ex.Message & vbNewLine & ex.StackTrace, "Error")

        End Try
    End Sub


    ''' <summary>
    ''' Holds one parsed line. FechaVisado is a Date, and the other properties keep the trimmed or
    ''' joined text.
    ''' </summary>
    Public Class DATOS_CONPRE
        Public Property NumeroExpedienteDocumento As String
        Public Property NombreColegiado As String
        Public Property CIF As String
        Public Property DescripcionTrabajo As String
        Public Property TipoDocumento As String
        Public Property FechaVisado As Date
        Public Property Emplazamiento As String
        Public Property Poblacion As String
        Public Property Provincia As String
    End Class
#End Region
End Class
