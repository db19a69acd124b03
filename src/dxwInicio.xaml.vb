Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports DevExpress.Xpf.Core

''' <summary>
''' Start window: reads the settings, opens the session of the Windows user after the password
''' check, and shows the menu. Each entry runs Comando with the tags that tsl5.Utilidades.Ttagi
''' reads (CLASE, SUB, PAR; the screens read OPAR and IDAP from the same text).
''' </summary>
Partial Public Class dxwInicio
    Inherits DXWindow

    Private Const ApL As String = "CLASE=VelreRex.FuncionesDinamicas|SUB=AbrirApL|PAR=VelreRex."
    Private Const Ap As String = "CLASE=VelreRex.FuncionesDinamicas|SUB=AbrirAplicacion|PAR=VelreRex."

    Private Shared ReadOnly Menu As String(,) = {
        {"Cambiar contraseña", "CLASE=VelreRex.FuncionesDinamicas|PAR=ucCambioContrasenna"},
        {"Salir", "CLASE=VelreRex.FuncionesDinamicas|SUB=Salir"}}

    Public Sub New()
        InitializeComponent()
        Comun.dwi = Me
        Comun.dcfg.Carga()
        Comun.dcn.Carga()
        Comun.RutaTemporal = IO.Path.GetTempPath.TrimEnd(IO.Path.DirectorySeparatorChar)
        Comun.ServidorTiempo = Comun.dcfg.Valor("ServidorTiempo")
        Dim cmd As New Comando
        For i = 0 To Menu.GetUpperBound(0)
            spMenu.Children.Add(New Button With {.Content = Menu(i, 0), .Command = cmd, .CommandParameter = New ParametroComando(Menu(i, 1), Me), .Margin = New Thickness(2)})
        Next
    End Sub

    Private Sub dxwInicio_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not IniciaSesion() Then Close()
    End Sub

    ''' <summary>
    ''' The Windows user must be an active row of usuarios and give its password, which is stored
    ''' as ucPersona stores it.
    ''' </summary>
    Private Function IniciaSesion() As Boolean
        Try
            Dim bd = bdCOASVD.Utilidades.NuevoContextoCOASVD
            Dim nombre = Environment.UserName
            Dim u = bd.usuarios.FirstOrDefault(Function(x) x.Usuario = nombre AndAlso x.FechaBaja Is Nothing)
            If u Is Nothing Then Throw New Exception("El usuario " & nombre & " no está dado de alta.")
            Dim dlg As New dxwContrasenna With {.Owner = Me}
            If Not dlg.ShowDialog Then Return False
            If tsl5.crypt.SHA1("GarsaNor." & CStr(dlg.pbeContrasenna.EditValue)) <> u.SHA1Passwd Then Throw New Exception("Contraseña incorrecta.")
            bdCOASVD.Utilidades.dsc = New tsl5.Datos.DatosSesionCliente With {.idUsuario = u.idUsuario, .Usuario = u.Usuario}
            Title = "VelreRex - " & u.Nombre
            Return True
        Catch ex As Exception
            DXMessageBox.Show(ex.Message, "Inicio de sesión")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The window as a JPEG for error reports: Escala divides its size, Calidad is the JPEG quality.
    ''' </summary>
    Public Function ObtieneImagen(Escala As Integer, Calidad As Integer) As Byte()
        Dim rtb As New RenderTargetBitmap(CInt(ActualWidth / Escala), CInt(ActualHeight / Escala), 96 / Escala, 96 / Escala, PixelFormats.Pbgra32)
        rtb.Render(Me)
        Dim enc As New JpegBitmapEncoder With {.QualityLevel = Calidad}
        enc.Frames.Add(BitmapFrame.Create(rtb))
        Using ms As New IO.MemoryStream
            enc.Save(ms)
            Return ms.ToArray
        End Using
    End Function
End Class
