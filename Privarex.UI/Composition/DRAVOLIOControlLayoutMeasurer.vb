' Computes the preferred and minimum sizes of a single control by trying sources in a fixed order.
' It first asks the intrinsic size registry when the control implements IMASIntrinsicSizeContract,
' then the control's own IMASLayoutParticipant answer, and finally the registry result. Each
' public method resolves the registry at most once per call and carries the first result forward
' through ResolveFinalRegistryResult. Every returned size passes through SanitizeSize, so NaN,
' infinite or negative lengths come back as 0.
Imports System.Globalization

Namespace Composition
    Friend NotInheritable Class DRAVOLIOControlLayoutMeasurer

        Private Sub New()
        End Sub

        Friend Shared Function MeasurePreferred(control As Controls.DRAVOLIOControlBase, available As SkiaSharp.SKSize, context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize
            If control Is Nothing Then
                Return SkiaSharp.SKSize.Empty
            End If

            ' The size context is built once and shared by both registry lookups, so they see the
            ' same available size.
            Dim sizeContext = ToSizeContext(available, context)
            Dim intrinsicResult As Layout.DRAVOLIOSizeResult = Nothing
            Dim hasIntrinsicRegistryResult As Boolean = False

            Dim intrinsic = TryCast(control, Layout.IMASIntrinsicSizeContract)
            If intrinsic IsNot Nothing Then
                intrinsicResult = ResolveIntrinsicRegistryOnce(control, sizeContext)
                hasIntrinsicRegistryResult = True

                ' A registry answer is used only when it is not a fallback and has positive width
                ' and height. Otherwise the participant gets a chance before the fallback is
                ' accepted.
                If intrinsicResult IsNot Nothing AndAlso
                   Not intrinsicResult.IsFallback AndAlso
                   HasUsableArea(intrinsicResult.DesiredSize) Then
                    Return SanitizeSize(intrinsicResult.DesiredSize)
                End If
            End If

            Dim participant = TryCast(control, IMASLayoutParticipant)
            If participant IsNot Nothing Then
                ' The participant is given a non-null context. A zero-area answer is ignored and
                ' the method falls through to the registry.
                Dim layoutSize = SanitizeSize(participant.GetPreferredLayoutSize(EnsureContext(available, context)))
                If HasUsableArea(layoutSize) Then
                    Return layoutSize
                End If
            End If

            ' Reuses the earlier registry result when it was already resolved, even if that result
            ' was Nothing or a fallback, so the registry is not queried twice.
            Dim result = ResolveFinalRegistryResult(control, sizeContext, intrinsicResult, hasIntrinsicRegistryResult)
            If result Is Nothing Then
                Return SkiaSharp.SKSize.Empty
            End If

            ' A fallback that reaches this point is still returned, but a warning is recorded so
            ' that callers can see the size was not reliable.
            If result.IsFallback Then
                AddFallbackDiagnostic(control, result.DesiredSize, context)
            End If

            Return SanitizeSize(result.DesiredSize)
        End Function

        Friend Shared Function MeasureMin(control As Controls.DRAVOLIOControlBase, available As SkiaSharp.SKSize, context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize
            If control Is Nothing Then
                Return SkiaSharp.SKSize.Empty
            End If

            Dim sizeContext = ToSizeContext(available, context)
            Dim intrinsicResult As Layout.DRAVOLIOSizeResult = Nothing
            Dim hasIntrinsicRegistryResult As Boolean = False

            Dim intrinsic = TryCast(control, Layout.IMASIntrinsicSizeContract)
            If intrinsic IsNot Nothing Then
                intrinsicResult = ResolveIntrinsicRegistryOnce(control, sizeContext)
                hasIntrinsicRegistryResult = True
                ' Unlike the preferred path, a non-fallback MinSize is accepted even when its area
                ' is zero.
                If intrinsicResult IsNot Nothing AndAlso Not intrinsicResult.IsFallback Then
                    Return SanitizeSize(intrinsicResult.MinSize)
                End If
            End If

            Dim participant = TryCast(control, IMASLayoutParticipant)
            If participant IsNot Nothing Then
                ' The participant's minimum is returned as is, even when it is zero, and the
                ' registry is never consulted after it.
                Return SanitizeSize(participant.GetMinLayoutSize(EnsureContext(available, context)))
            End If

            Dim result = ResolveFinalRegistryResult(control, sizeContext, intrinsicResult, hasIntrinsicRegistryResult)
            If result Is Nothing Then
                Return SkiaSharp.SKSize.Empty
            End If

            Return SanitizeSize(result.MinSize)
        End Function

        Private Shared Function ResolveIntrinsicRegistryOnce(control As Controls.DRAVOLIOControlBase, sizeContext As Layout.DRAVOLIOSizeContext) As Layout.DRAVOLIOSizeResult
            Return Layout.DRAVOLIOIntrinsicSizeRegistry.Resolve(control, control.SizeIntent, sizeContext)
        End Function

        Private Shared Function ResolveFinalRegistryResult(control As Controls.DRAVOLIOControlBase, sizeContext As Layout.DRAVOLIOSizeContext, intrinsicResult As Layout.DRAVOLIOSizeResult, hasIntrinsicRegistryResult As Boolean) As Layout.DRAVOLIOSizeResult
            If hasIntrinsicRegistryResult Then
                Return intrinsicResult
            End If

            Return ResolveIntrinsicRegistryOnce(control, sizeContext)
        End Function

        Private Shared Function ToSizeContext(available As SkiaSharp.SKSize, context As DRAVOLIOLayoutMeasureContext) As Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                ' Without a context, the size context uses the default density, a scale of 1.0 and
                ' no theme.
                Return New Layout.DRAVOLIOSizeContext(available, Layout.DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, Theming.DRAVOLIOThemeContext))
            End If

            Return context.ToSizeContext(available)
        End Function

        Private Shared Function EnsureContext(available As SkiaSharp.SKSize, context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOLayoutMeasureContext
            If context IsNot Nothing Then
                Return context
            End If

            Return New DRAVOLIOLayoutMeasureContext(available)
        End Function

        Private Shared Function HasUsableArea(size As SkiaSharp.SKSize) As Boolean
            ' Both dimensions must be strictly positive, so a size like 120 by 0 counts as
            ' unusable.
            Return size.Width > 0 AndAlso size.Height > 0
        End Function

        Friend Shared Function SanitizeSize(size As SkiaSharp.SKSize) As SkiaSharp.SKSize
            Return New SkiaSharp.SKSize(
                SanitizeLength(size.Width),
                SanitizeLength(size.Height))
        End Function

        Friend Shared Function SanitizeLength(value As Single) As Single
            ' Public so that other layout code can apply the same rule: NaN, infinity and negative
            ' values become 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
                Return 0
            End If

            Return value
        End Function

        Private Shared Sub AddFallbackDiagnostic(control As Controls.DRAVOLIOControlBase, fallback As SkiaSharp.SKSize, context As DRAVOLIOLayoutMeasureContext)
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then
                Return
            End If

            ' A blank control name is replaced by the type name, so the warning always identifies
            ' the control.
            Dim controlName As String = If(String.IsNullOrWhiteSpace(control.Name),
                                           control.GetType().Name, control.Name)

            ' Sizes are formatted with the invariant culture, so the detail text does not change
            ' with the user's locale.
            context.Diagnostics.AddWarning(
                "DRAVOLIOLayout.AutoFallbackSize",
                "Auto layout used a centralized fallback size because the control did not provide a reliable preferred size.",
                "Control=" & controlName &
                "; Type=" & control.GetType().Name &
                "; Size=" & fallback.Width.ToString(CultureInfo.InvariantCulture) & "x" & fallback.Height.ToString(CultureInfo.InvariantCulture))
        End Sub
    End Class
End Namespace
