Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The segmented control track, indicator and text parts; none may be Nothing.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlThemeRecipe

        ''' <summary>
        ''' All three parts are required, because SegmentedControlTheme reads them without checking
        ''' again.
        ''' </summary>
        Friend Sub New(track As DRAVOLIOSegmentedControlTrackTheme,
                       indicator As DRAVOLIOSegmentedControlIndicatorTheme,
                       text As DRAVOLIOSegmentedControlTextTheme)
            ' The checks run in parameter order, so with track and text both Nothing the exception
            ' names track. No field is set until all three pass.
            If track Is Nothing Then Throw New ArgumentNullException(NameOf(track))
            If indicator Is Nothing Then Throw New ArgumentNullException(NameOf(indicator))
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            _Track = track
            _Indicator = indicator
            _Text = text
        End Sub

        ''' <summary>
        ''' These read-only properties have the constructor as their only writer, so none returns
        ''' Nothing.
        ''' </summary>
        Friend ReadOnly Property Track As DRAVOLIOSegmentedControlTrackTheme
        Friend ReadOnly Property Indicator As DRAVOLIOSegmentedControlIndicatorTheme
        Friend ReadOnly Property Text As DRAVOLIOSegmentedControlTextTheme

    End Class
End Namespace
