' Works out text direction, layout flow and keyboard-navigation mirroring for a UI culture and a
' piece of content. Resolve looks up the host culture in DRAVOLIOLocalizationCultureCatalog and
' derives the content direction by scanning the text for strong right-to-left or left-to-right
' characters. It then packs both, together with the navigation flags, into one resolution.
' ResolveHorizontalNavigation turns Left and Right key presses into previous and next logical
' intents. It uses the same MirrorsHorizontalKeyboardNavigation rule, so the reported flag and the
' arrow-key behaviour agree. All members are shared and no state is kept between calls.
Imports Privarex.UI.Localization

#Region "DRAVOLIOLocalizationDirectionContract"

Namespace Localization

    ''' <summary>
    ''' Resolves right-to-left text direction and layout mirroring from the shared supported culture catalog.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationDirectionContract

        #Region "Constructors"

        Private Sub New()
        End Sub

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' When the catalog returns Nothing, the result falls back to left-to-right, standard flow
        ''' and the name en-US; otherwise the culture's own values are used. The host direction then
        ''' becomes the fallback for content with no strong characters, so neutral text such as
        ''' digits takes the culture's direction.
        ''' </summary>
        Friend Shared Function Resolve(ByVal uiCultureName As String, ByVal contentText As String) As DRAVOLIOLocalizationDirectionContractResolution

            Dim hostCulture As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalizationCultureCatalog.ResolveCulture(uiCultureName)
            
            Dim resolvedHostTextDirection As DRAVOLIOLocalizationTextDirection = If(hostCulture Is Nothing, DRAVOLIOLocalizationTextDirection.LeftToRight, hostCulture.TextDirection)
            
            Dim resolvedHostLayoutFlow As DRAVOLIOLocalizationLayoutFlow = If(hostCulture Is Nothing, DRAVOLIOLocalizationLayoutFlow.Standard, hostCulture.LayoutFlow)
            
            Dim resolvedContentDirection As DRAVOLIOLocalizationTextDirection = ResolveContentTextDirection(contentText, resolvedHostTextDirection)
            
            Return New DRAVOLIOLocalizationDirectionContractResolution(If(hostCulture Is Nothing, "en-US", hostCulture.CultureName), resolvedHostTextDirection, resolvedHostLayoutFlow, resolvedContentDirection, MirrorsHorizontalKeyboardNavigation(resolvedHostLayoutFlow), MirrorsTabOrder(resolvedHostLayoutFlow))
            
        End Function

        ''' <summary>
        ''' Right-to-left is tested first, so mixed text with even one Hebrew or Arabic character
        ''' resolves to RightToLeft. Null becomes empty and, like text made only of digits, spaces
        ''' or punctuation, returns fallbackDirection. Example: "Order 42" has Latin letters and
        ''' returns LeftToRight, while "42" returns the fallback.
        ''' </summary>
        Friend Shared Function ResolveContentTextDirection(ByVal contentText As String, ByVal fallbackDirection As DRAVOLIOLocalizationTextDirection) As DRAVOLIOLocalizationTextDirection

            Dim text As String = If(contentText, String.Empty)

            If ContainsStrongRtl(text) Then Return DRAVOLIOLocalizationTextDirection.RightToLeft
            If ContainsStrongLtr(text) Then Return DRAVOLIOLocalizationTextDirection.LeftToRight
            Return fallbackDirection
        End Function

        Friend Shared Function MirrorsHorizontalKeyboardNavigation(ByVal layoutFlow As DRAVOLIOLocalizationLayoutFlow) As Boolean
            Return layoutFlow = DRAVOLIOLocalizationLayoutFlow.Mirrored
        End Function

        ''' <summary>
        ''' Returns False for every layout flow, so Resolve always reports the tab order as not
        ''' mirrored, even under Mirrored layout.
        ''' </summary>
        Friend Shared Function MirrorsTabOrder(ByVal layoutFlow As DRAVOLIOLocalizationLayoutFlow) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Left and Right map to PreviousLogicalItem and NextLogicalItem, and are swapped under Mirrored layout.
        ''' Every other key returns None.
        ''' </summary>
        Friend Shared Function ResolveHorizontalNavigation(ByVal layoutFlow As DRAVOLIOLocalizationLayoutFlow, ByVal keyCode As Keys) As DRAVOLIOLocalizationKeyboardNavigationIntent

            Dim mirrorsHorizontal As Boolean = MirrorsHorizontalKeyboardNavigation(layoutFlow)

            Select Case keyCode
                Case Keys.Left
                    Return If(mirrorsHorizontal, DRAVOLIOLocalizationKeyboardNavigationIntent.NextLogicalItem, DRAVOLIOLocalizationKeyboardNavigationIntent.PreviousLogicalItem)
                Case Keys.Right
                    Return If(mirrorsHorizontal, DRAVOLIOLocalizationKeyboardNavigationIntent.PreviousLogicalItem, DRAVOLIOLocalizationKeyboardNavigationIntent.NextLogicalItem)
                Case Else
                    Return DRAVOLIOLocalizationKeyboardNavigationIntent.None
            End Select

        End Function

        Private Shared Function ContainsStrongRtl(ByVal text As String) As Boolean

            If String.IsNullOrEmpty(text) Then Return False

            For i As Integer = 0 To text.Length - 1
                ' AscW reads one UTF-16 code unit at a time, so a character outside the Basic
                ' Multilingual Plane is seen as two surrogate halves that match neither range.
                If IsStrongRtlCodePoint(AscW(text(i))) Then Return True
            Next

            Return False
        End Function

        Private Shared Function ContainsStrongLtr(ByVal text As String) As Boolean

            If String.IsNullOrEmpty(text) Then Return False

            For i As Integer = 0 To text.Length - 1
                If IsStrongLtrCodePoint(AscW(text(i))) Then Return True
            Next

            Return False
        End Function

        Private Shared Function IsStrongRtlCodePoint(ByVal code As Integer) As Boolean

            ' Covers the Hebrew, Arabic, Arabic Supplement and Arabic Extended-A blocks and both
            ' Arabic Presentation Forms blocks. The last bound is exclusive, so U+FEFF itself is
            ' not counted.
            Return (code >= &H590 AndAlso code <= &H5FF) OrElse (code >= &H600 AndAlso code <= &H6FF) OrElse (code >= &H750 AndAlso code <= &H77F) OrElse (code >= &H8A0 AndAlso code <= &H8FF) OrElse (code >= &HFB50 AndAlso code <= &HFDFF) OrElse (code >= &HFE70 AndAlso code < &HFEFF)
        End Function

        Private Shared Function IsStrongLtrCodePoint(ByVal code As Integer) As Boolean

            ' Counts ASCII A–Z and a–z, U+00C0 through U+02AF, and Greek and Cyrillic up to
            ' U+052F. Digits are not included, which is why purely numeric text takes the fallback
            ' direction.
            Return ((code >= AscW("A"c) AndAlso code <= AscW("Z"c)) OrElse (code >= AscW("a"c) AndAlso code <= AscW("z"c)) OrElse (code >= &HC0 AndAlso code <= &H2AF) OrElse (code >= &H370 AndAlso code <= &H52F))
        End Function

        #End Region

    End Class

End Namespace

#End Region
