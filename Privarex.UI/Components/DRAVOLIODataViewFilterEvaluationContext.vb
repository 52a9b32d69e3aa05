' Builds the column view that filtering works against: the visible columns in their original
' order, plus a case-insensitive lookup from normalized key to column. Create is the only way to
' get an instance. The evaluator walks VisibleColumns for unscoped tokens and calls ResolveColumn
' for column-scoped ones, so both paths see the same set of columns.
Imports System.Collections.ObjectModel

Namespace Components

    Friend NotInheritable Class DRAVOLIODataViewFilterEvaluationContext

        Private ReadOnly _visibleColumns As List(Of DRAVOLIODataGridColumn)
        Private ReadOnly _columnsByKey As Dictionary(Of String, DRAVOLIODataGridColumn)
        Private ReadOnly _visibleColumnsView As IReadOnlyList(Of DRAVOLIODataGridColumn)

        Private Sub New(visibleColumns As List(Of DRAVOLIODataGridColumn),
                        columnsByKey As Dictionary(Of String, DRAVOLIODataGridColumn))
            _visibleColumns = visibleColumns
            _columnsByKey = columnsByKey
            ' Wrapped so that callers of VisibleColumns cannot add or remove columns through the
            ' returned list.
            _visibleColumnsView = New ReadOnlyCollection(Of DRAVOLIODataGridColumn)(_visibleColumns)
        End Sub

        Friend Shared Function Create(columns As IEnumerable(Of DRAVOLIODataGridColumn)) As DRAVOLIODataViewFilterEvaluationContext
            Dim visible As New List(Of DRAVOLIODataGridColumn)()
            ' OrdinalIgnoreCase lets keys that differ only in letter case, after NormalizeKey,
            ' reach the same column.
            Dim lookup As New Dictionary(Of String, DRAVOLIODataGridColumn)(System.StringComparer.OrdinalIgnoreCase)

            If columns IsNot Nothing Then
                For Each column As DRAVOLIODataGridColumn In columns
                    ' Null and hidden columns are dropped here, so a hidden column can neither be
                    ' searched nor resolved by key.
                    If column Is Nothing OrElse Not column.IsVisible Then
                        Continue For
                    End If

                    visible.Add(column)

                    Dim key As String = DRAVOLIODataGridColumn.NormalizeKey(column.Key)
                    ' When two visible columns normalize to the same key, the first one wins; the
                    ' later one still appears in VisibleColumns but cannot be reached by key.
                    If Not lookup.ContainsKey(key) Then
                        lookup.Add(key, column)
                    End If
                Next
            End If

            Return New DRAVOLIODataViewFilterEvaluationContext(visible, lookup)
        End Function

        Friend ReadOnly Property VisibleColumns As IReadOnlyList(Of DRAVOLIODataGridColumn)
            Get
                Return _visibleColumnsView
            End Get
        End Property

        ''' <summary>
        ''' True when no column is visible, which includes a context created from Nothing.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return _visibleColumns.Count = 0
            End Get
        End Property

        ''' <summary>
        ''' Normalizes the key the same way Create did, so lookups match; returns Nothing for
        ''' unknown or hidden keys.
        ''' </summary>
        Friend Function ResolveColumn(columnKey As String) As DRAVOLIODataGridColumn
            Dim key As String = DRAVOLIODataGridColumn.NormalizeKey(columnKey)
            Dim column As DRAVOLIODataGridColumn = Nothing
            If _columnsByKey.TryGetValue(key, column) Then
                Return column
            End If

            Return Nothing
        End Function

    End Class

End Namespace
