' Defines two event argument types for the explorer. One carries the pixel anchor rectangle and
' pointer position of a context-menu request over empty space. The other carries the item being
' activated. Both store their values at construction and expose them read-only.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace Components

    Friend NotInheritable Class DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs
        Inherits EventArgs

        Private _AnchorRectPx As SkiaSharp.SKRect
        Private _PointPx As SkiaSharp.SKPoint

        Friend Sub New(anchorRectPx As SkiaSharp.SKRect, pointPx As SkiaSharp.SKPoint)
            _AnchorRectPx = anchorRectPx
            _PointPx = pointPx
        End Sub

        Friend ReadOnly Property AnchorRectPx As SkiaSharp.SKRect
            Get
                Return _AnchorRectPx
            End Get
        End Property

        Friend ReadOnly Property PointPx As SkiaSharp.SKPoint
            Get
                Return _PointPx
            End Get
        End Property

    End Class

    ''' <summary>
    ''' This type is Public, but its constructor is Friend, so only this assembly can create
    ''' instances.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFileExplorerItemActivatedEventArgs
        Inherits EventArgs

        Private _Item As DRAVOLIOFileExplorerItem

        Friend Sub New(item As DRAVOLIOFileExplorerItem)
            _Item = item
        End Sub

        Public ReadOnly Property Item As DRAVOLIOFileExplorerItem
            Get
                Return _Item
            End Get
        End Property

    End Class

End Namespace
