' Lets the user fill or clear up to five address slots on the record held in ra: the unnumbered
' one and slots 1 to 4, each with CodigoPostal, Poblacion and Provincia properties. Every handler
' acts only while the container's btGuardar button is enabled; otherwise the click is ignored.
' Picking an existing code goes through dxwCodigosPostales, and adding a new one goes through
' dxwAgregarNuevoMunicipio. Both paths then look up the chosen municipality in bd.Municipios by
' its code and copy its name and its province's name into the slot. The cancel handlers blank only
' the postal code.
Imports bdCOASVD
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports tsWPF

Partial Public Class ucColegiado
    Inherits tsUserControl

#Region "Eventos de los botones de codigo postal"

    ''' <summary>
    ''' One handler serves all five ButtonEdit controls, and the sender's lowercased Name selects
    ''' the slot. For example, "beCodigoPostal2" becomes "becodigopostal2" and fills CodigoPostal2,
    ''' Poblacion2 and Provincia2. A name matching none of the five cases still clears the
    ''' validation error but writes nothing to ra.
    ''' </summary>
    Private Sub BeCodigoPostal_DefaultButtonClick(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwCodigosPostales(bd, "")
            If dxwf.ShowDialog Then
                ' Drops any pending validation error for this field, keyed as "validando-" plus
                ' the NombreCampo of the PropiedadesTS read late-bound from the sender's parent.
                ' Doing this before the new values are assigned leaves the field without a stale
                ' error once it holds a valid code.
                Me.ErroresValidacion.EliminaError("validando-" & CType(sender.parent.propiedadests, PropiedadesTS).NombreCampo)
                ' First raises an exception when no municipality has the code returned by the
                ' dialog, and this handler has no Try around it. The ff.Provincias navigation is
                ' expected to return the municipality's province.
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf.CodigoMunicipio).First
                With CType(sender, ButtonEdit)
                    Select Case .Name.ToLower
                        Case "becodigopostal"
                            ra.CodigoPostal = dxwf.CodigoPostal
                            ra.Poblacion = ff.Nombre
                            ra.Provincia = ff.Provincias.Nombre
                        Case "becodigopostal1"
                            ra.CodigoPostal1 = dxwf.CodigoPostal
                            ra.Poblacion1 = ff.Nombre
                            ra.Provincia1 = ff.Provincias.Nombre
                        Case "becodigopostal2"
                            ra.CodigoPostal2 = dxwf.CodigoPostal
                            ra.Poblacion2 = ff.Nombre
                            ra.Provincia2 = ff.Provincias.Nombre
                        Case "becodigopostal3"
                            ra.CodigoPostal3 = dxwf.CodigoPostal
                            ra.Poblacion3 = ff.Nombre
                            ra.Provincia3 = ff.Provincias.Nombre
                        Case "becodigopostal4"
                            ra.CodigoPostal4 = dxwf.CodigoPostal
                            ra.Poblacion4 = ff.Nombre
                            ra.Provincia4 = ff.Provincias.Nombre
                    End Select
                End With

            End If

        End If
    End Sub

    ''' <summary>
    ''' Blanks only the postal code of the unnumbered slot; Poblacion and Provincia keep their
    ''' previous values. Any exception thrown by the property setter is passed to
    ''' ErrorNoControladoAp and also shown to the user.
    ''' </summary>
    Private Sub BtCancelarCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Try
                ra.CodigoPostal = ""
            Catch ex As Exception
                ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Same steps as the unnumbered-slot cancel handler, applied to CodigoPostal1.
    ''' </summary>
    Private Sub BtCancelarCodigoPostal1_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Try
                ra.CodigoPostal1 = ""
            Catch ex As Exception
                ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try


        End If
    End Sub

    Private Sub BtCancelarCodigoPostal2_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Try
                ra.CodigoPostal2 = ""
            Catch ex As Exception
                ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try


        End If
    End Sub

    Private Sub BtCancelarCodigoPostal3_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then

            Try
                ra.CodigoPostal3 = ""
            Catch ex As Exception
                ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Same steps as the other cancel handlers, applied to CodigoPostal4.
    ''' </summary>
    Private Sub BtCancelarCodigoPostal4_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then


            Try
                ra.CodigoPostal4 = ""
            Catch ex As Exception
                ErrorNoControladoAp(Me, ex)
                DXMessageBox.Show(ex.Message, "Error")
            End Try


        End If
    End Sub


    ''' <summary>
    ''' Adds a new municipality for slot 1. The dialog receives an empty string, and nothing is
    ''' written to ra unless ShowDialog returns True.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal1_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwAgregarNuevoMunicipio("")
            If dxwf.ShowDialog Then
                ' The query runs after the dialog closes, so the lookup only succeeds if the new
                ' municipality is already visible through bd.Municipios by that time. If no match
                ' is found, First throws an exception.
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf._CodigoMunicipio).First
                ' The postal code comes from the dialog; town and province from the new municipality.
                ra.CodigoPostal1 = dxwf._CodigoPostal
                ra.Poblacion1 = ff.Nombre
                ra.Provincia1 = ff.Provincias.Nombre
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same add flow as slot 1, writing to the slot-2 properties.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal2_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwAgregarNuevoMunicipio("")
            If dxwf.ShowDialog Then
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf._CodigoMunicipio).First
                ra.CodigoPostal2 = dxwf._CodigoPostal
                ra.Poblacion2 = ff.Nombre
                ra.Provincia2 = ff.Provincias.Nombre
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same add flow as slot 1, writing to the slot-3 properties.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal3_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwAgregarNuevoMunicipio("")
            If dxwf.ShowDialog Then
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf._CodigoMunicipio).First
                ra.CodigoPostal3 = dxwf._CodigoPostal
                ra.Poblacion3 = ff.Nombre
                ra.Provincia3 = ff.Provincias.Nombre
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same add flow as slot 1, writing to the slot-4 properties.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal4_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwAgregarNuevoMunicipio("")
            If dxwf.ShowDialog Then
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf._CodigoMunicipio).First
                ra.CodigoPostal4 = dxwf._CodigoPostal
                ra.Poblacion4 = ff.Nombre
                ra.Provincia4 = ff.Provincias.Nombre
            End If
        End If
    End Sub

    ''' <summary>
    ''' Add flow for the unnumbered slot. It follows the same steps as the numbered slots: the
    ''' postal code comes from the dialog, while the town and province come from the municipality
    ''' found in bd.Municipios.
    ''' </summary>
    Private Sub BtAñadirCodigoPostal_Click(sender As Object, e As RoutedEventArgs)
        If Me.ContenedorAplicacion.btGuardar.IsEnabled Then
            Dim dxwf As New dxwAgregarNuevoMunicipio("")
            If dxwf.ShowDialog Then
                Dim ff = (From x In bd.Municipios Where x.CodigoMunicipio = dxwf._CodigoMunicipio).First
                ra.CodigoPostal = dxwf._CodigoPostal
                ra.Poblacion = ff.Nombre
                ra.Provincia = ff.Provincias.Nombre
            End If
        End If
    End Sub
#End Region

End Class
