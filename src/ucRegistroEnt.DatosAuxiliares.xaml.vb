' Fills this control's combo boxes with entities, entry types for the current record's type id,
' corner positions and address types. In background mode the container is disabled while the two
' lookups run on worker threads, and it is re-enabled whatever the outcome.
Imports System.Data.Entity
Imports System.Data.Objects.SqlClient
Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.XtraPrinting.Native
Imports Microsoft.Win32
Imports ZipForge
Imports System.Data.Objects
Imports System.Windows.Documents
Imports bdCOASVD
Imports tsWPF
Imports DevExpress.Xpf.Spreadsheet
Imports InformesSOLDEREL
Imports BBDDServidor
Imports System.Security.Cryptography
Imports ProcesosServidor
Imports SolderelCrypt


Partial Public Class ucRegistroEnt
    Inherits tsWPF.tsUserControl

    Public Async Sub ObtieneDatosAuxiliares(Background As Boolean)
        Try
            Dim ltipos As New List(Of bdCOASVD.TiposRegistroEntrada)
            If Background Then
                IsEnabled = True
                ContenedorAplicacion.IsEnabled = False

                ' The two tasks are awaited in turn, not in parallel.
                Await Task.Run(Sub()
                                   Ents = ObtieneEntidades()
                               End Sub)
                Await Task.Run(Sub()
                                   ltipos = ObtieneTipos(ra.idTipoRegistroEntrada)
                               End Sub)
            Else
                Ents = ObtieneEntidades()
                ltipos = ObtieneTipos(ra.idTipoRegistroEntrada)
            End If


            ' After the awaits, execution is back on the calling context, so the controls are set
            ' there.
            cbEntidad.ItemsSource = Ents
            cbTipo.ItemsSource = ltipos

            cbPosicion.ItemsSource = tsl5.DescripcionValor.EnumADescripcionValor(GetType(Estados.Esquinas), Nothing)

            ' One sorted "TD" list is shared by both address-type combos.
            Dim lTiposDomicilio = bd.Enumeraciones.Where(Function(t) t.GruposEnumeraciones.Grupo = "TD").OrderBy(Function(x) x.Descripcion).ToList()
            cbTipoDomicilio.ItemsSource = lTiposDomicilio
            cbTipoDomicilioF.ItemsSource = lTiposDomicilio

        Catch ex As Exception
            ' Because this is an Async Sub, a rethrown error goes to the synchronization context,
            ' not to the caller.
            Throw
        Finally
            ' This also runs in the non-background path, where the container was never disabled.
            ContenedorAplicacion.IsEnabled = True
        End Try

    End Sub

End Class
