Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Measures the shared surfaces (panel shell, card, group box, colour picker) from their kind
    ''' and what they report about themselves. Sizes are logical units; the result goes through
    ''' DRAVOLIOSizeResolver, so size intents and profiles apply as for any control.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceLayoutSizeResolver

        ''' <summary>
        ''' Room a drawn shadow needs outside the surface on every side.
        ''' </summary>
        Private Const ShadowOverflow As Single = 12.0F

        ''' <summary>
        ''' Least room kept for content below a header and beside a title.
        ''' </summary>
        Private Const MinimumContentExtent As Single = 24.0F

        ''' <summary>
        ''' Height the colour picker's apply row adds.
        ''' </summary>
        Private Const ActionRowHeight As Single = 26.0F

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A surface that already has a size keeps it as its desired size. Title and header grow
        ''' the minimum so they always fit. Hosting surfaces may grow in both directions, scrolling
        ''' ones in height. Missing characteristics count as an empty, unsized surface.
        ''' </summary>
        Friend Shared Function Resolve(kind As DRAVOLIOSurfaceLayoutKind,
                                       context As DRAVOLIOSizeContext,
                                       availableSize As SKSize,
                                       intent As DRAVOLIOSize,
                                       characteristics As DRAVOLIOSurfaceLayoutCharacteristics) As DRAVOLIOSizeResult
            Dim desired As SKSize
            Dim minimum As SKSize

            Select Case kind
                Case DRAVOLIOSurfaceLayoutKind.Card
                    desired = New SKSize(280.0F, 160.0F)
                    minimum = New SKSize(160.0F, 96.0F)
                Case DRAVOLIOSurfaceLayoutKind.GroupBox
                    desired = New SKSize(320.0F, 180.0F)
                    minimum = New SKSize(160.0F, 96.0F)
                Case DRAVOLIOSurfaceLayoutKind.ColorPicker
                    desired = New SKSize(280.0F, 320.0F)
                    minimum = New SKSize(200.0F, 240.0F)
                Case Else
                    desired = New SKSize(480.0F, 320.0F)
                    minimum = New SKSize(240.0F, 160.0F)
            End Select

            Dim inset As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
            Dim canGrowWidth As Boolean = False
            Dim canGrowHeight As Boolean = False
            Dim visualOverflow As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty

            If characteristics IsNot Nothing Then
                inset = characteristics.ContentInset

                If characteristics.ShowsActionRow Then
                    desired = New SKSize(desired.Width, desired.Height + ActionRowHeight)
                    minimum = New SKSize(minimum.Width, minimum.Height + ActionRowHeight)
                End If

                ' The title and header must fit beside and above the smallest content area.
                Dim titleMinimumWidth As Single = characteristics.TitleWidth + inset.Horizontal + MinimumContentExtent
                Dim headerMinimumHeight As Single = characteristics.HeaderHeight + inset.Vertical + MinimumContentExtent
                minimum = New SKSize(Math.Max(minimum.Width, If(characteristics.TitleWidth > 0.0F, titleMinimumWidth, 0.0F)),
                                     Math.Max(minimum.Height, If(characteristics.HeaderHeight > 0.0F, headerMinimumHeight, 0.0F)))

                Dim existing As SKSize = characteristics.ExistingLayoutSize
                If existing.Width > 0.0F AndAlso existing.Height > 0.0F AndAlso
                   Not Single.IsInfinity(existing.Width) AndAlso Not Single.IsInfinity(existing.Height) Then
                    desired = existing
                End If

                canGrowWidth = characteristics.HostsContent
                canGrowHeight = characteristics.HostsContent OrElse characteristics.ScrollsContent
                If characteristics.DrawsShadow Then visualOverflow = New DRAVOLIOLayoutInset(ShadowOverflow)
            End If

            desired = New SKSize(Math.Max(desired.Width, minimum.Width), Math.Max(desired.Height, minimum.Height))

            ' A finite available width caps a growing surface's desired width, never below its minimum.
            If canGrowWidth AndAlso availableSize.Width > 0.0F AndAlso Not Single.IsInfinity(availableSize.Width) Then
                desired = New SKSize(Math.Max(minimum.Width, Math.Min(desired.Width, availableSize.Width)), desired.Height)
            End If

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                canGrowWidth,
                canGrowHeight,
                inset,
                visualOverflow,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

    End Class

End Namespace
