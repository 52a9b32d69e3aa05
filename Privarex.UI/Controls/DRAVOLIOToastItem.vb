Namespace Controls

    ''' <summary>
    ''' One toast in the stack: its content taken from the options, its lifetime and open/close
    ''' progress, and the hover and press state of its buttons.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastItem

        ''' <summary>
        ''' Given by the caller; the state controller passes a counter that goes up by one for each
        ''' toast shown.
        ''' </summary>
        Friend ReadOnly Property Id As Integer
        Friend ReadOnly Property Title As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Tone As DRAVOLIOToastTone
        Friend ReadOnly Property DurationMs As Integer
        Friend ReadOnly Property Dismissible As Boolean
        Friend ReadOnly Property ShowLifetimeBar As Boolean
        Friend ReadOnly Property ActionText As String
        Friend ReadOnly Property ActionCallback As Action
        Friend ReadOnly Property UndoCallback As Action
        Friend ReadOnly Property SurfaceMaterialKey As String

        ''' <summary>
        ''' Starts equal to DurationMs and is counted down by the state controller's Tick.
        ''' </summary>
        Friend Property RemainingMs As Double
        ''' <summary>
        ''' Runs from 0 to 1 and is advanced by Tick; CloseProgress works the same way once
        ''' IsClosing is set.
        ''' </summary>
        Friend Property OpenProgress As Single
        Friend Property CloseProgress As Single
        Friend Property IsClosing As Boolean

        Friend Property IsHovered As Boolean
        Friend Property IsActionHovered As Boolean
        Friend Property IsActionPressed As Boolean
        Friend Property IsUndoHovered As Boolean
        Friend Property IsUndoPressed As Boolean
        Friend Property IsCloseHovered As Boolean
        Friend Property IsClosePressed As Boolean

        Friend Sub New(id As Integer, options As DRAVOLIOToastOptions)
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            Me.Id = id
            Title = If(options.Title, String.Empty)
            Message = If(options.Message, String.Empty)
            Tone = options.Tone
            ' A negative duration becomes 0, which the controller treats as no lifetime, so the
            ' toast stays until it is dismissed.
            DurationMs = Math.Max(0, options.DurationMs)
            Dismissible = options.Dismissible
            ' A lifetime bar is shown only when there is a lifetime to show. Example: DurationMs
            ' -5 clamps to 0, so ShowLifetimeBar is False even if the options asked for it.
            ShowLifetimeBar = options.ShowLifetimeBar AndAlso DurationMs > 0
            ActionText = If(options.ActionText, String.Empty)
            ActionCallback = options.ActionCallback
            UndoCallback = options.UndoCallback
            ' Nothing becomes "auto". Any other value is copied as given, with no normalization
            ' here.
            SurfaceMaterialKey = If(options.SurfaceMaterial, "auto")
            RemainingMs = DurationMs
        End Sub

        ''' <summary>
        ''' Resets only the hover and press flags; lifetime, progress and IsClosing are left as they
        ''' are.
        ''' </summary>
        Friend Sub ClearInteraction()
            IsHovered = False
            IsActionHovered = False
            IsActionPressed = False
            IsUndoHovered = False
            IsUndoPressed = False
            IsCloseHovered = False
            IsClosePressed = False
        End Sub

    End Class

End Namespace
