Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Theming

Namespace Host
''' <summary>
''' Provides the root host's overlay features. It builds popup services and sends message box, file
''' explorer and toast requests to the host float runtime.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaHostFloatServicesCoordinator
    ''' <summary>
    ''' The only state this class holds. Every service, request and show call reads the float
    ''' runtime, theme host and surface viewport through this reference at the moment it runs, so
    ''' the class keeps no copy of any of them.
    ''' </summary>
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

    ''' <summary>
    ''' The constructor only stores the host and touches nothing on it. The float runtime and theme
    ''' host are first read when a service or request method is called.
    ''' </summary>
    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
        ' A null host fails here, at construction. Otherwise it would fail later inside a popup
        ' lambda or show call, far from where the null came in.
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        ' Assigned once. Because the field is ReadOnly, every service created from this
        ' coordinator targets the same host for its whole life.
        _rootHost = rootHost
    End Sub

    ''' <summary>
    ''' The provider is called inside the viewport lambda, not once here, so it is read every time
    ''' the service invokes that lambda and may return a different rect each time.
    ''' </summary>
    Friend Function CreateDropDownMenuPopupService(Optional viewportProvider As Func(Of SkiaSharp.SKRect) = Nothing) As DropDownMenuPopupService
        ' The float runtime is read once, when the service is built. The theme context and
        ' viewport are passed as lambdas, so the service gets fresh values each time it asks. The
        ' two trailing strings go to the service unchanged.
        Return New DropDownMenuPopupService(
            _rootHost.FloatRuntimeCore,
            Function() _rootHost.ThemeHostCore.TryGetContext(),
            Function() As SkiaSharp.SKRect
                ' With no provider, the lambda skips straight to the host surface viewport on
                ' every call.
                If viewportProvider IsNot Nothing Then
                    Try
                        ' A worked case: a provider returning (0,0,300,1) has a height of exactly
                        ' 1, which fails Height > 1, so the host viewport is used. A provider
                        ' returning (0,0,300,2) is returned as is.
                        Dim r As SkiaSharp.SKRect = viewportProvider.Invoke()
                        ' A provider rect is used only when it is non-empty and larger than 1 px
                        ' on both sides. A smaller rect, a missing provider or an exception all
                        ' fall back to the host surface viewport.
                        If Not r.IsEmpty AndAlso r.Width > 1.0F AndAlso r.Height > 1.0F Then Return r
                    Catch ex As Exception
                        ' This catch does not rethrow. Once the silencer call returns, control
                        ' falls out of the If block to the host viewport, so a throwing provider
                        ' produces a fallback rect rather than an exception from the lambda.
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                            ex,
                            "RootHost.FloatServices.DropDownViewport",
                            DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                            NameOf(CreateDropDownMenuPopupService))
                    End Try
                End If
                ' Reached whenever the provider rect was not returned: there was no provider, the
                ' rect was too small, or a caught exception occurred. Both popup services pass the
                ' same argument of 0 here.
                Return _rootHost.GetSurfaceViewportPx(0.0F)
            End Function,
            "DRAVOLIO.RootHost.DropDownMenu",
            "DRAVOLIO.DropDownMenu")
    End Function

    ''' <summary>
    ''' The viewport rules are the same as for the drop-down menu service. Only the service type,
    ''' the diagnostic tag and the two name strings differ.
    ''' </summary>
    Friend Function CreateMenuBarDropDownPopupService(Optional viewportProvider As Func(Of SkiaSharp.SKRect) = Nothing) As DRAVOLIOMenuBarDropDownPopupService
        ' Built the same way as the drop-down menu service. The runtime is captured now, and the
        ' theme context and viewport are resolved each time the service invokes its lambdas.
        Return New DRAVOLIOMenuBarDropDownPopupService(
            _rootHost.FloatRuntimeCore,
            Function() _rootHost.ThemeHostCore.TryGetContext(),
            Function() As SkiaSharp.SKRect
                ' Same branch as in the drop-down service: a Nothing provider goes directly to the
                ' host viewport.
                If viewportProvider IsNot Nothing Then
                    Try
                        ' The provider is invoked on every viewport request, so it can follow a
                        ' moving or resized menu bar region.
                        Dim r As SkiaSharp.SKRect = viewportProvider.Invoke()
                        ' A rect such as (10,10,10,400) has zero width and is refused here, in the
                        ' same way as in the drop-down menu service.
                        If Not r.IsEmpty AndAlso r.Width > 1.0F AndAlso r.Height > 1.0F Then Return r
                    Catch ex As Exception
                        ' The tag differs from the drop-down service's tag, so a logged failure
                        ' shows which service's provider threw.
                        DRAVOLIOExceptionSilencer.SwallowBoundary(
                            ex,
                            "RootHost.FloatServices.MenuBarDropDownViewport",
                            DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                            NameOf(CreateMenuBarDropDownPopupService))
                    End Try
                End If
                ' Same fallback as the drop-down menu service, with the same argument of 0.
                Return _rootHost.GetSurfaceViewportPx(0.0F)
            End Function,
            "DRAVOLIO.RootHost.MenuBarDropDownMenu",
            "DRAVOLIO.MenuBar.DropDownMenu")
    End Function

    ''' <summary>
    ''' Message boxes default to QueueAfterCurrentClosed, while the file explorer defaults to
    ''' CloseSameOwnerThenShow. Changing either default affects every caller that omits the
    ''' argument.
    ''' </summary>
    Friend Function CreateMessageBoxRequest(ownerKey As String,
                                            messageBox As Components.MessageBoxRequest,
                                            Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        ' The builder receives the whole host, not just the runtime. All other arguments are
        ' forwarded in order, so any handling of a default rect or a Nothing shield happens in the
        ' builder.
        Return DRAVOLIOMessageBoxFloatRequestBuilder.CreateRequest(
            _rootHost,
            ownerKey,
            messageBox,
            initialBoundsPx,
            showPolicy,
            shield,
            onOpened,
            onClosed)
    End Function

    ''' <summary>
    ''' The non-Ex methods go through ToCompatibilityHandle. A Rejected result throws
    ''' InvalidOperationException with the runtime's reason, and a Nothing result gives Nothing.
    ''' Callers that must not throw should use the Ex form and check Status.
    ''' </summary>
    Friend Function ShowMessageBox(ownerKey As String,
                                   messageBox As Components.MessageBoxRequest,
                                   Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                   Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                   Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                   Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                   Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' ShowMessageBoxEx does all the work and this wrapper only converts its result. Behaviour
        ' added to the Ex method therefore also reaches callers of this one.
        Return ToCompatibilityHandle(
            ShowMessageBoxEx(
                ownerKey,
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed))
    End Function

    ''' <summary>
    ''' This builds the request and shows it in one step. It is the same as passing
    ''' CreateMessageBoxRequest's result to the float runtime.
    ''' </summary>
    Friend Function ShowMessageBoxEx(ownerKey As String,
                                     messageBox As Components.MessageBoxRequest,
                                     Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                     Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                     Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The request is built through CreateMessageBoxRequest rather than by calling the builder
        ' directly. The create and show paths therefore produce identical requests for identical
        ' arguments.
        Dim request As DRAVOLIOFloatRequest =
            CreateMessageBoxRequest(
                ownerKey,
                messageBox,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)
        ' The runtime's result is returned untouched. This includes a Rejected status, which only
        ' the non-Ex wrapper turns into an exception.
        Return _rootHost.FloatRuntimeCore.ShowEx(request)
    End Function

    ''' <summary>
    ''' This method passes its own title to ShowInformationEx. The "Information" default that
    ''' applies for a caller is therefore this method's default, not the Ex method's, and changing
    ''' only one of the two has no effect on callers of the other.
    ''' </summary>
    Friend Function ShowInformation(ownerKey As String,
                                    message As String,
                                    Optional title As String = "Information",
                                    Optional detail As String = "",
                                    Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' A Rejected status from the runtime surfaces here as InvalidOperationException.
        Return ToCompatibilityHandle(
            ShowInformationEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' The title defaults to "Information" and the detail to an empty string. Success, Warning and
    ''' Error follow the same pattern with their own default titles.
    ''' </summary>
    Friend Function ShowInformationEx(ownerKey As String,
                                      message As String,
                                      Optional title As String = "Information",
                                      Optional detail As String = "",
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' Unlike ShowMessageBoxEx, this preset takes no bounds, show policy, shield or onOpened.
        ' Whatever the builder's Information preset sets for those applies, and this method only
        ' supplies the text and the close callback.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.Information(
                _rootHost,
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Same structure as ShowInformation. The "Success" default here is the one callers of this
    ''' method see.
    ''' </summary>
    Friend Function ShowSuccess(ownerKey As String,
                                message As String,
                                Optional title As String = "Success",
                                Optional detail As String = "",
                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Converts the Ex result, so a Rejected status throws.
        Return ToCompatibilityHandle(
            ShowSuccessEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Callers that need to inspect the status without an exception should call this form.
    ''' </summary>
    Friend Function ShowSuccessEx(ownerKey As String,
                                  message As String,
                                  Optional title As String = "Success",
                                  Optional detail As String = "",
                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The builder's Success preset decides policy, bounds and shield. Only the text and the
        ' callback come from the caller.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.Success(
                _rootHost,
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Same structure as ShowInformation, with "Warning" as the default title that callers of this
    ''' method see.
    ''' </summary>
    Friend Function ShowWarning(ownerKey As String,
                                message As String,
                                Optional title As String = "Warning",
                                Optional detail As String = "",
                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Converts the Ex result, so a Rejected status throws.
        Return ToCompatibilityHandle(
            ShowWarningEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Returns the runtime's result without conversion, so no exception comes from a Rejected
    ''' status.
    ''' </summary>
    Friend Function ShowWarningEx(ownerKey As String,
                                  message As String,
                                  Optional title As String = "Warning",
                                  Optional detail As String = "",
                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The builder's Warning preset decides policy, bounds and shield. Only the text and the
        ' callback come from the caller.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.Warning(
                _rootHost,
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Same structure as ShowInformation, with "Error" as the default title that callers of this
    ''' method see.
    ''' </summary>
    Friend Function ShowError(ownerKey As String,
                              message As String,
                              Optional title As String = "Error",
                              Optional detail As String = "",
                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Converts the Ex result, so a Rejected status throws.
        Return ToCompatibilityHandle(
            ShowErrorEx(
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Returns the runtime's result without conversion.
    ''' </summary>
    Friend Function ShowErrorEx(ownerKey As String,
                                message As String,
                                Optional title As String = "Error",
                                Optional detail As String = "",
                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The method name is bracketed because Error is a Visual Basic keyword. It calls the
        ' builder's Error preset.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.[Error](
                _rootHost,
                ownerKey,
                message,
                title,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Question and Confirm take the title before the message, which is the reverse of Information,
    ''' Success, Warning and Error. They also have no default title, so positional calls must follow
    ''' this order.
    ''' </summary>
    Friend Function ShowQuestion(ownerKey As String,
                                 title As String,
                                 message As String,
                                 Optional detail As String = "",
                                 Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Title and message are forwarded in the same order in which they arrive, so swapping them
        ' at a call site swaps them in the box.
        Return ToCompatibilityHandle(
            ShowQuestionEx(
                ownerKey,
                title,
                message,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Returns the runtime's result without conversion.
    ''' </summary>
    Friend Function ShowQuestionEx(ownerKey As String,
                                   title As String,
                                   message As String,
                                   Optional detail As String = "",
                                   Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The builder's Question preset receives the title before the message, matching this
        ' method's parameter order.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.Question(
                _rootHost,
                ownerKey,
                title,
                message,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Same shape as ShowQuestion, but forwards to the Confirm preset.
    ''' </summary>
    Friend Function ShowConfirm(ownerKey As String,
                                title As String,
                                message As String,
                                Optional detail As String = "",
                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Converts the Ex result, so a Rejected status throws.
        Return ToCompatibilityHandle(
            ShowConfirmEx(
                ownerKey,
                title,
                message,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' Returns the runtime's result without conversion.
    ''' </summary>
    Friend Function ShowConfirmEx(ownerKey As String,
                                  title As String,
                                  message As String,
                                  Optional detail As String = "",
                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' The builder's Confirm preset decides policy, bounds and shield. Only the text and the
        ' callback come from the caller.
        Return ShowRequestEx(
            DRAVOLIOMessageBoxFloatRequestBuilder.Confirm(
                _rootHost,
                ownerKey,
                title,
                message,
                detail,
                onClosed))
    End Function

    ''' <summary>
    ''' The options, bounds and shield are passed to the builder unchanged, including Nothing or a
    ''' default rect. Any defaults are applied there.
    ''' </summary>
    Friend Function CreateFileExplorerRequest(ownerKey As String,
                                              Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        ' All seven arguments are forwarded in order. The only thing this coordinator adds is the
        ' host.
        Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
            _rootHost,
            ownerKey,
            options,
            initialBoundsPx,
            showPolicy,
            shield,
            onOpened,
            onClosed)
    End Function

    ''' <summary>
    ''' Its defaults match ShowFileExplorerEx and CreateFileExplorerRequest. Every argument is
    ''' passed on explicitly, so only this method's defaults matter to its callers.
    ''' </summary>
    Friend Function ShowFileExplorer(ownerKey As String,
                                     Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                     Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                     Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                     Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
        ' Converts the Ex result, so a Rejected status throws.
        Return ToCompatibilityHandle(
            ShowFileExplorerEx(
                ownerKey,
                options,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed))
    End Function

    ''' <summary>
    ''' Builds through CreateFileExplorerRequest, so the create and show paths yield the same
    ''' request.
    ''' </summary>
    Friend Function ShowFileExplorerEx(ownerKey As String,
                                       Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                       Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                       Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                       Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                       Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
        ' Every argument, including a Nothing options value, is passed on as received.
        Dim request As DRAVOLIOFloatRequest =
            CreateFileExplorerRequest(
                ownerKey,
                options,
                initialBoundsPx,
                showPolicy,
                shield,
                onOpened,
                onClosed)
        ' Goes directly to ShowEx rather than through ShowRequestEx. The effect is the same,
        ' because ShowRequestEx only forwards.
        Return _rootHost.FloatRuntimeCore.ShowEx(request)
    End Function

    ''' <summary>
    ''' A new service is created on every call. Callers that need one shared toast service must keep
    ''' the instance they get.
    ''' </summary>
    Friend Function CreateToastService() As DRAVOLIOToastFloatService
        ' The service is given the whole host rather than the float runtime alone.
        Return New DRAVOLIOToastFloatService(_rootHost)
    End Function

    ''' <summary>
    ''' Shows a prebuilt request and converts the result with the same throwing rules as the public
    ''' non-Ex methods.
    ''' </summary>
    Private Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
        ' Goes through ShowRequestEx, so it reaches the runtime by the same path as the preset
        ' methods.
        Return ToCompatibilityHandle(ShowRequestEx(request))
    End Function

    ''' <summary>
    ''' The preset methods (Information through Confirm) reach the runtime through this method.
    ''' </summary>
    Private Function ShowRequestEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
        ' Returns the runtime's result as is, so the Ex preset methods never throw because of a
        ' Rejected status.
        Return _rootHost.FloatRuntimeCore.ShowEx(request)
    End Function

    ''' <summary>
    ''' Only the Rejected status throws. Every other status returns result.Handle exactly as the
    ''' runtime set it.
    ''' </summary>
    Private Shared Function ToCompatibilityHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
        ' A Nothing result and a non-rejected result whose handle is Nothing both produce Nothing
        ' here. Callers of the non-Ex methods cannot tell the two apart.
        If result Is Nothing Then Return Nothing

        ' The null check above must come first, otherwise reading Status on a Nothing result would
        ' throw NullReferenceException.
        If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            ' Reason is concatenated as is. A Nothing reason gives a message that ends after the
            ' colon and space, because the & operator treats Nothing as an empty string.
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If

        ' For any status other than Rejected, this is whatever handle the runtime set, which may
        ' be Nothing.
        Return result.Handle
    End Function

End Class
End Namespace
