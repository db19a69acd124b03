' Checks field edits on the Colegiado form as they are validated, case by case by field name. It
' fills in derived data on the record held in ra. Bank account fields accept either a 20-digit
' domestic account, which is checked and rebuilt into an IBAN, or an IBAN, which is checked as
' entered. Each of the five postal code fields is checked against the Provincias and
' CodigosPostales tables, and the matching town and province are copied onto the record. Every
' failure is raised as an exception and turned into a single ErrorValidacion in the Catch, and the
' editor's value is marked invalid.
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.Xpf.Editors
Imports System.Data.Objects
Imports DevExpress.Xpf.Core
Imports DevExpress.Utils
Imports DevExpress.Xpf.Editors.Validation
Imports System.Data.Objects.SqlClient
Imports VelreRex.PKICOAS
Imports ComunSolderel
Imports tsl5.Bancos
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports bdCOASVD
Imports tsWPF
Imports VelreRex.ucProcurador
Imports DevExpress.Xpf.Docking

Partial Public Class ucColegiado
    Inherits tsWPF.tsUserControl

    ''' <summary>
    ''' The record on screen (ra), under the name the validations below use.
    ''' </summary>
    Private ReadOnly Property Colegiado As Colegiados
        Get
            ' Because the property hands back ra itself, the assignments made through Colegiado in
            ' the validations below (IBANs, towns, provinces) land on the members of ra.
            Return ra
        End Get
    End Property

#Region "Validaciones"

    ''' <summary>
    ''' Validaciones
    ''' <param name="sender">Elemento que lanza el evento</param>
    ''' <param name="e">Argumentos del evento</param>
    ''' <param name="ErrorValidacion">Error que se produce</param>
    ''' </summary>
    Private Sub ucColegiado_ValidarControl(sender As System.Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ErrorValidacion As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        ' Field metadata for the editor being validated; when it is Nothing, no rule runs and the
        ' value passes.
        Dim PropiedadesTS As PropiedadesTS

        ' The PropiedadesTS object is read from the sender's parent through late binding, so the
        ' sender must expose a parent carrying a propiedadests member.
        PropiedadesTS = sender.parent.propiedadests
        Try
            If Not PropiedadesTS Is Nothing Then
                ' Any error left by an earlier validation of this field is removed first, under
                ' the same "validando-" key that the Catch uses. A value that now passes therefore
                ' clears the old message.
                Me.ErroresValidacion.EliminaError("validando-" & PropiedadesTS.NombreCampo)
                ' Field names are compared in lower case, so the match ignores the casing of
                ' NombreCampo. A field not listed here is accepted without checks.
                Select Case PropiedadesTS.NombreCampo.ToLower()
                    Case "ibancobros"
                        ' Nothing and the empty string are both accepted with no check, so the
                        ' account can be left blank.
                        If Not e.Value Is Nothing AndAlso e.Value <> "" Then
                            Dim iban As String = CStr(e.Value)
                            If iban <> "" Then
                                ' A value of exactly 20 characters that starts with a digit is
                                ' treated as a domestic account. It is split as bank 0-3, branch
                                ' 4-7, control digits 8-9 and account 10-19. Any other value, such
                                ' as one starting with letters or of another length, goes to the
                                ' plain IBAN check instead.
                                If iban.Length = 20 AndAlso "0123456789".Contains(iban.Substring(0, 1)) Then
                                    ' The control digits are calculated from bank, branch and
                                    ' account. CInt and CDbl throw if those slices are not
                                    ' numeric, and the Catch reports that as a validation failure.
                                    Dim digControl As String = tsl5.Bancos.Genericas.CalcularDigitoControlBancario(CInt(iban.Substring(0, 4)), CInt(iban.Substring(4, 4)), CDbl(iban.Substring(10, 10)))

                                    ' The comparison is a string comparison of the two control
                                    ' characters typed at positions 8-9 against the calculated
                                    ' result.
                                    If digControl <> iban.Substring(8, 2) Then
                                        Throw New Exception("El dígito de control bancario del iban de cobros es erroneo.")
                                    Else
                                        ' Once the control digits match, the IBAN is built with
                                        ' country "ES" from the four slices and stored on the
                                        ' record in place of the typed 20-digit value. The ByRef
                                        ' flag is set to report that the value was replaced.
                                        Dim ibanCalculado As String = tsl5.Bancos.Genericas.CalcularIBAN("ES", iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(8, 2), iban.Substring(10, 10))
                                        Me.Colegiado.IBANCobros = ibanCalculado
                                        ValorOriginalCambiado = True
                                    End If
                                Else
                                    ' A value already in IBAN form is only checked. It is not
                                    ' rewritten and the flag is left unchanged.
                                    If Not tsl5.Bancos.Genericas.IBANCorrecto(iban) Then
                                        Throw New Exception("IBAN Cobros incorrecto.")
                                    End If
                                End If
                            End If
                        End If
                    ' Same handling as the collections account, but errors name the payments IBAN
                    ' and the result is written to IBANPagos.
                    Case "ibanpagos"
                        If Not e.Value Is Nothing AndAlso e.Value <> "" Then
                            Dim iban As String = CStr(e.Value)
                            If iban <> "" Then
                                If iban.Length = 20 AndAlso "0123456789".Contains(iban.Substring(0, 1)) Then
                                    Dim digControl As String = tsl5.Bancos.Genericas.CalcularDigitoControlBancario(CInt(iban.Substring(0, 4)), CInt(iban.Substring(4, 4)), CDbl(iban.Substring(10, 10)))

                                    If digControl <> iban.Substring(8, 2) Then
                                        Throw New Exception("El dígito de control bancario del iban de pagos es erroneo.")
                                    Else
                                        Dim ibanCalculado As String = tsl5.Bancos.Genericas.CalcularIBAN("ES", iban.Substring(0, 4), iban.Substring(4, 4), iban.Substring(8, 2), iban.Substring(10, 10))
                                        Me.Colegiado.IBANPagos = ibanCalculado
                                        ValorOriginalCambiado = True
                                    End If
                                Else
                                    If Not tsl5.Bancos.Genericas.IBANCorrecto(iban) Then
                                        Throw New Exception("IBAN Pagos incorrecto.")
                                    End If
                                End If
                            End If
                        End If
                    Case "codigopostal"
                        ' The checks run only when the value is non-empty and differs from the
                        ' code already stored. Validating an unchanged code therefore opens no
                        ' dialog and does not overwrite Poblacion or Provincia.
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso (Not e.Value.ToString = Me.Colegiado.CodigoPostal) Then
                            Dim CP As String = e.Value.ToString()
                            Dim provincia As String
                            ' Only the length is checked here; the content is tested by the
                            ' province lookup that follows.
                            If CP.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If
                            ' The first two characters must match a CodigoProvincia. For example,
                            ' "28001" needs a province with code "28", and otherwise it is
                            ' rejected with the same error as a wrong length.
                            provincia = CP.Substring(0, 2)
                            Dim provinciaexiste As Boolean = bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia)
                            If Not provinciaexiste Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            End If
                            ' The number of rows holding this exact code decides the path. With 0
                            ' the user may add the code, with 1 the town is filled directly, and
                            ' with more than 1 the user picks a municipality.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CP)
                                Case Is = 0
                                    ' The add dialog receives only the code. If it is accepted,
                                    ' the code is read back from bd, and First throws if the
                                    ' dialog stored no row for it, which the Catch reports.
                                    Dim dx As New dxwAgregarNuevoCodigoPostal(CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                        Me.Colegiado.Poblacion = cpf.Municipios.Nombre
                                        Me.Colegiado.Provincia = cpf.Municipios.Provincias.Nombre
                                    Else
                                        ' When the add dialog is cancelled, the value is rejected
                                        ' under a different error key from the format errors.
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case Is = 1
                                    ' With exactly one row, First returns that row, and its
                                    ' municipality and province names are copied to the record.
                                    Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                    Me.Colegiado.Poblacion = cpf.Municipios.Nombre
                                    Me.Colegiado.Provincia = cpf.Municipios.Provincias.Nombre
                                Case Is > 1
                                    ' The chooser gets the data context and the code. After it is
                                    ' accepted, its CodigoMunicipio selects the municipality whose
                                    ' names are copied.
                                    Dim dx As New dxwCodigosPostales(bd, CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dx.CodigoMunicipio)
                                        Me.Colegiado.Poblacion = cpf.Nombre
                                        Me.Colegiado.Provincia = cpf.Provincias.Nombre
                                    Else
                                        ' When the chooser is cancelled, the value is rejected, so
                                        ' a shared code cannot be kept without a chosen
                                        ' municipality.
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If
                            End Select
                        End If
                    ' Same rules as the main postal code. Here the comparison is with
                    ' CodigoPostal1, the results go to Poblacion1 and Provincia1, and the error
                    ' keys carry the CodigoPostal1 name.
                    Case "codigopostal1"
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso (Not e.Value.ToString = Me.Colegiado.CodigoPostal1) Then
                            Dim CP As String = e.Value.ToString()
                            Dim provincia As String
                            If CP.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO", Nothing)
                            End If
                            provincia = CP.Substring(0, 2)
                            Dim provinciaexiste As Boolean = bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia)
                            If Not provinciaexiste Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO", Nothing)
                            End If
                            ' As with the main code, 0 rows offers to add the code, 1 row fills
                            ' the fields directly, and several rows open the municipality chooser.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CP)
                                Case Is = 0
                                    Dim dx As New dxwAgregarNuevoCodigoPostal(CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                        Me.Colegiado.Poblacion1 = cpf.Municipios.Nombre
                                        Me.Colegiado.Provincia1 = cpf.Municipios.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case Is = 1
                                    Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                    Me.Colegiado.Poblacion1 = cpf.Municipios.Nombre
                                    Me.Colegiado.Provincia1 = cpf.Municipios.Provincias.Nombre
                                Case Is > 1
                                    Dim dx As New dxwCodigosPostales(bd, CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dx.CodigoMunicipio)
                                        Me.Colegiado.Poblacion1 = cpf.Nombre
                                        Me.Colegiado.Provincia1 = cpf.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal1_INCORRECTO", Nothing)
                                    End If
                            End Select
                        End If
                    ' Same rules as the main postal code. Here the comparison is with
                    ' CodigoPostal2, the results go to Poblacion2 and Provincia2, and the error
                    ' keys carry the CodigoPostal2 name.
                    Case "codigopostal2"
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso (Not e.Value.ToString = Me.Colegiado.CodigoPostal2) Then
                            Dim CP As String = e.Value.ToString()
                            Dim provincia As String
                            If CP.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO", Nothing)
                            End If
                            provincia = CP.Substring(0, 2)
                            Dim provinciaexiste As Boolean = bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia)
                            If Not provinciaexiste Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO", Nothing)
                            End If
                            ' The row count picks the path again: add the code, fill the fields
                            ' directly, or choose among municipalities sharing the code.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CP)
                                Case Is = 0
                                    Dim dx As New dxwAgregarNuevoCodigoPostal(CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                        Me.Colegiado.Poblacion2 = cpf.Municipios.Nombre
                                        Me.Colegiado.Provincia2 = cpf.Municipios.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case Is = 1
                                    Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                    Me.Colegiado.Poblacion2 = cpf.Municipios.Nombre
                                    Me.Colegiado.Provincia2 = cpf.Municipios.Provincias.Nombre
                                Case Is > 1
                                    Dim dx As New dxwCodigosPostales(bd, CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dx.CodigoMunicipio)
                                        Me.Colegiado.Poblacion2 = cpf.Nombre
                                        Me.Colegiado.Provincia2 = cpf.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal2_INCORRECTO", Nothing)
                                    End If
                            End Select
                        End If
                    ' Same rules as the main postal code. Here the comparison is with
                    ' CodigoPostal3, the results go to Poblacion3 and Provincia3, and the error
                    ' keys carry the CodigoPostal3 name.
                    Case "codigopostal3"
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso (Not e.Value.ToString = Me.Colegiado.CodigoPostal3) Then
                            Dim CP As String = e.Value.ToString()
                            Dim provincia As String
                            If CP.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO", Nothing)
                            End If
                            provincia = CP.Substring(0, 2)
                            Dim provinciaexiste As Boolean = bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia)
                            If Not provinciaexiste Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO", Nothing)
                            End If
                            ' The row count picks the path again, and a cancelled dialog in either
                            ' the add or the choose case rejects the value.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CP)
                                Case Is = 0
                                    Dim dx As New dxwAgregarNuevoCodigoPostal(CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                        Me.Colegiado.Poblacion3 = cpf.Municipios.Nombre
                                        Me.Colegiado.Provincia3 = cpf.Municipios.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case Is = 1
                                    Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                    Me.Colegiado.Poblacion3 = cpf.Municipios.Nombre
                                    Me.Colegiado.Provincia3 = cpf.Municipios.Provincias.Nombre
                                Case Is > 1
                                    Dim dx As New dxwCodigosPostales(bd, CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dx.CodigoMunicipio)
                                        Me.Colegiado.Poblacion3 = cpf.Nombre
                                        Me.Colegiado.Provincia3 = cpf.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal3_INCORRECTO", Nothing)
                                    End If
                            End Select
                        End If
                    ' Same rules as the main postal code. Here the comparison is with
                    ' CodigoPostal4, the results go to Poblacion4 and Provincia4, and the error
                    ' keys carry the CodigoPostal4 name.
                    Case "codigopostal4"
                        If Not e.Value Is Nothing AndAlso e.Value.ToString <> "" AndAlso (Not e.Value.ToString = Me.Colegiado.CodigoPostal4) Then
                            Dim CP As String = e.Value.ToString()
                            Dim provincia As String
                            If CP.Length <> 5 Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO", Nothing)
                            End If
                            provincia = CP.Substring(0, 2)
                            Dim provinciaexiste As Boolean = bd.Provincias.Any(Function(x) x.CodigoProvincia = provincia)
                            If Not provinciaexiste Then
                                Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO", Nothing)
                            End If
                            ' The row count picks the path again. Only the names of the chosen or
                            ' single matching municipality reach the record.
                            Select Case bd.CodigosPostales.Count(Function(x) x.CodigoPostal = CP)
                                Case Is = 0
                                    Dim dx As New dxwAgregarNuevoCodigoPostal(CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                        Me.Colegiado.Poblacion4 = cpf.Municipios.Nombre
                                        Me.Colegiado.Provincia4 = cpf.Municipios.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case Is = 1
                                    Dim cpf As CodigosPostales = bd.CodigosPostales.First(Function(x) x.CodigoPostal = CP)
                                    Me.Colegiado.Poblacion4 = cpf.Municipios.Nombre
                                    Me.Colegiado.Provincia4 = cpf.Municipios.Provincias.Nombre
                                Case Is > 1
                                    Dim dx As New dxwCodigosPostales(bd, CP)
                                    If (dx.ShowDialog) Then
                                        Dim cpf As Municipios = bd.Municipios.First(Function(x) x.CodigoMunicipio = dx.CodigoMunicipio)
                                        Me.Colegiado.Poblacion4 = cpf.Nombre
                                        Me.Colegiado.Provincia4 = cpf.Provincias.Nombre
                                    Else
                                        Throw New PKICOAS.TSException("El código postal no es correcto", "ERROR_SIMPLE.CodigoPostal4_INCORRECTO", Nothing)
                                    End If
                            End Select
                        End If
                End Select
            End If
        Catch ex As Exception
            ErrorValidacion = New tsWPF.ErrorValidacion("validando-" & If(PropiedadesTS Is Nothing, "", PropiedadesTS.NombreCampo), sender, ex.Message, ex, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
            ' The editor's value is flagged invalid, so the error is not only recorded but also
            ' shown on the control.
            e.IsValid = False
        End Try
    End Sub

#End Region

End Class
