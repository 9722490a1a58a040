' Loads FHX files chosen by the user, runs FhxRecipeAnalyzer over everything loaded, and copies
' the results into the view-model collections that the window binds to. The user can then filter,
' sort, export and diagram those results. The parameter analysis, phase usage and parameter chain
' grids each get spreadsheet-style column filters: a header button's Tag names a property, a
' ColumnFilter for that property holds the ticked values, and a ContextMenu of checkable values is
' rebuilt after each value or Select All click. Each collection's default view has a Filter
' predicate that ANDs all active column filters, and a menu offers only values found in rows that
' pass the other columns' filters. Every new analysis resets all filters and sorts before the
' collections are refilled, and export writes four worksheets with ClosedXML from the full,
' unfiltered collections.
Imports BatchA.DeltaV.Fhx
Imports BatchA.DeltaV.Fhx.Model
Imports ClosedXML.Excel
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Serves as the window's DataContext and owns every collection the grids, tree and export read
    ''' from; AnalyzeLoadedFiles is the only place here that clears and refills those collections.
    ''' </summary>
    Private ReadOnly _vm As New MainViewModel()
    ''' <summary>
    ''' Documents build up across imports unless ClearBeforeImport is ticked. Every analysis runs
    ''' over the whole list, not just the files picked most recently.
    ''' </summary>
    Private ReadOnly _loadedDocuments As New List(Of FhxDocument)
    ''' <summary>
    ''' Default view of ParameterAnalysisRows, obtained in the constructor. Its Filter and
    ''' SortDescriptions shape what a control bound to that collection's default view shows, while
    ''' the collection itself stays complete for export and diagrams.
    ''' </summary>
    Private ReadOnly _parameterView As ICollectionView
    Private ReadOnly _phaseUsageView As ICollectionView
    ''' <summary>
    ''' One entry per parameter-grid column, keyed case-insensitively by property name. An entry is
    ''' created on the first click of that column's filter button, and ResetFilters removes them
    ''' all.
    ''' </summary>
    Private ReadOnly _parameterColumnFilters As Dictionary(Of String, ColumnFilter) =
        New Dictionary(Of String, ColumnFilter)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _phaseUsageColumnFilters As Dictionary(Of String, ColumnFilter) =
        New Dictionary(Of String, ColumnFilter)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Name of the column whose menu is open. Value items carry the value in their Tag rather than
    ''' the property name, so the value and Select All handlers use this to find the ColumnFilter.
    ''' </summary>
    Private _activeParameterFilterProperty As String = ""
    ''' <summary>
    ''' True while BuildParameterFilterMenu is filling the menu. The value and Select All handlers
    ''' return at once while it is set.
    ''' </summary>
    Private _updatingParameterFilterMenu As Boolean = False
    ''' <summary>
    ''' StaysOpen is set so the menu is not dismissed automatically. Together with StaysOpenOnClick
    ''' on the checkable items, this lets several values be ticked in one visit; some handlers close
    ''' the menu by setting IsOpen to False.
    ''' </summary>
    Private ReadOnly _parameterFilterMenu As New ContextMenu() With {.StaysOpen = True}
    Private ReadOnly _phaseUsageFilterMenu As New ContextMenu() With {.StaysOpen = True}
    Private _activePhaseUsageFilterProperty As String = ""
    Private _updatingPhaseUsageFilterMenu As Boolean = False

    ''' <summary>
    ''' Filter state for one grid column. When IsActive is False the column restricts nothing,
    ''' whatever SelectedValues holds. When it is True, a row passes only if its value for
    ''' PropertyName is in SelectedValues, compared without case. Button is the header button that
    ''' UpdateFilterButton restyles.
    ''' </summary>
    Private Class ColumnFilter
        Public Property PropertyName As String
        Public Property Button As Button
        Public Property SelectedValues As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public Property IsActive As Boolean
    End Class

    ''' <summary>
    ''' Default view of ParameterChains, filtered and sorted in the same way as the other two views,
    ''' with its own dictionary, menu, active-column name and rebuild flag.
    ''' </summary>
    Private ReadOnly _parameterChainsView As ICollectionView
    Private ReadOnly _parameterChainsColumnFilters As Dictionary(Of String, ColumnFilter) =
        New Dictionary(Of String, ColumnFilter)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _parameterChainsFilterMenu As New ContextMenu() With {.StaysOpen = True}
    Private _activeParameterChainsFilterProperty As String = ""
    Private _updatingParameterChainsFilterMenu As Boolean = False

    ''' <summary>
    ''' InitializeComponent runs first so named elements exist. Each Filter delegate is assigned
    ''' once here and re-evaluated only when a view's Refresh is called.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _vm.AppVersion = AppInfo.GetAppVersionString()
        DataContext = _vm
        ' GetDefaultView returns the shared default view for the collection, so a Filter set on it
        ' applies to a grid bound directly to that collection.
        _parameterView = CollectionViewSource.GetDefaultView(_vm.ParameterAnalysisRows)
        _parameterView.Filter = AddressOf ParameterRowFilter
        _phaseUsageView = CollectionViewSource.GetDefaultView(_vm.PhaseUsages)
        _phaseUsageView.Filter = AddressOf PhaseUsageRowFilter
        _parameterChainsView = CollectionViewSource.GetDefaultView(_vm.ParameterChains)
        _parameterChainsView.Filter = AddressOf ParameterChainsRowFilter
    End Sub

    ''' <summary>
    ''' Rows pass when every active column filter contains the row's value for its property. Items
    ''' that are not FhxParameterAnalysisRow are rejected. Example: with Phase active and {"Fill"}
    ''' selected, a row whose Phase is "FILL" passes because the set ignores case, and inactive
    ''' columns are skipped.
    ''' </summary>
    Private Function ParameterRowFilter(item As Object) As Boolean

        Dim row As FhxParameterAnalysisRow = TryCast(item, FhxParameterAnalysisRow)

        If row Is Nothing Then
            Return False
        End If

        For Each colFilter In _parameterColumnFilters.Values

            If Not colFilter.IsActive Then
                Continue For
            End If

            ' Any property name that has no match on the row type yields "", so such a row passes
            ' only if an empty value is selected.
            Dim value As String = GetParameterPropertyValue(row, colFilter.PropertyName)

            If Not colFilter.SelectedValues.Contains(value) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Same AND rule as ParameterRowFilter, but values come from the explicit property switch in
    ''' GetPhaseUsagePropertyValue rather than from reflection.
    ''' </summary>
    Private Function PhaseUsageRowFilter(item As Object) As Boolean

        Dim row = TryCast(item, FhxPhaseUsage)
        If row Is Nothing Then Return False

        For Each colFilter In _phaseUsageColumnFilters.Values
            If Not colFilter.IsActive Then Continue For

            Dim value As String = GetPhaseUsagePropertyValue(row, colFilter.PropertyName)
            If Not colFilter.SelectedValues.Contains(value) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same AND rule for parameter chain rows, reading values through
    ''' GetParameterChainsPropertyValue.
    ''' </summary>
    Private Function ParameterChainsRowFilter(item As Object) As Boolean
        Dim row = TryCast(item, FhxParameterChain)
        If row Is Nothing Then Return False

        For Each colFilter In _parameterChainsColumnFilters.Values
            If Not colFilter.IsActive Then Continue For

            Dim value As String = GetParameterChainsPropertyValue(row, colFilter.PropertyName)
            If Not colFilter.SelectedValues.Contains(value) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Maps a filter button's Tag to a phase usage property. Null values become "", so they group
    ''' with the "(Blanks)" item. A name with no Case here also yields "", so a new filterable
    ''' column needs a matching Case to filter by its real values.
    ''' </summary>
    Private Shared Function GetPhaseUsagePropertyValue(row As FhxPhaseUsage, propertyName As String) As String

        Select Case propertyName

            Case "Phase"
                Return If(row.Phase, "")

            Case "PhaseStatus"
                Return If(row.PhaseStatus, "")

            Case "ProcedureName"
                Return If(row.ProcedureName, "")

            Case "UnitProcedureName"
                Return If(row.UnitProcedureName, "")

            Case "OperationName"
                Return If(row.OperationName, "")

            Case "StepName"
                Return If(row.StepName, "")

            Case "RecipePath"
                Return If(row.RecipePath, "")

            Case "SourceFile"
                Return If(row.SourceFile, "")

        End Select

        Return ""

    End Function

    ''' <summary>
    ''' Reads any public property of the row type by reflection. Type.GetProperty matches the name
    ''' with case, so the button Tag must match the property's spelling exactly. Non-string values
    ''' are compared by their ToString form, and null becomes "".
    ''' </summary>
    Private Shared Function GetParameterPropertyValue(row As FhxParameterAnalysisRow,
                                                      propertyName As String) As String

        Dim propertyInfo = GetType(FhxParameterAnalysisRow).GetProperty(propertyName)

        If propertyInfo Is Nothing Then
            Return ""
        End If

        Dim value = propertyInfo.GetValue(row)

        If value Is Nothing Then
            Return ""
        End If

        Return value.ToString()

    End Function

    ''' <summary>
    ''' Returns the existing filter for the column, or creates an inactive one. On both paths Button
    ''' is set to the button just clicked, so later restyling targets it. After ResetFilters empties
    ''' the dictionary, the next click starts from a fresh entry.
    ''' </summary>
    Private Function GetParameterColumnFilter(propertyName As String,
                                              filterButton As Button) As ColumnFilter

        Dim result As ColumnFilter = Nothing

        If Not _parameterColumnFilters.TryGetValue(propertyName, result) Then

            result = New ColumnFilter() With {
                .PropertyName = propertyName,
                .Button = filterButton
            }

            _parameterColumnFilters.Add(propertyName, result)

        Else
            result.Button = filterButton

        End If

        Return result

    End Function

    ''' <summary>
    ''' Same get-or-create as GetParameterColumnFilter, for the phase usage dictionary.
    ''' </summary>
    Private Function GetPhaseUsageColumnFilter(propertyName As String,
                                               filterButton As Button) As ColumnFilter
        Dim result As ColumnFilter = Nothing

        If Not _phaseUsageColumnFilters.TryGetValue(propertyName, result) Then
            result = New ColumnFilter() With
        {
            .PropertyName = propertyName,
            .Button = filterButton
        }

            _phaseUsageColumnFilters.Add(propertyName, result)
        Else
            result.Button = filterButton
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same get-or-create, for the parameter chain dictionary.
    ''' </summary>
    Private Function GetParameterChainsColumnFilter(propertyName As String,
                                                    filterButton As Button) As ColumnFilter
        Dim result As ColumnFilter = Nothing

        If Not _parameterChainsColumnFilters.TryGetValue(propertyName, result) Then
            result = New ColumnFilter() With
        {
            .PropertyName = propertyName,
            .Button = filterButton
        }

            _parameterChainsColumnFilters.Add(propertyName, result)
        Else
            result.Button = filterButton
        End If

        Return result
    End Function

    ''' <summary>
    ''' Explicit property map for chain rows. Nulls and unlisted names both become "", as in
    ''' GetPhaseUsagePropertyValue.
    ''' </summary>
    Private Shared Function GetParameterChainsPropertyValue(row As FhxParameterChain,
                               propertyName As String) As String
        Select Case propertyName
            Case "RootRecipeType" : Return If(row.RootRecipeType, "")
            Case "RootRecipe" : Return If(row.RootRecipe, "")
            Case "RootParameter" : Return If(row.RootParameter, "")
            Case "RootOrigin" : Return If(row.RootOrigin, "")
            Case "Path" : Return If(row.Path, "")
            Case "EndDefinition" : Return If(row.EndDefinition, "")
            Case "EndDefinitionType" : Return If(row.EndDefinitionType, "")
            Case "EndParameter" : Return If(row.EndParameter, "")
            Case "EndStatus" : Return If(row.EndStatus, "")
            Case "EndParameterDirection" : Return If(row.EndParameterDirection, "")
            Case "EndParameterType" : Return If(row.EndParameterType, "")
            Case "EndCurrentValue" : Return If(row.EndCurrentValue, "")
            Case "EndLowLimit" : Return If(row.EndLowLimit, "")
            Case "EndHighLimit" : Return If(row.EndHighLimit, "")
            Case "EndUnits" : Return If(row.EndUnits, "")
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Builds the value list for a column's menu from rows that pass every other active filter, so
    ''' choices narrow as other columns are filtered. Distinct ignores case and keeps the first
    ''' spelling seen. Blank and whitespace values get the sort key vbNullChar so they come first.
    ''' Example: "b", "", "A", "a" becomes "b", "", "A" after Distinct, then "", "A", "b" after
    ''' ordering.
    ''' </summary>
    Private Function GetParameterDistinctValues(propertyName As String) As List(Of String)

        Return _vm.ParameterAnalysisRows _
            .Where(Function(row) ParameterRowMatchesOtherFilters(row, propertyName)) _
            .Select(Function(row) GetParameterPropertyValue(row, propertyName)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(value) If(String.IsNullOrWhiteSpace(value), vbNullChar, value),
                     StringComparer.OrdinalIgnoreCase) _
            .ToList()

    End Function

    ''' <summary>
    ''' Same test as ParameterRowFilter, except the named column is skipped. That stops a column's
    ''' own selection from shrinking its own value list, which would remove unticked values from the
    ''' menu.
    ''' </summary>
    Private Function ParameterRowMatchesOtherFilters(row As FhxParameterAnalysisRow,
                                                     excludedPropertyName As String) As Boolean

        For Each colFilter In _parameterColumnFilters.Values

            If Not colFilter.IsActive Then
                Continue For
            End If

            If String.Equals(colFilter.PropertyName,
                         excludedPropertyName,
                         StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim value As String = GetParameterPropertyValue(row,
                                                        colFilter.PropertyName)

            If Not colFilter.SelectedValues.Contains(value) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' True when every listed value is in SelectedValues. Extra selected values that are no longer
    ''' listed are ignored, and an empty list gives True. Example: selected {A, B, Z} against values
    ''' {A, B} returns True, so the column counts as unfiltered.
    ''' </summary>
    Private Shared Function AreAllValuesSelected(colFilter As ColumnFilter,
                                                 values As IEnumerable(Of String)) As Boolean

        For Each value In values

            If Not colFilter.SelectedValues.Contains(value) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' The button's Tag names the row property. The active name is set before the menu is built, so
    ''' clicks on value items resolve to this column. Setting Handled stops the Click from bubbling
    ''' further up the header.
    ''' </summary>
    Private Sub ParameterFilterButton_Click(sender As Object,
                                            e As RoutedEventArgs)

        Dim filterButton As Button = DirectCast(sender, Button)

        Dim propertyName As String = CStr(filterButton.Tag)

        _activeParameterFilterProperty = propertyName

        Dim colFilter As ColumnFilter = GetParameterColumnFilter(propertyName,
                                                                filterButton)

        BuildParameterFilterMenu(colFilter)

        _parameterFilterMenu.PlacementTarget = filterButton
        ' Opens the menu directly under the button that was clicked.
        _parameterFilterMenu.Placement = Primitives.PlacementMode.Bottom
        _parameterFilterMenu.IsOpen = True

        e.Handled = True

    End Sub

    Private Sub PhaseUsageFilterButton_Click(sender As Object,
                                             e As RoutedEventArgs)

        Dim filterButton As Button = DirectCast(sender, Button)

        Dim propertyName As String = CStr(filterButton.Tag)

        _activePhaseUsageFilterProperty = propertyName

        Dim colFilter As ColumnFilter = GetPhaseUsageColumnFilter(propertyName,
                                                                 filterButton)

        BuildPhaseUsageFilterMenu(colFilter)

        _phaseUsageFilterMenu.PlacementTarget = filterButton
        _phaseUsageFilterMenu.Placement = Primitives.PlacementMode.Bottom
        _phaseUsageFilterMenu.IsOpen = True

        e.Handled = True

    End Sub

    Private Sub ParameterChainsFilterButton_Click(sender As Object,
                                              e As RoutedEventArgs)
        Dim filterButton As Button = DirectCast(sender, Button)
        Dim propertyName As String = CStr(filterButton.Tag)

        _activeParameterChainsFilterProperty = propertyName

        Dim colFilter As ColumnFilter = GetParameterChainsColumnFilter(propertyName, filterButton)
        BuildParameterChainsFilterMenu(colFilter)

        _parameterChainsFilterMenu.PlacementTarget = filterButton
        _parameterChainsFilterMenu.Placement = Primitives.PlacementMode.Bottom
        _parameterChainsFilterMenu.IsOpen = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Menu order: Sort Ascending, Sort Descending, separator, Select All, separator, one checkable
    ''' item per distinct value, separator, Clear Filter. Sort and Clear items carry the property
    ''' name in Tag, while value items carry the raw value. The Finally block clears the rebuild
    ''' flag even if building throws, so later clicks are not ignored.
    ''' </summary>
    Private Sub BuildParameterFilterMenu(colFilter As ColumnFilter)

        _updatingParameterFilterMenu = True

        Try

            _parameterFilterMenu.Items.Clear()

            Dim sortAscending As New MenuItem() With {
            .Header = "Sort Ascending",
            .Tag = colFilter.PropertyName
        }
            AddHandler sortAscending.Click,
            AddressOf ParameterFilterSortAscending_Click
            _parameterFilterMenu.Items.Add(sortAscending)

            Dim sortDescending As New MenuItem() With {
            .Header = "Sort Descending",
            .Tag = colFilter.PropertyName
        }
            AddHandler sortDescending.Click,
            AddressOf ParameterFilterSortDescending_Click
            _parameterFilterMenu.Items.Add(sortDescending)

            _parameterFilterMenu.Items.Add(New Separator)
            Dim values As List(Of String) = GetParameterDistinctValues(colFilter.PropertyName)

            ' An inactive filter is reseeded with every value currently offered, so all boxes show
            ' ticked and unticking one starts from the full set. An active filter keeps its
            ' selection.
            If Not colFilter.IsActive Then
                colFilter.SelectedValues.Clear()
                For Each value In values
                    colFilter.SelectedValues.Add(value)
                Next
            End If

            Dim selectAll As New MenuItem() With {
                .Header = "Select All",
                .IsCheckable = True,
                .IsChecked = AreAllValuesSelected(colFilter, values),
                .StaysOpenOnClick = True,
                .Tag = colFilter.PropertyName
            }
            AddHandler selectAll.Click,
                AddressOf ParameterFilterSelectAll_Click
            _parameterFilterMenu.Items.Add(selectAll)

            _parameterFilterMenu.Items.Add(New Separator)

            For Each value In values

                ' A value that is empty or only whitespace is shown as "(Blanks)", but Tag keeps
                ' the raw text. "" and " " therefore stay as two separate items that look alike.
                Dim displayText As String = If(String.IsNullOrWhiteSpace(value), "(Blanks)", value)

                ' Using a TextBlock header shows underscores literally instead of treating them as
                ' access-key markers, as a plain string header would.
                Dim item As New MenuItem() With {
                .Header = New TextBlock() With {.Text = displayText},
                .IsCheckable = True,
                .IsChecked = colFilter.SelectedValues.Contains(value),
                .StaysOpenOnClick = True,
                .Tag = value
            }

                AddHandler item.Click,
                AddressOf ParameterFilterValue_Click

                _parameterFilterMenu.Items.Add(item)

            Next

            _parameterFilterMenu.Items.Add(New Separator)

            Dim clearFilter As New MenuItem() With {
            .Header = "Clear Filter",
            .Tag = colFilter.PropertyName
        }

            AddHandler clearFilter.Click,
            AddressOf ParameterFilterClear_Click

            _parameterFilterMenu.Items.Add(clearFilter)

        Finally
            _updatingParameterFilterMenu = False
        End Try

    End Sub

    ''' <summary>
    ''' Builds the phase usage menu with the same layout and reseeding rule as
    ''' BuildParameterFilterMenu, wired to the phase usage handlers.
    ''' </summary>
    Private Sub BuildPhaseUsageFilterMenu(colFilter As ColumnFilter)
        _updatingPhaseUsageFilterMenu = True

        Try
            _phaseUsageFilterMenu.Items.Clear()

            Dim sortAscending As New MenuItem() With {
                    .Header = "Sort Ascending",
                    .Tag = colFilter.PropertyName
                }
            AddHandler sortAscending.Click,
                AddressOf PhaseUsageFilterSortAscending_Click
            _phaseUsageFilterMenu.Items.Add(sortAscending)

            Dim sortDescending As New MenuItem() With {
                    .Header = "Sort Descending",
                    .Tag = colFilter.PropertyName
                }
            AddHandler sortDescending.Click,
                AddressOf PhaseUsageFilterSortDescending_Click
            _phaseUsageFilterMenu.Items.Add(sortDescending)

            _phaseUsageFilterMenu.Items.Add(New Separator)

            Dim values As List(Of String) = GetPhaseUsageDistinctValues(colFilter.PropertyName)

            If Not colFilter.IsActive Then
                colFilter.SelectedValues.Clear()
                For Each value In values
                    colFilter.SelectedValues.Add(value)
                Next
            End If

            Dim selectAll As New MenuItem() With {
                .Header = "Select All",
                .IsCheckable = True,
                .IsChecked = AreAllValuesSelected(colFilter, values),
                .StaysOpenOnClick = True,
                .Tag = colFilter.PropertyName
            }
            AddHandler selectAll.Click,
                AddressOf PhaseUsageFilterSelectAll_Click
            _phaseUsageFilterMenu.Items.Add(selectAll)

            _phaseUsageFilterMenu.Items.Add(New Separator)

            For Each value In values
                Dim displayText As String = If(String.IsNullOrWhiteSpace(value), "(Blanks)", value)

                Dim item As New MenuItem() With {
                    .Header = New TextBlock() With {.Text = displayText},
                    .IsCheckable = True,
                    .IsChecked = colFilter.SelectedValues.Contains(value),
                    .StaysOpenOnClick = True,
                    .Tag = value
                }
                AddHandler item.Click,
                    AddressOf PhaseUsageFilterValue_Click

                _phaseUsageFilterMenu.Items.Add(item)
            Next

            _phaseUsageFilterMenu.Items.Add(New Separator)

            Dim clearFilter As New MenuItem() With {
                .Header = "Clear Filter",
                .Tag = colFilter.PropertyName
            }
            AddHandler clearFilter.Click,
                AddressOf PhaseUsageFilterClear_Click

            _phaseUsageFilterMenu.Items.Add(clearFilter)

        Finally
            _updatingPhaseUsageFilterMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds the parameter chain menu with the same layout and reseeding rule, wired to the chain
    ''' handlers.
    ''' </summary>
    Private Sub BuildParameterChainsFilterMenu(colFilter As ColumnFilter)
        _updatingParameterChainsFilterMenu = True
        Try
            _parameterChainsFilterMenu.Items.Clear()

            Dim sortAscending As New MenuItem() With {
            .Header = "Sort Ascending",
            .Tag = colFilter.PropertyName
        }
            AddHandler sortAscending.Click, AddressOf ParameterChainsFilterSortAscending_Click
            _parameterChainsFilterMenu.Items.Add(sortAscending)

            Dim sortDescending As New MenuItem() With {
            .Header = "Sort Descending",
            .Tag = colFilter.PropertyName
        }
            AddHandler sortDescending.Click, AddressOf ParameterChainsFilterSortDescending_Click
            _parameterChainsFilterMenu.Items.Add(sortDescending)

            _parameterChainsFilterMenu.Items.Add(New Separator)

            Dim values As List(Of String) = GetParameterChainsDistinctValues(colFilter.PropertyName)

            If Not colFilter.IsActive Then
                colFilter.SelectedValues.Clear()
                For Each value In values
                    colFilter.SelectedValues.Add(value)
                Next
            End If

            Dim selectAll As New MenuItem() With {
                .Header = "Select All",
                .IsCheckable = True,
                .IsChecked = AreAllValuesSelected(colFilter, values),
                .StaysOpenOnClick = True,
                .Tag = colFilter.PropertyName
            }
            AddHandler selectAll.Click, AddressOf ParameterChainsFilterSelectAll_Click
            _parameterChainsFilterMenu.Items.Add(selectAll)

            _parameterChainsFilterMenu.Items.Add(New Separator)

            For Each value In values
                Dim displayText As String = If(String.IsNullOrWhiteSpace(value), "(Blanks)", value)
                Dim item As New MenuItem() With {
                    .Header = New TextBlock() With {.Text = displayText},
                    .IsCheckable = True,
                    .IsChecked = colFilter.SelectedValues.Contains(value),
                    .StaysOpenOnClick = True,
                    .Tag = value
                }
                AddHandler item.Click, AddressOf ParameterChainsFilterValue_Click
                _parameterChainsFilterMenu.Items.Add(item)
            Next

            _parameterChainsFilterMenu.Items.Add(New Separator)

            Dim clearFilter As New MenuItem() With {
            .Header = "Clear Filter",
            .Tag = colFilter.PropertyName
        }
            AddHandler clearFilter.Click, AddressOf ParameterChainsFilterClear_Click
            _parameterChainsFilterMenu.Items.Add(clearFilter)

        Finally
            _updatingParameterChainsFilterMenu = False
        End Try
    End Sub

    ''' <summary>
    ''' Toggles one value, then recomputes IsActive against the current value list. Example: values
    ''' {A, B, C}. Unticking B leaves {A, C}, so the filter is active and the button shows "▼*".
    ''' Ticking B again restores all three, so the filter turns inactive and the button reverts.
    ''' </summary>
    Private Sub ParameterFilterValue_Click(sender As Object,
                                           e As RoutedEventArgs)

        If _updatingParameterFilterMenu Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_activeParameterFilterProperty) Then
            Return
        End If

        ' The entry exists because the button click created it before this menu could open.
        ' ResetFilters closes the menu and empties the active name, which the check above returns
        ' on.
        Dim colFilter As ColumnFilter = _parameterColumnFilters(_activeParameterFilterProperty)

        Dim item As MenuItem = DirectCast(sender, MenuItem)

        Dim value As String = CStr(item.Tag)

        If item.IsChecked Then
            colFilter.SelectedValues.Add(value)
        Else
            colFilter.SelectedValues.Remove(value)
        End If

        ' The value list excludes this column's own filter, so it does not depend on the selection
        ' just changed.
        Dim values As List(Of String) = GetParameterDistinctValues(colFilter.PropertyName)

        colFilter.IsActive = Not AreAllValuesSelected(colFilter,
                                                     values)

        ' Rebuilt so Select All's tick matches the new selection.
        BuildParameterFilterMenu(colFilter)
        UpdateFilterButton(colFilter)

        _parameterView.Refresh()

        e.Handled = True

    End Sub

    ''' <summary>
    ''' Ticked Select All selects every offered value, so the filter becomes inactive. Unticked
    ''' leaves the selection empty, so the filter is active and no row passes it. When no values are
    ''' offered, AreAllValuesSelected returns True and the filter stays inactive even when unticked.
    ''' </summary>
    Private Sub ParameterFilterSelectAll_Click(sender As Object,
                                               e As RoutedEventArgs)

        If _updatingParameterFilterMenu Then
            Return
        End If

        If String.IsNullOrWhiteSpace(_activeParameterFilterProperty) Then
            Return
        End If

        Dim colFilter As ColumnFilter = _parameterColumnFilters(_activeParameterFilterProperty)

        Dim item As MenuItem = DirectCast(sender, MenuItem)

        Dim values As List(Of String) = GetParameterDistinctValues(colFilter.PropertyName)

        colFilter.SelectedValues.Clear()

        If item.IsChecked Then

            For Each value In values
                colFilter.SelectedValues.Add(value)
            Next

        End If

        colFilter.IsActive = Not AreAllValuesSelected(colFilter,
                                                     values)

        BuildParameterFilterMenu(colFilter)
        UpdateFilterButton(colFilter)
        _parameterView.Refresh()

    End Sub

    ''' <summary>
    ''' Reseeds the selection with every offered value and marks the filter inactive, so the column
    ''' no longer restricts rows. The menu is not rebuilt here.
    ''' </summary>
    Private Sub ParameterFilterClear_Click(sender As Object,
                                           e As RoutedEventArgs)

        If String.IsNullOrWhiteSpace(_activeParameterFilterProperty) Then
            Return
        End If

        Dim colFilter As ColumnFilter = _parameterColumnFilters(_activeParameterFilterProperty)

        Dim values As List(Of String) = GetParameterDistinctValues(colFilter.PropertyName)

        colFilter.SelectedValues.Clear()

        For Each value In values
            colFilter.SelectedValues.Add(value)
        Next

        colFilter.IsActive = False

        UpdateFilterButton(colFilter)

        _parameterView.Refresh()

    End Sub

    ''' <summary>
    ''' Replaces any earlier sort with a single ascending sort on the property named in Tag. The
    ''' view then reorders its items by that property's values.
    ''' </summary>
    Private Sub ParameterFilterSortAscending_Click(
        sender As Object,
        e As RoutedEventArgs)

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)

        _parameterView.SortDescriptions.Clear()
        _parameterView.SortDescriptions.Add(New SortDescription(propertyName,
                                                                ListSortDirection.Ascending))

    End Sub

    ''' <summary>
    ''' Same as the ascending handler, with descending direction.
    ''' </summary>
    Private Sub ParameterFilterSortDescending_Click(
        sender As Object,
        e As RoutedEventArgs)

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)

        _parameterView.SortDescriptions.Clear()
        _parameterView.SortDescriptions.Add(New SortDescription(propertyName,
                                                                ListSortDirection.Descending))

    End Sub

    ''' <summary>
    ''' Bold text with "▼*" marks a column with an active filter, and normal text with "▼" marks one
    ''' without. A filter with no recorded button is skipped.
    ''' </summary>
    Private Shared Sub UpdateFilterButton(colFilter As ColumnFilter)

        If colFilter.Button Is Nothing Then
            Return
        End If

        If colFilter.IsActive Then
            colFilter.Button.FontWeight = FontWeights.Bold
            colFilter.Button.Content = "▼*"
        Else
            colFilter.Button.FontWeight = FontWeights.Normal
            colFilter.Button.Content = "▼"
        End If

    End Sub

    ''' <summary>
    ''' Each filter is cleared and its button restyled before the dictionaries are emptied; once
    ''' they are emptied, nothing here still points to those buttons. Menus are closed and active
    ''' names emptied so no menu built over the old rows stays usable. Sorts are dropped, and
    ''' Refresh re-runs the now filter-free predicates.
    ''' </summary>
    Private Sub ResetFilters()
        For Each colFilter In _parameterColumnFilters.Values
            colFilter.IsActive = False
            colFilter.SelectedValues.Clear()
            UpdateFilterButton(colFilter)
        Next

        For Each colFilter In _phaseUsageColumnFilters.Values
            colFilter.IsActive = False
            colFilter.SelectedValues.Clear()
            UpdateFilterButton(colFilter)
        Next

        For Each colFilter In _parameterChainsColumnFilters.Values
            colFilter.IsActive = False
            colFilter.SelectedValues.Clear()
            UpdateFilterButton(colFilter)
        Next

        _parameterColumnFilters.Clear()
        _phaseUsageColumnFilters.Clear()
        _parameterChainsColumnFilters.Clear()
        _activeParameterFilterProperty = ""
        _activePhaseUsageFilterProperty = ""
        _activeParameterChainsFilterProperty = ""
        _parameterFilterMenu.IsOpen = False
        _phaseUsageFilterMenu.IsOpen = False
        _parameterChainsFilterMenu.IsOpen = False

        _parameterView.SortDescriptions.Clear()
        _phaseUsageView.SortDescriptions.Clear()
        _parameterChainsView.SortDescriptions.Clear()

        _parameterView.Refresh()
        _phaseUsageView.Refresh()
        _parameterChainsView.Refresh()
    End Sub

    ''' <summary>
    ''' Phase usage version of GetParameterDistinctValues: the same other-filter narrowing,
    ''' case-insensitive Distinct, and blanks-first ordering.
    ''' </summary>
    Private Function GetPhaseUsageDistinctValues(propertyName As String) As List(Of String)

        Return _vm.PhaseUsages _
            .Where(Function(row) PhaseUsageRowMatchesOtherFilters(row, propertyName)) _
            .Select(Function(row) GetPhaseUsagePropertyValue(row, propertyName)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(value) If(String.IsNullOrWhiteSpace(value), vbNullChar, value),
                     StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Phase usage version of ParameterRowMatchesOtherFilters; the named column is skipped.
    ''' </summary>
    Private Function PhaseUsageRowMatchesOtherFilters(row As FhxPhaseUsage,
                                                  excludedPropertyName As String) As Boolean
        For Each colFilter In _phaseUsageColumnFilters.Values
            If Not colFilter.IsActive Then Continue For
            If String.Equals(colFilter.PropertyName, excludedPropertyName,
                         StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim value As String =
            GetPhaseUsagePropertyValue(row, colFilter.PropertyName)
            If Not colFilter.SelectedValues.Contains(value) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sets a single ascending sort on the phase usage view and closes its menu explicitly.
    ''' </summary>
    Private Sub PhaseUsageFilterSortAscending_Click(sender As Object, e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)

        _phaseUsageView.SortDescriptions.Clear()
        _phaseUsageView.SortDescriptions.Add(
        New SortDescription(propertyName, ListSortDirection.Ascending))

        _phaseUsageFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Sets a single descending sort on the phase usage view and closes its menu.
    ''' </summary>
    Private Sub PhaseUsageFilterSortDescending_Click(sender As Object, e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)

        _phaseUsageView.SortDescriptions.Clear()
        _phaseUsageView.SortDescriptions.Add(
        New SortDescription(propertyName, ListSortDirection.Descending))

        _phaseUsageFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Finds the filter by the Select All item's Tag rather than the active-name field. Ticked
    ''' selects all values and deactivates the filter. Unticked empties the selection and activates
    ''' it regardless of how many values exist. The menu is rebuilt after Refresh; an active empty
    ''' filter is not reseeded, so Select All stays unticked.
    ''' </summary>
    Private Sub PhaseUsageFilterSelectAll_Click(sender As Object, e As RoutedEventArgs)
        If _updatingPhaseUsageFilterMenu Then Return

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        Dim colFilter = _phaseUsageColumnFilters(propertyName)
        Dim values As List(Of String) = GetPhaseUsageDistinctValues(propertyName)

        colFilter.SelectedValues.Clear()

        If item.IsChecked Then
            For Each value In values
                colFilter.SelectedValues.Add(value)
            Next
            colFilter.IsActive = False
        Else
            colFilter.IsActive = True
        End If

        UpdateFilterButton(colFilter)
        _phaseUsageView.Refresh()
        BuildPhaseUsageFilterMenu(colFilter)
    End Sub

    ''' <summary>
    ''' Toggles one value and sets IsActive from whether every offered value is now selected. Unlike
    ''' the parameter handler, it restyles the button and refreshes the view before rebuilding the
    ''' menu.
    ''' </summary>
    Private Sub PhaseUsageFilterValue_Click(sender As Object, e As RoutedEventArgs)
        If _updatingPhaseUsageFilterMenu Then Return

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim colFilter = _phaseUsageColumnFilters(_activePhaseUsageFilterProperty)
        Dim value As String = CStr(item.Tag)

        If item.IsChecked Then
            colFilter.SelectedValues.Add(value)
        Else
            colFilter.SelectedValues.Remove(value)
        End If

        Dim values As List(Of String) =
        GetPhaseUsageDistinctValues(colFilter.PropertyName)
        colFilter.IsActive = Not AreAllValuesSelected(colFilter, values)

        UpdateFilterButton(colFilter)
        _phaseUsageView.Refresh()
        BuildPhaseUsageFilterMenu(colFilter)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Deactivates the filter and empties SelectedValues without reseeding them. An inactive filter
    ''' is skipped by the predicates, and the next menu build reseeds it.
    ''' </summary>
    Private Sub PhaseUsageFilterClear_Click(sender As Object, e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        Dim colFilter = _phaseUsageColumnFilters(propertyName)

        colFilter.IsActive = False
        colFilter.SelectedValues.Clear()
        UpdateFilterButton(colFilter)

        _phaseUsageView.Refresh()
        _phaseUsageFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Chain version of the distinct-value builder, with the same narrowing and ordering.
    ''' </summary>
    Private Function GetParameterChainsDistinctValues(propertyName As String) As List(Of String)
        Return _vm.ParameterChains _
            .Where(Function(row) ParameterChainsRowMatchesOtherFilters(row, propertyName)) _
            .Select(Function(row) GetParameterChainsPropertyValue(row, propertyName)) _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .OrderBy(Function(value) If(String.IsNullOrWhiteSpace(value), vbNullChar, value),
                     StringComparer.OrdinalIgnoreCase) _
            .ToList()
    End Function

    ''' <summary>
    ''' Chain version of the other-filters test; the named column is skipped.
    ''' </summary>
    Private Function ParameterChainsRowMatchesOtherFilters(row As FhxParameterChain,
                                                       excludedPropertyName As String) _
                                                       As Boolean
        For Each colFilter In _parameterChainsColumnFilters.Values
            If Not colFilter.IsActive Then Continue For

            If String.Equals(colFilter.PropertyName, excludedPropertyName,
                         StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim value As String = GetParameterChainsPropertyValue(row, colFilter.PropertyName)
            If Not colFilter.SelectedValues.Contains(value) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Sets a single ascending sort on the chain view and closes its menu.
    ''' </summary>
    Private Sub ParameterChainsFilterSortAscending_Click(sender As Object,
                                                         e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        _parameterChainsView.SortDescriptions.Clear()
        _parameterChainsView.SortDescriptions.Add(
        New SortDescription(propertyName, ListSortDirection.Ascending))
        _parameterChainsFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Sets a single descending sort on the chain view and closes its menu.
    ''' </summary>
    Private Sub ParameterChainsFilterSortDescending_Click(sender As Object,
                                                          e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        _parameterChainsView.SortDescriptions.Clear()
        _parameterChainsView.SortDescriptions.Add(
        New SortDescription(propertyName, ListSortDirection.Descending))
        _parameterChainsFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Finds the filter through Tag. Ticked selects all and deactivates the filter; unticked
    ''' empties the selection and activates it, so every row with a value is hidden. The menu is
    ''' rebuilt after the view refresh.
    ''' </summary>
    Private Sub ParameterChainsFilterSelectAll_Click(sender As Object,
                                                     e As RoutedEventArgs)
        If _updatingParameterChainsFilterMenu Then Return

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        Dim colFilter = _parameterChainsColumnFilters(propertyName)
        Dim values As List(Of String) = GetParameterChainsDistinctValues(propertyName)

        colFilter.SelectedValues.Clear()
        If item.IsChecked Then
            For Each value In values
                colFilter.SelectedValues.Add(value)
            Next
            colFilter.IsActive = False
        Else
            colFilter.IsActive = True
        End If

        UpdateFilterButton(colFilter)
        _parameterChainsView.Refresh()
        BuildParameterChainsFilterMenu(colFilter)
    End Sub

    ''' <summary>
    ''' Toggles one chain value, recomputes IsActive against the offered values, restyles the
    ''' button, refreshes the view, and then rebuilds the menu.
    ''' </summary>
    Private Sub ParameterChainsFilterValue_Click(sender As Object, e As RoutedEventArgs)
        If _updatingParameterChainsFilterMenu Then Return

        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim colFilter = _parameterChainsColumnFilters(_activeParameterChainsFilterProperty)
        Dim value As String = CStr(item.Tag)

        If item.IsChecked Then
            colFilter.SelectedValues.Add(value)
        Else
            colFilter.SelectedValues.Remove(value)
        End If

        Dim values As List(Of String) = GetParameterChainsDistinctValues(colFilter.PropertyName)
        colFilter.IsActive = Not AreAllValuesSelected(colFilter, values)

        UpdateFilterButton(colFilter)
        _parameterChainsView.Refresh()
        BuildParameterChainsFilterMenu(colFilter)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Deactivates and empties the chain filter, refreshes the view, and closes the menu; the next
    ''' menu build reseeds the values.
    ''' </summary>
    Private Sub ParameterChainsFilterClear_Click(sender As Object, e As RoutedEventArgs)
        Dim item As MenuItem = DirectCast(sender, MenuItem)
        Dim propertyName As String = CStr(item.Tag)
        Dim colFilter = _parameterChainsColumnFilters(propertyName)

        colFilter.IsActive = False
        colFilter.SelectedValues.Clear()
        UpdateFilterButton(colFilter)
        _parameterChainsView.Refresh()
        _parameterChainsFilterMenu.IsOpen = False
    End Sub

    ''' <summary>
    ''' Several files can be chosen at once. Paths already loaded are skipped with a
    ''' case-insensitive comparison, and the check also covers files added earlier in the same loop.
    ''' The wait cursor is removed in Finally whether or not loading succeeds.
    ''' </summary>
    Private Sub OpenFhx_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New OpenFileDialog() With {
            .Title = "Open DeltaV FHX Files",
            .Filter = "DeltaV FHX files (*.fhx)|*.fhx|All files (*.*)|*.*",
            .Multiselect = True
        }

        If dialog.ShowDialog() <> True Then Return

        Mouse.OverrideCursor = Cursors.Wait

        Try
            ' IsChecked is a nullable Boolean, so comparing with True treats an indeterminate
            ' state as unticked.
            If ClearBeforeImport.IsChecked = True Then
                _loadedDocuments.Clear()
            End If

            For Each filePath As String In dialog.FileNames
                If _loadedDocuments.Any(
                Function(d)
                    Return String.Equals(d.FilePath, filePath,
                        StringComparison.OrdinalIgnoreCase)
                End Function) Then
                    Continue For
                End If

                ' If a load throws, the remaining files are skipped and control jumps to Catch
                ' without running RefreshLoadedFiles or AnalyzeLoadedFiles.
                _loadedDocuments.Add(FhxLoader.Load(filePath))
            Next

            RefreshLoadedFiles()
            AnalyzeLoadedFiles()

        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "DVRecipe", MessageBoxButton.OK,
                        MessageBoxImage.Error)

            ' Status is followed by Notify so that bindings to it read the new text.
            _vm.Status = "Error loading FHX."
            _vm.Notify("Status")
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Analyses all loaded documents and rebuilds every view-model collection from the result.
    ''' Filters and sorts are reset first so selections made over the old rows do not apply to the
    ''' new ones.
    ''' </summary>
    Private Sub AnalyzeLoadedFiles()

        Dim analysis As FhxRecipeAnalysis = FhxRecipeAnalyzer.Analyze(_loadedDocuments)

        ResetFilters()

        _vm.Recipes.Clear()
        _vm.RecipeTreeRoots.Clear()
        _vm.PhaseUsages.Clear()
        _vm.ParameterUsages.Clear()
        _vm.ParameterFlows.Clear()
        _vm.ParameterChains.Clear()
        _vm.ParameterAnalysisRows.Clear()

        For Each recipe In analysis.Recipes
            _vm.Recipes.Add(recipe)
        Next

        For Each rootNode In analysis.RecipeTreeRoots
            _vm.RecipeTreeRoots.Add(rootNode)
        Next

        ' Phase usages are ordered by phase and then recipe path. The other lists use their own
        ' keys, and that order is what the grids show until a sort is chosen from a menu.
        For Each usage In analysis.PhaseUsages _
                                  .OrderBy(Function(x) x.Phase) _
                                  .ThenBy(Function(x) x.RecipePath)
            _vm.PhaseUsages.Add(usage)
        Next

        For Each parameterUsage In analysis.ParameterUsages _
                                              .OrderBy(Function(x) x.RecipeType) _
                                              .ThenBy(Function(x) x.Recipe) _
                                              .ThenBy(Function(x) x.SourceLine)
            _vm.ParameterUsages.Add(parameterUsage)
        Next

        For Each parameterFlow In analysis.ParameterFlows _
                                           .OrderBy(Function(x) x.ParentRecipe) _
                                           .ThenBy(Function(x) x.StepName) _
                                           .ThenBy(Function(x) x.ChildParameter)

            _vm.ParameterFlows.Add(parameterFlow)

        Next

        For Each chain In analysis.ParameterChains _
                                  .OrderBy(Function(x) x.RootRecipeType) _
                                  .ThenBy(Function(x) x.RootRecipe) _
                                  .ThenBy(Function(x) x.RootParameter) _
                                  .ThenBy(Function(x) x.Path)
            _vm.ParameterChains.Add(chain)
        Next

        For Each parameterAnalysisRow In analysis.ParameterAnalysisRows _
                                            .OrderBy(Function(x) x.ProcedureName) _
                                            .ThenBy(Function(x) x.ProcedureParameter) _
                                            .ThenBy(Function(x) x.UnitProcedureStep) _
                                            .ThenBy(Function(x) x.OperationStep) _
                                            .ThenBy(Function(x) x.PhaseStep)

            _vm.ParameterAnalysisRows.Add(parameterAnalysisRow)

        Next


        ' The status reports three counts; flows and chains are loaded but not counted. Example:
        ' "4 recipes; 12 phase usages; 90 parameter entries."
        _vm.Status = $"{_vm.Recipes.Count} recipes; " &
                     $"{_vm.PhaseUsages.Count} phase usages; " &
                     $"{_vm.ParameterUsages.Count} parameter entries."

        _vm.Notify("Status")

    End Sub

    ''' <summary>
    ''' Writes Recipe Structure, Phase Usage, Parameters and Chains sheets from the full view-model
    ''' collections, so grid filters and sorts do not change the export. Nothing is written before a
    ''' recipe has been loaded. Any exception is shown in a message box, and the status keeps its
    ''' old text.
    ''' </summary>
    Private Sub ExportExcel_Click(sender As Object, e As RoutedEventArgs)
        If _vm.Recipes.Count = 0 Then
            MessageBox.Show(Me, "Load and analyse FHX files first.",
                            "DVRecipe", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim dialog As New SaveFileDialog() With
        {
            .Title = "Export DVRecipe Analysis",
            .Filter = "Excel workbook (*.xlsx)|*.xlsx",
            .FileName = "DVRecipe-Analysis.xlsx"
        }

        If dialog.ShowDialog() <> True Then
            Return
        End If

        Mouse.OverrideCursor = Cursors.Wait

        Try
            Using workbook As New XLWorkbook()
                Dim structureSheet As IXLWorksheet = workbook.Worksheets.Add("Recipe Structure")
                structureSheet.Cell(1, 1).Value = "Recipe Type"
                structureSheet.Cell(1, 2).Value = "Recipe"
                structureSheet.Cell(1, 3).Value = "Level"
                structureSheet.Cell(1, 4).Value = "Item"
                structureSheet.Cell(1, 5).Value = "Definition"
                structureSheet.Cell(1, 6).Value = "Definition Type"
                structureSheet.Cell(1, 7).Value = "Status"
                structureSheet.Cell(1, 8).Value = "Path"
                structureSheet.Cell(1, 9).Value = "Source File"

                Dim structureRow As Integer = 2
                For Each rootNode In _vm.RecipeTreeRoots
                    ' A root with no Recipe object gets an empty recipe type and its display name
                    ' as the recipe name. Those two values are repeated on every row of its
                    ' subtree.
                    Dim recipeType As String = If(rootNode.Recipe IsNot Nothing, rootNode.Recipe.RecipeType, "")
                    Dim recipeName As String = If(rootNode.Recipe IsNot Nothing, rootNode.Recipe.Name, rootNode.DisplayName)

                    ' structureRow is passed ByRef, so the recursion moves it past every row it
                    ' writes.
                    ExportRecipeTreeNode(structureSheet, rootNode, recipeType, recipeName, 0, rootNode.DisplayName, structureRow)
                Next

                FormatWorksheet(structureSheet)
                ' Columns 1 to 7 fit their contents, while the Path column gets a fixed width of
                ' 80 with wrapping because chained paths can be long.
                structureSheet.Columns(1, 7).AdjustToContents()
                structureSheet.Column(8).Width = 80
                structureSheet.Column(8).Style.Alignment.WrapText = True
                structureSheet.Column(9).AdjustToContents()

                ' Phase Usage
                Dim phaseUsageSheet As IXLWorksheet = workbook.Worksheets.Add("Phase Usage")
                phaseUsageSheet.Cell(1, 1).Value = "Phase"
                phaseUsageSheet.Cell(1, 2).Value = "Status"
                phaseUsageSheet.Cell(1, 3).Value = "Procedure"
                phaseUsageSheet.Cell(1, 4).Value = "Unit Procedure"
                phaseUsageSheet.Cell(1, 5).Value = "Operation"
                phaseUsageSheet.Cell(1, 6).Value = "Step"
                phaseUsageSheet.Cell(1, 7).Value = "Path"
                phaseUsageSheet.Cell(1, 8).Value = "Source File"

                Dim phaseUsageRow As Integer = 2
                For Each phaseUsage In _vm.PhaseUsages
                    phaseUsageSheet.Cell(phaseUsageRow, 1).Value = phaseUsage.Phase
                    phaseUsageSheet.Cell(phaseUsageRow, 2).Value = phaseUsage.PhaseStatus
                    phaseUsageSheet.Cell(phaseUsageRow, 3).Value = phaseUsage.ProcedureName
                    phaseUsageSheet.Cell(phaseUsageRow, 4).Value = phaseUsage.UnitProcedureName
                    phaseUsageSheet.Cell(phaseUsageRow, 5).Value = phaseUsage.OperationName
                    phaseUsageSheet.Cell(phaseUsageRow, 6).Value = phaseUsage.StepName
                    phaseUsageSheet.Cell(phaseUsageRow, 7).Value = phaseUsage.RecipePath
                    phaseUsageSheet.Cell(phaseUsageRow, 8).Value = phaseUsage.SourceFile
                    phaseUsageRow += 1
                Next

                FormatWorksheet(phaseUsageSheet)
                phaseUsageSheet.Columns(1, 6).AdjustToContents()
                phaseUsageSheet.Column(7).Width = 80
                phaseUsageSheet.Column(7).Style.Alignment.WrapText = True
                phaseUsageSheet.Column(8).AdjustToContents()

                ' Parameters
                Dim parameterSheet As IXLWorksheet = workbook.Worksheets.Add("Parameters")

                ' Row 1 holds group titles over merged ranges of 6, 6, 6 and 7 columns. The Phase
                ' group is one wider because it adds an Origin column. Row 2 holds column titles,
                ' and data starts at row 3.
                parameterSheet.Range(1, 1, 1, 6).Merge()
                parameterSheet.Cell(1, 1).Value = "Procedure"

                parameterSheet.Range(1, 7, 1, 12).Merge()
                parameterSheet.Cell(1, 7).Value = "Unit Procedure"

                parameterSheet.Range(1, 13, 1, 18).Merge()
                parameterSheet.Cell(1, 13).Value = "Operation"

                parameterSheet.Range(1, 19, 1, 25).Merge()
                parameterSheet.Cell(1, 19).Value = "Phase"

                parameterSheet.Cell(2, 1).Value = "Name"
                parameterSheet.Cell(2, 2).Value = "Parameter"
                parameterSheet.Cell(2, 3).Value = "Low"
                parameterSheet.Cell(2, 4).Value = "High"
                parameterSheet.Cell(2, 5).Value = "Units"
                parameterSheet.Cell(2, 6).Value = "Current Value"

                parameterSheet.Cell(2, 7).Value = "Step"
                parameterSheet.Cell(2, 8).Value = "Parameter"
                parameterSheet.Cell(2, 9).Value = "Low"
                parameterSheet.Cell(2, 10).Value = "High"
                parameterSheet.Cell(2, 11).Value = "Units"
                parameterSheet.Cell(2, 12).Value = "Current Value"

                parameterSheet.Cell(2, 13).Value = "Step"
                parameterSheet.Cell(2, 14).Value = "Parameter"
                parameterSheet.Cell(2, 15).Value = "Low"
                parameterSheet.Cell(2, 16).Value = "High"
                parameterSheet.Cell(2, 17).Value = "Units"
                parameterSheet.Cell(2, 18).Value = "Current Value"

                parameterSheet.Cell(2, 19).Value = "Step"
                parameterSheet.Cell(2, 20).Value = "Parameter"
                parameterSheet.Cell(2, 21).Value = "Origin"
                parameterSheet.Cell(2, 22).Value = "Low"
                parameterSheet.Cell(2, 23).Value = "High"
                parameterSheet.Cell(2, 24).Value = "Units"
                parameterSheet.Cell(2, 25).Value = "Current Value"

                Dim parameterRow As Integer = 3

                For Each parameterAnalysisRow In _vm.ParameterAnalysisRows

                    parameterSheet.Cell(parameterRow, 1).Value = parameterAnalysisRow.ProcedureName
                    parameterSheet.Cell(parameterRow, 2).Value = parameterAnalysisRow.ProcedureParameter
                    ' Limits and current values go through SetExcelParameterValue with the type of
                    ' the same level, so real and integer parameters land as numbers rather than
                    ' text.
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 3),
                                       parameterAnalysisRow.ProcedureLowLimit,
                                       parameterAnalysisRow.ProcedureParameterType)
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 4),
                                       parameterAnalysisRow.ProcedureHighLimit,
                                       parameterAnalysisRow.ProcedureParameterType)
                    parameterSheet.Cell(parameterRow, 5).Value = parameterAnalysisRow.ProcedureUnits
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 6),
                                       parameterAnalysisRow.ProcedureCurrentValue,
                                       parameterAnalysisRow.ProcedureParameterType)

                    parameterSheet.Cell(parameterRow, 7).Value = parameterAnalysisRow.UnitProcedureStep
                    parameterSheet.Cell(parameterRow, 8).Value = parameterAnalysisRow.UnitProcedureParameter
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 9),
                                       parameterAnalysisRow.UnitProcedureLowLimit,
                                       parameterAnalysisRow.UnitProcedureParameterType)
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 10),
                                       parameterAnalysisRow.UnitProcedureHighLimit,
                                       parameterAnalysisRow.UnitProcedureParameterType)
                    parameterSheet.Cell(parameterRow, 11).Value = parameterAnalysisRow.UnitProcedureUnits
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 12),
                                       parameterAnalysisRow.UnitProcedureCurrentValue,
                                       parameterAnalysisRow.UnitProcedureParameterType)

                    parameterSheet.Cell(parameterRow, 13).Value = parameterAnalysisRow.OperationStep
                    parameterSheet.Cell(parameterRow, 14).Value = parameterAnalysisRow.OperationParameter
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 15),
                                       parameterAnalysisRow.OperationLowLimit,
                                       parameterAnalysisRow.OperationParameterType)
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 16),
                                       parameterAnalysisRow.OperationHighLimit,
                                       parameterAnalysisRow.OperationParameterType)
                    parameterSheet.Cell(parameterRow, 17).Value = parameterAnalysisRow.OperationUnits
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 18),
                                       parameterAnalysisRow.OperationCurrentValue,
                                       parameterAnalysisRow.OperationParameterType)

                    parameterSheet.Cell(parameterRow, 19).Value = parameterAnalysisRow.PhaseStep
                    parameterSheet.Cell(parameterRow, 20).Value = parameterAnalysisRow.PhaseParameter
                    parameterSheet.Cell(parameterRow, 21).Value = parameterAnalysisRow.PhaseOrigin
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 22),
                                       parameterAnalysisRow.PhaseLowLimit,
                                       parameterAnalysisRow.PhaseParameterType)
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 23),
                                       parameterAnalysisRow.PhaseHighLimit,
                                       parameterAnalysisRow.PhaseParameterType)
                    parameterSheet.Cell(parameterRow, 24).Value = parameterAnalysisRow.PhaseUnits
                    SetExcelParameterValue(parameterSheet.Cell(parameterRow, 25),
                                       parameterAnalysisRow.PhaseCurrentValue,
                                       parameterAnalysisRow.PhaseParameterType)

                    parameterRow += 1

                Next

                ' Uses its own formatter because this sheet has two header rows and its definition
                ' columns are highlighted.
                FormatParametersWorksheet(parameterSheet)

                ' Parameter Chains
                Dim chainSheet As IXLWorksheet = workbook.Worksheets.Add("Chains")
                chainSheet.Cell(1, 1).Value = "Root Recipe Type"
                chainSheet.Cell(1, 2).Value = "Root Recipe"
                chainSheet.Cell(1, 3).Value = "Root Parameter"
                chainSheet.Cell(1, 4).Value = "Origin"
                chainSheet.Cell(1, 5).Value = "Path"
                chainSheet.Cell(1, 6).Value = "End Definition"
                chainSheet.Cell(1, 7).Value = "End Type"
                chainSheet.Cell(1, 8).Value = "End Parameter"
                chainSheet.Cell(1, 9).Value = "Status"
                chainSheet.Cell(1, 10).Value = "Direction"
                chainSheet.Cell(1, 11).Value = "Type"
                chainSheet.Cell(1, 12).Value = "Current Value"
                chainSheet.Cell(1, 13).Value = "Low"
                chainSheet.Cell(1, 14).Value = "High"
                chainSheet.Cell(1, 15).Value = "Units"

                Dim chainRow As Integer = 2
                For Each chain In _vm.ParameterChains
                    chainSheet.Cell(chainRow, 1).Value = chain.RootRecipeType
                    chainSheet.Cell(chainRow, 2).Value = chain.RootRecipe
                    chainSheet.Cell(chainRow, 3).Value = chain.RootParameter
                    chainSheet.Cell(chainRow, 4).Value = chain.RootOrigin
                    chainSheet.Cell(chainRow, 5).Value = chain.Path
                    chainSheet.Cell(chainRow, 6).Value = chain.EndDefinition
                    chainSheet.Cell(chainRow, 7).Value = chain.EndDefinitionType
                    chainSheet.Cell(chainRow, 8).Value = chain.EndParameter
                    chainSheet.Cell(chainRow, 9).Value = chain.EndStatus
                    chainSheet.Cell(chainRow, 10).Value = chain.EndParameterDirection
                    chainSheet.Cell(chainRow, 11).Value = chain.EndParameterType
                    ' Chain current value and limits are typed by the end parameter's type, in the
                    ' same way as the Parameters sheet.
                    SetExcelParameterValue(chainSheet.Cell(chainRow, 12),
                                       chain.EndCurrentValue,
                                       chain.EndParameterType)
                    SetExcelParameterValue(chainSheet.Cell(chainRow, 13),
                                       chain.EndLowLimit,
                                       chain.EndParameterType)
                    SetExcelParameterValue(chainSheet.Cell(chainRow, 14),
                                       chain.EndHighLimit,
                                       chain.EndParameterType)
                    chainSheet.Cell(chainRow, 15).Value = chain.EndUnits
                    chainRow += 1
                Next

                FormatWorksheet(chainSheet)
                chainSheet.Columns(1, 4).AdjustToContents()
                chainSheet.Column(5).Width = 80
                chainSheet.Column(5).Style.Alignment.WrapText = True
                chainSheet.Columns(6, 15).AdjustToContents()

                ' Recipe Structure is made both the active and the selected tab before saving.
                workbook.Worksheet("Recipe Structure").SetTabActive()
                workbook.Worksheet("Recipe Structure").SetTabSelected()
                ' SaveAs runs inside Using, so the workbook is disposed once it has been written.
                workbook.SaveAs(dialog.FileName)
            End Using

            _vm.Status = $"Exported {System.IO.Path.GetFileName(dialog.FileName)}."
            _vm.Notify("Status")

        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Export Excel", MessageBoxButton.OK,
                            MessageBoxImage.Error)
        Finally
            Mouse.OverrideCursor = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the node, then its children depth-first, so each parent appears directly above its
    ''' subtree. Level starts at 0 for roots. The path joins display names with " → ". Example: root
    ''' P1 with child U1 and grandchild O1 gives rows P1 (0, "P1"), U1 (1, "P1 → U1"), O1 (2, "P1 →
    ''' U1 → O1").
    ''' </summary>
    Private Sub ExportRecipeTreeNode(sheet As IXLWorksheet,
                                 node As FhxRecipeTreeNode,
                                 recipeType As String,
                                 recipeName As String,
                                 level As Integer,
                                 nodePath As String,
                                 ByRef row As Integer)

        sheet.Cell(row, 1).Value = recipeType
        sheet.Cell(row, 2).Value = recipeName
        sheet.Cell(row, 3).Value = level
        sheet.Cell(row, 4).Value = node.DisplayName
        sheet.Cell(row, 5).Value = node.Definition
        sheet.Cell(row, 6).Value = node.DefinitionType
        sheet.Cell(row, 7).Value = node.Status
        sheet.Cell(row, 8).Value = nodePath
        sheet.Cell(row, 9).Value = node.SourceFile

        row += 1

        For Each child In node.Children
            ExportRecipeTreeNode(
            sheet,
            child,
            recipeType,
            recipeName,
            level + 1,
            nodePath & " → " & child.DisplayName,
            row)
        Next

    End Sub

    ''' <summary>
    ''' Styles row 1 across the used columns as the header, puts thin borders and top alignment on
    ''' the used range, shades empty cells light grey, freezes the header row, and adds an
    ''' AutoFilter. A sheet with nothing in it has no used range and is left unformatted.
    ''' </summary>
    Private Shared Sub FormatWorksheet(sheet As IXLWorksheet)

        Dim dataRange As IXLRange = sheet.RangeUsed()
        If dataRange Is Nothing Then Return

        Dim headerStyle = sheet.Range(1,
                              dataRange.FirstColumn().ColumnNumber(), 1,
                              dataRange.LastColumn().ColumnNumber()).Style

        headerStyle.Font.Bold = True
        headerStyle.Fill.BackgroundColor = XLColor.FromHtml("#64AEB3")

        With dataRange.Style
            .Border.TopBorder = XLBorderStyleValues.Thin
            .Border.BottomBorder = XLBorderStyleValues.Thin
            .Border.LeftBorder = XLBorderStyleValues.Thin
            .Border.RightBorder = XLBorderStyleValues.Thin
            .Alignment.Vertical = XLAlignmentVerticalValues.Top
        End With

        ' IsEmpty is used here, so a cell holding only spaces is not shaded. The Parameters sheet
        ' instead tests for whitespace.
        For Each cell In dataRange.Cells()

            If cell.IsEmpty() Then
                cell.Style.Fill.BackgroundColor = XLColor.LightGray
            End If

        Next

        sheet.Row(1).Height = 22
        sheet.SheetView.FreezeRows(1)

        dataRange.SetAutoFilter()

    End Sub

    ''' <summary>
    ''' Formats the two header rows separately, shades blank data cells, highlights filled
    ''' definition cells, freezes both header rows, puts the AutoFilter on the column-title row,
    ''' then fits columns and caps selected widths.
    ''' </summary>
    Private Shared Sub FormatParametersWorksheet(sheet As IXLWorksheet)

        Dim dataRange As IXLRange = sheet.RangeUsed()
        If dataRange Is Nothing Then Return

        Dim lastRow As Integer = dataRange.LastRow().RowNumber()
        Dim lastColumn As Integer = dataRange.LastColumn().ColumnNumber()

        Dim groupHeaderStyle = sheet.Range(1, 1, 1, lastColumn).Style
        groupHeaderStyle.Font.Bold = True
        groupHeaderStyle.Fill.BackgroundColor = XLColor.FromHtml("#E7EEF8")
        groupHeaderStyle.Alignment.Horizontal = XLAlignmentHorizontalValues.Center
        groupHeaderStyle.Alignment.Vertical = XLAlignmentVerticalValues.Center

        Dim columnHeaderStyle = sheet.Range(2, 1, 2, lastColumn).Style
        columnHeaderStyle.Font.Bold = True
        columnHeaderStyle.Fill.BackgroundColor = XLColor.FromHtml("#D8D8D8")
        columnHeaderStyle.Alignment.Vertical = XLAlignmentVerticalValues.Center

        With dataRange.Style
            .Alignment.Vertical = XLAlignmentVerticalValues.Top
            .Border.TopBorder = XLBorderStyleValues.Thin
            .Border.BottomBorder = XLBorderStyleValues.Thin
            .Border.LeftBorder = XLBorderStyleValues.Thin
            .Border.RightBorder = XLBorderStyleValues.Thin
        End With

        ' A sheet with only the two header rows has a last row of 2, which skips the data-cell
        ' pass.
        If lastRow >= 3 Then

            For r = 3 To lastRow

                For c = 1 To lastColumn
                    ' GetString followed by a whitespace test treats cleared cells and cells with
                    ' only spaces alike as blank.
                    If String.IsNullOrWhiteSpace(sheet.Cell(r, c).GetString()) Then
                        sheet.Cell(r, c).Style.Fill.BackgroundColor = XLColor.FromHtml("#E8E8E8")
                    End If
                Next

                ' Columns 1, 7, 13 and 19 hold the procedure name and the three step names that
                ' start each group.
                FormatParameterDefinitionCell(sheet.Cell(r, 1))
                FormatParameterDefinitionCell(sheet.Cell(r, 7))
                FormatParameterDefinitionCell(sheet.Cell(r, 13))
                FormatParameterDefinitionCell(sheet.Cell(r, 19))

            Next

        End If

        sheet.Row(1).Height = 22
        sheet.Row(2).Height = 22
        sheet.SheetView.FreezeRows(2)

        ' Starting the filter range at row 2 puts the filter buttons on the column titles rather
        ' than on the merged group row.
        sheet.Range(2, 1, lastRow, lastColumn).SetAutoFilter()

        ' Width capping runs after auto-fit, so a long name is trimmed to the cap while a short
        ' column keeps its fitted width.
        sheet.Columns(1, lastColumn).AdjustToContents()

        SetParameterColumnWidth(sheet, 1, 24)
        SetParameterColumnWidth(sheet, 2, 24)
        SetParameterColumnWidth(sheet, 6, 16)

        SetParameterColumnWidth(sheet, 7, 24)
        SetParameterColumnWidth(sheet, 8, 24)
        SetParameterColumnWidth(sheet, 12, 16)

        SetParameterColumnWidth(sheet, 13, 24)
        SetParameterColumnWidth(sheet, 14, 24)
        SetParameterColumnWidth(sheet, 18, 16)

        SetParameterColumnWidth(sheet, 19, 24)
        SetParameterColumnWidth(sheet, 20, 24)
        SetParameterColumnWidth(sheet, 25, 16)

    End Sub

    ''' <summary>
    ''' Blank cells keep the grey shading from the earlier pass, while a named definition gets the
    ''' group colour and bold text.
    ''' </summary>
    Private Shared Sub FormatParameterDefinitionCell(cell As IXLCell)

        If String.IsNullOrWhiteSpace(cell.GetString()) Then
            Return
        End If

        cell.Style.Fill.BackgroundColor = XLColor.FromHtml("#E7EEF8")
        cell.Style.Font.Bold = True

    End Sub

    ''' <summary>
    ''' Only narrows a column. Example: a fitted width of 40 with a maximum of 24 becomes 24, while
    ''' a fitted width of 12 stays 12.
    ''' </summary>
    Private Shared Sub SetParameterColumnWidth(sheet As IXLWorksheet,
                                               columnNumber As Integer,
                                               maximumWidth As Double)

        If sheet.Column(columnNumber).Width > maximumWidth Then
            sheet.Column(columnNumber).Width = maximumWidth
        End If

    End Sub

    ''' <summary>
    ''' Shows the message returned by the license dialog. If a license is present afterwards, the
    ''' status is replaced with its user, organisation and expiry date in dd-MMM-yyyy form. Nothing
    ''' happens when the running application is not App.
    ''' </summary>
    Private Sub License_Enter_Click(sender As Object, e As RoutedEventArgs)
        Dim currentApp As App = TryCast(Application.Current, App)

        If currentApp IsNot Nothing Then
            Dim message As String = currentApp.ReplaceLicenseViaDialog()
            _vm.Status = message
            If currentApp.CurrentLicense IsNot Nothing Then
                _vm.Status = $"Licensed to {currentApp.CurrentLicense.LicenseUser} - " &
                         $"{currentApp.CurrentLicense.Organisation}, expires " &
                         $"{currentApp.CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
            End If
            _vm.Notify("Status")
        End If
    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New AboutWindow() With {.Owner = Me}
        dialog.ShowDialog()
    End Sub

    Private Sub Exit_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Sub RecipeTree_SelectedItemChanged(sender As Object,
                                               e As RoutedPropertyChangedEventArgs(Of Object))
        ' A selected item that is not an FhxRecipeTreeNode leaves the selected node as Nothing.
        _vm.SelectedTreeNode = TryCast(e.NewValue, FhxRecipeTreeNode)
    End Sub

    ''' <summary>
    ''' Shows "No FHX files loaded." for none, the file name for one, and a count for more than one.
    ''' </summary>
    Private Sub RefreshLoadedFiles()

        If _loadedDocuments.Count = 0 Then
            LoadedFilesText.Text = "No FHX files loaded."
        ElseIf _loadedDocuments.Count = 1 Then
            LoadedFilesText.Text = Path.GetFileName(_loadedDocuments(0).FilePath)
        Else
            LoadedFilesText.Text = $"{_loadedDocuments.Count} FHX files loaded."
        End If

    End Sub

    ''' <summary>
    ''' Lists the loaded file names numbered from 1, in load order.
    ''' </summary>
    Private Sub LoadedFiles_Click(sender As Object,
                                  e As RoutedEventArgs)

        If _loadedDocuments.Count = 0 Then

            MessageBox.Show(Me,
                            "No FHX files are currently loaded.",
                            "Loaded FHX Files",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information)

            Return

        End If

        Dim lines As New List(Of String)

        For fileIndex As Integer = 0 To _loadedDocuments.Count - 1

            lines.Add(
            $"{fileIndex + 1}. {Path.GetFileName(_loadedDocuments(fileIndex).FilePath)}")

        Next

        MessageBox.Show(Me,
                        String.Join(Environment.NewLine, lines),
                        "Loaded FHX Files",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)

    End Sub

    ''' <summary>
    ''' Finds the first ScrollViewer inside the grid and mirrors its horizontal offset onto the
    ''' group header band. Removing the handler before adding it keeps a repeated Loaded event from
    ''' attaching it twice; removing a handler that is not attached does nothing.
    ''' </summary>
    Private Sub ParameterDataGrid_Loaded(sender As Object,
                                         e As RoutedEventArgs) Handles ParameterDataGrid.Loaded

        Dim dataGridScrollViewer As ScrollViewer =
            FindVisualChild(Of ScrollViewer)(ParameterDataGrid)

        If dataGridScrollViewer Is Nothing Then
            Return
        End If

        RemoveHandler dataGridScrollViewer.ScrollChanged,
            AddressOf ParameterDataGrid_ScrollChanged

        AddHandler dataGridScrollViewer.ScrollChanged,
            AddressOf ParameterDataGrid_ScrollChanged

        ' Aligns the header band at once, in case the grid is already scrolled when it loads.
        ParameterGroupHeaderScrollViewer.ScrollToHorizontalOffset(
        dataGridScrollViewer.HorizontalOffset)

    End Sub

    ''' <summary>
    ''' Mirrors only horizontal movement, so the group headers stay above their columns while
    ''' vertical scrolling is ignored.
    ''' </summary>
    Private Sub ParameterDataGrid_ScrollChanged(sender As Object,
                                                e As ScrollChangedEventArgs)

        If e.HorizontalChange = 0 Then
            Return
        End If

        Dim dataGridScrollViewer As ScrollViewer =
            TryCast(sender, ScrollViewer)

        If dataGridScrollViewer Is Nothing Then
            Return
        End If

        ParameterGroupHeaderScrollViewer.ScrollToHorizontalOffset(
        dataGridScrollViewer.HorizontalOffset)

    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree. Each child is tested before its descendants, and the
    ''' first match is returned. The parent itself is not tested. A null parent, or no match,
    ''' returns Nothing.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(
    parentElement As DependencyObject) As T

        If parentElement Is Nothing Then
            Return Nothing
        End If

        Dim childCount As Integer = VisualTreeHelper.GetChildrenCount(parentElement)

        For childIndex As Integer = 0 To childCount - 1

            Dim child As DependencyObject =
            VisualTreeHelper.GetChild(parentElement, childIndex)

            If TypeOf child Is T Then
                Return DirectCast(child, T)
            End If

            Dim descendant As T =
            FindVisualChild(Of T)(child)

            If descendant IsNot Nothing Then
                Return descendant
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' A Recipe Structure selection takes precedence over a Parameters row. The recipe diagram
    ''' receives ToList copies of the full parameter and chain collections, plus the procedure, unit
    ''' procedure and operation names that enclose the node.
    ''' </summary>
    Private Sub ViewDiagram_Click(sender As Object, e As RoutedEventArgs)

        Dim recipeNode As FhxRecipeTreeNode = TryCast(RecipeTree.SelectedItem,
                                                  FhxRecipeTreeNode)

        If recipeNode IsNot Nothing Then

            Dim nodeContext As RecipeNodeContext = GetRecipeNodeContext(recipeNode)

            Dim recipeWindow As New RecipeDiagramWindow(
                recipeNode,
                _vm.ParameterAnalysisRows.ToList(),
                _vm.ParameterChains.ToList(),
                nodeContext.ProcedureName,
                nodeContext.UnitProcedureStep,
                nodeContext.OperationStep) With {.Owner = Me}

            recipeWindow.ShowDialog()

            Return

        End If

        Dim parameterRow As FhxParameterAnalysisRow =
        TryCast(ParameterDataGrid.SelectedItem, FhxParameterAnalysisRow)

        If parameterRow IsNot Nothing Then

            Dim parameterWindow As New ParameterDiagramWindow(parameterRow) With
            {
                .Owner = Me
            }

            parameterWindow.ShowDialog()

            Return

        End If

        MessageBox.Show(Me,
                        "Select an item in Recipe Structure or a row in Parameters first.",
                        "DVRecipe",
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)

    End Sub

    ''' <summary>
    ''' Searches each root in turn. If the node is under none of them, an empty context is returned
    ''' and every name is "".
    ''' </summary>
    Private Function GetRecipeNodeContext(
    targetNode As FhxRecipeTreeNode) As RecipeNodeContext

        For Each rootNode In _vm.RecipeTreeRoots

            Dim nodeContext As RecipeNodeContext =
            FindRecipeNodeContext(rootNode,
                                  targetNode,
                                  "",
                                  "",
                                  "")

            If nodeContext IsNot Nothing Then
                Return nodeContext
            End If

        Next

        Return New RecipeNodeContext()

    End Function

    ''' <summary>
    ''' Carries the enclosing procedure, unit procedure and operation names down the tree. The
    ''' current node's own type is applied before the match test, so a selected operation reports
    ''' its own name as OperationStep. Matching uses reference identity, and Nothing means the
    ''' target is not in this subtree.
    ''' </summary>
    Private Function FindRecipeNodeContext(
    currentNode As FhxRecipeTreeNode,
    targetNode As FhxRecipeTreeNode,
    procedureName As String,
    unitProcedureStep As String,
    operationStep As String) As RecipeNodeContext

        Dim activeProcedureName As String = procedureName
        Dim activeUnitProcedureStep As String = unitProcedureStep
        Dim activeOperationStep As String = operationStep

        ' Normalising the type lets spellings such as "unit_procedure" and " Unit Procedure " both
        ' reach the "UNIT PROCEDURE" case.
        Dim definitionType As String =
        If(currentNode.DefinitionType, "").Replace("_", " ").Trim().ToUpperInvariant()

        Select Case definitionType

            Case "PROCEDURE"
                activeProcedureName = currentNode.DisplayName

            Case "UNIT PROCEDURE"
                activeUnitProcedureStep = currentNode.DisplayName

            Case "OPERATION"
                activeOperationStep = currentNode.DisplayName

        End Select

        If currentNode Is targetNode Then
            Return New RecipeNodeContext With
            {
                .ProcedureName = activeProcedureName,
                .UnitProcedureStep = activeUnitProcedureStep,
                .OperationStep = activeOperationStep
            }
        End If

        For Each childNode In currentNode.Children

            Dim matchedContext As RecipeNodeContext =
                FindRecipeNodeContext(childNode,
                                      targetNode,
                                      activeProcedureName,
                                      activeUnitProcedureStep,
                                      activeOperationStep)

            If matchedContext IsNot Nothing Then
                Return matchedContext
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Writes a parameter value into a cell using the type to choose its form. Blank input clears
    ''' the cell, including any style, before formatting runs later. Values that fail to parse are
    ''' kept as text, so nothing is lost.
    ''' </summary>
    Private Shared Sub SetExcelParameterValue(cell As IXLCell,
                                          value As String,
                                          parameterType As String)

        If String.IsNullOrWhiteSpace(value) Then
            cell.Clear(XLClearOptions.All)
            Return
        End If

        Select Case If(parameterType, "").Trim().ToUpperInvariant()

            Case "BATCH_PARAMETER_REAL",
             "BATCH_REPORT_REAL"

                Dim realValue As Double

                ' Float with the invariant culture accepts a sign, a point and an exponent but not
                ' group separators. Example: "1.5E3" is stored as 1500, while "1,500" is stored as
                ' text.
                If Double.TryParse(value,
                               NumberStyles.Float,
                               CultureInfo.InvariantCulture,
                               realValue) Then

                    cell.Value = realValue
                Else
                    cell.Value = value
                End If

                Return

            Case "BATCH_PARAMETER_INTEGER",
             "BATCH_REPORT_INTEGER"

                Dim integerValue As Long

                ' Integer style rejects decimals. Example: "12" is stored as the number 12, while
                ' "12.0" is stored as text.
                If Long.TryParse(value,
                                 NumberStyles.Integer,
                                 CultureInfo.InvariantCulture,
                                 integerValue) Then

                    cell.Value = integerValue
                Else
                    cell.Value = value
                End If

                Return

            Case Else

                cell.Value = value

        End Select

    End Sub

    ''' <summary>
    ''' Names of the procedure, unit procedure and operation around a tree node. Each defaults to ""
    ''' so the not-found context passes empty strings rather than Nothing.
    ''' </summary>
    Private Class RecipeNodeContext

        Public Property ProcedureName As String = ""

        Public Property UnitProcedureStep As String = ""

        Public Property OperationStep As String = ""

    End Class

End Class
