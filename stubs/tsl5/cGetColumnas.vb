' Working replacement of tsl5's cGetColumnas (column lists that XAML grids take as ColumnsSource),
' written from its callers in VelreRex.
Namespace tsl5

    ''' <summary>A grid column to generate: the field it shows and its header.</summary>
    Public Class ColumnaGrid
        Public Property FieldName As String
        Public Property Header As String
    End Class

    Public NotInheritable Class cGetColumnas
        Private Sub New()
        End Sub

        ''' <summary>Columns of a grid of DocumentosExtendidos rows.</summary>
        Public Shared ReadOnly Property gcDocumentosExtendidos As List(Of ColumnaGrid)
            Get
                Return New List(Of ColumnaGrid) From {
                    New ColumnaGrid With {.FieldName = "NumeroExpedienteDocumento", .Header = "Expediente"},
                    New ColumnaGrid With {.FieldName = "NRL", .Header = "NRL"}}
            End Get
        End Property
    End Class

End Namespace
