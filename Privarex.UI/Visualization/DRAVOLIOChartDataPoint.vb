Option Strict On
Option Explicit On

Namespace Visualization

    ''' <summary>
    ''' One immutable value of a chart series, with an optional trend value (used by KPI charts).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartDataPoint

        Private Sub New(key As String, label As String, value As Double, trendValue As Double, hasTrend As Boolean)
            Me.Key = If(key, String.Empty)
            Me.Label = If(label, String.Empty)
            Me.Value = value
            Me.TrendValue = trendValue
            Me.HasTrend = hasTrend
        End Sub

        Friend Shared Function WithLabel(key As String, label As String, value As Double) As DRAVOLIOChartDataPoint
            Return New DRAVOLIOChartDataPoint(key, label, value, 0.0R, False)
        End Function

        Friend Shared Function WithTrend(key As String, label As String, value As Double, trendValue As Double) As DRAVOLIOChartDataPoint
            Return New DRAVOLIOChartDataPoint(key, label, value, trendValue, True)
        End Function

        ''' <summary>
        ''' False for NaN and the infinities, which charts cannot place.
        ''' </summary>
        Friend Shared Function IsFinite(value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Label As String
        Friend ReadOnly Property Value As Double
        ''' <summary>
        ''' Meaningful only when HasTrend is True.
        ''' </summary>
        Friend ReadOnly Property TrendValue As Double
        Friend ReadOnly Property HasTrend As Boolean

    End Class

End Namespace
