' WPF user control that shows a DataTable in a DataGrid and narrows its rows with a text search
' across the columns checked in a filter menu. Callers add columns with AddColumn, and each call
' also adds a checkable filter entry keyed by the binding path. Typing or changing the menu
' restarts a 500 ms one-shot timer. When the timer fires, ScrollToTop and FillDG are queued on the
' dispatcher, and FillDG rebuilds the DataView and rebinds the grid. FillDG also runs on Loaded,
' so Table must be set before the control loads.
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ISH

Public Class ucDataGrid

    Inherits UserControl

    Public Event OKClicked As RoutedEventHandler
    Public Event CancelClicked As RoutedEventHandler

    Enum ColumnType
        Text = 1
        CheckBox = 2
        ComboBox = 3
    End Enum

    Private m_View As DataView
    Private m_Filter As New List(Of MenuItem)
    ''' <summary>
    ''' Interval is 500 ms, and the constructor turns AutoReset off, so each start produces a single
    ''' Elapsed event.
    ''' </summary>
    Private m_FilterTimer As New Timers.Timer(500)
    ''' <summary>
    ''' Holds the row header template from the markup so ShowSelection can put it back after the
    ''' constructor hides it.
    ''' </summary>
    Private m_RowHeaderSelectionTemplate As DataTemplate

