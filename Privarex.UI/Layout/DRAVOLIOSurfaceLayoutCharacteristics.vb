Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' What a surface tells the surface layout size resolver about itself: whether it hosts
    ''' content or scrolls it, whether it shows an action row, its title width and header height
    ''' (logical units), the content inset, whether it draws a shadow, and the size it already has
    ''' (empty when unsized).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceLayoutCharacteristics

        Friend Sub New(hostsContent As Boolean,
                       scrollsContent As Boolean,
                       showsActionRow As Boolean,
                       titleWidth As Single,
                       headerHeight As Single,
                       contentInset As DRAVOLIOLayoutInset,
                       drawsShadow As Boolean,
                       existingLayoutSize As SKSize)
            Me.HostsContent = hostsContent
            Me.ScrollsContent = scrollsContent
            Me.ShowsActionRow = showsActionRow
            Me.TitleWidth = If(Single.IsNaN(titleWidth), 0.0F, Math.Max(0.0F, titleWidth))
            Me.HeaderHeight = If(Single.IsNaN(headerHeight), 0.0F, Math.Max(0.0F, headerHeight))
            Me.ContentInset = contentInset
            Me.DrawsShadow = drawsShadow
            Me.ExistingLayoutSize = existingLayoutSize
        End Sub

        Friend ReadOnly Property HostsContent As Boolean
        Friend ReadOnly Property ScrollsContent As Boolean
        Friend ReadOnly Property ShowsActionRow As Boolean
        Friend ReadOnly Property TitleWidth As Single
        Friend ReadOnly Property HeaderHeight As Single
        ''' <summary>Zero (Nothing) when the surface has no inset of its own.</summary>
        Friend ReadOnly Property ContentInset As DRAVOLIOLayoutInset
        Friend ReadOnly Property DrawsShadow As Boolean
        Friend ReadOnly Property ExistingLayoutSize As SKSize

    End Class

End Namespace
