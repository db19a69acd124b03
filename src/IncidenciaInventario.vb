''' <summary>
''' Holds one reported issue as a line number, a column and an issue text.
''' </summary>
Class IncidenciaInventario
    Public Property Linea As Integer
    Public Property Columna As String
    Public Property Incidencia As String
End Class
