' Opens application-level message boxes and panel shells on a root Skia host, translating the
' application-facing types (show policies, shield options, opened and closed event args, dialog
' results) into the float runtime's types and back. Most dialog kinds come in pairs: an Ex method
' returns the full show result, and a plain method turns a Rejected result into an
' InvalidOperationException and otherwise returns only the handle. Owner keys are normalized
' before they reach the host. Closed callbacks are wrapped so that message-box results reach
' callers as application dialog results. ConfirmAction and DeleteConfirmAction build on this by
' splitting the close into accepted and cancelled paths before the caller's onClosed runs.
Imports Privarex.UI.Components
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace Application

    ''' <summary>
    ''' 子页、按钮和注册页可见的应用级弹窗入口。
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowDialogs

        ''' <summary>
        ''' Owner key used when a caller omits the key or passes a blank one, so every dialog opened
        ''' without an explicit owner is grouped under this single owner by the host's owner-based
        ''' show policies.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.Application.Dialogs"

        ''' <summary>
        ''' Host passed to the constructor and never replaced; reads should go through RootHost so a
        ''' disposed host fails fast.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        ''' <summary>
        ''' Runs the host's disposal check on every read, so each host call made through this
        ''' property throws once the host is disposed instead of acting on a dead surface.
        ''' </summary>
        Private ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _rootHost
            End Get
        End Property

        ''' <summary>
        ''' Only code inside the assembly can create this object; a null host is rejected here so
        ''' later reads never need a null check.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Shows a standard confirm dialog through Confirm, so a rejected show throws. Only OK or
        ''' Yes counts as acceptance; any other result, or a close with no readable result, takes
        ''' the cancelled path.
        ''' </summary>
        Public Function ConfirmAction(
            title As String,
            message As String,
            Optional detail As String = "",
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onAccepted As Action = Nothing,
            Optional onCancelled As Action = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' The args reaching this lambda have already been converted by
            ' ToApplicationClosedCallback inside ConfirmEx, so the check below sees application
            ' dialog results.
            Return Confirm(title, message, detail, ownerKey, Sub(args)
                                                                 ' Example: a close with MessageBoxResult.Yes becomes
                                                                 ' DialogResult.Yes and fires onAccepted; a close via
                                                                 ' Escape or the close button without a Yes or OK
                                                                 ' result fires onCancelled.
                                                                 If IsAcceptedDialogResult(args) Then
                                                                     onAccepted?.Invoke()
                                                                 Else
                                                                     onCancelled?.Invoke()
                                                                 End If

                                                                 ' onClosed always runs after exactly one of
                                                                 ' onAccepted or onCancelled, and it receives the
                                                                 ' same args, so callers can rely on that order.
                                                                 onClosed?.Invoke(args)
                                                             End Sub)
        End Function

        ''' <summary>
        ''' Builds a custom Delete-kind message box with a danger-styled confirm button and a subtle
        ''' cancel button. Unlike ConfirmAction, only OK counts as acceptance here, because those
        ''' are the only two results this box can map to.
        ''' </summary>
        Public Function DeleteConfirmAction(
            title As String,
            message As String,
            Optional detail As String = "",
            Optional confirmText As String = "Delete",
            Optional cancelText As String = "Cancel",
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onAccepted As Action = Nothing,
            Optional onCancelled As Action = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' Null text becomes empty so the builder never sees null for title, message or detail.
            Dim safeTitle = If(title, String.Empty)
            Dim safeMessage = If(message, String.Empty)
            Dim safeDetail = If(detail, String.Empty)
            ' Blank or whitespace labels fall back to the defaults, e.g. confirmText "  " shows
            ' "Delete", so a button is never rendered without a caption.
            Dim safeConfirmText = If(String.IsNullOrWhiteSpace(confirmText), "Delete", confirmText)
            Dim safeCancelText = If(String.IsNullOrWhiteSpace(cancelText), "Cancel", cancelText)
            ' The two lists are paired by position: the first button yields OK and the second
            ' yields Cancel. Keep them the same length and order when adding buttons. Both the
            ' default result and the Escape result are Cancel, so the destructive action needs an
            ' explicit click.
            Dim messageBox = MessageBoxRequestBuilder.Create(MessageBoxKind.Delete).
                WithTitle(safeTitle).
                WithMessage(safeMessage).
                WithDetail(safeDetail).
                WithButtonsAndResults(
                    New List(Of DRAVOLIOButtonSpec) From {
                        New DRAVOLIOButtonSpec(safeConfirmText, DRAVOLIOButtonPersonality.Tal, Theming.DRAVOLIOButtonIntent.Danger, True, False, True),
                        New DRAVOLIOButtonSpec(safeCancelText, DRAVOLIOButtonPersonality.Tal, Theming.DRAVOLIOButtonIntent.Subtle, False, False, True)
                    },
                    New List(Of MessageBoxResult) From {MessageBoxResult.OK, MessageBoxResult.Cancel}
                ).
                WithDefaultResult(MessageBoxResult.Cancel).
                WithEscapeResult(MessageBoxResult.Cancel).
                WithCloseButton(True).
                Build()
            ' Queued behind any dialog already showing, with no explicit bounds, shield or open
            ' callback; a rejected show throws from Show.
            Return ShowApplicationMessageBox(ownerKey, messageBox, Sub(args)
                                                                       ' Compares against OK only. A close that produces no
                                                                       ' dialog result, or produces None, is treated as
                                                                       ' cancelled.
                                                                       If IsDialogResult(args, DRAVOLIOApplicationDialogResult.OK) Then
                                                                           onAccepted?.Invoke()
                                                                       Else
                                                                           onCancelled?.Invoke()
                                                                       End If

                                                                       onClosed?.Invoke(args)
                                                                   End Sub)
        End Function

        ''' <summary>
        ''' Handle-returning form of ShowEx: a Rejected status throws InvalidOperationException with
        ''' the runtime's reason, and otherwise the float handle is returned.
        ''' </summary>
        Friend Function Show(
            messageBox As MessageBoxRequest,
            Optional ownerKey As String = DefaultOwnerKey,
            Optional initialBoundsPx As SKRect = Nothing,
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowEx(messageBox, ownerKey, initialBoundsPx, showPolicy, shield, onOpened, onClosed))
        End Function

        ''' <summary>
        ''' Passes a prebuilt message box to the host with a normalized owner key. Unlike the typed
        ''' helpers, the closed callback here receives raw float event args with no value
        ''' conversion.
        ''' </summary>
        Friend Function ShowEx(
            messageBox As MessageBoxRequest,
            Optional ownerKey As String = DefaultOwnerKey,
            Optional initialBoundsPx As SKRect = Nothing,
            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            ' Checked before touching the host, so a null request fails with ArgumentNullException
            ' even when the host is disposed.
            If messageBox Is Nothing Then Throw New ArgumentNullException(NameOf(messageBox))
            Return RootHost.ShowMessageBoxFloatEx(
                NormalizeOwnerKey(ownerKey),
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)
        End Function

        ''' <summary>
        ''' Throws if the show is rejected. The argument order is message first, then title, which
        ''' differs from Question and Confirm.
        ''' </summary>
        Public Function Information(message As String, Optional title As String = "Information", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(InformationEx(message, title, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Returns the float result wrapped as an application result; the closed callback sees
        ''' results converted by ConvertMessageBoxValue.
        ''' </summary>
        Friend Function InformationEx(message As String, Optional title As String = "Information", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowInformationMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    message,
                    title,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Same contract as Information, with "Success" as the default title.
        ''' </summary>
        Public Function Success(message As String, Optional title As String = "Success", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(SuccessEx(message, title, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Same flow as InformationEx, using the host's success message box.
        ''' </summary>
        Friend Function SuccessEx(message As String, Optional title As String = "Success", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowSuccessMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    message,
                    title,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Same contract as Information, with "Warning" as the default title.
        ''' </summary>
        Public Function Warning(message As String, Optional title As String = "Warning", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(WarningEx(message, title, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Same flow as InformationEx, using the host's warning message box.
        ''' </summary>
        Friend Function WarningEx(message As String, Optional title As String = "Warning", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowWarningMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    message,
                    title,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Bracketed because Error is a reserved word in Visual Basic; same contract as
        ''' Information, with "Error" as the default title.
        ''' </summary>
        Public Function [Error](message As String, Optional title As String = "Error", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ErrorEx(message, title, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Same flow as InformationEx, using the host's error message box.
        ''' </summary>
        Friend Function ErrorEx(message As String, Optional title As String = "Error", Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowErrorMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    message,
                    title,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Takes title before message, the reverse of Information, Success, Warning and Error;
        ''' swapping them silently shows the text in the wrong places.
        ''' </summary>
        Public Function Question(title As String, message As String, Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(QuestionEx(title, message, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Same conversion of results as the other typed helpers, using the host's question message
        ''' box.
        ''' </summary>
        Friend Function QuestionEx(title As String, message As String, Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowQuestionMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    title,
                    message,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Plain confirm dialog with title first; ConfirmAction builds its accepted and cancelled
        ''' split on top of this method.
        ''' </summary>
        Public Function Confirm(title As String, message As String, Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ConfirmEx(title, message, detail, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Uses the host's confirm message box; results reach onClosed already converted to
        ''' application dialog results.
        ''' </summary>
        Friend Function ConfirmEx(title As String, message As String, Optional detail As String = "", Optional ownerKey As String = DefaultOwnerKey, Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
                RootHost.ShowConfirmMessageBoxEx(
                    NormalizeOwnerKey(ownerKey),
                    title,
                    message,
                    detail,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' Handle-returning form of ShowSelectionPanelEx; it throws if the panel show is rejected.
        ''' The default policy closes a dialog from the same owner before showing, rather than
        ''' queueing.
        ''' </summary>
        Friend Function ShowSelectionPanel(
            ownerKey As String,
            options As DRAVOLIOSelectionPanelOptions,
            Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
            Optional onCompleted As Action(Of DRAVOLIOSelectionPanelResult) = Nothing,
            Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowSelectionPanelEx(ownerKey, options, showPolicy, shield, onCompleted, onOpened, onClosed))
        End Function

        Friend Function ShowSelectionPanelEx(
            ownerKey As String,
            options As DRAVOLIOSelectionPanelOptions,
            Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
            Optional onCompleted As Action(Of DRAVOLIOSelectionPanelResult) = Nothing,
            Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' Null options are rejected before the builder runs.
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            ' The builder turns the selection options and the completion callback into panel shell
            ' options, so selection panels go through the same path as any other panel shell.
            Dim shellOptions = DRAVOLIOSelectionPanelRequestBuilder.Build(options, onCompleted)
            Return ShowPanelShellEx(ownerKey, shellOptions, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function ShowPanelShell(
            ownerKey As String,
            options As DRAVOLIOApplicationPanelShellOptions,
            Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            Return ToCompatibilitySurfaceHandle(ShowPanelShellEx(ownerKey, options, showPolicy, shield, onOpened, onClosed))
        End Function

        ''' <summary>
        ''' Fills in usable bounds, builds a float request, shows it through the float runtime and
        ''' triggers a repaint when a handle comes back.
        ''' </summary>
        Friend Function ShowPanelShellEx(
            ownerKey As String,
            options As DRAVOLIOApplicationPanelShellOptions,
            Optional showPolicy As DRAVOLIOApplicationDialogShowPolicy = DRAVOLIOApplicationDialogShowPolicy.CloseSameOwnerThenShow,
            Optional shield As DRAVOLIOApplicationDialogShieldOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' Null options are rejected before they are inspected or mutated.
            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
            ' Bounds that are empty or no more than one pixel wide or tall are treated as unset.
            ' Example: 0.5 by 300 is replaced, while 2 by 2 is kept.
            If options.AvailableBoundsPx.IsEmpty OrElse
                options.AvailableBoundsPx.Width <= 1.0F OrElse
                options.AvailableBoundsPx.Height <= 1.0F Then
                ' This writes into the caller's options object, so the replaced bounds stay on it
                ' after this call returns.
                options.AvailableBoundsPx = RootHost.GetSurfaceViewportPx(0.0F)
            End If

            ' Application policy and shield options are mapped to their float equivalents here.
            ' Panel results pass through the closed callback unchanged, unlike message-box
            ' results, which are converted to dialog results.
            Dim request = DRAVOLIOPanelShellFloatRequestBuilder.CreateRequestCore(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                options,
                "DRAVOLIO.Panel",
                ToFloatShowPolicy(showPolicy),
                ToFloatShieldOptions(shield),
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed, AddressOf ConvertPanelShellValue))
            ' The show goes to the float runtime directly rather than through a host message-box
            ' helper, so the repaint below is requested here.
            Dim result = RootHost.FloatRuntimeCore.ShowEx(request)
            ' Repaints only when the runtime returned a handle; a null result or a result without
            ' a handle leaves the surface untouched.
            If result IsNot Nothing AndAlso result.HasHandle Then RootHost.RequestInvalidate()
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(result)
        End Function

        ''' <summary>
        ''' Shared by DeleteConfirmAction: shows through Show, so a rejected show throws, and then
        ''' rewraps the float handle as an application handle.
        ''' </summary>
        Private Function ShowApplicationMessageBox(
            ownerKey As String,
            messageBox As MessageBoxRequest,
            Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' Messages are queued after the current dialog closes, and closed args are converted
            ' to dialog results before reaching onClosed.
            Return DRAVOLIOApplicationSurfaceHandle.FromFloatHandle(
                Show(
                    messageBox,
                    ownerKey,
                    Nothing,
                    DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                    Nothing,
                    Nothing,
                    ToApplicationClosedCallback(onClosed, AddressOf ConvertMessageBoxValue)))
        End Function

        ''' <summary>
        ''' A null callback maps to no callback at all, so the runtime is not handed an empty
        ''' delegate.
        ''' </summary>
        Private Shared Function ToApplicationOpenedCallback(onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)) As Action(Of DRAVOLIOFloatHandle)
            If onOpened Is Nothing Then Return Nothing
            Return Sub(handle)
                       Dim args = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                       ' If the float handle cannot be turned into opened args, the caller's
                       ' callback is skipped rather than called with null.
                       If args IsNot Nothing Then onOpened(args)
                   End Sub
        End Function

        ''' <summary>
        ''' A null onClosed maps to no callback. Otherwise the float args are rewrapped, and the
        ''' optional converter rewrites the result value before the caller sees it.
        ''' </summary>
        Private Shared Function ToApplicationClosedCallback(
            onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs),
            Optional valueConverter As Func(Of Object, Object) = Nothing) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If onClosed Is Nothing Then Return Nothing
            Return Sub(args)
                       onClosed(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, valueConverter))
                   End Sub
        End Function

        ''' <summary>
        ''' Acceptance means OK or Yes; a missing or None result is never accepted.
        ''' </summary>
        Private Shared Function IsAcceptedDialogResult(args As DRAVOLIOApplicationClosedEventArgs) As Boolean
            Dim result = DRAVOLIOApplicationDialogResult.None
            If Not TryGetDialogResult(args, result) Then Return False
            Return result = DRAVOLIOApplicationDialogResult.OK OrElse result = DRAVOLIOApplicationDialogResult.Yes
        End Function

        ''' <summary>
        ''' Exact match against one expected result, with the same handling as
        ''' IsAcceptedDialogResult for missing results.
        ''' </summary>
        Private Shared Function IsDialogResult(args As DRAVOLIOApplicationClosedEventArgs, expected As DRAVOLIOApplicationDialogResult) As Boolean
            Dim result = DRAVOLIOApplicationDialogResult.None
            If Not TryGetDialogResult(args, result) Then Return False
            Return result = expected
        End Function

        ''' <summary>
        ''' Returns True only when a non-None application dialog result can be read from the args;
        ''' result is reset to None first so callers never see a stale value.
        ''' </summary>
        Private Shared Function TryGetDialogResult(args As DRAVOLIOApplicationClosedEventArgs, ByRef result As DRAVOLIOApplicationDialogResult) As Boolean
            result = DRAVOLIOApplicationDialogResult.None
            ' Null args, a null Result or a null Value all count as no result.
            If args Is Nothing OrElse args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return False

            ' Converting again is harmless when the value is already a dialog result, since
            ' ConvertMessageBoxValue returns those unchanged.
            Dim value = ConvertMessageBoxValue(args.Result.Value)
            If TypeOf value Is DRAVOLIOApplicationDialogResult Then
                result = DirectCast(value, DRAVOLIOApplicationDialogResult)
                ' A value that maps to None, such as an unlisted MessageBoxResult, is reported as
                ' no result.
                Return result <> DRAVOLIOApplicationDialogResult.None
            End If

            Return False
        End Function

        ''' <summary>
        ''' Maps MessageBoxResult members to the dialog result of the same name. Values that are
        ''' already dialog results, and values of any other type, are returned unchanged, so
        ''' applying it twice gives the same answer.
        ''' </summary>
        Private Shared Function ConvertMessageBoxValue(value As Object) As Object
            If value Is Nothing Then Return Nothing
            If TypeOf value Is DRAVOLIOApplicationDialogResult Then Return value
            If TypeOf value Is MessageBoxResult Then
                Select Case DirectCast(value, MessageBoxResult)
                    Case MessageBoxResult.OK : Return DRAVOLIOApplicationDialogResult.OK
                    Case MessageBoxResult.Cancel : Return DRAVOLIOApplicationDialogResult.Cancel
                    Case MessageBoxResult.Yes : Return DRAVOLIOApplicationDialogResult.Yes
                    Case MessageBoxResult.No : Return DRAVOLIOApplicationDialogResult.No
                    Case MessageBoxResult.Retry : Return DRAVOLIOApplicationDialogResult.Retry
                    Case MessageBoxResult.Abort : Return DRAVOLIOApplicationDialogResult.Abort
                    Case MessageBoxResult.Ignore : Return DRAVOLIOApplicationDialogResult.Ignore
                    Case MessageBoxResult.Close : Return DRAVOLIOApplicationDialogResult.Close
                    ' Any MessageBoxResult not listed above becomes None, which TryGetDialogResult
                    ' then reports as no result.
                    Case Else : Return DRAVOLIOApplicationDialogResult.None
                End Select
            End If
            ' Non-message-box values, such as custom panel payloads, pass through as the same
            ' object.
            Return value
        End Function

        ''' <summary>
        ''' Panel results and any other value are handed on as the same object; no translation
        ''' happens for panel shells.
        ''' </summary>
        Private Shared Function ConvertPanelShellValue(value As Object) As Object
            Dim panelResult = TryCast(value, DRAVOLIOApplicationPanelResult)
            If panelResult IsNot Nothing Then Return panelResult
            Return value
        End Function

        ''' <summary>
        ''' Maps policies by matching name. Example: ReplaceCurrent becomes the float
        ''' ReplaceCurrent.
        ''' </summary>
        Private Shared Function ToFloatShowPolicy(policy As DRAVOLIOApplicationDialogShowPolicy) As DRAVOLIOFloatShowPolicy
            Select Case policy
                Case DRAVOLIOApplicationDialogShowPolicy.FailIfOccupied : Return DRAVOLIOFloatShowPolicy.FailIfOccupied
                Case DRAVOLIOApplicationDialogShowPolicy.ReplaceCurrent : Return DRAVOLIOFloatShowPolicy.ReplaceCurrent
                Case DRAVOLIOApplicationDialogShowPolicy.QueueAfterCurrentClosed : Return DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed
                Case DRAVOLIOApplicationDialogShowPolicy.ReuseIfSameOwner : Return DRAVOLIOFloatShowPolicy.ReuseIfSameOwner
                ' CloseSameOwnerThenShow and any value not listed above both land here.
                Case Else : Return DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow
            End Select
        End Function

        ''' <summary>
        ''' No shield options means the float runtime's None shield, never a null reference.
        ''' </summary>
        Private Shared Function ToFloatShieldOptions(shield As DRAVOLIOApplicationDialogShieldOptions) As DRAVOLIOFloatShieldOptions
            If shield Is Nothing Then Return DRAVOLIOFloatShieldOptions.None
            Return shield.ToFloatShieldOptions()
        End Function

        ''' <summary>
        ''' Used by the public methods: a null result yields Nothing, Rejected throws with the
        ''' runtime's reason, and any other status returns the result's handle as it is.
        ''' </summary>
        Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
            If result Is Nothing Then Return Nothing
            If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
                Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
            End If
            Return result.Handle
        End Function

        ''' <summary>
        ''' Float-level counterpart of ToCompatibilitySurfaceHandle with the same rules, used by
        ''' Show.
        ''' </summary>
        Private Shared Function ToCompatibilityFloatHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
            If result Is Nothing Then Return Nothing
            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If
            Return result.Handle
        End Function

        ''' <summary>
        ''' Trims the key and falls back to DefaultOwnerKey for null or blank input. Example: "
        ''' Settings  " becomes "Settings", and "   " becomes the default key.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            Dim value = (If(ownerKey, String.Empty)).Trim()
            Return If(value.Length = 0, DefaultOwnerKey, value)
        End Function

    End Class

End Namespace
