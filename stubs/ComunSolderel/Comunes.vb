' Working replacement of ComunSolderel's common types, written from their callers in VelreRex: the kinds of
' service an authenticator is made for and the base of the classes that notify their property changes.
Imports System.ComponentModel

Namespace ComunSolderel
    ''' <summary>Kind of service of the internal WCF service that an authenticator is made for.</summary>
    Public Enum TipoServicio
        GestionCertificados = 3
    End Enum

    ''' <summary>Base of objects bound to screens: RaisePropertyChanged tells the bindings that a property changed.</summary>
    Public MustInherit Class bNotificador
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(Propiedad As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Propiedad))
        End Sub
    End Class
End Namespace
