' Opens the department screen for the current user. When the user has no departments it shows a
' warning and stops, when there is one it opens that department directly, and otherwise it opens
' the department list.
Imports tsl5.bd
Imports VelreRex.Comun
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports bdCOASVD
Imports System.Reflection.MethodInfo

Public Class ListadosYProcesos

    Public Shared Sub AbreDepartamento()
        If bdCOASVD.Utilidades.idDepartamentos.Count = 0 Then
            DXMessageBox.Show("El usuario no pertenece a ningún departamento.", "Atención")
            Return
        End If
        If bdCOASVD.Utilidades.idDepartamentos.Count = 1 Then
            FuncionesDinamicas.AbrirApEnPestaña(New ucDepartamento(bdCOASVD.Utilidades.idDepartamentos.First), "")
        Else
            FuncionesDinamicas.AbrirApEnPestaña(New ucDepartamentos(True), "")
        End If
    End Sub

End Class
