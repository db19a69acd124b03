' A WPF user control edits an incoming-register record, a RegistroEntrada, through tsUserControl
' overrides. The constructor stores the record, log and optional procedure ids, and these shape
' the registry key and the panel caption. Both differ between the new state and the editable
' state. Lookup lists are queried from the COASVDEntities context held in bd. After each save, the
' handler may upload pending attachments by FTP, stamp the preparation data, save again, open a
' procedure tab and then rebind the log grid.
Imports System.Windows
Imports bdCOASVD
Imports DevExpress.Data
Imports DevExpress.Mvvm.Native
Imports tsWPF
Imports tsWPF.Comun
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Grid

Partial Public Class ucRegistroEnt : Inherits tsWPF.tsUserControl
    Private _idRegistro As Integer?
    Private _idTramite As Integer?
    Dim ra As bdCOASVD.RegistroEntrada
    Dim bd As COASVDEntities
    Dim Ents As List(Of EntidadReducida)


    ''' <summary>
    ''' In the new state the key is "RegEnt.Nuevo", with the procedure id appended when there is
    ''' one, so procedure 7 gives "RegEnt.Nuevo.7". In any other state the DataContext must be a
    ''' RegistroEntrada or CType throws, and record 15 with log 3 gives "RegEnt.15 R.C.:3".
    ''' </summary>
    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            If Estado = EstadosAplicacion.campos_nuevo Then
                If _idTramite.HasValue Then
                    Return "RegEnt.Nuevo." + _idTramite.ToString
                Else
                    Return "RegEnt.Nuevo"
                End If
            Else
                If _idLog.HasValue Then
                    Return "RegEnt." & CType(DataContext, RegistroEntrada).idRegistroEntrada.ToString & " R.C.:" & _idLog.ToString

                Else
                    Return "RegEnt." & CType(DataContext, RegistroEntrada).idRegistroEntrada.ToString
                End If
            End If
        End Get

    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Registro Entrada"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "RegistroEntrada"
        End Get
    End Property

    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The ids are stored before InitializeComponent runs, so they are already set when the
    ''' overrides read them.
    ''' </summary>
    Public Sub New(ByVal idRegistro As Integer?, ByVal idLog As Integer?, Optional idTramite As Integer? = Nothing)

        _idRegistro = idRegistro
        _idLog = idLog
        _idTramite = idTramite
        InitializeComponent()

    End Sub

    Public Overrides Sub EstableceDataContextSecundarios(Optional ByVal Background As Boolean = False)
        ObtieneDatosAuxiliares(Background)
    End Sub

    ''' <summary>
    ''' Only entities flagged EsComunicante are included, sorted by RazonSocial and reduced by
    ''' ListadoEntidadesReducidas.
    ''' </summary>
    Private Function ObtieneEntidades() As List(Of EntidadReducida)
        Return EntidadReducida.ListadoEntidadesReducidas(From x In bd.Entidades Where x.EsComunicante Order By x.RazonSocial)
    End Function

    ''' <summary>
    ''' Active types are those with no FechaBaja. When an id is passed, that type is kept even if it
    ''' has been withdrawn, so a record that uses a retired type can still show it.
    ''' </summary>
    Private Function ObtieneTipos(ByVal idTipoRegistroEntrada As Integer?) As List(Of TiposRegistroEntrada)

        If idTipoRegistroEntrada.HasValue Then
            Return (From x In bd.TiposRegistroEntrada Where x.FechaBaja Is Nothing Or x.idTipoRegistroEntrada = idTipoRegistroEntrada Order By x.Descripcion).ToList
        Else
            Return (From x In bd.TiposRegistroEntrada Where x.FechaBaja Is Nothing Order By x.Descripcion).ToList
        End If
    End Function

    ''' <summary>
    ''' The caption and Tag use ra in the editable state but only _idTramite in the new state, so ra
    ''' is not read for a new record.
    ''' </summary>
    Public Overrides Sub EstableceTitulo()
        If Estado = EstadosAplicacion.campos_editable Then
            If _idLog.HasValue Then
                docpanel.Caption = "Reg. Entrada " & ra.idRegistroEntrada & " RC: " + _idLog.ToString
                docpanel.Tag = "Reg. Entrada RC." & ra.idRegistroEntrada & "RC: " + _idLog.ToString

            Else
                ' When NumeroRegistro yields an empty string, the internal idRegistroEntrada
                ' labels the panel instead.
                If ra.NumeroRegistro.NothingAVacio = "" Then
                    docpanel.Caption = "Reg. Entrada " & ra.idRegistroEntrada
                    docpanel.Tag = "Reg. Entrada RC." & ra.idRegistroEntrada
                Else
                    docpanel.Caption = "Reg. Entrada " & ra.NumeroRegistro
                    docpanel.Tag = "Reg. Entrada RC." & ra.NumeroRegistro
                End If

            End If

        Else
            If _idTramite.HasValue Then
                docpanel.Caption = "Reg. Entrada Nuevo (Tr.: " + _idTramite.ToString + ")"
                docpanel.Tag = "Reg. Entrada.Nuevo (Tr.: " + _idTramite.ToString + ")"
            Else
                docpanel.Caption = "Reg. Entrada Nuevo"
                docpanel.Tag = "Reg. Entrada.Nuevo"
            End If

        End If

    End Sub

    Public Overrides Sub Cargado()
        ' The confidential checkbox is only ever made visible here and is never hidden.
        If bdCOASVD.Utilidades.PermisoConfidenciales Then
            cbConfidencial.Visibility = Visibility.Visible
        End If
    End Sub

    Private Sub ucRegistroEnt_DespuesGuardar(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar

        ' The saved record's id is kept, so later lookups use the id that the save produced.
        _idRegistro = ra.idRegistroEntrada
        Try
            ' The prompt is offered only when the record has no FechaPreparacion and was not
            ' received through the single window.
            If ra.FechaPreparacion Is Nothing Then
                If Not ra.RecibidoPorVentanillaUnica Then
                    If DevExpress.Xpf.Core.DXMessageBox.Show("¿Desea guardar el documento para su Registro y envío a los destinatarios?", "Atención", MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                        If ra.archivosadjuntosre.Count > 0 Then
                            For Each aa In ra.archivosadjuntosre
                                If Not aa.FicheroOriginal_TMP Is Nothing Then
                                    ' For record 15 and file a.pdf, the path is
                                    ' "REGISTRO/ENTRADA/15/a.pdf". The value returned by the
                                    ' upload is stored as the attachment's SHA256, and only
                                    ' attachments holding FicheroOriginal_TMP are uploaded.
                                    Dim RutaSHA256 = "REGISTRO/ENTRADA/" + ra.idRegistroEntrada.ToString + "/" + aa.NombreArchivo
                                    aa.SHA256 = EnviaFicheroFTPRegES(bd, aa.FicheroOriginal_TMP, RutaSHA256)
                                End If
                            Next
                        End If

                        ' The preparation time comes from the server through AhoraSqlServer. Any
                        ' earlier error state is cleared, and the second SaveChanges persists
                        ' these fields together with the hashes.
                        ra.FechaPreparacion = AhoraSqlServer(bd)
                        ra.FechaError = Nothing
                        ra.ErrorEnRegistro = ""
                        ra.idUsuarioRegistro = Utilidades.idUsuario
                        bd.OtrosDatos = "TRAMITES"
                        bd.SaveChanges()

                    End If
                    ' This runs whether the user answered Yes or No, but still only inside the
                    ' not-prepared, not-single-window branch.
                    If ra.idTramite Is Nothing AndAlso ra.Tipo = 2 Then
                        FuncionesDinamicas.AbrirApEnPestaña(New ucTramiteCA(Nothing, ra.idRegistroEntrada, Nothing, Nothing), OtrosParametros)
                    End If
                End If
            End If
            ' The grid is rebound to the logs of this record for the REGISTROENTRADA application.
            gcLogs.ItemsSource = From x In bd.Logs Where x.id = ra.idRegistroEntrada And x.Aplicacion = "REGISTROENTRADA"


        Catch ex As Exception
            ' The splash screen is closed before the error box is shown. Finally closes it again
            ' on the success path.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error")

        Finally
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()
        End Try

    End Sub


End Class
