Imports tsWPF

Partial Public Class ucSociedad
    Inherits tsUserControl

End Class
