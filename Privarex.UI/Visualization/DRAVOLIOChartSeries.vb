Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Visualization

    ''' <summary>
    ''' An immutable named list of chart points; the list is copied on construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartSeries

        Friend Sub New(key As String, label As String, points As IEnumerable(Of DRAVOLIOChartDataPoint))
            ' Null key and label become empty strings.
            Me.Key = If(key, String.Empty)
            Me.Label = If(label, String.Empty)
            ' Copying into a new list and wrapping it read-only keeps caller edits out; a null
            ' sequence gives an empty list, while null entries are kept for FinitePoints to skip.
            Me.Points = If(points Is Nothing, New List(Of DRAVOLIOChartDataPoint)(), New List(Of DRAVOLIOChartDataPoint)(points)).AsReadOnly()
        End Sub

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Points As IReadOnlyList(Of DRAVOLIOChartDataPoint)

    End Class

End Namespace
