' Defines event argument types for item context-menu requests and failed inline renames. Each is
' filled once in its Friend constructor and read through read-only properties.
Option Strict On
Option Explicit On
Option Infer Off

Imports System

Namespace Components

    Friend NotInheritable Class DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs
        Inherits EventArgs

        Private _Item As DRAVOLIOFileExplorerItem
        Private _AnchorRectPx As SkiaSharp.SKRect
        Private _PointPx As SkiaSharp.SKPoint

        ''' <summary>
        ''' Item is stored without a check, so it may be Nothing. The rectangle and point are
        ''' SkiaSharp pixel values copied at construction.
        ''' </summary>
        Friend Sub New(item As DRAVOLIOFileExplorerItem, anchorRectPx As SkiaSharp.SKRect, pointPx As SkiaSharp.SKPoint)
            _Item = item
            _AnchorRectPx = anchorRectPx
            _PointPx = pointPx
        End Sub

        Friend ReadOnly Property Item As DRAVOLIOFileExplorerItem
            Get
                Return _Item
            End Get
        End Property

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

    Friend NotInheritable Class DRAVOLIOFileExplorerInlineRenameFailedEventArgs
        Inherits EventArgs

        Private _Item As DRAVOLIOFileExplorerItem
        Private _AttemptedName As String
        Private _Message As String

        ''' <summary>
        ''' A Nothing attempted name or message becomes an empty string, so handlers can read both
        ''' without null checks. Item is stored as passed and may be Nothing.
        ''' </summary>
        Friend Sub New(item As DRAVOLIOFileExplorerItem, attemptedName As String, message As String)
            _Item = item
            _AttemptedName = If(attemptedName, String.Empty)
            _Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Item As DRAVOLIOFileExplorerItem
            Get
                Return _Item
            End Get
        End Property

        Friend ReadOnly Property AttemptedName As String
            Get
                Return _AttemptedName
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

    End Class

End Namespace
