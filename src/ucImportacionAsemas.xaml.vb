' Imports one or more fixed-width text files of insurance holders and applies them to the
' database's members (colegiados) and companies (sociedades). On import, a fresh entity context is
' loaded and every currently insured member in SEVILLA is first marked as ended. Each valid file
' line then either reactivates or enrols the matching member or company, or records an error row.
' The results are shown in the grid, and the user saves them through the inherited save button.
' After a successful save the button is disabled until the next import.
Imports bdCOASVD
Imports System.Data.Entity
Imports tsWPF
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports tsl5.Extensiones
Imports DevExpress.Xpf.Bars
Imports tsl5
Imports System.Windows.Markup
Imports System.ComponentModel

Public Class ucImportacionAsemas
    Inherits tsUserControl

    ''' <summary>
    ''' Entity context shared by ObtienePermisos and the import; BtImportar_Click replaces it, so
    ''' unsaved changes from an earlier import are not carried into the next one.
    ''' </summary>
    Dim bd As COASVDEntities

#Region "Eventos generales"

    Public Overrides ReadOnly Property idRegistroAplicacionActual As String
        Get
            Return "importacionasemas"
        End Get
    End Property

    Public Overrides ReadOnly Property DescripcionRegistro As String
        Get
            Return "Datos Asemas"
        End Get
    End Property

    Public Overrides ReadOnly Property NombreTablaBase As String
        Get
            Return "ImportacionAsemas"
        End Get
    End Property

    Public Overrides Sub EstableceDataContextSecundarios(Optional Background As Boolean = False)

    End Sub
    Public Overrides Sub EstableceTitulo()
        docpanel.Caption = "Importación Datos Asemas"
    End Sub

    ''' <summary>
    ''' The save button stays visible but disabled until an import completes, and both date editors
    ''' start at today.
    ''' </summary>
    Public Overrides Sub Cargado()
        HabilitarRefresco = False

        teFechaAlta.EditValue = Today
        teFechaBaja.EditValue = Today
        ContenedorAplicacion.btGuardar.IsVisible = True
        ContenedorAplicacion.btGuardar.IsEnabled = False

    End Sub

    ''' <summary>
    ''' Always reports the navigation state, since this screen has no main record of its own.
    ''' </summary>
    Public Overrides Function EstableceDCPrincipal(Optional Background As Boolean = False, Optional FuerzaNuevo As Boolean = False, Optional Refrescar As Boolean = False) As Comun.EstadosAplicacion
        Return Comun.EstadosAplicacion.Navegacion
    End Function

    Public Overrides Function ObtieneBD() As Object
        bd = Utilidades.NuevoContextoCOASVD
        Return bd
    End Function

    ''' <summary>
    ''' Reads the bd field, so ObtieneBD must have filled it first; permissions come from the member
    ''' application's key, with deletion always turned off.
    ''' </summary>
    Public Overrides Function ObtienePermisos() As tsWPF.Permisos
        Dim P As tsWPF.Permisos = bdCOASVD.permisos.ObtienePermisos(bd, "AP.COLEGIADOS", Utilidades.idUsuario)
        P.Eliminar = False

        Return P
    End Function

#End Region

#Region "Eventos personalizados"


    ''' <summary>
    ''' Changes are made to tracked entities in place and are only written when the user saves.
    ''' </summary>
    Private Sub BtImportar_Click(sender As Object, e As Windows.RoutedEventArgs)
        bd = Utilidades.NuevoContextoCOASVD
        ' The new context is also handed to the inherited Contexto property, so the pending
        ' changes live in this context.
        Contexto = bd

        Dim fs As New Microsoft.Win32.OpenFileDialog
        fs.Multiselect = True
        If Not fs.ShowDialog Then Exit Sub

        Try
            ' First throws if no enumeration has code "CIAS.1"; the Catch below then shows the
            ' message, and saving stays disabled.
            Dim IdAsema = bd.Enumeraciones.First(Function(X) X.Codigo = "CIAS.1").idEnumeracion

            If Not DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Show(Of SplashScreenJalberen)(Windows.WindowStartupLocation.CenterScreen)
            DevExpress.Xpf.Core.DXSplashScreen.SetState("Leyendo datos del fichero ...")

            Dim FechaBaja = CDate(teFechaBaja.EditValue)
            Dim FechaAlta = CDate(teFechaAlta.EditValue)
            ' Both tables are loaded whole, so every NIF lookup below runs in memory.
            Dim LstSociedades = bd.Sociedades.ToList
            Dim LstColegiados = bd.Colegiados.ToList
            Dim LstDatos As New List(Of DatosImportacionAsema)

            ' This pass must run before the files are read: a member it ends who also appears in a
            ' file gets the same grid row reused, and the file pass clears FechaBajaSeguro again.
            Dim ColBaja = LstColegiados.Where(Function(X) X.idCiaSeguro = IdAsema AndAlso X.ProvinciaResidencia = "SEVILLA" AndAlso Not X.FechaBaja.HasValue AndAlso Not X.FechaSolicitudBaja.HasValue AndAlso Not X.FechaBajaSeguro.HasValue).ToList
            For Each C In ColBaja
                C.FechaBajaSeguro = FechaBaja
                Dim D = New DatosImportacionAsema
                With D
                    .id = C.idColegiado
                    .CIF = C.NIF
                    .RazonSocial = C.RazonSocial
                    .Tipo = "COLEGIADO"
                    .FechaBaja = FechaBaja
                    .FechaAlta = Nothing
                    .ModalidadSeguro = C.ModalidadSeguro
                    .MensajeError = ""
                End With
                LstDatos.Add(D)

                ' Each affected member or company gets one actualizacioneshp entry stamped with
                ' the current time.
                Dim Act As New actualizacioneshp
                With Act
                    .Aplicacion = "COLEGIADOS"
                    .idAplicacion = C.idColegiado
                    .FechaActualizacion = Now
                End With
                bd.actualizacioneshp.AddObject(Act)
            Next


            For Each NombreFichero In fs.FileNames
            Using sr = New System.IO.StreamReader(NombreFichero)

            Dim Linea As String
            Dim Cont As Integer
            Dim Cif As String

            Linea = sr.ReadLine()
            While Not Linea Is Nothing
                ' Lines of 82 characters or fewer cannot hold the insurance type, which starts at
                ' index 82. Blank ones are skipped, and others become ERROR rows.
                If Linea.Length > 82 Then
                    ' The first 10 characters hold the CIF/NIF; for a 90-character line the type
                    ' is characters 82 to 89, trimmed and passed through Acortar(4).
                    Cif = Linea.Substring(0, 10).Trim
                    Dim TipoSeguro = Linea.Substring(82).Trim.Acortar(4)
                    ' Only the "PLUS" type is treated as a company; every other value is treated
                    ' as a member.
                    If TipoSeguro = "PLUS" Then
                        Dim Soc = LstSociedades.FirstOrDefault(Function(X) X.NIF = Cif)
                        ' Reusing an existing row keeps one row per CIF, and the update entry
                        ' below is only added when the row is new, so repeated lines do not
                        ' duplicate it.
                        Dim Dat = LstDatos.FirstOrDefault(Function(X) X.CIF = Cif)
                        If Dat Is Nothing Then
                            Dat = New DatosImportacionAsema
                            Dat.MensajeError = ""
                            LstDatos.Add(Dat)
                            If Not Soc Is Nothing Then
                                Dim Act As New actualizacioneshp
                                With Act
                                    .Aplicacion = "SOCIEDADES"
                                    .idAplicacion = Soc.idSociedad
                                    .FechaActualizacion = Now
                                End With
                                bd.actualizacioneshp.AddObject(Act)
                            End If
                        End If
                        With Dat
                            .CIF = Cif
                            .Tipo = "SOCIEDAD"
                            .FechaBaja = Nothing
                            .FechaAlta = FechaAlta
                            .LineaDatos = Linea
                            .ModalidadSeguro = TipoSeguro

                        End With
                        ' A matched company starts its coverage on FechaAlta, has its end date
                        ' cleared and is assigned to the insurer found above.
                        If Not Soc Is Nothing Then
                            Soc.FechaInicioVigencia = FechaAlta
                            Soc.FechaFinVigencia = Nothing
                            Soc.idCiaSeguro = IdAsema
                            Dat.RazonSocial = Soc.RazonSocial
                            Dat.id = Soc.idSociedad
                        Else
                            Dat.RazonSocial = "* DESCONOCIDO *"
                            Dat.MensajeError = "SOCIEDAD NO ENCONTRADA"
                        End If
                    Else
                        Dim Col = LstColegiados.FirstOrDefault(Function(X) X.NIF = Cif)
                        If Col Is Nothing Then
                            ' Retries with leading zeros removed, e.g. "0012345" becomes "12345",
                            ' and the trimmed value is also used for the row lookup and the row's
                            ' CIF.
                            Cif = Cif.TrimStart("0"c)
                            Col = LstColegiados.FirstOrDefault(Function(X) X.NIF = Cif)
                        End If
                        Dim Dat = LstDatos.FirstOrDefault(Function(X) X.CIF = Cif)
                        If Dat Is Nothing Then
                            Dat = New DatosImportacionAsema
                            Dat.MensajeError = ""
                            LstDatos.Add(Dat)
                            If Not Col Is Nothing Then
                                Dim Act As New actualizacioneshp
                                With Act
                                    .Aplicacion = "COLEGIADOS"
                                    .idAplicacion = Col.idColegiado
                                    .FechaActualizacion = Now
                                End With
                                bd.actualizacioneshp.AddObject(Act)
                            End If
                        End If
                        With Dat
                            .CIF = Cif
                            .Tipo = "COLEGIADO"
                            .FechaBaja = Nothing
                            .FechaAlta = FechaAlta
                            .LineaDatos = Linea
                            .ModalidadSeguro = TipoSeguro

                        End With
                        If Not Col Is Nothing Then
                            ' Clearing FechaBajaSeguro undoes the end date set by the first pass
                            ' for members still present in the files.
                            Col.FechaBajaSeguro = Nothing
                            Col.FechaAltaSeguro = FechaAlta
                            Col.idCiaSeguro = IdAsema
                            Col.ModalidadSeguro = TipoSeguro
                            Dat.RazonSocial = Col.RazonSocial
                            Dat.id = Col.idColegiado
                        Else
                            Dat.RazonSocial = "* DESCONOCIDO *"
                            Dat.MensajeError = "COLEGIADO NO ENCONTRADO"
                        End If
                    End If


                    Cont += 1
                Else
                    ' Non-blank short lines are kept with their raw text so the user can see what
                    ' was rejected.
                    If Linea.Trim <> "" Then
                        Dim Dat = New DatosImportacionAsema
                        With Dat
                            .CIF = "* DESCONOCIDO *"
                            .RazonSocial = "DESCONOCIDO"
                            .Tipo = "ERROR"
                            .FechaBaja = Nothing
                            .FechaAlta = Nothing
                            .MensajeError = "LINEA NO VÁLIDA"
                            .LineaDatos = Linea


                        End With
                        LstDatos.Add(Dat)

                    End If
                End If
                Linea = sr.ReadLine()
            End While
            End Using
            Next


            ' Sorting by Tipo groups COLEGIADO, ERROR and SOCIEDAD rows, each ordered by name.
            gc.ItemsSource = LstDatos.OrderBy(Function(X) X.Tipo).ThenBy(Function(X) X.RazonSocial).ToList

            ' Saving is enabled only after every selected file has been read without an exception.
            ContenedorAplicacion.btGuardar.IsEnabled = True

            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()

        Catch ex As Exception
            ' The splash screen is closed before the message so it does not cover the error.
            If DevExpress.Xpf.Core.DXSplashScreen.IsActive Then DevExpress.Xpf.Core.DXSplashScreen.Close()

            DevExpress.Xpf.Core.DXMessageBox.Show("Error: " & ex.Message, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Disabling the button forces a new import before the next save.
    ''' </summary>
    Private Sub ucImportacionAsemas_DespuesGuardar(sender As Object, e As ItemClickEventArgs, OpcionGuardado As Integer) Handles Me.DespuesGuardar
        ContenedorAplicacion.btGuardar.IsEnabled = False
        DevExpress.Xpf.Core.DXMessageBox.Show("Datos Asemas guardados", "Información")

    End Sub

    ''' <summary>
    ''' Opens the record behind the current grid row in a new tab. Rows without an id show an error
    ''' message.
    ''' </summary>
    Private Sub ucImportacionAsemas_Enlazar(Celda As EditGridCellData, Defecto As Boolean) Handles Me.Enlazar
        Dim Dat = CType(gc.CurrentItem, DatosImportacionAsema)

        ' ERROR rows match no case, so nothing is opened for them.
        Select Case Dat.Tipo
            Case "COLEGIADO"
                If Dat.id.HasValue Then
                    FuncionesDinamicas.AbrirApEnPestaña(New ucColegiado(Dat.id.Value, Nothing), OtrosParametros)
                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show("Colegiado no encontrado", "Error")
                End If
            Case "SOCIEDAD"
                If Dat.id.HasValue Then
                    FuncionesDinamicas.AbrirApEnPestaña(New ucSociedad(Dat.id.Value, Nothing), OtrosParametros)

                Else
                    DevExpress.Xpf.Core.DXMessageBox.Show("Sociedad no encontrada", "Error")
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Only writes the number of modified entries to debug output; the save is never cancelled
    ''' here.
    ''' </summary>
    Private Sub ucImportacionAsemas_AntesGuardar(sender As Object, e As ItemClickEventArgs, ByRef Cancelar As Boolean, ByRef MensajesError As System.Collections.Hashtable, EliminacionManual As Integer) Handles MyBase.AntesGuardar

        Debug.WriteLine(bd.ObjectStateManager.GetObjectStateEntries(Data.EntityState.Modified).Count)

    End Sub
#End Region


End Class
