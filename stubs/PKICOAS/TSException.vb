' Working replacement of PKICOAS's TSException (the association's coded exception), written from its callers in VelreRex.
' A TSException carries a dotted code ("ERROR_SIMPLE.CODIGOPOSTAL_INCORRECTO"); Es tells whether an exception,
' or any exception it wraps, is a TSException whose code matches a pattern ("ERROR_SIMPLE.*").
Imports System.Text.RegularExpressions

Namespace PKICOAS
    Public Class TSException
        Inherits Exception

        Public Enum ModoBusquedaEnum
            ''' <summary>"*" is any run of characters and "?" any one character; the rest is literal.</summary>
            PATRON
            ''' <summary>A regular expression that must match the whole code.</summary>
            Expresion
        End Enum

        Public ReadOnly Property Codigo As String
        Public ReadOnly Property Datos As Object

        Public Sub New(Mensaje As String, Codigo As String, Optional Datos As Object = Nothing)
            MyBase.New(Mensaje)
            Me.Codigo = Codigo
            Me.Datos = Datos
        End Sub

        Public Sub New(Mensaje As String, Interna As Exception, Codigo As String, Optional Datos As Object = Nothing)
            MyBase.New(Mensaje, Interna)
            Me.Codigo = Codigo
            Me.Datos = Datos
        End Sub

        ''' <summary>Whether this exception's code matches Patron (case is ignored).</summary>
        Public Function Coincide(Patron As String, Optional Modo As ModoBusquedaEnum = ModoBusquedaEnum.PATRON) As Boolean
            If Codigo Is Nothing OrElse Patron Is Nothing Then Return False
            Dim expresion As String = Patron
            If Modo = ModoBusquedaEnum.PATRON Then expresion = Regex.Escape(Patron).Replace("\*", ".*").Replace("\?", ".")
            Return Regex.IsMatch(Codigo, "^(?:" & expresion & ")$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        ''' <summary>
        ''' True when ex or one of its inner exceptions is a TSException whose code matches Patron, so a coded
        ''' error still counts after a caller wraps it in New Exception(ex.Message, ex).
        ''' </summary>
        Public Shared Function Es(ex As Exception, Patron As String, Optional Modo As ModoBusquedaEnum = ModoBusquedaEnum.PATRON) As Boolean
            Dim e As Exception = ex
            Do While e IsNot Nothing
                Dim t = TryCast(e, TSException)
                If t IsNot Nothing AndAlso t.Coincide(Patron, Modo) Then Return True
                e = e.InnerException
            Loop
            Return False
        End Function
    End Class
End Namespace
