' Keeps the entry-register record held in ra consistent with lookups from the bd context whenever
' a bound field on the form changes. One CampoActualizado handler branches on the lowercased field
' name of the layout item that raised the change. Choosing a communicator or a member clears the
' other and copies that party's contact data. Choosing a register type fills empty fields from
' that type and, while editing, reselects rows in the gcDestinatarios and gcDepDestinatarios
' grids. Changing Tipo preselects departments and locks or unlocks both grids, and any exception
' is caught and shown in a message box.
Imports tsl5.Extensiones
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Spreadsheet
Imports DevExpress.Xpo.DB
Imports DevExpress.Pdf.Native.PdfDocumentStructure
Imports System.Data.Entity
Imports System.Data.Objects
Imports System.Xml.Serialization
Imports System.Windows.Forms
Imports DevExpress.XtraScheduler
Imports System.Windows.Markup
Imports System.Windows
Imports System.Windows.Documents
Imports DevExpress.Office.Model
Imports DevExpress.XtraReports.Expressions.Functions
Imports DevExpress.XtraPrinting.Native.WebClientUIControl
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.XtraReports.Design.ScriptRichTextEditor
Imports System.Security.Permissions
Imports DevExpress.XtraReports.UI
Imports DevExpress.Spreadsheet.Charts
Imports tsl5
Imports System.Data.Objects.SqlClient

Partial Public Class ucRegistroEnt
    Inherits tsUserControl
#Region "Variables"


