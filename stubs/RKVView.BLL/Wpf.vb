' Stand-ins for the host's WPF helpers in ISH.BLL: plain subclasses of WPF's own controls.
Imports System.Windows
Imports System.Windows.Controls

Namespace ISH.BLL
    Public MustInherit Class BaseFilteredComboBox
        Inherits UserControl

        Public MustOverride ReadOnly Property InternalComboBox As ComboBox

        Public Event SelectionChanged As SelectionChangedEventHandler

        Protected Sub RaiseSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            RaiseEvent SelectionChanged(sender, e)
        End Sub

        Protected Sub Search_Click()
        End Sub
    End Class

    Public MustInherit Class BaseFilterWindow
        Inherits Window

        Private ReadOnly m_ItemsSource As DataView
        Private ReadOnly m_ComboBox As ComboBox

        Public MustOverride ReadOnly Property dgSource As Microsoft.Windows.Controls.DataGrid
        Public MustOverride ReadOnly Property bOK As Button
        Public MustOverride ReadOnly Property dgSourceFilter As ISH.Wpf.Controls.DataViewFilter

        Protected Sub New(itemsSource As DataView, cmb As ComboBox)
            m_ItemsSource = itemsSource
            m_ComboBox = cmb
            AddHandler Loaded, Sub() dgSource.ItemsSource = m_ItemsSource
        End Sub

        Protected Sub New(itemsSource As DataView, cmb As ComboBox, hiddenColumns As String)
            Me.New(itemsSource, cmb)
        End Sub

        Protected Sub OK_Click(sender As Object, e As RoutedEventArgs)
            m_ComboBox.SelectedItem = dgSource.SelectedItem
            DialogResult = True
        End Sub

        Protected Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
            DialogResult = False
        End Sub

        Protected Sub dgSource_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            bOK.IsEnabled = dgSource.SelectedItem IsNot Nothing
        End Sub
    End Class

    Public Enum FilterModes
        ValueStartsWith
    End Enum

    Public Class FilteredComboBox
        Inherits ComboBox

        Public Property ValuePath As String

        ''' <summary>The column an editable box shows as its text, as WPF's TextSearch.TextPath.</summary>
        Public Property TextPath As String
            Get
                Return TextSearch.GetTextPath(Me)
            End Get
            Set(value As String)
                TextSearch.SetTextPath(Me, value)
            End Set
        End Property
        Public Property FilterMode As FilterModes
    End Class
End Namespace
