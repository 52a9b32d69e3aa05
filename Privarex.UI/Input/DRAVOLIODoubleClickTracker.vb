' Decides whether a click is a double click on the same target rather than two separate nearby
' clicks. Each call compares the new click with the one before it on three tests: the key must be
' equal under the comparer, the elapsed ticks must fall within the system double-click time, and
' the pixel offset must fall within the system double-click size. Every call then stores the
' current click as the new reference, so it must be called exactly once per click, in order. Reset
' clears the reference.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports Privarex.UI.Timing
Imports SkiaSharp

Namespace Input
' ******************************************************************************************************************************
'  MODULE   : DRAVOLIODoubleClickTracker
' ------------------------------------------------------------------------------------------------------------------------------
'  DESCRIZIONE FUNZIONALE
' ------------------------------------------------------------------------------------------------------------------------------
'  Helper transversale UI/Skia per distinguere un doppio click fisico da due click ravvicinati ma distinti.
' ******************************************************************************************************************************
Friend NotInheritable Class DRAVOLIODoubleClickTracker(Of TKey)
    Private ReadOnly _comparer As IEqualityComparer(Of TKey)
    Private _lastKey As TKey = Nothing
    Private _hasLastKey As Boolean = False
    Private _lastTick As Integer = 0
    ''' <summary>
    ''' A NaN point means no earlier click is stored, so the spatial test fails and no double click
    ''' is reported.
    ''' </summary>
    Private _lastPointPx As SKPoint = New SKPoint(Single.NaN, Single.NaN)

    Friend Function IsDoubleClick(ByVal key As TKey, ByVal ptPx As SKPoint) As Boolean
        Dim tickNow As Integer = DRAVOLIOInteractionClock.TickCount()
        Dim deltaTick As Integer = tickNow - _lastTick
        Dim sameKey As Boolean = _hasLastKey AndAlso _comparer.Equals(_lastKey, key)
        ' Example: with a system double-click time of 500 ms, clicks 300 ms apart pass and clicks
        ' 600 ms apart fail. A negative delta also fails.
        Dim timeWindowOk As Boolean = deltaTick >= 0 AndAlso deltaTick <= SystemInformation.DoubleClickTime
        Dim spatialToleranceOk As Boolean = False

        If Not Single.IsNaN(_lastPointPx.X) AndAlso Not Single.IsNaN(_lastPointPx.Y) Then
            Dim deltaX As Single = Math.Abs(ptPx.X - _lastPointPx.X)
            Dim deltaY As Single = Math.Abs(ptPx.Y - _lastPointPx.Y)
            ' Each axis is tested on its own, giving a box rather than a circle. The floor of 4 px
            ' applies even when the system size is smaller.
            Dim toleranceX As Single = Math.Max(4.0F, CSng(SystemInformation.DoubleClickSize.Width))
            Dim toleranceY As Single = Math.Max(4.0F, CSng(SystemInformation.DoubleClickSize.Height))
            spatialToleranceOk = deltaX <= toleranceX AndAlso deltaY <= toleranceY
        End If

        ' The reference is updated whatever the result, so a quick third click is compared with
        ' the second click and can also return True.
        _lastKey = key
        _hasLastKey = True
        _lastTick = tickNow
        _lastPointPx = ptPx

        Return sameKey AndAlso timeWindowOk AndAlso spatialToleranceOk
    End Function

    Friend Sub Reset()
        _lastKey = Nothing
        _hasLastKey = False
        _lastTick = 0
        _lastPointPx = New SKPoint(Single.NaN, Single.NaN)
    End Sub

    Friend Sub New()
        Me.New(EqualityComparer(Of TKey).Default)
    End Sub

    Friend Sub New(ByVal comparer As IEqualityComparer(Of TKey))
        ' A Nothing comparer falls back to the default equality for TKey.
        _comparer = If(comparer, EqualityComparer(Of TKey).Default)
    End Sub
End Class
End Namespace
