''' <summary>
''' Declares a public class with no members, fields or behaviour.
''' </summary>
Public Class ProcesosYListados


End Class
