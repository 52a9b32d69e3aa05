' Holds one grid row as values keyed by column key without regard to case, plus a set of keys
' whose cells are marked modified. SetValue raises Changed only when the stored value differs.
' ClearModifiedCells raises Changed when it removes marks, while MarkCellModified adds marks
' silently. Cell text comes from DRAVOLIODataViewCultureSnapshot, falling back to its Invariant
' snapshot when none is given, and the column overloads also apply the column's FormatString.
' Every key passes through DRAVOLIODataGridColumn.NormalizeKey, so all blank keys address the
' "Column" entry.
Imports System.Collections.ObjectModel

Namespace Components
Public NotInheritable Class DRAVOLIODataGridRow

    Private ReadOnly _Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _ModifiedCellKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
    End Sub


    Public ReadOnly Property Values As IReadOnlyDictionary(Of String, Object)
        Get
            ' Each call wraps the live dictionary in a new read-only view. Callers cannot add
            ' entries, but the view reflects later SetValue calls.
            Return New ReadOnlyDictionary(Of String, Object)(Me._Values)
        End Get
    End Property
    Friend Event Changed As EventHandler(Of DRAVOLIODataGridRowChangedEventArgs)

    Friend ReadOnly Property HasModifiedCells As Boolean
        Get
            Return Me._ModifiedCellKeys.Count > 0
        End Get
    End Property

    Friend Function IsCellModified(columnKey As String) As Boolean
        Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Return Me._ModifiedCellKeys.Contains(normalizedKey)
    End Function

    Friend Sub MarkCellModified(columnKey As String)
        Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        ' Adding a key twice is harmless, and no Changed event is raised here.
        Me._ModifiedCellKeys.Add(normalizedKey)
    End Sub

    Friend Sub ClearModifiedCells()
        ' Skipping the empty case avoids a spurious ModifiedStateChanged event.
        If Me._ModifiedCellKeys.Count = 0 Then Return
        Me._ModifiedCellKeys.Clear()
        RaiseEvent Changed(Me, DRAVOLIODataGridRowChangedEventArgs.ModifiedStateChanged)
    End Sub

    Public Function SetValue(columnKey As String, value As Object) As DRAVOLIODataGridRow
        Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Dim existing As Object = Nothing

        ' Object.Equals compares boxed numbers and strings by value, so setting 5 over a stored 5
        ' raises nothing. A missing key is always stored and raises Changed, even when the value
        ' is Nothing.
        If Me._Values.TryGetValue(normalizedKey, existing) AndAlso Object.Equals(existing, value) Then Return Me
        Me._Values(normalizedKey) = value
        RaiseEvent Changed(Me, DRAVOLIODataGridRowChangedEventArgs.ValueChanged(normalizedKey))
        Return Me
    End Function

    Public Function GetValue(columnKey As String) As Object
        Dim normalizedKey As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
        Dim value As Object = Nothing

        ' A missing key and a stored Nothing both return Nothing.
        If Me._Values.TryGetValue(normalizedKey, value) Then Return value
        Return Nothing
    End Function

    Public Function GetText(columnKey As String) As String
        ' Captures the current culture on every call; the overload that takes a snapshot lets
        ' loops capture it once.
        Return Me.GetText(columnKey, DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
    End Function

    Friend Function GetText(columnKey As String, culture As DRAVOLIODataViewCultureSnapshot) As String
        Dim value As Object = Me.GetValue(columnKey)
        ' This key-based path formats without any column format string.
        If value Is Nothing Then Return String.Empty
        Return If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatValue(value)
    End Function

    Friend Function GetText(column As DRAVOLIODataGridColumn) As String
        Return Me.GetText(column, DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
    End Function

    Friend Function GetText(column As DRAVOLIODataGridColumn, culture As DRAVOLIODataViewCultureSnapshot) As String
        If column Is Nothing Then Return String.Empty
        Return DRAVOLIODataGridRow.FormatValue(Me.GetValue(column.Key), column.FormatString, culture)
    End Function

    Friend Shared Function FromColumnValues(columns As IReadOnlyList(Of DRAVOLIODataGridColumn), values As IEnumerable(Of Object)) As DRAVOLIODataGridRow
        Dim row = New DRAVOLIODataGridRow()
        ' Values are matched to columns by position. With three columns and two values, the third
        ' column gets Nothing, and extra values are ignored.
        Dim valueArray() As Object = If(values, Enumerable.Empty(Of Object)()).ToArray()

        If columns Is Nothing Then Return row
        For index As Integer = 0 To columns.Count - 1
            Dim column = columns(index)
            ' A Nothing column is skipped but still consumes its index, which keeps later values
            ' aligned. When two columns share a key, the later value wins.
            If column Is Nothing Then Continue For

            Dim value As Object = Nothing
            If index < valueArray.Length Then
                value = valueArray(index)
            End If

            row.SetValue(column.Key, value)
        Next

        Return row
    End Function

    Friend Function MatchesFilter(filterText As String, columns As IEnumerable(Of DRAVOLIODataGridColumn)) As Boolean
        Return Me.MatchesFilter(filterText, columns, DRAVOLIODataViewCultureSnapshot.CaptureCurrent())
    End Function

    Friend Function MatchesFilter(filterText As String, columns As IEnumerable(Of DRAVOLIODataGridColumn), culture As DRAVOLIODataViewCultureSnapshot) As Boolean
        ' A blank filter matches every row, even when no columns are given.
        If String.IsNullOrWhiteSpace(filterText) Then Return True
        If columns Is Nothing Then Return False
        Dim resolvedCulture As DRAVOLIODataViewCultureSnapshot = If(culture, DRAVOLIODataViewCultureSnapshot.Invariant)
        For Each column As DRAVOLIODataGridColumn In columns
            ' Hidden columns never match, so the filter searches only shown columns.
            If column Is Nothing OrElse Not column.IsVisible Then Continue For

            ' The filter runs against formatted text, including the column's FormatString, not
            ' against the raw value.
            Dim text As String = Me.GetText(column, resolvedCulture)
            If resolvedCulture.ContainsText(text, filterText) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Function FormatValue(value As Object, formatString As String, culture As DRAVOLIODataViewCultureSnapshot) As String
        If value Is Nothing Then Return String.Empty
        Return If(culture, DRAVOLIODataViewCultureSnapshot.Invariant).FormatValue(value, formatString)
    End Function

End Class
End Namespace
