''' <summary>
''' Holds one imported record: CIF, business name, type, insurance modality, optional start and end
''' dates, the raw source line and any error message.
''' </summary>
Class DatosImportacionAsema
    Public Property id As Integer?
    Public Property CIF As String
    Public Property RazonSocial As String
    Public Property Tipo As String
    Public Property ModalidadSeguro As String
    Public Property FechaAlta As Date?
    Public Property FechaBaja As Date?
    Public Property MensajeError As String
    Public Property LineaDatos As String

End Class
