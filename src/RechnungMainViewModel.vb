' Abstract view model that requires a LoadRechnung DataRowView property and lets callers raise its
' parameterless Closed event.
Imports System.Data

Public MustInherit Class RechnungMainViewModel
    Inherits RechnungViewModelBase
    Public MustOverride Property LoadRechnung As DataRowView
#Region "Event"
    Public Event Closed()
    Public Sub RaiseClosedEvent()
        RaiseEvent Closed()
    End Sub
#End Region


#Region "Commands"

#End Region

End Class
