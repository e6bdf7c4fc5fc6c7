Imports System.ComponentModel

''' <summary>
''' Base of the invoice view models: raises PropertyChanged for the bound views.
''' </summary>
Public MustInherit Class RechnungViewModelBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
End Class
