' Holds the per-instance state of the tag input: the tag list, the selection, hover and press
' indices, the text being typed, and geometry saved by the last render that hit testing and the
' selection overlay read back.
Imports SkiaSharp
Imports Privarex.UI.Motion

Namespace Components
Partial Public NotInheritable Class DRAVOLIOTagInput

    Private ReadOnly _tags As New List(Of String)()
    Private _placeholder As String = "Add tags"
    Private _selectedIndex As Integer = -1
    Private _hoverIndex As Integer = -1
    Private _pressedIndex As Integer = -1
    Private _pendingInput As String = String.Empty
    ''' <summary>
    ''' Chip rectangles from the last DrawTags pass; entry i belongs to tag i, and chips that did
    ''' not fit are absent.
    ''' </summary>
    Private _lastTagRects() As SKRect = Array.Empty(Of SKRect)()
    Private _lastPendingInputRect As New SKRect(0, 0, 0, 0)
    Private _lastRenderedRtl As Boolean
    Private _lastLayoutPlan As DRAVOLIOTagInputLayoutPlan
    Private _disposedLocal As Boolean

#Region "Selection Motion"

    ' State of the animated selection move between two tag chips.
    Private _tagSelectionRunner As DRAVOLIOMotionTimelineRunner
    Private _tagSelectionFromIndex As Integer = -1
    Private _tagSelectionToIndex As Integer = -1
    Private _tagSelectionProgress As Single = 1.0F
    Private _hasTagSelectionMotion As Boolean
#End Region

End Class
End Namespace
