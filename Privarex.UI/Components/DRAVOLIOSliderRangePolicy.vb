' Keeps slider numbers consistent. It orders and widens the range, clamps and snaps values to the
' step, derives keyboard and page steps, and counts ticks. NaN and infinite inputs are replaced by
' fallbacks before any arithmetic is done on them.
Imports System.Math
Imports System.Globalization

Namespace Components

    Friend NotInheritable Class DRAVOLIOSliderRangePolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The range is fixed in place. NaN or infinity becomes 0 for the minimum and 100 for the
        ''' maximum, reversed bounds are swapped, and a range narrower than 1e-6 is widened to one
        ''' unit, so (5, 5) becomes (5, 6).
        ''' </summary>
        Friend Shared Sub NormalizeRange(ByRef minimum As Double, ByRef maximum As Double)
            minimum = NormalizeNumber(minimum, 0.0)
            maximum = NormalizeNumber(maximum, 100.0)
            If maximum < minimum Then
                Dim oldMinimum = minimum
                minimum = maximum
                maximum = oldMinimum
            End If
            If maximum - minimum < 0.000001 Then maximum = minimum + 1.0
        End Sub

        ''' <summary>
        ''' The range is normalized on copies, so callers may pass raw bounds. Snapping counts whole
        ''' steps from the minimum, rounding halves away from zero. With 0..10 and a step of 3, a
        ''' value of 4.5 becomes 6. The final clamp pulls 0..10 with a step of 4 and a value of 10
        ''' from 12 back to 10.
        ''' </summary>
        Friend Shared Function NormalizeValue(candidate As Double, minimum As Double, maximum As Double, stepValue As Double) As Double
            Dim normalizedMinimum = minimum
            Dim normalizedMaximum = maximum
            NormalizeRange(normalizedMinimum, normalizedMaximum)
            Dim normalizedValue = NormalizeNumber(candidate, normalizedMinimum)
            normalizedValue = Max(normalizedMinimum, Min(normalizedMaximum, normalizedValue))
            If stepValue > 0.0 Then
                Dim stepCount = Round((normalizedValue - normalizedMinimum) / stepValue, MidpointRounding.AwayFromZero)
                normalizedValue = normalizedMinimum + stepCount * stepValue
                normalizedValue = Max(normalizedMinimum, Min(normalizedMaximum, normalizedValue))
            End If
            Return normalizedValue
        End Function

        Friend Shared Function NormalizeStep(value As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0.0 Then Return 0.0
            Return value
        End Function

        ''' <summary>
        ''' Without a positive step, this returns 1% of the span but never less than 1. So 0..1000
        ''' gives 10 and 0..50 gives 1. The bounds are used as given.
        ''' </summary>
        Friend Shared Function ResolveKeyboardStep(stepValue As Double, minimum As Double, maximum As Double) As Double
            If stepValue > 0.0 Then Return stepValue
            Return Max(1.0, (maximum - minimum) / 100.0)
        End Function

        Friend Shared Function ResolveKeyboardPageStep(stepValue As Double, minimum As Double, maximum As Double) As Double
            Return ResolveKeyboardStep(stepValue, minimum, maximum) * 10.0
        End Function

        Friend Shared Function ResolveTickFrequency(tickFrequency As Double, stepValue As Double) As Double
            If tickFrequency > 0.0 Then Return tickFrequency
            If stepValue > 0.0 Then Return stepValue
            Return 0.0
        End Function

        ''' <summary>
        ''' Returns 0 when there would be more than 100 ticks, for example 0..100 at a frequency of
        ''' 0.5, as well as for a non-positive frequency or an empty range.
        ''' </summary>
        Friend Shared Function ResolveTickCount(minimum As Double, maximum As Double, frequency As Double) As Integer
            If frequency <= 0.0 Then Return 0
            Dim range = maximum - minimum
            If range <= 0.000001 Then Return 0
            Dim count = Math.Floor(range / frequency)
            If count < 0 OrElse count > 100 Then Return 0
            Return CInt(count)
        End Function

        ''' <summary>
        ''' Shows up to three decimals with trailing zeros dropped, using the current culture's
        ''' separators.
        ''' </summary>
        Friend Shared Function FormatValue(value As Double) As String
            Return value.ToString("0.###", CultureInfo.CurrentCulture)
        End Function

        Friend Shared Function NormalizeNumber(value As Double, fallback As Double) As Double
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Return fallback
            Return value
        End Function

    End Class

End Namespace
