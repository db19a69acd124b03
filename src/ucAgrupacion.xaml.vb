' A WPF user control that a tsWPF.ApCabLin host drives to edit one grouping record and list the
' outgoing registry entries that belong to it. ObtieneContexto must run before ObtienePermisos and
' ObtieneDataContext, since both read the context it stores in bd. ObtieneDataContext loads or
' creates the grouping, filters its entries by the two date pickers and confidentiality, and fills
' the grid. Changing either date reloads the grid, and cell links in the grid open a document or a
' separate entry editor.
Imports tsl5
Imports bdCOASVD.Utilidades
Imports DX = DevExpress.Xpf
Imports System.Windows
Imports tsWPF
Imports tsl5.Datos
Imports VelreRex.FuncionesDinamicas

Public Class ucAgrupacion
    Implements IApCabLin

    ''' <summary>
    ''' Set only by ObtieneContexto and reused for permissions, loading and document display.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the host's events once EstableceApCabLin
    ''' assigns it.
    ''' </summary>
    Private WithEvents apCL As tsWPF.ApCabLin
    Private _TipoEntidad As String

    Public Sub New(ByVal TipoEntidad As String)
        InitializeComponent()
        _TipoEntidad = TipoEntidad
    End Sub
    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Agrupación"
        End Get
    End Property
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idAgrupacion"
        End Get
    End Property

    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "Agrupaciones"
        End Get
    End Property
    Public Sub EstableceApCabLin(ByVal ApCabLin As tsWPF.ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub
    Public Function ObtieneContexto(dcn As Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto

        bd = NuevoContextoCOASVD
        Return bd
    End Function
    Public Function ObtienePermisos() As Permisos Implements IApCabLin.ObtienePermisos
        Dim p As Permisos
        ' Permissions are read for the fixed key and current user, then deletion is switched off
        ' whatever was returned.
        p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.ADMINISTRATIVOS", idUsuario)
        p.Eliminar = False
        Return p
    End Function
    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        Dim ag As bdCOASVD.Agrupaciones
        ' The host's DataContext must be an Agrupaciones, and its Nombre becomes the tab title.
        ag = apCL.DataContext
        Return ag.Nombre
    End Function
    Private Sub apCL_AntesGuardar(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar

    End Sub
    Private Sub apCL_Cargado() Handles apCL.Cargado

    End Sub
    ''' <summary>
    ''' Cells are dispatched by the lowercased grid name and column field name, and only the
    ''' registry-entry grid is handled.
    ''' </summary>
    Private Sub apCL_Enlazar(ByVal Celda As DevExpress.Xpf.Grid.EditGridCellData, ByVal Defecto As Boolean) Handles apCL.Enlazar
        Dim control As String
        control = Celda.View.DataControl.Name.ToLower
        Select Case control
            Case "gcregistrossalida"
                Dim campo As String
                campo = Celda.Column.FieldName.ToLower
                Select Case campo
                    Case "verdocumento"
                        Dim rs As bdCOASVD.RegistroSalida
                        rs = gcRegistrosSalida.CurrentItem
                        ucRegistroSalida.VisualizaDocumento(bd, rs)
                    Case Else
                        Dim rs As bdCOASVD.RegistroSalida
                        rs = gcRegistrosSalida.CurrentItem
                        Dim ucRedS As New VelreRex.ucRegistroSalida
                        Dim win As dxwInicio
                        ' The containing window is cast to dxwInicio so its grupodoc can host the
                        ' new ucRegistroSalida, opened on the current row's idRegistroSalida with
                        ' the host's settings.
                        win = Window.GetWindow(Me)
                        AbrirUcCL(ucRedS, win.grupodoc, Nothing, apCL.dcfg, apCL.dcn, 0, apCL.dsc, apCL.OtrosParametros, rs.idRegistroSalida, True)
                End Select
        End Select
    End Sub

    Public Sub EstableceOrigenDatosAuxiliares(Optional ByVal BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares

    End Sub
    Public Function ObtieneDataContext(ByVal ValorCampoIndice As Object, Optional ByVal BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim a As bdCOASVD.Agrupaciones = Nothing
        Try
            ' A null key builds an unsaved grouping with id 0. Otherwise First throws when no row
            ' matches, the Catch then runs, and Nothing is returned.
            If ValorCampoIndice Is Nothing Then
                a = New bdCOASVD.Agrupaciones
                a.idAgrupacion = 0
                a.FechaAlta = Now
            Else
                Dim id As Integer = ValorCampoIndice
                a = (From g In bd.Agrupaciones Select g Where g.idAgrupacion = id).First
            End If

            Dim qry2 As IQueryable(Of bdCOASVD.RegistroSalida)

            ' For a new grouping this matches entries whose idAgrupacion is 0.
            qry2 = (From x In bd.RegistroSalida Where x.idAgrupacion = a.idAgrupacion
                    ).OrderBy(Function(x) x.FechaCreacion)

            ' The start date is inclusive and the end date exclusive. With 1 March and 2 March, an
            ' entry created at 1 March 23:00 is kept and one at 2 March 00:00 is dropped.
            If deFechaInicioSalida.EditValue IsNot Nothing Then
                Dim fi As Date
                fi = deFechaInicioSalida.EditValue
                qry2 = (From x In qry2 Where x.FechaCreacion >= fi).OrderBy(Function(x) x.FechaCreacion)
            End If

            If deFechaFinalSalida.EditValue IsNot Nothing Then
                Dim ff As Date
                ff = deFechaFinalSalida.EditValue
                qry2 = (From x In qry2 Where x.FechaCreacion < ff).OrderBy(Function(x) x.FechaCreacion)
            End If

            ' Set before the grid is filled because the date-change handlers read the id from it.
            DataContext = a

            ' Confidential entries are removed unless PermisoConfidenciales is set.
            If Not PermisoConfidenciales Then
                qry2 = (From x In qry2 Where x.Confidencial = False)
            End If

            ' ToList runs the query against bd now, so the grid gets a fixed list rather than a
            ' live query.
            gcRegistrosSalida.ItemsSource = qry2.ToList
            Return a
        Catch ex As Exception
            ' The record is returned as it stood: Nothing if the lookup failed, the loaded or new
            ' grouping if a later step failed.
            DX.Core.DXMessageBox.Show(ex.Message & vbCrLf & vbCrLf & ex.StackTrace, "Error en EstableceDataContext")
            Return a
        End Try
    End Function

    Private Sub deFechaFinalSalida_EditValueChanged(sender As Object, e As DX.Editors.EditValueChangedEventArgs) Handles deFechaFinalSalida.EditValueChanged
        Dim ag As bdCOASVD.Agrupaciones = TryCast(DataContext, bdCOASVD.Agrupaciones)
        ' Nothing is reloaded while no grouping is loaded or it is still unsaved with id 0.
        If ag Is Nothing OrElse ag.idAgrupacion = 0 Then Exit Sub
        ObtieneDataContext(ag.idAgrupacion)
    End Sub

    Private Sub deFechaInicioSalida_EditValueChanged(sender As Object, e As DX.Editors.EditValueChangedEventArgs) Handles deFechaInicioSalida.EditValueChanged
        Dim ag As bdCOASVD.Agrupaciones = TryCast(DataContext, bdCOASVD.Agrupaciones)
        ' Same guard as the end-date handler: only a saved grouping is re-queried with the new
        ' start date.
        If ag Is Nothing OrElse ag.idAgrupacion = 0 Then Exit Sub
        ObtieneDataContext(ag.idAgrupacion)
    End Sub
End Class
