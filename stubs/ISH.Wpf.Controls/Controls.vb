' Stand-in for the host's WPF control library (assembly ISH.Wpf.Controls): plain subclasses of
' WPF's own DataGrid controls under the host's names.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace ISH.Wpf.Controls
    Public Enum DataGridSelectionUnit
        Cell = 0
        FullRow = 1
        CellOrRowHeader = 2
    End Enum

    Public Enum DataGridRowDetailsVisibilityMode
        Collapsed = 0
        Visible = 1
        VisibleWhenSelected = 2
    End Enum

    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid

        Protected Overrides Function GetContainerForItemOverride() As DependencyObject
            Return New DataGridRow
        End Function
    End Class

    Public Class DataGridRow
        Inherits System.Windows.Controls.DataGridRow
    End Class

    Public Class DataViewFilter
        Inherits Control
    End Class

    Public MustInherit Class DataGridColumn
        Inherits System.Windows.Controls.DataGridColumn
    End Class

    Public MustInherit Class DataGridBoundColumn
        Inherits DataGridColumn

        Public Property Binding As BindingBase

        Protected Function Bound(element As FrameworkElement, target As DependencyProperty) As FrameworkElement
            If Binding IsNot Nothing Then BindingOperations.SetBinding(element, target, Binding)
            Return element
        End Function
    End Class

    Public Class DataGridTextColumn
        Inherits DataGridBoundColumn

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Bound(New TextBlock, TextBlock.TextProperty)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Bound(New TextBox, TextBox.TextProperty)
        End Function
    End Class

    Public Class DataGridCheckBoxColumn
        Inherits DataGridBoundColumn

        Public Property IsThreeState As Boolean

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return Bound(New CheckBox With {.IsThreeState = IsThreeState}, CheckBox.IsCheckedProperty)
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return GenerateElement(cell, dataItem)
        End Function
    End Class

    Public Class DataGridComboBoxColumn
        Inherits DataGridColumn

        ''' <summary>
        ''' These are plain properties, so no binding can target them, unlike WPF's
        ''' DataGridComboBoxColumn, whose ItemsSource, SelectedValuePath, DisplayMemberPath and
        ''' EditingElementStyle are dependency properties.
        ''' </summary>
        Public Property ItemsSource As IEnumerable
        Public Property SelectedValueBinding As BindingBase
        Public Property SelectedValuePath As String
        Public Property DisplayMemberPath As String
        Public Property EditingElementStyle As Style

        Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            ' The editing style also shapes the displayed combo box here, whereas WPF applies
            ' EditingElementStyle only while the cell is being edited.
            Dim cmb As New ComboBox With {.ItemsSource = ItemsSource, .SelectedValuePath = SelectedValuePath, .DisplayMemberPath = DisplayMemberPath, .Style = EditingElementStyle}
            If SelectedValueBinding IsNot Nothing Then BindingOperations.SetBinding(cmb, ComboBox.SelectedValueProperty, SelectedValueBinding)
            Return cmb
        End Function

        Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
            Return GenerateElement(cell, dataItem)
        End Function
    End Class
End Namespace

Namespace Microsoft.Windows.Controls
    Public Class ExtendedTextBoxColumn
        Inherits System.Windows.Controls.DataGridTextColumn
    End Class
End Namespace
