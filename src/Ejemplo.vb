' Writes a log message to the console, followed by where in the source it was called from.
Imports Bd.Negocio
Imports Bd.Negocio.Personal
Imports DevExpress.Internal.WinApi
Imports System.Runtime.CompilerServices
Imports System.Data.Entity.Core.Mapping
Public Class Ejemplo
    Public Sub MiMetodo()
        ' Passes only the message, so the compiler fills miembro, archivo and linea with MiMetodo,
        ' this source file's path and this call's line number.
        Log("Mensaje de log")
    End Sub
    Public Sub Log(ByVal mensaje As String,
           <CallerMemberName> Optional ByVal miembro As String = Nothing,
           <CallerFilePath> Optional ByVal archivo As String = Nothing,
           <CallerLineNumber> Optional ByVal linea As Integer = 0)

        Console.WriteLine(mensaje)
        Console.WriteLine($"Llamado desde: {miembro}")
        Console.WriteLine($"Archivo: {archivo}")
        Console.WriteLine($"Línea: {linea}")
    End Sub


End Class
