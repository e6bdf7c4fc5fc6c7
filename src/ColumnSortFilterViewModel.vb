' Holds the value list for one column filter and turns the selected values into a filter
' expression string. The constructor subscribes to each FilterItem's PropertyChanged, so every
' change on those items re-runs OnFilterItemChanged. That handler refreshes both commands' enabled
' state, sets IsActive and rebuilds Filter. The two commands only set IsSelected on the items.
' Filter and IsActive are recomputed only inside the handler, so they follow the items only as far
' as the items raise PropertyChanged.
Imports System.ComponentModel
Imports Microsoft.Practices.Prism.Commands

Public Class ColumnSortFilterViewModel
    Implements INotifyPropertyChanged
    Private m_FilterItems As List(Of FilterItem) = New List(Of FilterItem)
    Public Property FilterItems() As List(Of FilterItem)
        Get
            Return m_FilterItems
        End Get
        Set(ByVal value As List(Of FilterItem))
            m_FilterItems = value
            OnPropertyChanged("FilterItems")
        End Set
    End Property

    Private m_Filter As String
    Public Property Filter() As String
        Get
            Return m_Filter
        End Get
        Set(ByVal value As String)
            m_Filter = value
            OnPropertyChanged("Filter")
        End Set
    End Property

    Private m_IsActive As Boolean
    Public Property IsActive() As Boolean
        Get
            Return m_IsActive
        End Get
        Set(ByVal value As Boolean)
            m_IsActive = value
            OnPropertyChanged("IsActive")
        End Set
    End Property

    Private m_ColumnName As String


    ''' <summary>
    ''' Leaves the list empty and the column name unset, and attaches no handlers, so Filter and
    ''' IsActive keep their defaults until they are assigned directly.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal Items As List(Of FilterItem), ByVal ColumnName As String)
        FilterItems = Items
        m_ColumnName = ColumnName
        For Each item In FilterItems
            AddHandler item.PropertyChanged, AddressOf OnFilterItemChanged
        Next
        ' Runs the handler once so that IsActive and Filter reflect items that arrive already
        ' selected; the handler ignores its sender, so Nothing is passed.
        OnFilterItemChanged(Nothing, New PropertyChangedEventArgs("Filter"))
    End Sub

#Region "Commands"

    Private m_CommandClearFilter As New DelegateCommand(Of String)(AddressOf OnClearFilter, AddressOf OnCanClearFilter)
    Public ReadOnly Property CommandClearFilter As DelegateCommand(Of String)
        Get
            Return m_CommandClearFilter
        End Get
    End Property
    Private Sub OnClearFilter(param As String)
        For Each item In FilterItems
            item.IsSelected = False
        Next
    End Sub
    ''' <summary>
    ''' Enabled when at least one item is selected; an empty list gives False.
    ''' </summary>
    Private Function OnCanClearFilter(param As String) As Boolean
        For Each item In FilterItems
            If item.IsSelected Then
                Return True
            End If
        Next
        Return False
    End Function

    Private m_CommandSelect As New DelegateCommand(Of String)(AddressOf OnSelect, AddressOf OnCanSelect)
    Public ReadOnly Property CommandSelect As DelegateCommand(Of String)
        Get
            Return m_CommandSelect
        End Get
    End Property
    ''' <summary>
    ''' The parameter "Alle" selects every item; any other value, including Nothing, clears every
    ''' item.
    ''' </summary>
    Private Sub OnSelect(param As String)
        If param = "Alle" Then
            For Each item In FilterItems
                item.IsSelected = True
            Next
        Else
            For Each item In FilterItems
                item.IsSelected = False
            Next
        End If
    End Sub
    ''' <summary>
    ''' Mirrors OnSelect: with "Alle" the command is enabled while some item is still unselected,
    ''' otherwise while some item is selected, so it is disabled whenever running it would change
    ''' nothing.
    ''' </summary>
    Private Function OnCanSelect(param As String) As Boolean
        If param = "Alle" Then
            For Each item In FilterItems
                If item.IsSelected = False Then
                    Return True
                End If
            Next
        Else
            For Each item In FilterItems
                If item.IsSelected Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function
#End Region
#Region "Event Handlers"
    Private Sub OnFilterItemChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' The commands are told to requery first; IsActive then reuses the clear-filter predicate,
        ' so it is True exactly when one or more items are selected.
        CommandClearFilter.RaiseCanExecuteChanged()
        CommandSelect.RaiseCanExecuteChanged()
        IsActive = CommandClearFilter.CanExecute(Nothing)

        Dim s As String = "("

        For Each item In FilterItems
            If item.IsSelected Then
                ' These two columns match by substring with like and % wildcards; every other
                ' column puts the item's Comparer between the column name and the quoted value.
                ' Single quotes inside a value are doubled, and Value & "" turns Nothing into an
                ' empty string.
                If m_ColumnName = "Bearbeiter" OrElse m_ColumnName = "Auftraggeber" Then
                    s &= m_ColumnName + " like '%" & Replace(item.Value & "", "'", "''") & "%' OR "
                Else
                    s &= m_ColumnName + item.Comparer + "'" & Replace(item.Value & "", "'", "''") & "' OR "
                End If

            End If
        Next
        ' Example: selected values x'y and z on column C with Comparer = build "(C='x''y' OR C='z'
        ' OR ", and trimming the last four characters and closing the bracket gives (C='x''y' OR
        ' C='z'). With nothing selected s stays "(", so Filter becomes empty.
        If s.EndsWith(" OR ") Then
            s = s.Substring(0, s.Length - 4) + ")"
            Filter = s
        Else
            Filter = ""
        End If
    End Sub
#End Region
#Region "PropertyChanged"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(ByVal Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub
#End Region
End Class
