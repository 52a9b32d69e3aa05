Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Segmented control family theme; it copies the three parts of its recipe.
    ''' </summary>
    Friend NotInheritable Class SegmentedControlTheme
        Implements IMASSegmentedControlTheme

        ''' <summary>
        ''' Only the recipe needs a Nothing check. SegmentedControlThemeRecipe refuses Nothing
        ''' parts, so Track, Indicator and Text are all set once this constructor returns.
        ''' </summary>
        Friend Sub New(recipe As SegmentedControlThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Track = recipe.Track
            _Indicator = recipe.Indicator
            _Text = recipe.Text
        End Sub

        ''' <summary>
        ''' The backing fields are written only in the constructor. The interface members expose
        ''' them read-only.
        ''' </summary>
        Public ReadOnly Property Track As DRAVOLIOSegmentedControlTrackTheme Implements IMASSegmentedControlTheme.Track
        Public ReadOnly Property Indicator As DRAVOLIOSegmentedControlIndicatorTheme Implements IMASSegmentedControlTheme.Indicator
        Public ReadOnly Property Text As DRAVOLIOSegmentedControlTextTheme Implements IMASSegmentedControlTheme.Text

    End Class
End Namespace