#Region "Properties"

    Public Shared ReadOnly TableProperty As DependencyProperty =
        DependencyProperty.Register("Table", GetType(DataTable), GetType(ucDataGrid),
                                        New FrameworkPropertyMetadata(Nothing))

    '''<summary>
    ''' Datatable as source of DataGrid
    '''</summary>
    Public Property Table As DataTable
        Get
            Return GetValue(TableProperty)
        End Get
        Set(ByVal value As DataTable)
            SetValue(TableProperty, value)
        End Set
    End Property

    Public ReadOnly Property SelectionFieldName As String
        Get
            Return "ValueSelected"
        End Get
    End Property

#End Region

#Region "Construktor / Constanten"

    Public Sub New()

        Call MyBase.New()

        Call InitializeComponent()

        dgDataGrid.SelectionUnit = Wpf.Controls.DataGridSelectionUnit.FullRow
        dgDataGrid.AutoGenerateColumns = False

        m_FilterTimer.AutoReset = False
        AddHandler m_FilterTimer.Elapsed, AddressOf TimerElapsed

        dgDataGrid.RowDetailsVisibilityMode = Wpf.Controls.DataGridRowDetailsVisibilityMode.Collapsed
        dgDataGrid.RowHeaderWidth = 0
        ' Saved before it is cleared, because ShowSelection has no other way to get it back.
        m_RowHeaderSelectionTemplate = dgDataGrid.RowHeaderTemplate
        dgDataGrid.RowHeaderTemplate = Nothing

    End Sub

#End Region

#Region "Initialize"

    Private Sub ucDataGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Call FillDG()
    End Sub

#End Region

#Region "Filter"

    ''' <summary>
    ''' Stop followed by Start resets the countdown, so a burst of keystrokes causes only one
    ''' rebuild, 500 ms after the last change.
    ''' </summary>
    Private Sub RestartFilterTimer()

        '---Timer annhalten
        m_FilterTimer.Stop()
        '----------------------

        '---Timer starten
        m_FilterTimer.Start()
        '----------------------

    End Sub

    Private Sub mnuFilter_Click(sender As Object, e As RoutedEventArgs)

        ' With no search text the menu checks have no effect on the result, so no rebuild is
        ' scheduled.
        If txtFilter.Text <> "" Then Call RestartFilterTimer()

    End Sub

    Private Sub filterAlle_Click(sender As Object, e As RoutedEventArgs)

        For Each itm As MenuItem In m_Filter

            itm.IsChecked = True

        Next

        Call RestartFilterTimer()

    End Sub

    Private Sub filterKeine_Click(sender As Object, e As RoutedEventArgs)

        For Each itm As MenuItem In m_Filter

            itm.IsChecked = False

        Next

        Call RestartFilterTimer()


    End Sub

    Private Sub filterUmkehr_Click(sender As Object, e As RoutedEventArgs)

        For Each itm As MenuItem In m_Filter

            itm.IsChecked = Not itm.IsChecked

        Next

        Call RestartFilterTimer()

    End Sub

    Private Sub txtFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtFilter.TextChanged

        Call RestartFilterTimer()

    End Sub

    Private Sub FillDG(Optional Ids As List(Of String) = Nothing, Optional Group As String = "")

        '----------Filter aufbauen
        Dim sFilter As String = txtFilter.Text
        Dim sQry As String = ""
        Dim sOr As String = ""

        If sFilter <> "" Then

            '---Sonderzeichen für LIKE maskieren
            Dim sFilterEsc As String = Regex.Replace(sFilter, "[\[\]\*%]", "[$0]").Replace("'", "''")

            For Each itm As MenuItem In m_Filter

                If itm.IsChecked Then

                    ' Tag holds the binding path set in AddColumn, so filtering works only when
                    ' that path is also a column name of Table.
                    Dim dc As DataColumn = Table.Columns(itm.Tag)
                    ' CONVERT lets numeric or date columns match as text; for search ab over Name
                    ' and City this builds CONVERT([Name],System.String) LIKE '*ab*' OR
                    ' CONVERT([City],System.String) LIKE '*ab*' OR, with a trailing OR.
                    sOr = sOr & "CONVERT([" & dc.ColumnName & "],System.String) LIKE '*" & sFilterEsc & "*' OR "

                End If

            Next

        End If


        ' With search text but no checked columns, sOr stays empty, so the grid shows the
        ' unfiltered default view.
        If sQry <> "" OrElse sOr <> "" Then

            ' Removes the trailing "OR " (3 characters) and wraps the alternatives in parentheses.
            If sOr.EndsWith("OR ") Then sOr = "(" & sOr.Substring(0, sOr.Length - 3) & ")"

            sQry = sQry & sOr
            If sQry.EndsWith("AND ") Then sQry = sQry.Substring(0, sQry.Length - 4)


            Try
                ' If the filter expression throws, m_View keeps the previous view and the grid is
                ' rebound to it below.
                m_View = New DataView(Table, sQry, "", DataViewRowState.CurrentRows)
            Catch ex As Exception
                Call MsgBox("Beim Filtern ist ein Fehler aufgetreten!", vbCritical, "Filter...")
            End Try
        Else

            ' DefaultView is the table's own shared view rather than a new one.
            m_View = Table.DefaultView

        End If

        dgDataGrid.ItemsSource = m_View
        Call RefreshLblAnzahl()
        ' Each rebuild selects the first row again.
        dgDataGrid.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Elapsed is raised off the UI thread, so grid work is marshalled with BeginInvoke. The two
    ''' calls run in queue order: ScrollToTop acts on the old view, then FillDG rebinds.
    ''' </summary>
    Private Sub TimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)

        Dispatcher.BeginInvoke(New Action(AddressOf ScrollToTop))
        Dispatcher.BeginInvoke(New Action(Sub() FillDG()))

    End Sub

#End Region

#Region "Button Click Events"

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click

        RaiseEvent OKClicked(sender, e)

    End Sub

    Private Sub btnReject_Click(sender As Object, e As RoutedEventArgs) Handles btnReject.Click

        RaiseEvent CancelClicked(sender, e)

    End Sub

#End Region

    ''' <summary>
    ''' Creates one grid column and one matching filter menu entry; Format becomes the binding's
    ''' StringFormat.
    ''' </summary>
    Public Sub AddColumn(Header As String, Binding As String, Optional Type As ColumnType = ColumnType.Text, Optional [ReadOnly] As Boolean = False, Optional Format As String = "", Optional ItemsSource As Object = Nothing)

        Dim col As Wpf.Controls.DataGridColumn

        '---Column Typ
        Select Case Type
            Case ColumnType.Text

                col = New Wpf.Controls.DataGridTextColumn

            Case ColumnType.CheckBox

                col = New Wpf.Controls.DataGridCheckBoxColumn
                DirectCast(col, Wpf.Controls.DataGridCheckBoxColumn).IsThreeState = False

            Case ColumnType.ComboBox

                col = New Wpf.Controls.DataGridComboBoxColumn

            Case Else

                ' An unlisted type value adds neither a column nor a filter entry.
                col = Nothing

        End Select

        If col IsNot Nothing Then

            Dim bindColumn = New Binding(Binding)
            bindColumn.StringFormat = Format

            '---Spalte...
            If Type = ColumnType.CheckBox OrElse Type = ColumnType.Text Then

                DirectCast(col, Wpf.Controls.DataGridBoundColumn).Binding = bindColumn
                ' For text and checkbox columns, ReadOnly locks the column itself.
                col.IsReadOnly = [ReadOnly]

            Else

                With DirectCast(col, Wpf.Controls.DataGridComboBoxColumn)

                    .ItemsSource = ItemsSource
                    .SelectedValueBinding = bindColumn
                    ' The same path serves as SelectedValuePath and DisplayMemberPath, so
                    ' ItemsSource items need a member with that name.
                    .SelectedValuePath = Binding
                    .DisplayMemberPath = Binding

                    Dim sty As Style = New Style(GetType(ComboBox))
                    ' For combo columns, ReadOnly only turns off typing in the editor; the column
                    ' stays editable.
                    sty.Setters.Add(New Setter(ComboBox.IsEditableProperty, Not [ReadOnly]))
                    .EditingElementStyle = sty

                End With

            End If
            '---------

            '---Header
            col.Header = Header
            '---------

            '---Spalte hinzufügen
            dgDataGrid.Columns.Add(col)
            '----------

            '---Filter hinzufügen
            Dim mnu As New MenuItem
            mnu.IsCheckable = True
            mnu.IsChecked = True
            mnu.Header = Header
            mnu.Tag = Binding
            ' Keeps the menu open so several columns can be toggled in one visit.
            mnu.StaysOpenOnClick = True
            m_Filter.Add(mnu)

            Call mnuFilter.Items.Add(mnu)
            '------------
        End If


    End Sub

    Public Sub ShowSelection()

        dgDataGrid.RowHeaderTemplate = m_RowHeaderSelectionTemplate
        ' Reveals the saved header with a 25 px width; the constructor set the width to 0.
        dgDataGrid.RowHeaderWidth = 25

    End Sub

    Private Sub RefreshLblAnzahl()


        ' Counts the rows in the current filtered view, not in the whole table.
        lblAnzahl.Content = "Anzahl: " & dgDataGrid.Items.Count

    End Sub

    Public Sub ScrollToTop()
        If dgDataGrid.Items.Count > 0 Then
            ' Layout is updated first so the grid has rows to scroll to, and any scroll error is
            ' ignored.
            Me.dgDataGrid.UpdateLayout()
            dgDataGrid.SelectedIndex = 0
            Try
                dgDataGrid.ScrollIntoView(dgDataGrid.SelectedItem)
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub ScrollToEnd()

        Me.dgDataGrid.UpdateLayout()
        ' An empty grid gives -1, which the next line skips.
        dgDataGrid.SelectedIndex = dgDataGrid.Items.Count - 1
        If dgDataGrid.SelectedIndex > -1 Then dgDataGrid.ScrollIntoView(dgDataGrid.SelectedItem)

    End Sub

    Public Sub ScrollToItem(Id As String)

        Dim itm As DataRowView
        For Each itm In dgDataGrid.Items
            ' Needs an ID column in Table; the first matching row is selected and scrolled into
            ' view.
            If itm("ID") = Id Then
                Me.UpdateLayout()
                dgDataGrid.SelectedItem = itm
                dgDataGrid.ScrollIntoView(itm)
                Exit For
            End If
        Next

    End Sub

End Class
