' Validates the firm form's bank-account and postal-code fields as the user edits them, and fills
' in the fields that depend on them. The `ValidarControl` handler finds out which field is being
' checked from the `PropiedadesTS` object attached to the editor's parent. It then runs that
' field's rules against the entity returned by `UsuarioCreandoSociedad`. A bare 20-digit account
' is checked and stored back as a full IBAN, and a postal code fills in the matching town and
' province, asking the user through a dialog when there is no match or more than one. Any
' exception raised during a check is turned into a critical `ErrorValidacion`, and the editor
' value is marked invalid.
Imports tsWPF.Transformaciones
Imports tsWPF
Imports tsWPF.Comun
Imports System.Security.Claims
Imports System.Data.Objects
Imports Microsoft.Win32
Imports tsl5
Imports ComunSolderel
Imports PKICOAS.PKI
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Mvvm.DataAnnotations
Imports PKICOAS
Imports System.Linq.Dynamic
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Pdf.Native.BouncyCastle.Security
Imports DevExpress.Pdf.Native.BouncyCastle.Asn1.X509
Imports System.Security.Cryptography.Pkcs
Imports tsPDFUtils
Imports System.Runtime


Partial Public Class ucSociedad
    Inherits tsUserControl

    ''' <summary>
    ''' The firm on screen (ra), under the name the validations below use.
    ''' </summary>
    Private ReadOnly Property UsuarioCreandoSociedad As bdCOASVD.Sociedades
        Get
            ' Every read and write in the validation handler goes through this same `ra` entity,
            ' so the values it fills in land on the firm being edited.
            Return ra
        End Get
    End Property

#Region " Propiedades "

#End Region

#Region " Validación "

    ''' <summary>
    ''' Each check either passes silently, writes derived values onto the firm, or throws. The
    ''' `Catch` at the end turns the throw into the `ByRef` `ErrorValidacion` and sets `e.IsValid`
    ''' to False, so a new field's rules need only throw to be reported.
    ''' </summary>
    Private Sub ucSociedad_ValidarControl(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' The editor raising the event is `sender`, and its parent carries the field metadata;
        ' this is late-bound, so any parent exposing `propiedadests` works. When that is Nothing,
        ' no rule runs and the value passes.
        Dim propiedad As PropiedadesTS = sender.parent.propiedadests
        Try
            If propiedad IsNot Nothing Then
                ' Clears any earlier error stored under `"validando-"` plus the field name before
                ' checking again. The `Catch` builds the same key, so a corrected value removes
                ' the old message and a still-wrong value replaces it.
                Me.ErroresValidacion.EliminaError("validando-" + propiedad.NombreCampo)
                ' Matching on the lower-cased name makes field names case-insensitive. Fields not
                ' listed here pass with no checks at all.
                Select Case propiedad.NombreCampo.ToLower
                    ' An empty or Nothing value passes unchecked, so the account is optional.
                    ' Anything else must be either a 20-digit domestic account or a valid IBAN.
                    Case "ibancuota"
                        If e.Value IsNot Nothing AndAlso e.Value <> "" Then
                            Dim iban As String
                            iban = e.Value
                            If iban <> "" Then
                                'Si es una cuenta de 20 dígitos metemos el iban
                                If iban.Length = 20 AndAlso iban.All(Function(c) "0123456789".Contains(c)) Then
                                    ' The 20 digits split as 4 bank, 4 branch, 2 control and 10
                                    ' account digits; the control pair (offset 8) is left out of
                                    ' the calculation. For example, `"12345678061234567890"` gives
                                    ' `"1234"`, `"5678"` and `"1234567890"`, and the result is
                                    ' compared with `"06"`.
                                    Dim dv As String = Bancos.Genericas.CalcularDigitoControlBancario(iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(10, 10))
                                    ' If the computed control digits differ from those typed, the
                                    ' value is rejected before any IBAN is built, so a mistyped
                                    ' account is never converted.
                                    If dv <> iban.Substring(8, 2) Then
                                        Throw New Exception("El dígito de control bancario del iban de cobros es erroneo.")
                                    End If
                                    ' Builds a Spanish IBAN from the same four parts, this time
                                    ' passing the typed control digits as well, since they have
                                    ' just been shown to match.
                                    Dim ibann As String = Bancos.Genericas.CalcularIBAN("ES", iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(8, 2), iban.Substring(10, 10))
                                    ' Stores the converted IBAN on the entity, replacing the
                                    ' 20-digit value the user typed.
                                    UsuarioCreandoSociedad.IBANCuota = ibann
                                    ' The caller gets True back through this `ByRef` flag, telling
                                    ' it the stored value now differs from what was entered.
                                    ValorOriginalCambiado = True
                                Else
                                    ' Any value that is not a bare 20-digit account must pass the
                                    ' full IBAN check as it stands; nothing is rewritten in this
                                    ' branch.
                                    If Not Bancos.Genericas.IBANCorrecto(iban) Then
                                        Throw New Exception("IBAN Cobros incorrecto.")
                                    End If
                                End If
                            End If
                        End If

                    ' Same rules as the collection account above, applied to the payments account
                    ' `IBANOtro`, with its own error texts.
                    Case "ibanotro"
                        If e.Value IsNot Nothing AndAlso e.Value <> "" Then
                            Dim iban As String
                            iban = e.Value
                            If iban <> "" Then
                                'Si es una cuenta de 20 dígitos metemos el iban
                                If iban.Length = 20 AndAlso iban.All(Function(c) "0123456789".Contains(c)) Then
                                    ' Same split as above: bank at 0, branch at 4 and account at
                                    ' 10, with the control pair at offset 8 used only for the
                                    ' comparison.
                                    Dim dv As String = Bancos.Genericas.CalcularDigitoControlBancario(iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(10, 10))
                                    If dv <> iban.Substring(8, 2) Then
                                        Throw New Exception("El dígito de control bancario del iban de pagos es erroneo.")
                                    End If
                                    Dim ibann As String = Bancos.Genericas.CalcularIBAN("ES", iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(8, 2), iban.Substring(10, 10))
                                    ' The converted IBAN replaces the typed value on `IBANOtro`,
                                    ' and the flag below reports the change.
                                    UsuarioCreandoSociedad.IBANOtro = ibann
                                    ValorOriginalCambiado = True
                                Else
                                    If Not Bancos.Genericas.IBANCorrecto(iban) Then
                                        Throw New Exception("IBAN Pagos incorrecto.")
                                    End If
                                End If
                            End If
                        End If

                    ' The five postal-code cases differ only in the entity fields they compare and
                    ' fill, and in the error keys they use.
                    Case "codigopostal"
                        ' Skips the whole check when the value is empty or equal to the code
                        ' already stored. Re-validating an unchanged code therefore neither
                        ' queries the database again nor reopens a dialog, and it keeps the town
                        ' and province already set.
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> UsuarioCreandoSociedad.CodigoPostal Then
                            Dim codpostal As String = e.Value.ToString
                            ' Only the length is checked here, not whether every character is a
                            ' digit; the province lookup below catches most bad input.
                            If codpostal.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                            Dim provincia As String
                            provincia = codpostal.Substring(0, 2)
                            ' The first two characters must be a known province code. For
                            ' `"28001"`, `"28"` has to exist in `Provincias`, or the code is
                            ' rejected without looking at `CodigosPostales`.
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                            ' How many postal-code rows share this code decides the path: none
                            ' leads to an add dialog, one fills the fields directly, and several
                            ' ask the user to pick a municipality.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = codpostal)
                                Case 0
                                    ' The code is unknown, so the user is offered a dialog to
                                    ' register it; cancelling the dialog rejects the value.
                                    Dim anppp As New dxwAgregarNuevoCodigoPostal(codpostal)
                                    If anppp.ShowDialog Then
                                        ' Assumes the accepted dialog left a row for this code
                                        ' that `bd` can see. If none is found, `First` throws, and
                                        ' the `Catch` reports that as the validation error.
                                        Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                        UsuarioCreandoSociedad.Poblacion = cpp.Municipios.Nombre
                                        UsuarioCreandoSociedad.Provincia = cpp.Municipios.Provincias.Nombre
                                    Else
                                        ' The cancel path uses the `CONTRARIO` error key, unlike
                                        ' the other rejections of this field.
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO")
                                    End If
                                Case 1
                                    ' Exactly one row exists, so its municipality and that
                                    ' municipality's province give the town and province without
                                    ' asking the user.
                                    Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                    UsuarioCreandoSociedad.Poblacion = cpp.Municipios.Nombre
                                    UsuarioCreandoSociedad.Provincia = cpp.Municipios.Provincias.Nombre
                                Case Else
                                    ' Several rows share the code. The dialog gets the data
                                    ' context and the code, and the user's choice comes back
                                    ' through its `CodigoMunicipio` property.
                                    Dim dlgcps As New dxwCodigosPostales(bd, codpostal)
                                    If dlgcps.ShowDialog Then
                                        ' The chosen municipality is looked up again by code in
                                        ' `bd`, and its name and province name fill the firm.
                                        Dim municipioseleccionado As bdCOASVD.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dlgcps.CodigoMunicipio)
                                        UsuarioCreandoSociedad.Poblacion = municipioseleccionado.Nombre
                                        UsuarioCreandoSociedad.Provincia = municipioseleccionado.Provincias.Nombre
                                    Else
                                        ' Closing the picker without choosing rejects the postal
                                        ' code, and the town and province keep their previous
                                        ' values.
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO")
                                    End If
                            End Select
                        End If
                    ' Same flow as `codigopostal`, comparing with `CodigoPostal1` and filling
                    ' `Poblacion1` and `Provincia1`.
                    Case "codigopostal1"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> UsuarioCreandoSociedad.CodigoPostal1 Then
                            Dim codpostal As String = e.Value.ToString
                            If codpostal.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO")
                            Dim provincia As String
                            provincia = codpostal.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO")
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = codpostal)
                                Case 0
                                    Dim anppp As New dxwAgregarNuevoCodigoPostal(codpostal)
                                    If anppp.ShowDialog Then
                                        Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                        UsuarioCreandoSociedad.Poblacion1 = cpp.Municipios.Nombre
                                        UsuarioCreandoSociedad.Provincia1 = cpp.Municipios.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_CONTRARIO_INCORRECTO")
                                    End If
                                Case 1
                                    Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                    UsuarioCreandoSociedad.Poblacion1 = cpp.Municipios.Nombre
                                    UsuarioCreandoSociedad.Provincia1 = cpp.Municipios.Provincias.Nombre
                                Case Else
                                    Dim dlgcps As New dxwCodigosPostales(bd, codpostal)
                                    If dlgcps.ShowDialog Then
                                        Dim municipioseleccionado As bdCOASVD.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dlgcps.CodigoMunicipio)
                                        UsuarioCreandoSociedad.Poblacion1 = municipioseleccionado.Nombre
                                        UsuarioCreandoSociedad.Provincia1 = municipioseleccionado.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO")
                                    End If
                            End Select
                        End If
                    ' Same flow, for `CodigoPostal2`, `Poblacion2` and `Provincia2`.
                    Case "codigopostal2"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> UsuarioCreandoSociedad.CodigoPostal2 Then
                            Dim codpostal As String = e.Value.ToString
                            If codpostal.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO")
                            Dim provincia As String
                            provincia = codpostal.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO")
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = codpostal)
                                Case 0
                                    Dim anppp As New dxwAgregarNuevoCodigoPostal(codpostal)
                                    If anppp.ShowDialog Then
                                        Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                        UsuarioCreandoSociedad.Poblacion2 = cpp.Municipios.Nombre
                                        UsuarioCreandoSociedad.Provincia2 = cpp.Municipios.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_CONTRARIO_INCORRECTO")
                                    End If
                                Case 1
                                    Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                    UsuarioCreandoSociedad.Poblacion2 = cpp.Municipios.Nombre
                                    UsuarioCreandoSociedad.Provincia2 = cpp.Municipios.Provincias.Nombre
                                Case Else
                                    Dim dlgcps As New dxwCodigosPostales(bd, codpostal)
                                    If dlgcps.ShowDialog Then
                                        Dim municipioseleccionado As bdCOASVD.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dlgcps.CodigoMunicipio)
                                        UsuarioCreandoSociedad.Poblacion2 = municipioseleccionado.Nombre
                                        UsuarioCreandoSociedad.Provincia2 = municipioseleccionado.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO")
                                    End If
                            End Select
                        End If
                    ' Same flow, for `CodigoPostal3`, `Poblacion3` and `Provincia3`.
                    Case "codigopostal3"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> UsuarioCreandoSociedad.CodigoPostal3 Then
                            Dim codpostal As String = e.Value.ToString
                            If codpostal.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO")
                            Dim provincia As String
                            provincia = codpostal.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO")
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = codpostal)
                                Case 0
                                    Dim anppp As New dxwAgregarNuevoCodigoPostal(codpostal)
                                    If anppp.ShowDialog Then
                                        Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                        UsuarioCreandoSociedad.Poblacion3 = cpp.Municipios.Nombre
                                        UsuarioCreandoSociedad.Provincia3 = cpp.Municipios.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_CONTRARIO_INCORRECTO")
                                    End If
                                Case 1
                                    Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                    UsuarioCreandoSociedad.Poblacion3 = cpp.Municipios.Nombre
                                    UsuarioCreandoSociedad.Provincia3 = cpp.Municipios.Provincias.Nombre
                                Case Else
                                    Dim dlgcps As New dxwCodigosPostales(bd, codpostal)
                                    If dlgcps.ShowDialog Then
                                        Dim municipioseleccionado As bdCOASVD.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dlgcps.CodigoMunicipio)
                                        UsuarioCreandoSociedad.Poblacion3 = municipioseleccionado.Nombre
                                        UsuarioCreandoSociedad.Provincia3 = municipioseleccionado.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO")
                                    End If
                            End Select
                        End If
                    ' Same flow, for `CodigoPostal4`, `Poblacion4` and `Provincia4`.
                    Case "codigopostal4"
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> UsuarioCreandoSociedad.CodigoPostal4 Then
                            Dim codpostal As String = e.Value.ToString
                            If codpostal.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO")
                            Dim provincia As String
                            provincia = codpostal.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO")
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = codpostal)
                                Case 0
                                    Dim anppp As New dxwAgregarNuevoCodigoPostal(codpostal)
                                    If anppp.ShowDialog Then
                                        Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                        UsuarioCreandoSociedad.Poblacion4 = cpp.Municipios.Nombre
                                        UsuarioCreandoSociedad.Provincia4 = cpp.Municipios.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_CONTRARIO_INCORRECTO")
                                    End If
                                Case 1
                                    Dim cpp As bdCOASVD.CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = codpostal)
                                    UsuarioCreandoSociedad.Poblacion4 = cpp.Municipios.Nombre
                                    UsuarioCreandoSociedad.Provincia4 = cpp.Municipios.Provincias.Nombre
                                Case Else
                                    Dim dlgcps As New dxwCodigosPostales(bd, codpostal)
                                    If dlgcps.ShowDialog Then
                                        Dim municipioseleccionado As bdCOASVD.Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dlgcps.CodigoMunicipio)
                                        UsuarioCreandoSociedad.Poblacion4 = municipioseleccionado.Nombre
                                        UsuarioCreandoSociedad.Provincia4 = municipioseleccionado.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO")
                                    End If
                            End Select
                        End If
                End Select
            End If
        Catch ex As Exception
            ' Rebuilds the same `"validando-"` key that the start of the `Try` removes, so this
            ' error is the one cleared on the next validation of the field.
            Dim n As String = "validando-"
            If propiedad IsNot Nothing Then n += propiedad.NombreCampo
            ' Every exception ends here: `TSException`, the plain `Exception`s from the IBAN
            ' checks, and any thrown by the queries or dialogs. Its message becomes the error
            ' text, at `Critical` level.
            ErrorValidacion = New tsWPF.ErrorValidacion(n, sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            ' Marking the DevExpress event args invalid is what rejects the value in the editor;
            ' the returned `ErrorValidacion` only describes the error.
            e.IsValid = False
        End Try
    End Sub

#End Region

End Class
