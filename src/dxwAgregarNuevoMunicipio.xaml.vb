' Dialog for entering a postal code and a municipality name, checking them against the Provincias
' table of a database context opened in the constructor. Whenever the postal code changes, its
' first two characters are looked up as a province code to fill the province box. On accept, the
' postal code is checked again, the municipality name is required, and the best-matching
' municipality code is looked up. Both results go into the Friend fields for the caller, and the
' dialog closes with DialogResult True.
Imports System.Windows
Imports bdCOASVD.Utilidades
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports tsl5.Extensiones.StringExtensions

Public Class dxwAgregarNuevoMunicipio

    Private Sub dxwAgregarNuevoCodigoPostal_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        teCodigoPostal.Focus()
    End Sub

    ''' <summary>
    ''' One context is shared by the postal-code change handler and the accept handler for every
    ''' lookup.
    ''' </summary>
    Private bd As bdCOASVD.COASVDEntities

    ''' <summary>
    ''' Holds the constructor's value until accept replaces it with the edited code;
    ''' _CodigoMunicipio is set only on a successful accept.
    ''' </summary>
    Friend _CodigoPostal As String
    Friend _CodigoMunicipio As String


    Public Sub New(CodigoPostal As String)
        MyBase.New

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' The context is created before the postal code is shown, because setting it fires the
        ' change handler, which queries bd.
        bd = NuevoContextoCOASVD(False, Nothing, Nothing)
        _CodigoPostal = CodigoPostal

        teCodigoPostal.EditValue = CodigoPostal
        ' Agregue cualquier inicialización después de la llamada InitializeComponent().

    End Sub

    Private Sub btCancelar_Click(sender As Object, e As RoutedEventArgs)

        Me.DialogResult = False
        Me.Close()

    End Sub

    Private Sub btAceptar_Click(sender As Object, e As RoutedEventArgs)
        Try
            If teMunicipio.EditValue IsNot Nothing AndAlso teCodigoPostal.EditValue IsNot Nothing Then

                _CodigoPostal = teCodigoPostal.EditValue

                ' Only exactly five characters pass; "2800" is rejected here.
                If _CodigoPostal.Length <> 5 Then
                    Throw New Exception("El código postal es erróneo")
                End If

                ' For "28001", "28" must match a CodigoProvincia row, or the province error is
                ' raised.
                Dim cdk As String = _CodigoPostal.Substring(0, 2)
                Dim Pro As bdCOASVD.Provincias = (From x In bd.Provincias Where x.CodigoProvincia = cdk).FirstOrDefault
                If Pro Is Nothing Then
                    Throw New Exception("El código postal no pertenece a ninguna provincia")
                End If

                Dim Municipio As String = teMunicipio.EditValue
                If Municipio.NothingAVacio = "" Then
                    Throw New Exception("El municipio es obligatorio")
                End If

                ' The caller reads this code after DialogResult True.
                _CodigoMunicipio = bd.ObtieneCodigoMunicipioMasCoincidente(_CodigoPostal, Municipio)


                Me.DialogResult = True
                Me.Close()
            Else
                DXMessageBox.Show("El codigo postal y el municipio son obligatorios", "Atención")
            End If
        Catch ex As Exception
            ' Every validation or query failure ends here and leaves the dialog open.
            DXMessageBox.Show(ex.Message, "Error")
            Return
        End Try
    End Sub

    ''' <summary>
    ''' The province box is cleared when the code is empty, not five characters long, or has no
    ''' matching province.
    ''' </summary>
    Private Sub teCodigoPostal_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles teCodigoPostal.EditValueChanged
        Dim CodigoPostal As String = teCodigoPostal.EditValue
        If CodigoPostal IsNot Nothing Then
            If CodigoPostal.Length = 5 Then
                Dim cdl As String = CodigoPostal.Substring(0, 2)
                Dim Pro As bdCOASVD.Provincias = (From x In bd.Provincias Where x.CodigoProvincia = cdl).FirstOrDefault
                If Pro IsNot Nothing Then
                    cbProvincia.EditValue = Pro.Nombre
                Else
                    cbProvincia.EditValue = ""
                End If
            Else
                cbProvincia.EditValue = ""
            End If
        Else
            cbProvincia.EditValue = ""

        End If


    End Sub
End Class
