' Wraps a file-explorer service so application code can open, query and close explorer surfaces
' using application-level types. Each public show method forwards to a Friend Ex twin. The twin
' converts options and callbacks into the service's float-runtime types, calls the service, and
' wraps the answer in a show result. The public method then turns that result into a handle or an
' exception. Every service call goes through the Service property, so the disposal check supplied
' at construction runs before the service is touched. Accepted and closed callbacks are wrapped so
' that explorer results reach callers as application result objects.
Imports Privarex.UI.Components
Imports Privarex.UI.FloatRuntime
Imports SkiaSharp

Namespace Application
Public NotInheritable Class DRAVOLIOApplicationWindowFileExplorer

    ''' <summary>
    ''' Owner key used when a caller passes none, so surfaces opened without an explicit key share
    ''' this key and CloseByOwner can target them with it.
    ''' </summary>
    Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"

    Private ReadOnly _service As DRAVOLIOFileExplorerService
    ''' <summary>
    ''' Supplied by the owner and invoked on each Service access; the class keeps no disposed flag
    ''' of its own.
    ''' </summary>
    Private ReadOnly _throwIfDisposed As Action

    ''' <summary>
    ''' Every member that reaches the service goes through here, so the disposal check runs before
    ''' the call. AdvancedService is the only other reader of _service, and it skips the check.
    ''' </summary>
    Private ReadOnly Property Service As DRAVOLIOFileExplorerService
        Get
            _throwIfDisposed()
            Return _service
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are required because every later call depends on them; a null throws here
    ''' rather than on first use.
    ''' </summary>
    Friend Sub New(service As DRAVOLIOFileExplorerService, throwIfDisposed As Action)
        If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
        If throwIfDisposed Is Nothing Then Throw New ArgumentNullException(NameOf(throwIfDisposed))
        _service = service
        _throwIfDisposed = throwIfDisposed
    End Sub

    ' Computer-style route that opens the neutral drive-root landing with the file explorer.
    Public Function ShowComputer(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Delegates to the Ex twin and then converts its result: a Rejected status throws, and
        ' otherwise the handle is returned.
        Return ToCompatibilitySurfaceHandle(ShowComputerEx(ownerKey, onClosed, onAccepted, onCancelled))
    End Function

    ''' <summary>
    ''' Friend twin that keeps the show status for internal callers. onClosed and onCancelled are
    ''' plain actions and pass through untouched, while onAccepted is wrapped so the float result is
    ''' converted.
    ''' </summary>
    Friend Function ShowComputerEx(
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowComputerEx(
                ownerKey,
                onClosed,
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Options overload with typed opened and closed callbacks. ownerKey has no default here
    ''' because a required options parameter follows it, and Visual Basic allows optional parameters
    ''' only after all required ones.
    ''' </summary>
    Public Function ShowComputer(
        ownerKey As String,
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ShowComputerEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    Friend Function ShowComputerEx(
        ownerKey As String,
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Options become float options, or the defaults when options is Nothing. The closed
        ' callback is given ConvertExplorerValue, so a closed event carrying an explorer result
        ' hands the caller the application result type.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowComputerEx(
                ownerKey,
                ToFloatOptions(options),
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed, AddressOf ConvertExplorerValue),
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Overload order matters here. This Show takes options first and a plain onClosed, while the
    ''' next Show takes ownerKey first with typed callbacks; the type of the first argument picks
    ''' between them.
    ''' </summary>
    Public Function Show(
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ShowEx(options, ownerKey, onClosed, onAccepted, onCancelled))
    End Function

    Friend Function ShowEx(
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Same conversions as the matching ShowComputerEx, but the call goes to the plain Show
        ' route of the service.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowEx(
                ToFloatOptions(options),
                ownerKey,
                onClosed,
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled
            )
        )
    End Function

    Public Function Show(
        ownerKey As String,
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        ' Rejection surfaces as an exception here; internal code that needs the status calls
        ' ShowEx directly.
        Return ToCompatibilitySurfaceHandle(ShowEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
    End Function

    Friend Function ShowEx(
        ownerKey As String,
        options As DRAVOLIOApplicationFileExplorerOptions,
        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
        Optional onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult) = Nothing,
        Optional onCancelled As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Wraps the opened callback, wraps the closed callback with ConvertExplorerValue, and
        ' wraps onAccepted, in the order the service expects.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowEx(
                ownerKey,
                ToFloatOptions(options),
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed, AddressOf ConvertExplorerValue),
                ToApplicationAcceptedCallback(onAccepted),
                onCancelled
            )
        )
    End Function

    ''' <summary>
    ''' Shows an explorer view the caller has already built, so there are no options and no accepted
    ''' or cancelled callbacks to convert.
    ''' </summary>
    Public Function ShowExplorer(
        explorer As DRAVOLIOFileExplorerView,
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceHandle
        Return ToCompatibilitySurfaceHandle(ShowExplorerEx(explorer, ownerKey, onClosed))
    End Function

    Friend Function ShowExplorerEx(
        explorer As DRAVOLIOFileExplorerView,
        Optional ownerKey As String = DefaultOwnerKey,
        Optional onClosed As Action = Nothing
    ) As DRAVOLIOApplicationSurfaceShowResult
        ' Only the view, the key and a plain close action reach the service; nothing is wrapped.
        Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(
            Service.ShowExplorerEx(explorer, ownerKey, onClosed)
        )
    End Function

    Public Function IsOpen(handle As DRAVOLIOApplicationSurfaceHandle) As Boolean
        ' A null handle answers False without touching Service, because AndAlso short-circuits, so
        ' no disposal check runs in that case.
        Return handle IsNot Nothing AndAlso Service.IsOpen(handle.FloatHandleCore)
    End Function

    Public Sub Close(handle As DRAVOLIOApplicationSurfaceHandle, Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
        ' A null handle is a no-op and returns before the disposal check. Otherwise the
        ' application close reason, Programmatic by default, is mapped to the float close reason.
        If handle Is Nothing Then Return
        Service.Close(handle.FloatHandleCore, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
    End Sub

    Public Sub CloseByOwner(ownerKey As String, Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
        ' No null check on ownerKey here; the key goes to the service as given.
        Service.CloseByOwner(ownerKey, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
    End Sub

    Friend Function GetDefaultExplorerBoundsPx() As SKRect
        ' Default explorer rectangle in pixels, taken straight from the service after the disposal
        ' check.
        Return Service.GetDefaultExplorerBoundsPx()
    End Function

    Friend Function GetDefaultExplorerBoundsPx(availableBoundsPx As SKRect) As SKRect
        ' Overload that lets the caller supply the available area the service computes against.
        Return Service.GetDefaultExplorerBoundsPx(availableBoundsPx)
    End Function

    Private Shared Function ToFloatOptions(options As DRAVOLIOApplicationFileExplorerOptions) As DRAVOLIOFileExplorerFloatOptions
        ' Nothing is allowed and means the float defaults, so Show(Nothing) opens with
        ' CreateDefault options; otherwise the options convert themselves.
        Return If(options Is Nothing, DRAVOLIOFileExplorerFloatOptions.CreateDefault(), options.ToFloatOptions())
    End Function

    Private Shared Function ToApplicationOpenedCallback(
        onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)
    ) As Action(Of DRAVOLIOFloatHandle)
        ' Returning Nothing means the service receives no delegate at all, rather than an empty
        ' one.
        If onOpened Is Nothing Then Return Nothing
        Return Sub(handle As DRAVOLIOFloatHandle)
                   Dim args = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                   ' If the handle yields no event args, the caller's callback is skipped instead
                   ' of receiving Nothing.
                   If args IsNot Nothing Then onOpened(args)
               End Sub
    End Function

    Private Shared Function ToApplicationClosedCallback(
        onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs),
        Optional valueConverter As Func(Of Object, Object) = Nothing
    ) As Action(Of DRAVOLIOFloatClosedEventArgs)
        ' With no callback, Nothing is returned and the converter is ignored.
        If onClosed Is Nothing Then Return Nothing
        Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                   ' The optional converter travels with each float event into FromFloatEventArgs;
                   ' ConvertExplorerValue is what this class passes.
                   onClosed(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, valueConverter))
               End Sub
    End Function

    Private Shared Function ToApplicationAcceptedCallback(
        onAccepted As Action(Of DRAVOLIOApplicationFileExplorerResult)
    ) As Action(Of DRAVOLIOFileExplorerFloatResult)
        ' Nothing stays Nothing, so the service sees no accept handler.
        If onAccepted Is Nothing Then Return Nothing
        Return Sub(result As DRAVOLIOFileExplorerFloatResult)
                   ' Each float result is converted with FromFloatResult before the caller sees
                   ' it.
                   onAccepted(DRAVOLIOApplicationFileExplorerResult.FromFloatResult(result))
               End Sub
    End Function

    ''' <summary>
    ''' Value converter for closed events. An explorer float result becomes the application result,
    ''' and any other value, including Nothing or a plain String, is returned unchanged.
    ''' </summary>
    Private Shared Function ConvertExplorerValue(value As Object) As Object
        Dim explorerResult = TryCast(value, DRAVOLIOFileExplorerFloatResult)
        If explorerResult Is Nothing Then Return value
        Return DRAVOLIOApplicationFileExplorerResult.FromFloatResult(explorerResult)
    End Function

    ''' <summary>
    ''' Bridges show results to the handle API. A Nothing result gives Nothing. A Rejected status
    ''' with Reason "busy" throws with the message "Application surface show rejected: busy". Any
    ''' other status returns result.Handle.
    ''' </summary>
    Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
        If result Is Nothing Then Return Nothing
        If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
            Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
        End If
        Return result.Handle
    End Function

    ' Internal advanced compatibility hooks. Prefer intent-level methods for new SDK code.
    <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer intent-level methods for new SDK code.", True)>
    Friend ReadOnly Property AdvancedService As DRAVOLIOFileExplorerService
        Get
            ' Reads the field directly, so this path runs no disposal check. The Obsolete
            ' attribute has its error flag set, so any reference to this property fails to
            ' compile.
            Return _service
        End Get
    End Property

End Class
End Namespace
