' Edits one output-register type record inside a generic header/detail host, reached through
' IApCabLin and the ApCabLin object handed in by EstableceApCabLin. ObtieneContexto creates the
' entity context stored in bd, and ObtienePermisos, ObtieneDataContext,
' EstableceOrigenDatosAuxiliares and the save handler all read it, so that call must come first.
' ObtieneDataContext loads or creates the record and preselects its validators in the grid. The
' other methods then read the record from apCL.DataContext. Before saving, the grid selection is
' written back into the validator link rows, and the radio choice decides which recipient
' reference is cleared.
Imports System.Windows
Imports System.Windows.Controls
Imports tsWPF
Imports tsl5
Imports bdCOASVD
Imports DevExpress.Xpf.Grid

Public Class ucTipoRegSal
    Inherits UserControl
    Implements IApCabLin

    ''' <summary>
    ''' Holds Nothing until ObtieneContexto runs, so every member that queries it depends on that
    ''' call having happened first.
    ''' </summary>
    Private bd As COASVDEntities

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the host's save and validation events once
    ''' EstableceApCabLin assigns it.
    ''' </summary>
    Private WithEvents apCL As ApCabLin
    Public ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Tipo Registro de Salida"
        End Get
    End Property
    Public ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            ' ObtieneDataContext looks records up by this same key property.
            Return "idTipoRegistroSalida"
        End Get
    End Property
    Public ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "TiposRegistroSalida"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        Me.apCL = ApCabLin
    End Sub

    Private Sub apCL_Enlazar(Celda As DevExpress.Xpf.Grid.EditGridCellData, Defecto As Boolean) _
        Handles apCL.Enlazar
    End Sub
    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        ' Rights come from the shared permission lookup for this area and the current user, then
        ' deleting is switched off whatever the lookup allowed.
        Dim p = bdCOASVD.permisos.ObtienePermisos(bd, "AP.REGISTROSALIDA", apCL.dsc.idUsuario, "C:\jalberen.tfs\Clientes\SOLDEREL\VelreRex\registro\ucTipoRegSal.xaml.vb")
        p.Eliminar = False
        Return p
    End Function
    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        ' The tab caption is the description of the record currently bound in the host.
        Dim dvm As bdCOASVD.TiposRegistroSalida = apCL.DataContext
        Return dvm.Descripcion
    End Function

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
        Dim dvm As bdCOASVD.TiposRegistroSalida = apCL.DataContext
        cbColegiado.ItemsSource = bd.Colegiados.ToList.OrderBy(Function(x) x.ApellidosNombreNumeroColegiado)
        ' The current record's person id is included, so a record pointing at a withdrawn person
        ' (FechaBaja set) still shows its value while other withdrawn people stay hidden; the
        ' grouping list below follows the same rule.
        cbRemitente.ItemsSource = (From x In bd.Personas
                       Where (x.FechaBaja Is Nothing Or x.idPersona = dvm.idPersona)).ToList.OrderBy(Function(x) x.ApellidosNombre).ToList
        cbOrgano.ItemsSource = (From x In bd.Agrupaciones
                       Where (x.FechaBaja Is Nothing OrElse x.idAgrupacion = dvm.idAgrupacion)).ToList
        cbDpto.ItemsSource = bd.Departamentos.ToList
    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        Dim Tipo As bdCOASVD.TiposRegistroSalida
        ' The grid always lists every signer, sorted, but only an existing record gets a
        ' preselection.
        Dim Validadores = bd.FirmantesRegistro.ToList.OrderBy(Function(x) x.ApellidosNombre)
        gcValidadores.ItemsSource = Validadores
        If ValorCampoIndice Is Nothing Then
            ' Nothing means a new record, dated today with no time part.
            Tipo = New bdCOASVD.TiposRegistroSalida With {.FechaAlta = Now.Date}
        Else
            Dim idTipo As Integer = ValorCampoIndice
            ' First throws if no row has this id, so the host must pass an existing key.
            Tipo = bd.TiposRegistroSalida.First(Function(x) x.idTipoRegistroSalida = idTipo)
            ' A set entity means the recipient is not a colegiado, so the matching radio is turned
            ' on.
            If Tipo.idEntidad IsNot Nothing Then
                rbOtros.IsChecked = True
            End If
            For Each validador In Tipo.ValidadoresTiposRegistroSalida
                ' Each link row is matched by idFirmante to the object bound in the grid, and
                ' First throws if a linked signer is not in that list.
                gcValidadores.SelectedItems.Add(Validadores.First(Function(x) x.idFirmante = validador.idFirmante))
            Next
        End If
        Return Tipo
    End Function

    Private Sub rbColegiado_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Skips calls made before EstableceApCabLin has assigned the host; because this radio is
        ' now unchecked, the colegiado combo is disabled.
        If apCL IsNot Nothing Then
            cbColegiado.IsEnabled = rbColegiado.IsChecked
        End If
    End Sub

    Private Sub rbOtros_Unchecked(sender As Object, e As RoutedEventArgs)
        If apCL IsNot Nothing Then
            cbColegiado.IsEnabled = True
        End If
    End Sub

    Private Sub beEntidad_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        ' After confirmation, both the key and the navigation property are set, the latter fetched
        ' from bd.
        Dim frm As New dxwSeleccionaEntidad(bd, Nothing)
        If frm.ShowDialog Then
            Dim Tipo As bdCOASVD.TiposRegistroSalida = apCL.DataContext
            Tipo.idEntidad = frm.Ent.idEntidad
            Tipo.Entidades = bd.Entidades.First(Function(x) x.idEntidad = frm.Ent.idEntidad)
            beEntidad.EditValue = Tipo.Entidades.RazonSocial
            rbOtros.IsChecked = True
        End If
    End Sub
    Private Sub apCL_AntesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar
        Try
            Dim Tipo As bdCOASVD.TiposRegistroSalida = apCL.DataContext
            Dim Validadores = gcValidadores.SelectedItems.Cast(Of FirmantesRegistro).ToList
            ' Deleting a link through the context also removes it from this collection, so the
            ' loop walks backwards. Example: links {1,2} with selection {2,3} delete 1 here and
            ' add 3 below.
            For ln = Tipo.ValidadoresTiposRegistroSalida.Count - 1 To 0 Step -1
                Dim rl = Tipo.ValidadoresTiposRegistroSalida(ln)
                If Not Validadores.Any(Function(x) x.idFirmante = rl.idFirmante) Then
                    bd.ValidadoresTiposRegistroSalida.DeleteObject(rl)
                End If
            Next
            For Each val As FirmantesRegistro In Validadores
                If Not Tipo.ValidadoresTiposRegistroSalida.Any(Function(x) x.idFirmante = val.idFirmante) Then
                    Dim rl As New ValidadoresTiposRegistroSalida
                    rl.idFirmante = val.idFirmante
                    Tipo.ValidadoresTiposRegistroSalida.Add(rl)
                End If
            Next
            ' Only one recipient kind is kept: a colegiado choice drops the entity and clears its
            ' editor, otherwise the colegiado reference is dropped.
            If rbColegiado.IsChecked Then
                Tipo.idEntidad = Nothing
                Tipo.Entidades = Nothing
                beEntidad.EditValue = Nothing
            Else
                Tipo.idColegiado = Nothing
                Tipo.Colegiados = Nothing

            End If
        Catch ex As Exception
            ' Any failure cancels the save and reports its message under one key in a new table,
            ' replacing any errors passed in.
            Cancelar = True
            MensajesError = New Collections.Hashtable
            MensajesError.Add("Almacenar-Excepcion", ex.Message)
        End Try

    End Sub


    Private Sub apCL_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles apCL.ValidarControl
        Try
            Dim val = (CType(sender.parent.propiedadests, PropiedadesTS))
            If val IsNot Nothing Then
                Dim Registro As bdCOASVD.TiposRegistroSalida = apCL.DataContext
            End If
        Catch ex As Exception
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")
            e.IsValid = False
        End Try
    End Sub

    Private Sub apCL_EstadoCambiado(EstadoAnterior As EstadosCablin, EstadoNuevo As EstadosCablin) Handles apCL.EstadoCambiado

    End Sub
End Class
