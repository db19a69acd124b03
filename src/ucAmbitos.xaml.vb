' Shows the ambitos records of the OFICINACONCURSOS database in an editable grid sorted by
' Descripcion, with a combo box that lists the same records as candidate parents. ObtieneBD opens
' both contexts, and the other overrides read those fields, so it must run first. New grid rows
' are attached to bd as they are created.
Imports System.ComponentModel
Imports System.Data.Entity
Imports System.Windows
Imports System.Windows.Controls
Imports bdCOASVD
Imports bdOficinaConcursos
Imports DevExpress.Office.Utils
Imports tsWPF

Public Class ucAmbitos
    Inherits tsUserControl
    Dim bdc As COASVDEntities
    Dim bd As OFICINACONCURSOSEntities
    ''' <summary>
    ''' WithEvents lets blAmbitos_AddingNew handle this list. It is replaced on every
    ''' EstableceDCPrincipal call.
    ''' </summary>
    Private WithEvents blAmbitos As BindingList(Of bdOficinaConcursos.ambitos)
    Public Overrides Sub Cargado()
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.siEstado.IsVisible = False
        GridBusqueda = gcAmbitos
    End Sub

    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        ' All records are loaded, ordered by Descripcion. The function returns Ninguno whatever
        ' the result.
        blAmbitos = Obtienebl(Of bdOficinaConcursos.ambitos)(bd.ambitos.OrderBy(Function(x) x.Descripcion).ToList)
        gcAmbitos.ItemsSource = blAmbitos


        Return Comun.EstadosAplicacion.Ninguno
    End Function

    Private Sub blAmbitos_AddingNew(sender As Object, e As AddingNewEventArgs) Handles blAmbitos.AddingNew
        Dim ambito As New bdOficinaConcursos.ambitos
        e.NewObject = ambito
        ' Adding the new object to bd makes the context track the row created in the grid
        ' alongside the loaded records.
        bd.ambitos.AddObject(ambito)
    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)


        ' This list is separate from blAmbitos, which the grid shows.
        cbAmbitoPadre.ItemsSource = bd.ambitos.OrderBy(Function(x) x.Descripcion).ToList
    End Sub

    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Ámbitos"
    End Sub

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "Ámbitos"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ambitos"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "ámbitos"
        End Get
    End Property

    Public Overrides Function ObtieneBD() As Object
        ' In this class, bdc is used only by ObtienePermisos. Only bd is returned.
        bdc = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        bd = bdOficinaConcursos.Utilidades.NuevaConexion(False, False, Nothing)
        Return (bd)
    End Function

    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        ' Permissions come from bdc for key "AP.OFICINACONCURSOS" and the current user.
        ObtienePermisos = bdCOASVD.permisos.ObtienePermisos(bdc, "AP.OFICINACONCURSOS", bdCOASVD.Utilidades.idUsuario)

    End Function

End Class
