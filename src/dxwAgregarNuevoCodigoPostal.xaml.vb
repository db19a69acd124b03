' Dialog that records a new postal code: the constructor keeps the code and opens a database
' context, the Loaded handler takes the province from the code's first two characters and lists
' that province's municipalities, and the accept button saves a CodigosPostales row linking the
' code to the chosen municipality. DialogResult becomes True only after SaveChanges succeeds;
' cancelling or an unknown province closes it with False.
Imports System.Windows
Imports bdCOASVD
Imports ComunSolderel
Imports DevExpress.Xpf.Core
Imports tsl5.Extensiones.StringExtensions

Public Class dxwAgregarNuevoCodigoPostal

    Friend _CodigoPostal As String
    Dim bd As COASVDEntities

    Private Sub dxwAgregarNuevoCodigoPostal_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        teCodigoPostal.EditValue = _CodigoPostal

        ' Lookup runs only for exactly five characters; otherwise province and municipality list
        ' stay empty.
        If _CodigoPostal.NothingAVacio() <> "" AndAlso
            _CodigoPostal.Length = 5 Then

            ' The first two characters are the province code, e.g. "28001" gives "28".
            Dim cdj As String = _CodigoPostal.Substring(0, 2)
            Dim Prov As Provincias = (From x In bd.Provincias Where x.CodigoProvincia = cdj).FirstOrDefault
            If Prov IsNot Nothing Then
                teProvincia.EditValue = (From x In bd.Provincias Where x.CodigoProvincia = cdj).First.Nombre
                cbMunicipio.ItemsSource = (From x In bd.Municipios Where x.CodigoProvincia = cdj Order By x.Nombre).ToList

                cbMunicipio.Focus()
            Else
                DXMessageBox.Show("El código postal es erróneo", "Atención")
                ' Closing from Loaded ends the dialog before the user can edit anything.
                Me.DialogResult = False
                Me.Close()
                Return
            End If

        End If


    End Sub

    Public Sub New(ByVal CodigoPostal As String)
        _CodigoPostal = CodigoPostal
        ' Set before InitializeComponent so Loaded and the accept handler share one context.
        bd = Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        InitializeComponent()
    End Sub

    Private Sub btCancelar_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btAceptar_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' A municipality is required; without one, nothing is saved and the dialog stays open.
            If cbMunicipio.EditValue IsNot Nothing Then
                Dim CodMunicipio As String = cbMunicipio.EditValue
                Dim Descripcionadicional As String = ""
                If teDescripcionAdicional.EditValue IsNot Nothing Then
                    Descripcionadicional = teDescripcionAdicional.EditValue
                End If
                Dim nuevocodigopostal As New CodigosPostales
                With nuevocodigopostal
                    .CodigoMunicipio = CodMunicipio
                    .CodigoPostal = _CodigoPostal
                    .DescripcionAdicional = Descripcionadicional
                End With
                bd.AddToCodigosPostales(nuevocodigopostal)
                bd.SaveChanges()
                Me.DialogResult = True
                Me.Close()
            Else
                DXMessageBox.Show("El municipio es obligatorio", "Atención")
            End If
        Catch ex As Exception
            ' After a failed save the error is logged and shown, and the dialog stays open for
            ' another try.
            Utilidades.ErrorNoControlado("dxwagregarnuevocodigopostal.btaceptar_click", ex, Nothing)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

End Class
