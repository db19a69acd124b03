' Working replacement of tsWPF's Permisos, written from its callers in VelreRex: the rights a user
' has on a screen (bdCOASVD.permisos.ObtienePermisos fills them) and the rules the screens apply.
Namespace tsWPF

    Public Class Permisos
        Public Property Consultar As Boolean
        Public Property Nuevos As Boolean
        Public Property Modificar As Boolean
        Public Property Eliminar As Boolean
        Public Property Exportar As Boolean
        Public Property Impresion As Boolean
        Public Property Otros As Boolean

        ''' <summary>
        ''' Modificar saves any record, also a new one that the program opened (screens clear Nuevos
        ''' only to hide the New button); Nuevos, which governs that button, saves the new record it
        ''' started. Without Consultar nothing is saved.
        ''' </summary>
        Public Function PermiteGuardar(RegistroNuevo As Boolean) As Boolean
            If Not Consultar Then Return False
            Return Modificar OrElse (RegistroNuevo AndAlso Nuevos)
        End Function

        ''' <summary>Only a stored record can be deleted, and only with the right to delete.</summary>
        Public Function PermiteEliminar(RegistroNuevo As Boolean) As Boolean
            Return Consultar AndAlso Eliminar AndAlso Not RegistroNuevo
        End Function
    End Class

End Namespace
