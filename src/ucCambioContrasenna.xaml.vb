Imports tsWPF
Imports bdCOASVD
Imports DevExpress.Xpf.Bars
Imports tsl5

''' <summary>
''' The signed-in user changes the password of their own user. Comando and ucProcesos open it
''' with the session's idUsuario as the index; the password is stored as ucPersona stores it.
''' </summary>
Public Class ucCambioContrasenna
    Implements IApCabLin

    ''' <summary>
    ''' Created by ObtieneContexto and queried by ObtieneDataContext, so ApCabLin has to call
    ''' ObtieneContexto first.
    ''' </summary>
    Dim bd As COASVDEntities
    ''' <summary>
    ''' WithEvents lets apCL_AntesGuardar handle AntesGuardar of whichever ApCabLin
    ''' EstableceApCabLin passes in.
    ''' </summary>
    Private WithEvents apCL As ApCabLin

    ReadOnly Property Titulo As String Implements IApCabLin.Titulo
        Get
            Return "Cambio de contraseña"
        End Get
    End Property

    ''' <summary>
    ''' The index value given to ObtieneDataContext is matched against this key.
    ''' </summary>
    ReadOnly Property CampoIndice As String Implements IApCabLin.CampoIndice
        Get
            Return "idUsuario"
        End Get
    End Property

    ReadOnly Property NombreTablaBase As String Implements IApCabLin.NombreTablaBase
        Get
            Return "usuarios"
        End Get
    End Property

    Public Sub EstableceApCabLin(ApCabLin As ApCabLin) Implements IApCabLin.EstableceApCabLin
        apCL = ApCabLin
    End Sub

    Public Function ObtieneContexto(dcn As tsl5.Datos.DatosConexionCliente) As System.Data.Objects.ObjectContext Implements IApCabLin.ObtieneContexto
        bd = bdCOASVD.Utilidades.NuevoContextoCOASVD(False, Nothing, Nothing)
        Return bd
    End Function

    ''' <summary>
    ''' Every user may change their own password, but never create or delete a user here.
    ''' </summary>
    Public Function ObtienePermisos() As tsWPF.Permisos Implements IApCabLin.ObtienePermisos
        Return New tsWPF.Permisos With {.Consultar = True, .Modificar = True}
    End Function

    Public Function ObtieneTituloPestaña() As String Implements IApCabLin.ObtieneTituloPestaña
        ' Reads the user that ObtieneDataContext placed in DataContext.
        Dim u As usuarios = apCL.DataContext
        Return "Contraseña " & u.Usuario
    End Function

    Public Sub EstableceOrigenDatosAuxiliares(Optional BackGround As Boolean = False) Implements IApCabLin.EstableceOrigenDatosAuxiliares
    End Sub

    Public Function ObtieneDataContext(ValorCampoIndice As Object, Optional BackGround As Boolean = False) As Object Implements IApCabLin.ObtieneDataContext
        ' The index is converted to Integer. First throws when no user has that id.
        Dim id As Integer = ValorCampoIndice
        Dim u As usuarios = (From x In bd.usuarios Where x.idUsuario = id).First
        apCL.DataContext = u
        Return u
    End Function

    ''' <summary>
    ''' Runs before ApCabLin saves. Setting Cancelar stops the save, and MensajesError hands back
    ''' the messages keyed "Almacenar-Contraseña".
    ''' </summary>
    Private Sub apCL_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable) Handles apCL.AntesGuardar
        Dim u As usuarios = apCL.DataContext
        Dim errores As New Hashtable
        ' TryCast gives Nothing for an empty editor. VB compares Nothing = "" as True, so a
        ' missing and an empty password both fail the first check.
        Dim c1 As String = TryCast(pbeContraseña.EditValue, String)
        Dim c2 As String = TryCast(pbeRepeticion.EditValue, String)
        If c1 = "" Then
            errores.Add("Almacenar-Contraseña", "La contraseña es obligatoria")
        ElseIf c1 <> c2 Then
            errores.Add("Almacenar-Contraseña", "La contraseña no coincide con la repetición")
        Else
            ' The hash is written only when both boxes match. It uses the same prefix that
            ' dxwInicio checks at sign-in.
            u.SHA1Passwd = crypt.SHA1("GarsaNor." + c1)
        End If
        If errores.Count > 0 Then
            Cancelar = True
            MensajesError = errores
        End If
    End Sub

End Class
