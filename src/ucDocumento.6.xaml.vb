Imports tsWPF
Imports DevExpress.Xpf.PdfViewer
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings

Partial Public Class ucDocumento
    Inherits tsWPF.tsUserControl

End Class
