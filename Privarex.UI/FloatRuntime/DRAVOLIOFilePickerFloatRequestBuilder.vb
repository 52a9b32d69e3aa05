' Builds float requests that show a file picker control inside a floating surface of a Skia root
' host, and connects the picker's events to that float's session. Each mode-specific function
' builds a picker options object and hands it to CreateRequest. CreateRequest wraps the picker in
' float content, attaches handlers through WirePickerToSession and works out the starting bounds.
' The float's handle is captured only when OnOpened runs, and context-menu and rename-warning
' handlers read it later to parent their child floats. Child floats are shown through
' ShowCompatibility, which turns a rejected show into an exception.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Host
Imports SkiaSharp

Namespace FloatRuntime
''' <summary>
''' Holds only shared members and cannot be instantiated. Every function returns a request without
''' showing it, except the event handlers wired here, which show their child floats themselves.
''' </summary>
Friend NotInheritable Class DRAVOLIOFilePickerFloatRequestBuilder
    ''' <summary>
    ''' Used unchanged as the FloatKey of every picker request. Callers are told apart by the
    ''' trimmed ownerKey, not by this value.
    ''' </summary>
    Private Const DefaultOwnerKeyPrefix As String = "DRAVOLIO.FilePicker"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Validates its inputs, builds the picker and its content, and wires the events before it
    ''' fills the request. The openedHandle closure therefore exists before OnOpened can ever assign
    ''' it. When initialBoundsPx is omitted, its default SKRect is empty and fails IsUsableRect, so
    ''' centered default bounds are computed instead.
    ''' </summary>
    Friend Shared Function CreateRequest(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal options As DRAVOLIOFilePickerOptions,
        ByVal ownerKey As String,
        Optional ByVal initialBoundsPx As SKRect = Nothing,
        Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Optional ByVal shield As DRAVOLIOFloatShieldOptions = Nothing,
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

        ' A blank key is rejected because the trimmed key becomes the request's OwnerKey and the
        ' stem of the child float keys. For example, "  main " becomes "main",
        ' "main.ItemContextMenu" and "main.Rename.Warning".
        If String.IsNullOrWhiteSpace(ownerKey) Then
            Throw New ArgumentException("FilePicker Float requires a non-empty ownerKey.", NameOf(ownerKey))
        End If

        ' The control is built from the result of SafeClone, not from the caller's options
        ' argument.
        Dim safeOptions As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
        Dim picker As New DRAVOLIOFilePickerControl(safeOptions)
        ' The content draws its theme from the root host, and its repaint requests go to the root
        ' host's RequestInvalidate.
        Dim content As New DRAVOLIOFloatControlsContent("DRAVOLIOFilePickerFloatContent", rootHost.ThemeHostCore, AddressOf rootHost.RequestInvalidate)
        content.Layer.SetRuntimeServices(rootHost.ControlRuntimeServicesCore)

        content.Add(picker)
        ' The picker takes pointer, keyboard and text input; text input is needed for inline
        ' rename typing. Escape closes the float. A click outside does not close it but is
        ' swallowed, so that click never reaches what lies underneath.
        content.AcceptsPointerInput = True
        content.AcceptsKeyboardInput = True
        content.AcceptsTextInput = True
        content.CloseOnEscape = True
        content.CloseOnOutsidePointer = False
        content.SwallowOutsidePointer = True

        ' Stays Nothing until the float opens. The lambda passed below reads this variable each
        ' time a handler runs, so it returns the handle current at event time rather than the
        ' value it holds now.
        Dim openedHandle As DRAVOLIOFloatHandle = Nothing
        WirePickerToSession(rootHost, ownerKey.Trim(), picker, content, Function() openedHandle)

        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = DefaultOwnerKeyPrefix,
            .OwnerKey = ownerKey.Trim(),
            .Content = content,
            .ShowPolicy = showPolicy,
            .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
            .OnOpened = Sub(handle)
                            ' The handle is stored before the caller's callback runs, so picker
                            ' events raised from inside that callback already resolve the parent
                            ' handle.
                            openedHandle = handle
                            If onOpened IsNot Nothing Then onOpened(handle)
                        End Sub,
            .OnClosed = onClosed
        }

        Dim availableBoundsPx As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
        ' AvailableBoundsPx is set only when the viewport is usable; otherwise the request keeps
        ' its own default value.
        If IsUsableRect(availableBoundsPx) Then request.AvailableBoundsPx = availableBoundsPx
        If IsUsableRect(initialBoundsPx) Then
            request.InitialBoundsPx = initialBoundsPx
        Else
            ' The picker itself is passed as the surface size contract, so its size requirements
            ' drive the centered default.
            request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, availableBoundsPx, picker)
        End If
        Return request
    End Function

    ''' <summary>
    ''' Each mode-specific function in turn builds its options and calls CreateRequest with no
    ''' initial bounds, so the picker is centered. Each also passes CloseSameOwnerThenShow and no
    ''' shield.
    ''' </summary>
    Friend Shared Function OpenFile(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Open File",
        Optional ByVal initialPath As String = "",
        Optional ByVal filter As String = "*.*",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal allowMultiSelect As Boolean = False,
        Optional ByVal footerText As String = "",
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Save mode. confirmOverwrite defaults to True and there is an optional suggested fileName.
    ''' The order of primaryButtonText and footerText differs from OpenFile, so positional callers
    ''' must follow this signature.
    ''' </summary>
    Friend Shared Function SaveFile(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Save File",
        Optional ByVal initialPath As String = "",
        Optional ByVal filter As String = "*.*",
        Optional ByVal fileName As String = "",
        Optional ByVal confirmOverwrite As Boolean = True,
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Single-folder mode. When acceptCurrentPathWhenNoSelection is set, it is passed on to the
    ''' options so the picker can accept with nothing selected.
    ''' </summary>
    Friend Shared Function PickFolder(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Select Folder",
        Optional ByVal initialPath As String = "",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.FolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' General mode. targetKinds is required and is passed straight to TargetsPicker to choose
    ''' which kinds of entries can be selected.
    ''' </summary>
    Friend Shared Function PickTargets(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        ByVal targetKinds As DRAVOLIOFileSystemSelectionKinds,
        Optional ByVal title As String = "Select Targets",
        Optional ByVal initialPath As String = "",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal allowMultiSelect As Boolean = False,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.TargetsPicker(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Drive mode, built from DrivePicker options. It takes no filter and no
    ''' acceptCurrentPathWhenNoSelection flag.
    ''' </summary>
    Friend Shared Function PickDrive(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Select Drive",
        Optional ByVal initialPath As String = "",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal allowMultiSelect As Boolean = False,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.DrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Multi-folder mode. It takes no allowMultiSelect parameter; multiple selection is left to
    ''' MultiFolderPicker.
    ''' </summary>
    Friend Shared Function PickFolders(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Select Folders",
        Optional ByVal initialPath As String = "",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Unlike the other modes, allowMultiSelect defaults to True here.
    ''' </summary>
    Friend Shared Function PickFolderOrDrive(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        Optional ByVal title As String = "Select Targets",
        Optional ByVal initialPath As String = "",
        Optional ByVal showHidden As Boolean = False,
        Optional ByVal allowMultiSelect As Boolean = True,
        Optional ByVal primaryButtonText As String = "",
        Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
        Optional ByVal footerText As String = "",
        Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
        Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        Return CreateRequest(rootHost, options, ownerKey, Nothing, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, DRAVOLIOFloatShieldOptions.None, onOpened, onClosed)
    End Function

    ''' <summary>
    ''' Closes the float through the content's session and opens child floats for context menus and
    ''' rename warnings. getParentHandle is called only when an event fires, because the picker
    ''' float's handle does not exist until the float has opened.
    ''' </summary>
    Private Shared Sub WirePickerToSession(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        ByVal picker As DRAVOLIOFilePickerControl,
        ByVal content As DRAVOLIOFloatControlsContent,
        ByVal getParentHandle As Func(Of DRAVOLIOFloatHandle))

        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If picker Is Nothing Then Throw New ArgumentNullException(NameOf(picker))
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))

        ' An accept without a result is ignored. The session is read at event time, and if the
        ' content has no session (not yet opened, or already closed), the accept is dropped.
        AddHandler picker.Accepted, Sub(sender, e)
            If e IsNot Nothing AndAlso e.Result IsNot Nothing Then
                Dim session As IMASFloatSession = content.Session
                If session IsNot Nothing Then session.Accept(e.Result)
            End If
        End Sub

        ' Cancel runs on every Cancelled event, with no check of the event arguments. It is
        ' dropped if there is no session.
        AddHandler picker.Cancelled, Sub(sender, e)
            Dim session As IMASFloatSession = content.Session
            If session IsNot Nothing Then session.Cancel()
        End Sub

        AddHandler picker.ItemContextMenuRequested, Sub(sender, e)
            If e Is Nothing OrElse e.Entry Is Nothing Then Return

            ' The parent handle may be Nothing if the picker float has not opened yet. It is
            ' passed on unchanged to the menu builder.
            Dim parentHandle As DRAVOLIOFloatHandle = ResolveParentHandle(getParentHandle)
            ' Each menu gets its own pending entry, shared only by the command callback and the
            ' close callback of that one menu.
            Dim pendingRenameEntry As FileSystemEntry = Nothing
            Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerContextMenuFloatRequestBuilder.CreateItemRequest(
                rootHost,
                ownerKey & ".ItemContextMenu",
                e.Entry,
                e.AnchorRectPx,
                parentHandle,
                Sub(commandId, entry)
                    ' A null command id becomes an empty string and the id is trimmed. Rename is
                    ' matched exactly with ordinal comparison: it only records the entry and does
                    ' not run now. Every other command is forwarded to the picker at once.
                    Dim safeCommandId As String = If(commandId, String.Empty).Trim()
                    If String.Equals(safeCommandId, "filePicker.rename", StringComparison.Ordinal) Then
                        pendingRenameEntry = entry
                        Return
                    End If

                    picker.ExecuteItemContextMenuCommand(safeCommandId, entry)
                End Sub,
                Sub(args)
                    ' Rename starts only after the menu float has closed. Clearing the field first
                    ' means a second close callback for the same menu starts no second rename.
                    Dim entry As FileSystemEntry = pendingRenameEntry
                    pendingRenameEntry = Nothing
                    If entry IsNot Nothing Then picker.BeginInlineRenameEntry(entry)
                End Sub)
            ' ShowCompatibility throws if the menu float is rejected, and this handler does not
            ' catch that exception.
            If request IsNot Nothing Then ShowCompatibility(rootHost, request)
        End Sub

        ' The folder context menu is anchored to the picker's path at the time of the request.
        ' Each command id goes straight to the picker, and no close callback is supplied.
        AddHandler picker.EmptySpaceContextMenuRequested, Sub(sender, e)
            If e Is Nothing Then Return

            Dim parentHandle As DRAVOLIOFloatHandle = ResolveParentHandle(getParentHandle)
            Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerContextMenuFloatRequestBuilder.CreateBackgroundRequest(
                rootHost,
                ownerKey & ".FolderContextMenu",
                picker.CurrentPath,
                e.AnchorRectPx,
                parentHandle,
                Sub(commandId) picker.ExecuteBackgroundContextMenuCommand(commandId),
                Nothing)
            If request IsNot Nothing Then ShowCompatibility(rootHost, request)
        End Sub

        AddHandler picker.InlineRenameFailed, Sub(sender, e)
            If e Is Nothing Then Return
            ' A blank failure message is replaced with "Rename failed." The warning is parented to
            ' the picker float when its handle can be resolved.
            ShowInlineRenameWarning(rootHost, ownerKey & ".Rename.Warning", If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message), ResolveParentHandle(getParentHandle))
        End Sub
    End Sub

    ''' <summary>
    ''' Any exception from the getter is passed to the file-system boundary silencer and treated as
    ''' no parent, so a context-menu or rename-failure handler never fails because of it.
    ''' </summary>
    Private Shared Function ResolveParentHandle(ByVal getParentHandle As Func(Of DRAVOLIOFloatHandle)) As DRAVOLIOFloatHandle
        If getParentHandle Is Nothing Then
            Return Nothing
        End If

        Try
            Return getParentHandle()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' With no parent handle, the warning falls back to the root host's own warning message box.
    ''' With a parent, a message-box request is built and then changed into a popup of the picker
    ''' float at the SystemCritical layer with no shield, replacing any earlier warning from the
    ''' same owner.
    ''' </summary>
    Private Shared Sub ShowInlineRenameWarning(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        ByVal message As String,
        ByVal parentHandle As DRAVOLIOFloatHandle)

        If rootHost Is Nothing Then Return

        ' The blank check is repeated here, so the method gives the same fallback text whoever
        ' calls it.
        Dim text As String = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)
        If parentHandle Is Nothing Then
            rootHost.ShowWarningMessageBox(ownerKey, text, "Rename", "", Nothing)
            Return
        End If

        Dim request As DRAVOLIOFloatRequest = rootHost.CreateMessageBoxFloatRequest(ownerKey,
            MessageBoxRequestFactory.Warning(text, "Rename", ""),
            Nothing,
            DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Nothing,
            Nothing,
            Nothing)
        ' If the host builds no request, no warning is shown and nothing is reported.
        If request Is Nothing Then Return

        request.ParentHandle = parentHandle
        request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
        request.RequestedSlot = DRAVOLIOFloatSlot.Popup
        request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
        request.Shield = DRAVOLIOFloatShieldOptions.None
        ShowCompatibility(rootHost, request)
    End Sub

    ''' <summary>
    ''' Tries three sources in order: the surface's own size contract, then the generic FilePicker
    ''' surface size, then the whole available area. If none of these gives a usable rect, the
    ''' result is SKRect.Empty.
    ''' </summary>
    Private Shared Function CreateDefaultCenteredBoundsPx(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal availableBoundsPx As SKRect,
        ByVal surface As Layout.IMASFloatSurfaceSizeContract) As SKRect

        If rootHost Is Nothing Then Return SKRect.Empty

        If Not IsUsableRect(availableBoundsPx) Then
            ' A caller's unusable bounds get one more read of the live viewport before the method
            ' gives up.
            availableBoundsPx = rootHost.GetSurfaceViewportPx(0.0F)
        End If
        If Not IsUsableRect(availableBoundsPx) Then Return SKRect.Empty

        ' The DPI is clamped to at least 0.01, so the resolvers and the pixel-to-logical
        ' conversion below always receive a positive value.
        Dim dpi As Single = Math.Max(0.01F, rootHost.GetDpi())
        Dim sizeContext As Layout.DRAVOLIOSizeContext = CreateSizeContext(rootHost, availableBoundsPx, dpi)
        Dim bounds As SKRect = Layout.DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(surface, sizeContext, availableBoundsPx, dpi, Layout.DRAVOLIOSize.Default)

        If Not IsUsableRect(bounds) Then
            bounds = Layout.DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                Layout.DRAVOLIOFloatSurfaceKind.FilePicker,
                availableBoundsPx,
                dpi,
                Layout.DRAVOLIOSize.Default,
                Layout.DRAVOLIOControlDensity.Default)
        End If

        If IsUsableRect(bounds) Then Return bounds
        Return availableBoundsPx
    End Function

    ''' <summary>
    ''' Width and height are clamped to at least 1 px before conversion, so an empty or collapsed
    ''' area still yields a positive logical size.
    ''' </summary>
    Private Shared Function CreateSizeContext(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal availableBoundsPx As SKRect,
        ByVal dpi As Single) As Layout.DRAVOLIOSizeContext

        Dim safeDpi As Single = Math.Max(0.01F, dpi)
        Dim availableLogicalSize As New SKSize(
            Layout.DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Width), safeDpi),
            Layout.DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Height), safeDpi))
        Dim context As Theming.DRAVOLIOThemeContext = ResolveContext(rootHost)

        ' Without a theme context, the size context is built from the current runtime size profile
        ' directly. With a context, it is built through the integration gateway, with no text
        ' measurer and no diagnostic bag.
        If context Is Nothing Then
            Return New Layout.DRAVOLIOSizeContext(
                availableLogicalSize,
                Layout.DRAVOLIORuntimeSizeProfileService.Current,
                safeDpi,
                CType(Nothing, Theming.DRAVOLIOThemeContext))
        End If

        Return New Layout.DRAVOLIOSizeContext(
            availableLogicalSize,
            Layout.DRAVOLIOSizeLayoutIntegrationGateway.Create(
                context,
                Layout.DRAVOLIORuntimeSizeProfileService.Current,
                safeDpi,
                CType(Nothing, Layout.IMASTextMeasureContract)),
            CType(Nothing, Layout.DRAVOLIOSizeLayoutDiagnosticBag))
    End Function

    ''' <summary>
    ''' A failure to read the theme context is only logged as diagnostic and treated as no context,
    ''' so sizing falls back to the context-free branch.
    ''' </summary>
    Private Shared Function ResolveContext(ByVal rootHost As DRAVOLIOSkiaRootHost) As Theming.DRAVOLIOThemeContext
        If rootHost Is Nothing Then Return Nothing
        Try
            Return rootHost.ThemeHostCore.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "FloatRequestBuilder.ResolveContext", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A rect is usable only if it is non-empty, wider and taller than 1 px, and has no NaN or
    ''' infinite edge. For example, (0, 0, 1, 300) fails with width 1, while (0, 0, 1.5, 300)
    ''' passes.
    ''' </summary>
    Private Shared Function IsUsableRect(ByVal rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso
               rect.Width > 1.0F AndAlso
               rect.Height > 1.0F AndAlso
               Not Single.IsNaN(rect.Left) AndAlso
               Not Single.IsNaN(rect.Top) AndAlso
               Not Single.IsNaN(rect.Right) AndAlso
               Not Single.IsNaN(rect.Bottom) AndAlso
               Not Single.IsInfinity(rect.Left) AndAlso
               Not Single.IsInfinity(rect.Top) AndAlso
               Not Single.IsInfinity(rect.Right) AndAlso
               Not Single.IsInfinity(rect.Bottom)
    End Function

    ''' <summary>
    ''' A Rejected status is turned into an InvalidOperationException that carries the runtime's
    ''' reason. A null result gives Nothing, and every other status returns the result's handle. No
    ''' caller in this class uses the returned handle.
    ''' </summary>
    Private Shared Function ShowCompatibility(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle

        If rootHost Is Nothing OrElse request Is Nothing Then Return Nothing

        Dim result As DRAVOLIOFloatShowResult = rootHost.FloatRuntimeCore.ShowEx(request)
        If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If

        Return If(result Is Nothing, Nothing, result.Handle)
    End Function

End Class
End Namespace
