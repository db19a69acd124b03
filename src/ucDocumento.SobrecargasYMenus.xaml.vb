' Supplies the document editor's record identity, base table name, lookup lists and panel caption,
' and adds two context-menu actions when Cargado runs. The notes grid gets a resend action and the
' status history grid gets a force-next-action action. Both handlers write through the shared bd
' context and save at once. Forcing sets a history row's FechaSigAccion to now. Resending either
' does the same on the latest PARTEC history row or queues a FORENVNOT row in acciones.
Imports DevExpress.Mvvm.Native
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports bdCOASVD
Imports tsl5.Extensiones
Imports System.Data.Objects.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports tsWPF

Partial Public Class ucDocumento
    Inherits tsUserControl
#Region "Propiedades"
    ''' <summary>
    ''' A new record maps to the fixed key "Documento.Nuevo"; any other maps to its id, so document
    ''' 42 gives "Documento.42".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
                Return "Documento.Nuevo"
            Else
                Return "Documento." + ra.idDocumento.ToString
            End If
        End Get
    End Property

#End Region
    Dim btEnviar As New BarButtonItem

#Region "Sobrecargas"
    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Documento"
        End Get
    End Property
    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "Documentos"
        End Get
    End Property
    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)
        ' Fases takes every row of fasescostesvisado, while document types are ordered by work
        ' group description and then by Orden within each group.
        Fases = bd.fasescostesvisado.ToList
        Dim xxx = bd.TiposDocumentos.OrderBy(Function(x) x.GruposTrabajo.Descripcion).ThenBy(Function(x) x.Orden)
        beTipoDocumento.ItemsSource = xxx.ToList
    End Sub
    ''' <summary>
    ''' The caption prefers the expediente number plus the document name, then NRL, and finally the
    ''' bare id. Each step is used only when the one before is empty.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = tsWPF.Comun.EstadosAplicacion.Nuevo Then
            docpanel.Caption = "Documento. Nuevo"
        Else
            If ra.NumeroExpedienteDocumento.NothingAVacio <> "" Then
                docpanel.Caption = "Doc. " & ra.NumeroExpedienteDocumento.ToString & " " & ra.Documento
            Else
                If ra.NRL.NothingAVacio <> "" Then
                    docpanel.Caption = "Doc. " & ra.NRL
                Else
                    docpanel.Caption = "Doc. " & ra.idDocumento.ToString
                End If
            End If
        End If
    End Sub
    Public Sub New(Optional ByVal idTrabajo As System.Nullable(Of Integer) = Nothing, Optional ByVal idDocumento As System.Nullable(Of Integer) = Nothing)
        InitializeComponent()
        ' Both ids are optional, so the control can be built with neither for a new document.
        _idDocumento = idDocumento
        idTr = idTrabajo
        FuerzaMensajesBloqueos = True
    End Sub

#End Region

    Private _Cargado As Boolean = False

    ''' <summary>
    ''' Each call appends one new item to each grid's existing context menu.
    ''' </summary>
    Public Overrides Sub Cargado()
        _Cargado = True
        Dim menuItem As New MenuItem
        menuItem.Header = "Enviar Nota al/los colegiado(s) por email"
        AddHandler menuItem.Click, AddressOf ReenviarNota
        gcNotasVisado.ContextMenu.Items.Add(menuItem)

        Dim menuItem2 As New MenuItem
        menuItem2.Header = "Forzar Ejecución siguiente acción"
        AddHandler menuItem2.Click, AddressOf ForzarSiguienteAccion
        gcHistoricoEstados.ContextMenu.Items.Add(menuItem2)
    End Sub

    Private Sub ForzarSiguienteAccion(sender As Object, e As RoutedEventArgs)
        Try
            ' With no current row nothing happens and no message is shown.
            Dim eh As historicosestados = CType(gcHistoricoEstados.CurrentItem, historicosestados)
            If eh IsNot Nothing Then
                If eh.idAccionSiguiente.HasValue Then
                    ' A row whose action already has FechaEjAccion is refused, so an executed
                    ' action is never rescheduled.
                    If eh.FechaEjAccion.HasValue Then
                        DXMessageBox.Show("La acción ya se ha ejecutado, por lo que no se puede volver a ejecutar", "Atención")
                    Else
                        eh.FechaSigAccion = Now
                        bd.SaveChanges()
                    End If
                Else
                    DXMessageBox.Show("El estado seleccionado no tiene una acción siguiente", "Atención")
                End If
            End If
        Catch ex As Exception
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

    Private Sub ReenviarNota(sender As Object, e As RoutedEventArgs)
        Try
            Dim eh As notasvisado = CType(gcNotasVisado.SelectedItem, notasvisado)
            If eh IsNot Nothing Then

                ' Type 0 notes with no linked communication email are resent by rescheduling the
                ' newest history entry. An empty history makes First throw, which ends in the
                ' Catch.
                If eh.Tipo = 0 AndAlso Not eh.idCorreoComunicacion.HasValue Then
                    Dim xxx = ra.historicosestados.OrderByDescending(Function(X) X.FechaHora).First
                    ' Both the document's current state and the newest history entry must be
                    ' PARTEC; a mismatch only shows a message.
                    If ra.estadoscolegio.Codigo = "PARTEC" AndAlso xxx.estadoscolegio.Codigo = "PARTEC" Then
                        xxx.FechaSigAccion = Now
                        bd.SaveChanges()
                        DXMessageBox.Show("En breve le llegará la nota por correo electrónico a el(los) destinatarios.", "Reenvío de nota")
                    Else
                        DXMessageBox.Show("No se puede enviar esta nota si el estado del documento no es 'PARALIZADO POR NOTA TECNICA'")
                    End If
                Else
                    ' Any other note queues a FORENVNOT action scheduled for now, with the note id
                    ' as its only parameter.
                    Dim x As New acciones()
                    With x
                        .Accion = "FORENVNOT"
                        .Parametros = eh.idNota.ToString
                        .FechaHoraProgramado = Now
                    End With
                    bd.acciones.AddObject(x)
                    bd.SaveChanges()
                    DXMessageBox.Show("En breve le llegará la nota por correo electrónico a el(los) destinatarios.", "Reenvío de nota")
                End If

            End If
        Catch ex As Exception
            ' The splash screen is closed first so the error box is not left behind it.
            If DXSplashScreen.IsActive Then DXSplashScreen.Close()
            ErrorNoControladoAp(Me, ex)
            DXMessageBox.Show(ex.Message, "Error")
        End Try
    End Sub

End Class
