Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class FilterWindow
  Inherits ISH.BLL.BaseFilterWindow

  Public Overrides ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
    Get
      Return dgItems
    End Get
  End Property

  Public Overrides ReadOnly Property bOK As Button
    Get
      Return btnOK
    End Get
  End Property

  Public Overrides ReadOnly Property dgSourceFilter As ISH.Wpf.Controls.DataViewFilter
    Get
      Return dgFilter
    End Get
  End Property

  ''' <summary>
  ''' The base constructor runs before InitializeComponent, so dgSource, bOK and dgSourceFilter
  ''' still return Nothing while it runs.
  ''' </summary>
  Public Sub New(itemsSource As DataView, cmb As ComboBox)
    MyBase.New(itemsSource, cmb)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Public Sub New(ItemsSource As DataView, Cmb As ComboBox, hiddenColumns As String)
    MyBase.New(ItemsSource, Cmb, hiddenColumns)

    ' This call is required by the designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
    OK_Click(sender, e)
  End Sub

  Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
    Cancel_Click(sender, e)
  End Sub

  ''' <summary>
  ''' This is wired by Handles rather than in XAML, unlike the two buttons. Dropping either hookup
  ''' silently loses the event.
  ''' </summary>
  Private Sub dgItems_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs) Handles dgItems.SelectionChanged
    dgSource_SelectionChanged(sender, e)
  End Sub

End Class