#End Region
#Region "Eventos Comunes"
#End Region
#Region "Eventos Propios"

    ''' <summary>
    ''' Runs after a bound value has been transferred, so the ra properties already hold the new
    ''' value when each case reads them.
    ''' </summary>
    Private Sub ucRegistroEnt_CampoActualizado(ByVal sender As Object, ByVal e As System.Windows.Data.DataTransferEventArgs) Handles Me.CampoActualizado
        Try
            ' sender is late bound, and its parent must be a tsLayoutItem; otherwise the
            ' conversion throws and the Catch block reports it.
            Dim campo As tsLayoutItem = sender.parent
            ' Names are compared in lower case, so "idComunicante" and "IDCOMUNICANTE" reach the
            ' same case, and a field with no matching case is ignored.
            Select Case campo.PropiedadesTS.NombreCampo.ToLower
                Case "idcomunicante"
                    ' Communicator and member exclude each other: picking a communicator clears
                    ' the member id and its navigation property. Clearing the field to Nothing
                    ' changes nothing.
                    If Me.ra.idComunicante IsNot Nothing Then
                        Me.ra.idColegiado = Nothing
                        Me.ra.Colegiados = Nothing
                        Dim comunicante As Entidades = (From x As Entidades In Me.bd.Entidades Where x.idEntidad = Me.ra.idComunicante).FirstOrDefault
                        ' Both assignments after the colon belong to the single-line If, so phone
                        ' and email are copied only when the entity exists, and they overwrite
                        ' whatever was typed before.
                        If Not comunicante Is Nothing Then Me.ra.Telefono = comunicante.Telefono1 : Me.ra.EmailAcuseRecibo = comunicante.Email

                    End If
                Case "idcolegiado"
                    If Me.ra.idColegiado IsNot Nothing Then
                        ' Mirrors the communicator case: the member's phone and email replace the
                        ' current ones, then the communicator id and its Entidades navigation are
                        ' cleared.
                        Dim colegiado As Colegiados = (From x As Colegiados In Me.bd.Colegiados Where x.idColegiado = Me.ra.idColegiado).FirstOrDefault
                        Me.ra.Telefono = colegiado.Telefono1 : Me.ra.EmailAcuseRecibo = colegiado.Email
                        Me.ra.idComunicante = Nothing
                        Me.ra.Entidades = Nothing
                    End If
                ' The register type acts as a template. First throws when no type matches the id,
                ' and each value below is copied only into ra fields that are still empty by
                ' NothingAVacio, so data already entered is kept.
                Case "idtiporegistroentrada"
                    'cambiamos el tipo de registro de entrada y asignamos datos asociados al mismo
                    Dim trea As TiposRegistroEntrada = (From x As TiposRegistroEntrada In Me.bd.TiposRegistroEntrada Where x.idTipoRegistroEntrada = Me.ra.idTipoRegistroEntrada).First
                    ' The member id is filled even when a communicator is already set, and it
                    ' stays Nothing when the template has none.
                    If Me.ra.idColegiado Is Nothing Then Me.ra.idColegiado = trea.idColegiado
                    If Me.ra.Ubicacion.NothingAVacio = "" Then Me.ra.Ubicacion = trea.Ubicacion
                    If Me.ra.Telefono.NothingAVacio = "" Then Me.ra.Telefono = trea.Telefono
                    If Me.ra.EmailAcuseRecibo.NothingAVacio = "" Then Me.ra.EmailAcuseRecibo = trea.Email
                    If Me.ra.Expone.NothingAVacio = "" Then Me.ra.Expone = trea.Expone
                    If Me.ra.Solicita.NothingAVacio = "" Then Me.ra.Solicita = trea.Solicita

                    ' The communicator is copied only when the record has none and the template
                    ' has one. Its Entidades row is loaded with First so the navigation property
                    ' matches the new id, and a template id with no Entidades row throws.
                    If Me.ra.idComunicante Is Nothing And trea.idComunicante IsNot Nothing Then
                        Me.ra.idComunicante = trea.idComunicante
                        Dim eeta As Entidades = (From x As Entidades In Me.bd.Entidades Where x.idEntidad = trea.idComunicante).First
                        Me.ra.Entidades = eeta
                    End If
                    If Me.ra.Contenido.NothingAVacio = "" Then Me.ra.Contenido = trea.Contenido
                    ' The recipient grids are resynchronised only in Editar state; in other states
                    ' the template fills the text fields but leaves the selection alone.
                    If Me.Estado = Comun.EstadosAplicacion.Editar Then
                        Dim listaDestinatarios As List(Of DestinatarioRegEnt) = DirectCast(Me.gcDestinatarios.ItemsSource, List(Of DestinatarioRegEnt))
                        ' i is the position in the ItemsSource list and is turned into a grid row
                        ' handle on each pass, because a handle need not equal the list index once
                        ' the grid is sorted or filtered.
                        Dim i As Integer = 0
                        If listaDestinatarios IsNot Nothing Then
                            For Each dest As DestinatarioRegEnt In listaDestinatarios
                                Dim handle As Integer = Me.gcDestinatarios.GetRowHandleByListIndex(i)
                                ' The selection ends up mirroring the template and drops earlier
                                ' manual choices. Example: if the template lists persons 4 and 9
                                ' and the list holds 2, 4 and 9, the rows for 4 and 9 are selected
                                ' and 2 is unselected.
                                If trea.DestinatariosTipoRegEnt.Any(Function(y) y.idComunicante = dest.idPersona) Then
                                    Me.gcDestinatarios.SelectItem(handle)
                                    Dim dtipo As DestinatariosTipoRegEnt = trea.DestinatariosTipoRegEnt.First(Function(y) y.idComunicante = dest.idPersona)
                                    Dim dst As DestinatarioRegEnt = Me.gcDestinatarios.GetRow(handle)
                                    Dim pers As Personas = (From x In bd.Personas Where x.idPersona = dest.idPersona).First
                                    If dtipo.EnviarACorreoDirecto Then
                                        ' In direct mode the direct address replaces the row's
                                        ' email only when it is non-empty; otherwise the row keeps
                                        ' its previous address but is still flagged for direct
                                        ' sending.
                                        If pers.CorreoElectronicoDirecto.NothingAVacio <> "" Then dst.CorreoElectronico = pers.CorreoElectronicoDirecto.NothingAVacio
                                        dst.EnviarACorreoDirecto = True
                                    Else
                                        dst.CorreoElectronico = pers.CorreoElectronico
                                        dst.EnviarACorreoDirecto = False
                                    End If
                                Else
                                    Me.gcDestinatarios.UnselectItem(handle)
                                End If

                                i += 1
                            Next
                        End If
                        ' Same pass for departments: it matches
                        ' DestinatariosTipoRegEnt.idDepartamento with Equals and takes the address
                        ' from Departamentos.email.
                        Dim listaDepDestinatarios As List(Of DepDestinatarioRegEnt) = DirectCast(Me.gcDepDestinatarios.ItemsSource, List(Of DepDestinatarioRegEnt))
                        i = 0
                        If listaDepDestinatarios IsNot Nothing Then
                            For Each ddest As DepDestinatarioRegEnt In listaDepDestinatarios
                                Dim handle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(i)
                                If trea.DestinatariosTipoRegEnt.Any(Function(y) y.idDepartamento.Equals(ddest.idDepartamento)) Then
                                    Me.gcDepDestinatarios.SelectItem(handle)
                                    Dim dtipo As DestinatariosTipoRegEnt = trea.DestinatariosTipoRegEnt.First(Function(y) y.idDepartamento.Equals(ddest.idDepartamento))
                                    Dim dpt As DepDestinatarioRegEnt = Me.gcDepDestinatarios.GetRow(handle)

                                    Dim dpto As Departamentos = (From x In bd.Departamentos Where x.idDepartamento = ddest.idDepartamento).First
                                    If dtipo.EnviarACorreoDirecto Then
                                        ' As with persons, an empty department email leaves the
                                        ' row's address untouched when direct sending is
                                        ' requested.
                                        If dpto.email.NothingAVacio <> "" Then dpt.CorreoElectronico = dpto.email
                                        dpt.EnviarACorreoDirecto = True
                                    Else
                                        dpt.CorreoElectronico = dpto.email
                                        dpt.EnviarACorreoDirecto = False
                                    End If
                                Else
                                    Me.gcDepDestinatarios.UnselectItem(handle)
                                End If

                                i += 1
                            Next
                        End If


                    End If

                ' Tipo is cast to RegistroEntrada.TipoRegistroEntradaEnum, and values other than
                ' the three handled leave both grids as they are.
                Case "tipo"
                    'configuramos los controles en función del tipo de registro de entrada
                    Select Case CType(Me.ra.Tipo, RegistroEntrada.TipoRegistroEntradaEnum)
                        Case RegistroEntrada.TipoRegistroEntradaEnum.Entrada
                            ' Entrada unlocks both grids without changing their selection.
                            Me.EstableceSoloLectura(Me.gcDepDestinatarios, False)
                            Me.EstableceSoloLectura(Me.gcDestinatarios, False)
                        Case RegistroEntrada.TipoRegistroEntradaEnum.Salida
                            'registro de salida preseleccionamos el departamento de visado
                            Dim listaDepDestinatarios As List(Of DepDestinatarioRegEnt) = DirectCast(Me.gcDepDestinatarios.ItemsSource, List(Of DepDestinatarioRegEnt))
                            ' Here ItemsSource must be a List(Of DepDestinatarioRegEnt); otherwise
                            ' the cast or the loop throws and the Catch block reports it. Every
                            ' row is unselected first.
                            Dim i As Integer = 0
                            For Each ddest As DepDestinatarioRegEnt In listaDepDestinatarios
                                Dim handle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(i)
                                Me.gcDepDestinatarios.UnselectItem(handle)


                                i += 1
                            Next
                            ' The sending department is found by its Codigo "VISADO", and First
                            ' throws if no department has that code.
                            Dim idDepDestinatarioEnvia As Integer = (From x As Departamentos In Me.bd.Departamentos Where x.Codigo = "VISADO").First.idDepartamento
                            i = 0
                            For Each ddep As DepDestinatarioRegEnt In listaDepDestinatarios
                                Dim handle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(i)
                                ' Only the row whose id equals that department is selected, with
                                ' its email taken from Departamentos and direct sending off. Every
                                ' other row ends up unselected.
                                If ddep.idDepartamento = idDepDestinatarioEnvia Then
                                    Me.gcDepDestinatarios.SelectItem(handle)
                                    Dim dpt As DepDestinatarioRegEnt = Me.gcDepDestinatarios.GetRow(handle)
                                    Dim dpto As Departamentos = (From x In bd.Departamentos Where x.idDepartamento = ddep.idDepartamento).First
                                    dpt.CorreoElectronico = dpto.email
                                    dpt.EnviarACorreoDirecto = False
                                Else
                                    Me.gcDepDestinatarios.UnselectItem(handle)
                                End If
                                i += 1
                            Next


                            ' Both grids become read-only so the preset recipients cannot be
                            ' changed; the person grid keeps whatever selection it had.
                            Me.EstableceSoloLectura(Me.gcDepDestinatarios, True)
                            Me.EstableceSoloLectura(Me.gcDestinatarios, True)

                        ' Follows the same clear-then-select pattern as Salida, but selects two
                        ' departments.
                        Case RegistroEntrada.TipoRegistroEntradaEnum.MixtoInterno
                            'registro a varios departamentos
                            Dim listaDepDestinatarios As List(Of DepDestinatarioRegEnt) = DirectCast(Me.gcDepDestinatarios.ItemsSource, List(Of DepDestinatarioRegEnt))
                            Dim i As Integer = 0
                            For Each ddest As DepDestinatarioRegEnt In listaDepDestinatarios
                                Dim handle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(i)
                                Me.gcDepDestinatarios.UnselectItem(handle)


                                i += 1
                            Next
                            Dim idDepDestinatarioEnvia As Integer = (From x As Departamentos In Me.bd.Departamentos Where x.Codigo = "GERENCIA").First.idDepartamento
                            ' Both codes must exist in Departamentos or First throws. Example:
                            ' with rows GERENCIA, VISADO and AS.JUR, the first and third are
                            ' selected and VISADO is unselected.
                            Dim idDepDestinatarioRecibe As Integer = (From x As Departamentos In Me.bd.Departamentos Where x.Codigo = "AS.JUR").First.idDepartamento
                            i = 0
                            For Each ddep As DepDestinatarioRegEnt In listaDepDestinatarios
                                Dim handle As Integer = Me.gcDepDestinatarios.GetRowHandleByListIndex(i)
                                If ddep.idDepartamento = idDepDestinatarioRecibe OrElse ddep.idDepartamento = idDepDestinatarioEnvia Then
                                    Me.gcDepDestinatarios.SelectItem(handle)
                                    Dim dpt As DepDestinatarioRegEnt = Me.gcDepDestinatarios.GetRow(handle)
                                    Dim dpto As Departamentos = (From x In bd.Departamentos Where x.idDepartamento = ddep.idDepartamento).First
                                    dpt.CorreoElectronico = dpto.email
                                    dpt.EnviarACorreoDirecto = False
                                Else
                                    Me.gcDepDestinatarios.UnselectItem(handle)
                                End If
                                i += 1
                            Next
                            ' Locks both grids, as Salida does.
                            Me.EstableceSoloLectura(Me.gcDepDestinatarios, True)
                            Me.EstableceSoloLectura(Me.gcDestinatarios, True)

                    End Select

            End Select
        Catch ex As Exception
            ' Exceptions are not rethrown, so any values assigned to ra before the failure stay in
            ' place.
            DevExpress.Xpf.Core.DXMessageBox.Show(ex.Message, "Error apcl_CampoActualizado")
        End Try
    End Sub

#End Region
#Region "Metodos"

#End Region
End Class
