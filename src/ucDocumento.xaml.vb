Imports DevExpress.Xpf.Bars
Imports System.Windows.Threading
Imports tsWPF
Imports bdCOASVD.ClasesPersonalizadas
Imports System.Linq.Dynamic
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Docking
Imports System.Data.Objects.SqlClient
Imports VelreRex.cDocumentacion
Imports System.ComponentModel.DataAnnotations
Imports PKICOAS
Imports ComunSolderel
Imports bdCOASVD.cSellado
Imports System.Security.Cryptography.X509Certificates
Imports Org.BouncyCastle.Security
Imports Org.BouncyCastle.Pkcs
Imports DevExpress.Xpf.Grid
Imports bdCOASVD.cEnumeraciones
Imports InformesSOLDEREL
Imports bdCOASVD.TramitacionLicencias
Imports DevExpress.Xpf.RichEdit.Model
Imports BBDDServidor
Imports bdCOASVD.Interesados
Imports SelladoPdf
Imports ProcesosServidor
Imports TSpdf.commons
Imports System.Data.SqlClient
Imports TSpdf.forms
Imports SelladoInforme
Imports sc = System.Windows.Controls
Imports bdCOASVD


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class ucDocumento
    Inherits tsUserControl

    '''<summary>
    '''Control contenido.
    '''</summary>
    Friend WithEvents contenido As Global.System.Windows.Controls.Grid

    '''<summary>
    '''Control LayoutControl1.
    '''</summary>
    Friend WithEvents LayoutControl1 As Global.DevExpress.Xpf.LayoutControl.LayoutControl

    '''<summary>
    '''Control lgDatosIdentificativos.
    '''</summary>
    Friend WithEvents lgDatosIdentificativos As Global.DevExpress.Xpf.Core.DXTabItem

    '''<summary>
    '''Control cbTipoDocumentoSOLDEREL.
    '''</summary>
    Friend WithEvents cbTipoDocumentoSOLDEREL As Global.DevExpress.Xpf.Editors.ComboBoxEdit

    '''<summary>
    '''Control teNRL.
    '''</summary>
    Friend WithEvents teNRL As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control teEstadoSOLDEREL.
    '''</summary>
    Friend WithEvents teEstadoSOLDEREL As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control liExpedienteDoc.
    '''</summary>
    Friend WithEvents liExpedienteDoc As Global.tsWPF.tsLayoutItem

    '''<summary>
    '''Control teNED.
    '''</summary>
    Friend WithEvents teNED As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control tiLocalizacion.
    '''</summary>
    Friend WithEvents tiLocalizacion As Global.DevExpress.Xpf.Core.DXTabItem

    '''<summary>
    '''Control LayoutItem8.
    '''</summary>
    Friend WithEvents LayoutItem8 As Global.tsWPF.tsLayoutItem

    '''<summary>
    '''Control TextEdit3.
    '''</summary>
    Friend WithEvents TextEdit3 As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control LayoutItem5.
    '''</summary>
    Friend WithEvents LayoutItem5 As Global.tsWPF.tsLayoutItem

    '''<summary>
    '''Control teProvincia.
    '''</summary>
    Friend WithEvents teProvincia As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control tbObservacionesTrab.
    '''</summary>
    Friend WithEvents tbObservacionesTrab As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control teCodigoPostal.
    '''</summary>
    Friend WithEvents teCodigoPostal As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control beTipoDocumento.
    '''</summary>
    Friend WithEvents beTipoDocumento As Global.DevExpress.Xpf.Editors.ComboBoxEdit

    '''<summary>
    '''Control biTipoDocumento.
    '''</summary>
    Friend WithEvents biTipoDocumento As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control teEstado.
    '''</summary>
    Friend WithEvents teEstado As Global.DevExpress.Xpf.Editors.TextEdit

    '''<summary>
    '''Control tcPestañas.
    '''</summary>
    Friend WithEvents tcPestañas As Global.DevExpress.Xpf.Core.DXTabControl

    '''<summary>
    '''Control tiCostes.
    '''</summary>
    Friend WithEvents tiCostes As Global.DevExpress.Xpf.Core.DXTabItem

    '''<summary>
    '''Control cbDocRef1.
    '''</summary>
    Friend WithEvents cbDocRef1 As Global.DevExpress.Xpf.Editors.ComboBoxEdit

    '''<summary>
    '''Control btDocumentoOtrosProyectos1.
    '''</summary>
    Friend WithEvents btDocumentoOtrosProyectos1 As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control btCancelaDocRef1.
    '''</summary>
    Friend WithEvents btCancelaDocRef1 As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control cbDocRef2.
    '''</summary>
    Friend WithEvents cbDocRef2 As Global.DevExpress.Xpf.Editors.ComboBoxEdit

    '''<summary>
    '''Control btDocumentoOtrosProyectos2.
    '''</summary>
    Friend WithEvents btDocumentoOtrosProyectos2 As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control btCancelaDocRef2.
    '''</summary>
    Friend WithEvents btCancelaDocRef2 As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control DockLayoutManager1.
    '''</summary>
    Friend WithEvents DockLayoutManager1 As Global.DevExpress.Xpf.Docking.DockLayoutManager

    '''<summary>
    '''Control gcCalculos.
    '''</summary>
    Friend WithEvents gcCalculos As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvCalculos.
    '''</summary>
    Friend WithEvents tvCalculos As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcDesgloseDocumentos.
    '''</summary>
    Friend WithEvents gcDesgloseDocumentos As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvDesgloseDocumentos.
    '''</summary>
    Friend WithEvents tvDesgloseDocumentos As Global.tsWPF.tsTableView

    '''<summary>
    '''Control cbTipoDocumentoDesglose.
    '''</summary>
    Friend WithEvents cbTipoDocumentoDesglose As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control biBuscarTipoDocumentoSOLDEREL.
    '''</summary>
    Friend WithEvents biBuscarTipoDocumentoSOLDEREL As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control cbGrVarDlg.
    '''</summary>
    Friend WithEvents cbGrVarDlg As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control cbGrComp.
    '''</summary>
    Friend WithEvents cbGrComp As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control cbGrRefDSU.
    '''</summary>
    Friend WithEvents cbGrRefDSU As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control lgUsos.
    '''</summary>
    Friend WithEvents lgUsos As Global.DevExpress.Xpf.Docking.LayoutPanel

    '''<summary>
    '''Control gcUsos.
    '''</summary>
    Friend WithEvents gcUsos As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvUsos.
    '''</summary>
    Friend WithEvents tvUsos As Global.tsWPF.tsTableView

    '''<summary>
    '''Control cbPrecio.
    '''</summary>
    Friend WithEvents cbPrecio As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control biBuscarPrecio.
    '''</summary>
    Friend WithEvents biBuscarPrecio As Global.DevExpress.Xpf.Editors.ButtonInfo

    '''<summary>
    '''Control cbGrVar.
    '''</summary>
    Friend WithEvents cbGrVar As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control cbDtoReduccionReforma.
    '''</summary>
    Friend WithEvents cbDtoReduccionReforma As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control cbTipoVivienda.
    '''</summary>
    Friend WithEvents cbTipoVivienda As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control gcDesgloseContenido.
    '''</summary>
    Friend WithEvents gcDesgloseContenido As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvDesgloseContenido.
    '''</summary>
    Friend WithEvents tvDesgloseContenido As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcFras.
    '''</summary>
    Friend WithEvents gcFras As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvFras.
    '''</summary>
    Friend WithEvents tvFras As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcficheroscolegiados.
    '''</summary>
    Friend WithEvents gcficheroscolegiados As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvficheroscolegiados.
    '''</summary>
    Friend WithEvents tvficheroscolegiados As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcFicherosColegio.
    '''</summary>
    Friend WithEvents gcFicherosColegio As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvFicherosSOLDEREL.
    '''</summary>
    Friend WithEvents tvFicherosSOLDEREL As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcNotasVisado.
    '''</summary>
    Friend WithEvents gcNotasVisado As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvNotasVisado.
    '''</summary>
    Friend WithEvents tvNotasVisado As Global.tsWPF.tsTableView

    '''<summary>
    '''Control tiSellarFirmar.
    '''</summary>
    Friend WithEvents tiSellarFirmar As Global.DevExpress.Xpf.Core.DXTabItem

    '''<summary>
    '''Control lbProgreso.
    '''</summary>
    Friend WithEvents lbProgreso As Global.System.Windows.Controls.Label

    '''<summary>
    '''Control VisualizadorPDF.
    '''</summary>
    Friend WithEvents VisualizadorPDF As Global.DevExpress.Xpf.PdfViewer.PdfViewerControl

    '''<summary>
    '''Control gcHistoricoEstados.
    '''</summary>
    Friend WithEvents gcHistoricoEstados As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvHistoricoEstados.
    '''</summary>
    Friend WithEvents tvHistoricoEstados As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcArqInter.
    '''</summary>
    Friend WithEvents gcArqInter As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvArqInter.
    '''</summary>
    Friend WithEvents tvArqInter As Global.tsWPF.tsTableView

    '''<summary>
    '''Control beNIFSdadTmp.
    '''</summary>
    Friend WithEvents beNIFSdadTmp As Global.DevExpress.Xpf.Editors.Settings.ButtonEditSettings

    '''<summary>
    '''Control gcPromotores.
    '''</summary>
    Friend WithEvents gcPromotores As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvPropiedades.
    '''</summary>
    Friend WithEvents tvPropiedades As Global.tsWPF.tsTableView

    '''<summary>
    '''Control tiDocumentos.
    '''</summary>
    Friend WithEvents tiDocumentos As Global.DevExpress.Xpf.Core.DXTabItem

    '''<summary>
    '''Control gcDesglose.
    '''</summary>
    Friend WithEvents gcDesglose As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvDesglose.
    '''</summary>
    Friend WithEvents tvDesglose As Global.tsWPF.tsTableView

    '''<summary>
    '''Control btFicheroGuma.
    '''</summary>
    Friend WithEvents btFicheroGuma As Global.DevExpress.Xpf.Editors.Settings.ButtonEditSettings

    '''<summary>
    '''Control gcColaboradores.
    '''</summary>
    Friend WithEvents gcColaboradores As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvColaboradores.
    '''</summary>
    Friend WithEvents tvColaboradores As Global.tsWPF.tsTableView

    '''<summary>
    '''Control cbColaboradores.
    '''</summary>
    Friend WithEvents cbColaboradores As Global.DevExpress.Xpf.Editors.Settings.ComboBoxEditSettings

    '''<summary>
    '''Control gcOtrosDocumentos.
    '''</summary>
    Friend WithEvents gcOtrosDocumentos As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvOtrosDocumentos.
    '''</summary>
    Friend WithEvents tvOtrosDocumentos As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcAnulaciones.
    '''</summary>
    Friend WithEvents gcAnulaciones As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvAnulaciones.
    '''</summary>
    Friend WithEvents tvAnulaciones As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcArchivosAdjuntos.
    '''</summary>
    Friend WithEvents gcArchivosAdjuntos As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvArchivosAdjuntos.
    '''</summary>
    Friend WithEvents tvArchivosAdjuntos As Global.tsWPF.tsTableView

    '''<summary>
    '''Control gcNombreFichero.
    '''</summary>
    Friend WithEvents gcNombreFichero As Global.tsWPF.tsGridColumn

    '''<summary>
    '''Control btFichero.
    '''</summary>
    Friend WithEvents btFichero As Global.DevExpress.Xpf.Editors.Settings.ButtonEditSettings

    '''<summary>
    '''Control gcMinutas.
    '''</summary>
    Friend WithEvents gcMinutas As Global.tsWPF.tsGridControl

    '''<summary>
    '''Control tvMinutas.
    '''</summary>
    Friend WithEvents tvMinutas As Global.tsWPF.tsTableView

    ''' <summary>
    ''' The WPF-generated InitializeComponent sets this flag on its first run and returns early if
    ''' it is already set. This keeps the XAML from loading twice, which would duplicate the named
    ''' controls.
    ''' </summary>
    Private _contentLoaded As Boolean

End Class
