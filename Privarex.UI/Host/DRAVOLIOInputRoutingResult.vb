' Immutable outcome that a participant returns for one routed event. It says whether the event was
' handled, whether to stop passing it on and whether to repaint. It also says whether lower
' participants should release captures or have their hover cleared or refreshed. The constructor
' is private, so instances come only from the two shared factories.
Option Explicit On
Option Strict On
Option Infer On

Namespace Host
    ''' <summary>
    ''' Input dispatch result used by the keyboard and pointer routers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOInputRoutingResult
        ''' <summary>
        ''' Cached all-False instance returned by ContinueRouting; sharing one object is possible
        ''' because the type has no setters.
        ''' </summary>
        Private Shared ReadOnly _continueRouting As New DRAVOLIOInputRoutingResult(
            handled:=False,
            stopRouting:=False,
            requiresInvalidate:=False,
            releaseLowerPointerCaptures:=False,
            clearLowerPointerHover:=False,
            refreshLowerPointerHover:=False)

        Private Sub New(handled As Boolean,
                        stopRouting As Boolean,
                        requiresInvalidate As Boolean,
                        releaseLowerPointerCaptures As Boolean,
                        clearLowerPointerHover As Boolean,
                        refreshLowerPointerHover As Boolean)
            Me.Handled = handled
            Me.StopRouting = stopRouting
            Me.RequiresInvalidate = requiresInvalidate
            Me.ReleaseLowerPointerCaptures = releaseLowerPointerCaptures
            Me.ClearLowerPointerHover = clearLowerPointerHover
            Me.RefreshLowerPointerHover = refreshLowerPointerHover
        End Sub

        Friend ReadOnly Property Handled As Boolean
        Friend ReadOnly Property StopRouting As Boolean
        Friend ReadOnly Property RequiresInvalidate As Boolean
        Friend ReadOnly Property ReleaseLowerPointerCaptures As Boolean
        Friend ReadOnly Property ClearLowerPointerHover As Boolean
        Friend ReadOnly Property RefreshLowerPointerHover As Boolean

        Friend Shared Function ContinueRouting() As DRAVOLIOInputRoutingResult
            Return _continueRouting
        End Function

        ''' <summary>
        ''' Handled is always True here, and by default the result also stops routing and requests a
        ''' repaint. For example, HandledResult(clearLowerPointerHover:=True) yields Handled,
        ''' StopRouting, RequiresInvalidate and ClearLowerPointerHover all True. A new instance is
        ''' built per call.
        ''' </summary>
        Friend Shared Function HandledResult(Optional stopRouting As Boolean = True,
                                             Optional requiresInvalidate As Boolean = True,
                                             Optional releaseLowerPointerCaptures As Boolean = False,
                                             Optional clearLowerPointerHover As Boolean = False,
                                             Optional refreshLowerPointerHover As Boolean = False) As DRAVOLIOInputRoutingResult
            Return New DRAVOLIOInputRoutingResult(
                handled:=True,
                stopRouting:=stopRouting,
                requiresInvalidate:=requiresInvalidate,
                releaseLowerPointerCaptures:=releaseLowerPointerCaptures,
                clearLowerPointerHover:=clearLowerPointerHover,
                refreshLowerPointerHover:=refreshLowerPointerHover)
        End Function
    End Class
End Namespace
