' Supplies the fixed layout values for the settings page: page padding, spacing between stacked
' items, a content width cap, the section, action and preview gaps, and the size used for action
' controls. ConfigureSettingsPage runs inside the page's layout callback before the presentation
' builder wraps the page, so the padding, spacing and width it sets are the base that the header
' and sections are laid onto. Padding starts from the Large inset. Only its top edge grows, by the
' options' chrome inset, after NaN, infinity and negative values have been turned into zero.
Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation

Namespace Application

    ''' <summary>
    ''' Internal Application-layer policy for settings page structure.
    ''' Application owns the page stack and inter-section rhythm; Presentation
    ''' only provides reusable named slots used by this page.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationSettingsLayoutPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null builder throws, but null options are accepted because Normalize turns them into
        ''' defaults. The chained calls set padding, then Small spacing, then a 720 content width
        ''' cap.
        ''' </summary>
        Friend Shared Sub ConfigureSettingsPage(ByVal page As DRAVOLIOApplicationLayoutPageBuilder, ByVal options As DRAVOLIOApplicationSettingsPageOptions)
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            ' Normalizing means ResolvePagePadding always receives a non-null options object.
            Dim normalized As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            page.Padding(ResolvePagePadding(normalized)).Spacing(DRAVOLIOLayoutSpacing.Small).MaxContentWidth(720.0F)
        End Sub

        Friend Shared Function SectionGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            Return DRAVOLIOLayoutSpacing.Tight
        End Function

        Friend Shared Function ActionGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            Return DRAVOLIOLayoutSpacing.Small
        End Function

        Friend Shared Function PreviewGap(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutSpacing
            Return DRAVOLIOLayoutSpacing.Tight
        End Function

        ''' <summary>
        ''' False in the Obsolete attribute makes use a compiler warning rather than an error.
        ''' EditorBrowsable hides the member from completion lists, and forwarding keeps both names
        ''' returning the same size.
        ''' </summary>
        <Obsolete("Application Settings now uses DefaultActionIntent so settings actions follow the unified element-size contract.", False)>
        <EditorBrowsable(EditorBrowsableState.Never)>
        Friend Shared Function CompactIntent() As DRAVOLIOSize
            Return DefaultActionIntent()
        End Function

        Friend Shared Function DefaultActionIntent() As DRAVOLIOSize
            Return DRAVOLIOSize.Default
        End Function

        Private Shared Function ResolvePagePadding(ByVal options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOLayoutInset
            Dim basePadding As DRAVOLIOLayoutInset = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(DRAVOLIOLayoutSpacing.Large)
            ' Example: ChromeTopInsetLogical 32 gives a top of the base top plus 32, while -5 or
            ' NaN leaves the base top unchanged. The other three edges always keep the Large base
            ' values.
            Dim top As Single = SafeNonNegative(options.ChromeTopInsetLogical) + basePadding.Top
            Return New DRAVOLIOLayoutInset(basePadding.Left, top, basePadding.Right, basePadding.Bottom)
        End Function

        ''' <summary>
        ''' Clamps NaN, both infinities and negatives to zero so the top padding is never reduced or
        ''' made non-finite. For example, -4 becomes 0 and 12.5 stays 12.5.
        ''' </summary>
        Private Shared Function SafeNonNegative(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
