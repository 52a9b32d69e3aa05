Imports System.ComponentModel
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Composition

    ''' <summary>
    ''' Stack geometry shared by the composition nodes: where a child sits across the main axis,
    ''' and where the run of children starts along it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOLayoutStackGeometryResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Stretch takes the whole cross length; the others keep the desired length (capped to the
        ''' available length) at the start, centre or end. The primary span is used as given.
        ''' </summary>
        Friend Shared Function ResolveCrossAxisBounds(crossStart As Single, primaryStart As Single, crossAvailable As Single, primaryLength As Single, desiredCrossLength As Single, alignment As DRAVOLIOLayoutCrossAlignment, verticalPrimaryAxis As Boolean) As SKRect
            Dim available As Single = DRAVOLIOSizePolicy.SanitizeNonNegative(crossAvailable)
            Dim length As Single = If(alignment = DRAVOLIOLayoutCrossAlignment.Stretch, available, Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(desiredCrossLength), available))
            Dim offset As Single
            Select Case alignment
                Case DRAVOLIOLayoutCrossAlignment.Center : offset = (available - length) / 2.0F
                Case DRAVOLIOLayoutCrossAlignment.End : offset = available - length
                Case Else : offset = 0.0F
            End Select
            Dim primary As Single = DRAVOLIOSizePolicy.SanitizeNonNegative(primaryLength)
            If verticalPrimaryAxis Then
                Return New SKRect(crossStart + offset, primaryStart, crossStart + offset + length, primaryStart + primary)
            End If
            Return New SKRect(primaryStart, crossStart + offset, primaryStart + primary, crossStart + offset + length)
        End Function

        ''' <summary>
        ''' Start gives 0, Center half the spare length and End all of it; no or invalid spare
        ''' length gives 0.
        ''' </summary>
        Friend Shared Function ResolveMainOffset(extraPrimary As Single, alignment As DRAVOLIOLayoutMainAlignment) As Single
            Dim extra As Single = DRAVOLIOSizePolicy.SanitizeNonNegative(extraPrimary)
            Select Case alignment
                Case DRAVOLIOLayoutMainAlignment.Center : Return extra / 2.0F
                Case DRAVOLIOLayoutMainAlignment.End : Return extra
                Case Else : Return 0.0F
            End Select
        End Function

    End Class

End Namespace
