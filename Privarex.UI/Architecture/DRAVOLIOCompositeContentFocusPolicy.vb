Option Strict On
Option Explicit On

Namespace Architecture
    ''' <summary>
    ''' Focus rules shared by the composite views (carousel, calendar, kanban, tag input...): the
    ''' registered focus role decides keyboard focus, and a pointer press takes focus only on
    ''' composites that edit text.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCompositeContentFocusPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' False without a contract, when hidden or disabled, or when the registered focus role
        ''' is None or NotFocusable.
        ''' </summary>
        Friend Shared Function CanReceiveKeyboardFocus(contract As DRAVOLIOResolvedComponentContract,
                                                       visible As Boolean,
                                                       enabled As Boolean) As Boolean
            Return visible AndAlso enabled AndAlso DRAVOLIOFocusResolver.HasFocusableRole(contract)
        End Function

        ''' <summary>
        ''' Clicking inside composite content (cards, tiles, days) does not move focus, so the
        ''' keyboard stays where it was; only a text-entry composite takes focus on press.
        ''' </summary>
        Friend Shared Function AllowsPointerFocusForCompositeContent(contract As DRAVOLIOResolvedComponentContract,
                                                                     visible As Boolean,
                                                                     enabled As Boolean,
                                                                     isTextEntrySurface As Boolean) As Boolean
            Return isTextEntrySurface AndAlso CanReceiveKeyboardFocus(contract, visible, enabled)
        End Function

    End Class
End Namespace
