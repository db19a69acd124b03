' Working replacement of tsWPF's document editor and docx helpers, written from their callers in
' VelreRex: dxwEditor edits a rich-text document given as a stream and hands the saved document to
' the caller's save function; Utilidades.Docx.UneDocx joins several documents into one.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.XtraRichEdit

Namespace tsWPF

    ''' <summary>
    ''' Edits the document Documento (read in FormatoCarga; a new one when Nothing). Guardar gets
    ''' the document written in FormatoGuardado; Prepara gets the editor before it is shown (mail
    ''' merge data). With SoloLectura the document can only be read.
    ''' </summary>
    Public Class dxwEditor
        Inherits DXWindow

        Public ReadOnly Editor As New RichEditControl
        Private ReadOnly _FormatoGuardado As DocumentFormat
        Private ReadOnly _Guardar As Action(Of MemoryStream)

        Public Sub New(Documento As Stream, FormatoCarga As DocumentFormat, FormatoGuardado As DocumentFormat,
                       Optional Guardar As Action(Of MemoryStream) = Nothing, Optional Prepara As Action(Of RichEditControl) = Nothing, Optional SoloLectura As Boolean = False)
            _FormatoGuardado = FormatoGuardado
            _Guardar = Guardar
            Title = "Editor de documentos"
            Width = 1000
            Height = 750
            WindowStartupLocation = WindowStartupLocation.CenterScreen
            If Documento IsNot Nothing Then
                If Documento.CanSeek Then Documento.Seek(0, SeekOrigin.Begin)
                Editor.LoadDocument(Documento, FormatoCarga)
            End If
            Editor.ReadOnly = SoloLectura
            If Prepara IsNot Nothing Then Prepara(Editor)
            Dim Panel As New DockPanel
            If Guardar IsNot Nothing AndAlso Not SoloLectura Then
                Dim btGuardar As New Button With {.Content = "Guardar", .HorizontalAlignment = HorizontalAlignment.Left, .Margin = New Thickness(4), .MinWidth = 80}
                AddHandler btGuardar.Click, Sub(s, e) GuardaDocumento()
                DockPanel.SetDock(btGuardar, Dock.Top)
                Panel.Children.Add(btGuardar)
            End If
            Panel.Children.Add(Editor)
            Content = Panel
            AddHandler Closing, Sub(s, e)
                                    If _Guardar Is Nothing OrElse SoloLectura OrElse Not Editor.Modified Then Exit Sub
                                    Select Case DXMessageBox.Show("¿Desea guardar los cambios del documento?", Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                                        Case MessageBoxResult.Cancel : e.Cancel = True
                                        Case MessageBoxResult.Yes : GuardaDocumento()
                                    End Select
                                End Sub
        End Sub

        ''' <summary>Writes the document in the save format and hands it to the save function.</summary>
        Public Sub GuardaDocumento()
            Dim ms As New MemoryStream
            Editor.SaveDocument(ms, _FormatoGuardado)
            ms.Seek(0, SeekOrigin.Begin)
            _Guardar(ms)
            Editor.Modified = False
        End Sub
    End Class

End Namespace

Namespace tsWPF.Utilidades

    Public Class Docx
        ''' <summary>How each joined part starts: on a new page, or right after the previous one.</summary>
        Public Enum ModoUnion
            Pagina
            Continuo
        End Enum

        ''' <summary>The document Principal followed by each of Partes (all in Formato), in order.</summary>
        Public Shared Function UneDocx(Principal As Byte(), Partes As List(Of Byte()), Formato As DocumentFormat, Modo As ModoUnion) As MemoryStream
            Using Servidor As New RichEditDocumentServer
                Servidor.LoadDocument(New MemoryStream(Principal), Formato)
                For Each Parte In Partes
                    If Modo = ModoUnion.Pagina Then Servidor.Document.AppendSection()
                    Servidor.Document.AppendDocumentContent(New MemoryStream(Parte), Formato)
                Next
                Dim ms As New MemoryStream
                Servidor.SaveDocument(ms, Formato)
                ms.Seek(0, SeekOrigin.Begin)
                Return ms
            End Using
        End Function
    End Class

End Namespace
