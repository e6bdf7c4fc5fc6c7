''' <summary>
''' Checks the row-filter text that ColumnSortFilterViewModel builds from the FilterItems of one
''' column. Selected items are joined with OR inside parentheses and single quotes in values are
''' doubled. No selection gives an empty filter with IsActive False. Under Bearbeiter and
''' Auftraggeber, selected items match with like '%text%'; under Jahr each item's comparer is used,
''' "=" when none is given. The select and clear commands are checked together with their CanExecute
''' states.
''' </summary>
Public Class ColumnSortFilterViewModelTests

    Private Shared Function Items(ParamArray values As String()) As List(Of FilterItem)
        Return values.Select(Function(v) New FilterItem(v)).ToList
    End Function

    <Fact>
    Public Sub SelectedItemsBecomeTheFilter()
        ' The quote in "B'" checks the doubling: it ends up as '%B''%' in the like pattern.
        Dim list = Items("A", "B'", "C")
        Dim vm As New ColumnSortFilterViewModel(list, "Bearbeiter")
        Assert.Equal("", vm.Filter)
        Assert.False(vm.IsActive)

        list(0).IsSelected = True
        list(1).IsSelected = True
        Assert.Equal("(Bearbeiter like '%A%' OR Bearbeiter like '%B''%')", vm.Filter)
        Assert.True(vm.IsActive)

        list(0).IsSelected = False
        list(1).IsSelected = False
        Assert.Equal("", vm.Filter)
        Assert.False(vm.IsActive)
    End Sub

    <Fact>
    Public Sub OtherColumnsUseTheComparer()
        ' The second item passes value 2015, display text "2015", comparer ">=" and selected; the
        ' filter quotes the text even though the value is a number.
        Dim list As New List(Of FilterItem) From {New FilterItem("O'Brien", Selected:=True), New FilterItem(2015, "2015", ">=", True)}
        Dim vm As New ColumnSortFilterViewModel(list, "Jahr")
        Assert.Equal("(Jahr='O''Brien' OR Jahr>='2015')", vm.Filter)
        Assert.True(vm.IsActive)
    End Sub

    <Fact>
    Public Sub AlleSelectsAndClearClears()
        Dim list = Items("A", "B")
        Dim vm As New ColumnSortFilterViewModel(list, "Auftraggeber")
        ' Clear is disabled while nothing is selected, and "Alle" stays enabled until every item
        ' is selected.
        Assert.False(vm.CommandClearFilter.CanExecute(Nothing))
        Assert.True(vm.CommandSelect.CanExecute("Alle"))

        vm.CommandSelect.Execute("Alle")
        Assert.True(list.All(Function(i) i.IsSelected))
        Assert.Equal("(Auftraggeber like '%A%' OR Auftraggeber like '%B%')", vm.Filter)
        Assert.False(vm.CommandSelect.CanExecute("Alle"))

        vm.CommandClearFilter.Execute(Nothing)
        Assert.False(list.Any(Function(i) i.IsSelected))
        Assert.Equal("", vm.Filter)
        Assert.False(vm.IsActive)
    End Sub
End Class
