' Handles the control's EjecutarAccion event by clearing one of four numbered address slots on ra.
' Action ids 11 to 14 pick the slot, and any other id does nothing.
Partial Public Class ucSociedad
    Inherits tsWPF.tsUserControl



#Region "Eventos"



    ''' <summary>
    ''' Only idAccion decides the outcome; sender and e are not read.
    ''' </summary>
    Private Sub ucSociedad_EjecutarAccion(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, idAccion As Integer) Handles Me.EjecutarAccion

        ' The slot number is idAccion minus 10, so id 12 resets every field ending in 2.
        Select Case idAccion
            Case 11
                ' The two type ids are reset with Nothing, while the text fields below get empty
                ' strings.
                ra.idTipoDomicilio1 = Nothing
                ra.idTipoDireccion1 = Nothing
                ra.Domicilio1 = ""
                ra.Nacion1 = ""
                ra.Poblacion1 = ""
                ra.Provincia1 = ""
                ra.CodigoPostal1 = ""
                ra.Email1 = ""
                ' In phone field names the last digit is the slot, so Telefono11 and Telefono21
                ' are phones 1 and 2 of slot 1.
                ra.Telefono11 = ""
                ra.Telefono21 = ""
            Case 12
                ra.idTipoDomicilio2 = Nothing
                ra.idTipoDireccion2 = Nothing
                ra.Domicilio2 = ""
                ra.Nacion2 = ""
                ra.Poblacion2 = ""
                ra.Provincia2 = ""
                ra.CodigoPostal2 = ""
                ra.Email2 = ""
                ra.Telefono12 = ""
                ra.Telefono22 = ""
            Case 13
                ra.idTipoDomicilio3 = Nothing
                ra.idTipoDireccion3 = Nothing
                ra.Domicilio3 = ""
                ra.Nacion3 = ""
                ra.Poblacion3 = ""
                ra.Provincia3 = ""
                ra.CodigoPostal3 = ""
                ra.Email3 = ""
                ra.Telefono13 = ""
                ra.Telefono23 = ""
            ' Id 14 is the highest handled, so slot 4 is the last one that can be cleared.
            Case 14
                ra.idTipoDomicilio4 = Nothing
                ra.idTipoDireccion4 = Nothing
                ra.Domicilio4 = ""
                ra.Nacion4 = ""
                ra.Poblacion4 = ""
                ra.Provincia4 = ""
                ra.CodigoPostal4 = ""
                ra.Email4 = ""
                ra.Telefono14 = ""
                ra.Telefono24 = ""

        End Select

    End Sub

#End Region


End Class
