' Runs a command described by tagged text: Execute reads CLASE, ENS, SUB and PAR from a
' ParametroComando, gets the type from an ENS assembly file loaded into a temporary AppDomain or
' through FindType, and calls its static SUB method by reflection. The arguments passed depend on
' SUB's parameter count and on PAR. Any error ends only in a message box.
Imports System.Windows.Input
Imports bdCOASVD
Imports tsl5
''' <summary>
''' Carries the command text and start window together through ICommand's single object parameter.
''' </summary>
Public Class ParametroComando

    Public Property ComandoAEjecutar As String
    Public Property VentanaInicio As dxwInicio

    Public Sub New(Cmd As String, ByVal vi As dxwInicio)
        ComandoAEjecutar = Cmd
        VentanaInicio = vi
    End Sub

End Class
Public Class Comando
    Implements ICommand

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged


    Public Sub Execute(parameter As Object) Implements ICommand.Execute

        Try
            Dim pc As ParametroComando = parameter
            Dim cmd As String = pc.ComandoAEjecutar
            Dim Clase As String = tsl5.Utilidades.Ttagi(cmd, "CLASE")
            ' With an empty CLASE value the command does nothing.
            If Clase <> "" Then
                Dim Tipo As Type
                Dim fich As String = tsl5.Utilidades.Ttagi(cmd, "ENS")
                If fich <> "" Then
                    Dim ad As AppDomain
                    ad = AppDomain.CreateDomain("jalberen")
                    ' The ENS branch returns right after calling SUB with no arguments, and
                    ' Finally unloads the domain even if that call throws.
                    Try
                        Dim buffer As Byte() = IO.File.ReadAllBytes(fich)
                        Tipo = ad.Load(buffer).GetType(Clase, False, True)
                        Tipo.GetMethod(tsl5.Utilidades.Ttagi(cmd, "SUB")).Invoke(Nothing, Nothing)
                        Return
                    Finally
                        AppDomain.Unload(ad)
                    End Try
                Else
                    Tipo = tsl5.Utilidades.FindType(Clase)
                End If

                Dim VIni As String = tsl5.Utilidades.Ttagi(cmd, "SUB")
                Dim VPar As String = tsl5.Utilidades.Ttagi(cmd, "PAR")
                ' A PAR containing "uccambiocontrasenna", in any case, opens the password-change
                ' control instead of calling SUB.
                If VPar.ToLower.Contains("uccambiocontrasenna") Then
                    Comun.AbrirUcCL(New ucCambioContrasenna(), pc.VentanaInicio.grupodoc, Nothing, Comun.dcfg, Comun.dcn, 0, bdCOASVD.Utilidades.dsc, "", bdCOASVD.Utilidades.dsc.idUsuario, True)

                Else
                    If Tipo.GetMethod(VIni).GetParameters.Count = 0 Then
                        Tipo.GetMethod(VIni).Invoke(Nothing, Nothing)
                    Else
                        ' An empty PAR sends five arguments; otherwise PAR goes first, e.g. PAR
                        ' "X" gives {"X", window, dcfg, dcn, dsc, cmd}.
                        If VPar = "" Then
                            Tipo.GetMethod(VIni).Invoke(Nothing, {pc.VentanaInicio, Comun.dcfg, Comun.dcn, bdCOASVD.Utilidades.dsc, cmd})
                        Else
                            Tipo.GetMethod(VIni).Invoke(Nothing, {VPar, pc.VentanaInicio, Comun.dcfg, Comun.dcn, bdCOASVD.Utilidades.dsc, cmd})
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Always enabled, and CanExecuteChanged is never raised.
    ''' </summary>
    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return True
    End Function

End Class
