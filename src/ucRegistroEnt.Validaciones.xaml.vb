' Checks and adjusts the values typed into this control's editors, choosing the rule by the
' editor's field name. The rules read and write the first entry of ra.consultasaarchivo and look
' things up in the Provincias, CodigosPostales and Municipios sets of bd. CIF fields get their
' letter recalculated and written back, and phone and email problems come back as an
' ErrorValidacion. A postal code first passes a length and province check, then fills the
' temporary town and province fields, opening a dialog when the code is unknown or matches several
' towns. Any exception ends in one Catch that logs it and shows its message.
#Region "Imports"
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports PKICOAS
Imports tsl5
Imports tsl5.Extensiones

#End Region

Partial Public Class ucRegistroEnt
    Inherits tsWPF.tsUserControl

#Region "Referencias"
#End Region

#Region "Eventos"
    ''' <summary>
    ''' Results go out through the ByRef parameters: a non-null ev marks the editor as invalid, and
    ''' ValorOriginalCambiado carries a corrected value back to the caller.
    ''' </summary>
    Private Sub ucRegistroEnt_ValidarControl(sender As Object, e As DevExpress.Xpf.Editors.ValidationEventArgs, ByRef ev As tsWPF.ErrorValidacion, ByRef ValorOriginalCambiado As Object) Handles Me.ValidarControl
        Try
            ' The field's properties are read late-bound from the sender's parent. If they are
            ' missing, no rule runs and the value is accepted.
            Dim propiedades = CType(sender.parent.propiedadests, tsWPF.PropiedadesTS)
            If propiedades IsNot Nothing Then
                ' The field name is lower-cased, so the matching ignores case.
                Select Case propiedades.NombreCampo.ToLower
                    Case "ciffactura"
                        If e.Value IsNot Nothing Then
                            Dim ca = ra.consultasaarchivo.First
                            Dim cifModificado = Utilidades.CalculoLetraCif(e.Value)
                            ' Only a result that differs from the upper-cased input is stored, so
                            ' input whose only difference is letter case leaves the record and
                            ' ValorOriginalCambiado untouched.
                            If cifModificado <> e.Value.ToString.ToUpper Then
                                ca.CIFFactura = cifModificado
                                ValorOriginalCambiado = cifModificado
                            End If
                        End If
                    Case "cifrepresentante"
                        If e.Value IsNot Nothing Then
                            Dim ca = ra.consultasaarchivo.First
                            Dim cifModificado = Utilidades.CalculoLetraCif(e.Value)
                            If cifModificado <> e.Value.ToString.ToUpper Then
                                ca.CIFRepresentante = cifModificado
                                ValorOriginalCambiado = cifModificado
                            End If
                        End If
                    Case "telefono"
                        ' An empty or null phone is accepted. Only a non-empty value is checked
                        ' against the Spanish number rule.
                        Dim telef = If(e.Value Is Nothing, "", e.Value.ToString)
                        If telef <> "" Then
                            If Not telef.EsNumeroTelefonoEspañolValido Then
                                ev = New tsWPF.ErrorValidacion(CStr(CType(sender.parent.propiedadests, tsWPF.PropiedadesTS).NumeroObjeto), sender, "El teléfono no es válido", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                            End If
                        End If
                    Case "email"
                        ' Like the phone, an empty email is allowed, and only non-empty text goes
                        ' through EsEmailValido.
                        Dim eml = If(e.Value Is Nothing, "", e.Value.ToString)
                        If eml <> "" Then
                            If Not eml.EsEmailValido Then
                                ev = New tsWPF.ErrorValidacion(CStr(CType(sender.parent.propiedadests, tsWPF.PropiedadesTS).NumeroObjeto), sender, "El email no es válido", Nothing, DevExpress.XtraEditors.DXErrorProvider.ErrorType.Critical)
                            End If
                        End If
                    Case "codigopostal"
                        Dim ca = ra.consultasaarchivo.First
                        ' An empty value, or one equal to the stored CodigoPostal, skips the whole
                        ' lookup, so tabbing through an unchanged field opens no dialog.
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> ca.CodigoPostal Then
                            Dim cp = e.Value.ToString
                            ' This TSException and the others below are caught by this method's
                            ' own Catch. The message is therefore shown in a message box rather
                            ' than attached to the editor through ev.
                            If cp.Length <> 5 Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            ' The first two digits must match a CodigoProvincia. For example,
                            ' "28001" is checked against province code "28".
                            Dim cpprov = cp.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = cpprov) Then Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            Dim cpexiste = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).Count
                            ' The number of matching postal code rows picks the path: none,
                            ' exactly one, or several.
                            Select Case cpexiste
                                Case 0
                                    ' The user may add the unknown code. After confirmation it is
                                    ' read back from bd, and First throws if the row still isn't
                                    ' there.
                                    Dim vpn As New dxwAgregarNuevoCodigoPostal(cp)
                                    Dim ok = vpn.ShowDialog
                                    If ok Then
                                        Dim CodigoPostalSelect = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                        ca.PoblacionTMP = CodigoPostalSelect.Municipios.Nombre
                                        ca.ProvinciaTMP = CodigoPostalSelect.Municipios.Provincias.Nombre
                                    Else
                                        ' A cancelled add rejects the code.
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_CONTRARIO_INCORRECTO", Nothing)
                                    End If
                                Case 1
                                    ' With a single match, the town and province come straight
                                    ' from its municipality.
                                    Dim CPSeleccionado = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                    ca.PoblacionTMP = CPSeleccionado.Municipios.Nombre
                                    ca.ProvinciaTMP = CPSeleccionado.Municipios.Provincias.Nombre
                                Case Else
                                    ' With several matches, the dialog lets the user pick one, and
                                    ' its CodigoMunicipio selects the municipality whose names are
                                    ' copied.
                                    Dim vpn As New dxwCodigosPostales(bd, cp)
                                    Dim ok = vpn.ShowDialog
                                    If ok Then
                                        Dim municipio = (From x In bd.Municipios Where x.CodigoMunicipio = vpn.CodigoMunicipio).First
                                        ca.PoblacionTMP = municipio.Nombre
                                        ca.ProvinciaTMP = municipio.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If
                            End Select
                            ' This runs only when one of the three paths above finished without
                            ' throwing, after both temporary fields are set.
                            ca.RefrescaDatosTmp()
                        End If
                    Case "codigopostalfactura"
                        Dim ca = ra.consultasaarchivo.First
                        ' This mirrors the postal code case above, compared against
                        ' CodigoPostalFactura and filling the billing temporary fields instead.
                        If e.Value IsNot Nothing AndAlso e.Value.ToString <> "" AndAlso e.Value.ToString <> ca.CodigoPostalFactura Then
                            Dim cp = e.Value.ToString
                            ' The length and province checks are the same as for the main postal
                            ' code, with the billing wording in the message.
                            If cp.Length <> 5 Then Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            Dim cpprov = cp.Substring(0, 2)
                            If Not bd.Provincias.Any(Function(x) x.CodigoProvincia = cpprov) Then Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                            Dim cpexiste = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).Count
                            Select Case cpexiste
                                Case 0
                                    ' An unknown billing code can be added here, and a cancel
                                    ' rejects it.
                                    Dim vpn As New dxwAgregarNuevoCodigoPostal(cp)
                                    Dim ok = vpn.ShowDialog
                                    If ok Then
                                        Dim CodigoPostalSelect = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                        ca.PoblacionFacturaTMP = CodigoPostalSelect.Municipios.Nombre
                                        ca.ProvinciaFacturaTMP = CodigoPostalSelect.Municipios.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If
                                Case 1
                                    ' With one match, it fills PoblacionFacturaTMP and
                                    ' ProvinciaFacturaTMP directly.
                                    Dim CPSeleccionado = (From x In bd.CodigosPostales Where x.CodigoPostal = cp).First
                                    ca.PoblacionFacturaTMP = CPSeleccionado.Municipios.Nombre
                                    ca.ProvinciaFacturaTMP = CPSeleccionado.Municipios.Provincias.Nombre
                                Case Else
                                    ' With several matches, the user chooses the municipality.
                                    Dim vpn As New dxwCodigosPostales(bd, cp)
                                    Dim ok = vpn.ShowDialog
                                    If ok Then
                                        Dim municipio = (From x In bd.Municipios Where x.CodigoMunicipio = vpn.CodigoMunicipio).First
                                        ca.PoblacionFacturaTMP = municipio.Nombre
                                        ca.ProvinciaFacturaTMP = municipio.Provincias.Nombre
                                    Else
                                        Throw New TSException("El código postal de facturación no es correcto", "ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO", Nothing)
                                    End If
                            End Select
                            ' As above, the refresh runs only after a path has filled the billing
                            ' fields.
                            ca.RefrescaDatosTmp()
                        End If
                End Select
            End If
        Catch ex As Exception
            ' The error is passed to ErrorNoControladoAp before the message box appears, so every
            ' failure here, expected or not, is both reported and shown.
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub
#End Region

End Class
