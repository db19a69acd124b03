' Lists assemblies in a grid and serves as the entry point for opening the signature check for one
' of them. ObtieneBD creates the data context held in bd, and both EstableceDCPrincipal and
' ObtienePermisos read bd, so they depend on that call having happened first. Both the New button
' and the link on a row open ucCompruebaFirmasDelegacionDeVotos in a tab. New passes no id, and
' the link passes the current row's id. The control also offers one action, which reads an .ocsp
' file and shows its decoded contents in a message window.
Imports System.Data.Entity
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD
Imports DevExpress.Xpf.Grid
Imports tsWPF

Public Class ucAsambleas
    Inherits tsUserControl
    
    ''' <summary>
    ''' Holds Nothing until ObtieneBD assigns it, so every member that queries it relies on that
    ''' call coming first.
    ''' </summary>
    Private bd As COASVDEntities

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Overrides Sub Cargado()
        MyBase.HabilitarRefresco = True 'Permitimos el refresco con el botón derecho
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False,
                                                   Optional Refrescar As Boolean = False) As tsWPF.Comun.EstadosAplicacion

        ' ToList loads every assembly row into memory, so the grid shows a snapshot until the next
        ' refresh. The optional parameters are ignored.
        gcAsambleas.ItemsSource = bd.asambleas.ToList

        Return tsWPF.Comun.EstadosAplicacion.terminado
    End Function

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        Dim listacciones As New List(Of tsWPF.Accion)

        ' The idAccion value 1 must match Case 1 in ucAsambleas_EjecutarAccion, or choosing this
        ' action does nothing.
        listacciones.Add(New tsWPF.Accion With {
                  .idAccion = 1, .Descripcion = "MUESTRA INFORMACIÓN DE FICHERO OCSP"})


        DirectCast(Me, tsWPF.tsUserControl).ContenedorAplicacion.cbAcciones.ItemsSource = listacciones
        ' Preselects the first action so the selector already holds a value when it is shown.
        If listacciones.Count > 0 Then
            DirectCast(Me, tsWPF.tsUserControl).ContenedorAplicacion.beAcciones.EditValue =
                listacciones.First.idAccion
        End If
    End Sub

    Public Overrides Sub EstableceTitulo()
        ' With no dock panel, the control is hosted in its own window, so the caption goes on that
        ' window's title instead.
        If docpanel Is Nothing Then
            Dim ventana = Window.GetWindow(Me)
            ventana.Title = "Seleccione Asamblea"
        Else
            Me.docpanel.Caption = "Asambleas"
        End If
    End Sub

    ''' <summary>
    ''' These key, table and description values are literal strings, so renaming the table or key
    ''' column means updating them here as well.
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "idAsamblea"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "asambleas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Asambleas"
        End Get
    End Property


    Public Overrides Function ObtieneBD() As Object
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions are resolved for the code AP.DELEGACIONVOTOS and the current user through
        ' bd.
        Dim p As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.DELEGACIONVOTOS", bdCOASVD.Utilidades.idUsuario,
                                                           "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\ucAsambleas.xaml.vb")
        Return p
    End Function

    Private Sub Nuevo() Handles MyBase.BotonNuevoPulsado
        ' Passing Nothing opens the signature check without a preselected assembly.
        FuncionesDinamicas.AbrirApEnPestaña(New ucCompruebaFirmasDelegacionDeVotos(Nothing), Me.OtrosParametros)
    End Sub

    Private Sub ap_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles MyBase.Enlazar
        ' Takes the grid's current row, not the cell that was clicked. That row must be an
        ' asambleas entity for the cast to succeed.
        Dim idAp = DirectCast(gcAsambleas.CurrentItem, asambleas).idAsamblea
        FuncionesDinamicas.AbrirApEnPestaña(New ucCompruebaFirmasDelegacionDeVotos(idAp), Me.OtrosParametros)

    End Sub

    Private Sub ucAsambleas_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs,
                                           idAccion As Integer) Handles MyBase.EjecutarAccion
        Try
            Select Case idAccion
                Case 1
                    Dim q As New Microsoft.Win32.OpenFileDialog
                    q.Filter = "Fichero ocsp (*.ocsp)|*.ocsp"
                    q.DefaultExt = ".ocsp"
                    ' If the user cancels the dialog, the file is not read.
                    If q.ShowDialog Then
                        Dim bytes = System.IO.File.ReadAllBytes(q.FileName)
                        ' The decoded OCSP response is returned as text whose lines are joined
                        ' with vbNewLine, for display in the message window.
                        Dim info = UtilsCert.RespuestaOCSPToString(bytes, vbNewLine)
                        Dim v As New VentanaMensajes
                        v.Title = "Información OCSP"
                        v.Texto.Text = info
                        v.Titulo.Content = "Detalle del fichero " & q.FileName
                        v.ShowDialog()
                    End If

                Case Else

            End Select

        Catch ex As Exception
            ' Any failure while reading or decoding the file is shown as a message, and the
            ' control stays usable.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

End Class
