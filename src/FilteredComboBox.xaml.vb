' Hands the inner combo box to the base class, relays its selection changes and sends search
' clicks to the base search logic.
Imports System.Windows
Imports System.Windows.Controls

Public Class FilteredComboBox
  Inherits ISH.BLL.BaseFilteredComboBox

  Public Overrides ReadOnly Property InternalComboBox As ComboBox
    Get
      Return cmbInternal
    End Get
  End Property

  Sub New()
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.
    AddHandler cmbInternal.SelectionChanged, Sub(s, e) RaiseSelectionChanged(s, e)
  End Sub

  Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)
    Search_Click()
  End Sub

End Class
