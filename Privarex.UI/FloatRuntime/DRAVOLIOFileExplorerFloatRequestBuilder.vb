' Builds and shows a floating file explorer on a Skia root host. CreateRequest checks its inputs,
' builds the explorer view from the options, wraps it in float content, wires the explorer's
' events to the float session and picks the starting bounds; Show does the same and submits the
' request at once. A local parent handle is filled in only when the float opens, and the event
' handlers read it at event time, so child floats (view-mode picker, context menus, rename
' warning) attach to the explorer float once it is open. Item activation closes the session with a
' DRAVOLIOFileExplorerFloatResult snapshot; the close button cancels it.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Threading
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Host
Imports Privarex.UI.Diagnostics

Namespace FloatRuntime
''' <summary>
''' Holds only shared members; the private constructor keeps it from being instantiated.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerFloatRequestBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns a request that has not been shown yet. A null host or a blank ownerKey throws. The
    ''' key is trimmed before use, so " Main " and "Main" name the same owner, and every child float
    ''' key is built by adding a suffix to the trimmed key.
    ''' </summary>
    Friend Shared Function CreateRequest(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            Optional ByVal options As DRAVOLIOFileExplorerFloatOptions = Nothing,
            Optional ByVal initialBoundsPx As SkiaSharp.SKRect = Nothing,
            Optional ByVal showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Optional ByVal shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

        If rootHost Is Nothing Then
            Throw New ArgumentNullException("rootHost")
        End If
        If String.IsNullOrWhiteSpace(ownerKey) Then
            Throw New ArgumentException("FileExplorer Float requires a non-empty ownerKey.", "ownerKey")
        End If

        ' Null options fall back to CreateDefault(). The code then works only with the Clone()
        ' result, and the event handlers wired below read AcceptOnItemActivated from that same
        ' instance.
        Dim resolvedOptions As DRAVOLIOFileExplorerFloatOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault()).Clone()
        ' The explorer is built and configured before it is added to the content host, so it is
        ' already populated when the float first lays it out.
        Dim explorer As DRAVOLIOFileExplorerView = CreateExplorerFromOptions(resolvedOptions, rootHost.ControlRuntimeServicesCore)

        Dim hostContent As New DRAVOLIOFloatControlsContent(
            "DRAVOLIOFileExplorerFloatContent",
            rootHost.ThemeHostCore,
            AddressOf rootHost.RequestInvalidate)
        ' The content layer gets the same runtime services as the explorer, so controls hosted in
        ' the float can reach the host's services too.
        hostContent.Layer.SetRuntimeServices(rootHost.ControlRuntimeServicesCore)
        hostContent.Add(explorer)
        ' The content takes pointer, keyboard and text input so the search box and inline rename
        ' can receive typing. Escape closes the float. A click outside does not close it, but the
        ' click is swallowed so it never reaches the controls underneath.
        hostContent.AcceptsPointerInput = True
        hostContent.AcceptsKeyboardInput = True
        hostContent.AcceptsTextInput = True
        hostContent.CloseOnEscape = True
        hostContent.CloseOnOutsidePointer = False
        hostContent.SwallowOutsidePointer = True

        ' Starts as Nothing. The lambda below captures the variable itself, not its current value,
        ' so the handlers see the handle after OnOpened assigns it. Events raised before the float
        ' opens get Nothing, and their child floats are shown without a parent.
        Dim parentHandle As DRAVOLIOFloatHandle = Nothing
        WireExplorerToSession(
            rootHost,
            ownerKey.Trim(),
            explorer,
            hostContent,
            resolvedOptions,
            Function() parentHandle)

        ' Every explorer float shares this FloatKey. The owner key, together with the default
        ' CloseSameOwnerThenShow policy, makes a second request from the same owner replace the
        ' first. A null shield means no shield.
        Dim request As New DRAVOLIOFloatRequest() With {
            .FloatKey = "DRAVOLIO.FileExplorer",
            .OwnerKey = ownerKey.Trim(),
            .Content = hostContent,
            .ShowPolicy = showPolicy,
            .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
            .OnOpened = Sub(handle)
                            ' The handle is stored before the caller's callback runs, so anything
                            ' that callback triggers on the explorer already sees the parent
                            ' handle.
                            parentHandle = handle
                            If onOpened IsNot Nothing Then
                                onOpened(handle)
                            End If
                        End Sub,
            .OnClosed = onClosed
        }

        ' Surface 0's viewport limits the float only if both of its sides are wider than 1 px.
        ' Otherwise AvailableBoundsPx is left as the request's default.
        Dim explorerViewport As SKRect = rootHost.GetSurfaceViewportPx(0)
        If IsUsableRect(explorerViewport) Then
            request.AvailableBoundsPx = explorerViewport
        End If

        ' Bounds are chosen in this order: an explicit initialBoundsPx, then options.BoundsPx,
        ' then a computed centered rect. An omitted argument is the default SKRect, which is
        ' empty, so it fails IsUsableRect and the next choice is tried.
        If IsUsableRect(initialBoundsPx) Then
            request.InitialBoundsPx = initialBoundsPx
        ElseIf IsUsableRect(resolvedOptions.BoundsPx) Then
            request.InitialBoundsPx = resolvedOptions.BoundsPx
        Else
            request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(rootHost, explorerViewport, explorer)
        End If

        Return request
    End Function

    ''' <summary>
    ''' Takes the same arguments as CreateRequest and submits the result at once. It returns the
    ''' float handle, or Nothing if the runtime gives no result. A Rejected status throws
    ''' InvalidOperationException from ShowCompatibility.
    ''' </summary>
    Friend Shared Function Show(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            Optional ByVal options As DRAVOLIOFileExplorerFloatOptions = Nothing,
            Optional ByVal initialBoundsPx As SkiaSharp.SKRect = Nothing,
            Optional ByVal showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            Optional ByVal shield As DRAVOLIOFloatShieldOptions = Nothing,
            Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

        If rootHost Is Nothing Then
            Throw New ArgumentNullException("rootHost")
        End If

        Dim request As DRAVOLIOFloatRequest = CreateRequest(
            rootHost,
            ownerKey,
            options,
            initialBoundsPx,
            showPolicy,
            shield,
            onOpened,
            onClosed)

        Return ShowCompatibility(rootHost, request)
    End Function

    ''' <summary>
    ''' The setup order matters. Runtime services come first, then the close button, search
    ''' placeholder and view mode, then the root and the starting folder. ConfigureExplorer runs
    ''' last, so it can override anything set before it. A null placeholder becomes an empty string.
    ''' </summary>
    Private Shared Function CreateExplorerFromOptions(
            ByVal options As DRAVOLIOFileExplorerFloatOptions,
            ByVal services As Controls.DRAVOLIOControlRuntimeServices) As DRAVOLIOFileExplorerView

        Dim explorer As New DRAVOLIOFileExplorerView() With {
            .Name = "DRAVOLIOFileExplorerFloatView"
        }
        ' Bound before any folder loads, so their completions can post back to the UI thread.
        explorer.SetRuntimeServicesInternal(services)

        explorer.ShowCloseButton = options.ShowCloseButton
        explorer.CommandBar.SearchPlaceholder = If(options.SearchPlaceholder, String.Empty)

        explorer.SetViewMode(options.InitialViewMode)

        ' A given Root takes priority over UseDefaultComputerRoot, and RebuildFromModel refreshes
        ' the view after the root is added. If neither is set, the explorer is left with no root.
        If options.Root IsNot Nothing Then
            explorer.AddRoot(options.Root)
            explorer.RebuildFromModel()
        ElseIf options.UseDefaultComputerRoot Then
            explorer.LoadDefaultComputerRoot()
        End If

        ' Navigation runs only after the root is in place, so it acts on the tree that was just
        ' built.
        If options.InitialFolder IsNot Nothing Then
            explorer.NavigateToFolder(options.InitialFolder)
        End If

        If options.ConfigureExplorer IsNot Nothing Then
            options.ConfigureExplorer.Invoke(explorer)
        End If

        Return explorer
    End Function

    ''' <summary>
    ''' Subscribes handlers that live as long as the explorer. Each handler reads
    ''' hostContent.Session and the parent handle at the moment the event fires, not when it is
    ''' wired. So if no session exists yet, a close or an accept does nothing.
    ''' </summary>
    Private Shared Sub WireExplorerToSession(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            ByVal explorer As DRAVOLIOFileExplorerView,
            ByVal hostContent As DRAVOLIOFloatControlsContent,
            ByVal options As DRAVOLIOFileExplorerFloatOptions,
            ByVal getParentHandle As Func(Of DRAVOLIOFloatHandle))

        If rootHost Is Nothing Then
            Throw New ArgumentNullException("rootHost")
        End If
        If explorer Is Nothing Then
            Throw New ArgumentNullException("explorer")
        End If
        If hostContent Is Nothing Then
            Throw New ArgumentNullException("hostContent")
        End If
        If options Is Nothing Then
            Throw New ArgumentNullException("options")
        End If

        ' The explorer's own close button cancels the float session instead of accepting it.
        AddHandler explorer.CloseRequested, Sub(sender, e)
                                                Dim activeSession As IMASFloatSession = hostContent.Session
                                                If activeSession IsNot Nothing Then
                                                    activeSession.Cancel()
                                                End If
                                            End Sub

        ' Captured once, on the thread that builds the request. If it is Nothing, activation
        ' accepts run inline on the event's thread instead of being posted.
        Dim sessionContext As SynchronizationContext = SynchronizationContext.Current

        ' AcceptOnItemActivated is checked each time the event fires. The accept goes through the
        ' captured context, so it runs after this handler returns. The result snapshot is taken
        ' when the posted action runs, not at the moment of activation.
        AddHandler explorer.ExplorerItemActivated, Sub(sender, e)
                                                       If options.AcceptOnItemActivated Then
                                                           PostToSessionContext(sessionContext, Sub()
                                                                                                    Dim activeSession As IMASFloatSession = hostContent.Session
                                                                                                    If activeSession IsNot Nothing Then
                                                                                                        activeSession.Accept(DRAVOLIOFileExplorerFloatResult.FromExplorer(explorer))
                                                                                                    End If
                                                                                                End Sub)
                                                       End If
                                                   End Sub

        ' Setting Handled tells the explorer the request has been taken. The picker opens under
        ' the key ownerKey & ".ViewMode", for example "Main.ViewMode", anchored at the event's
        ' rectangle. The chosen mode comes back through the SetViewMode callback.
        AddHandler explorer.ViewModeRequested, Sub(sender, e)
                                                   If e Is Nothing Then
                                                       Return
                                                   End If

                                                   e.Handled = True

                                                   Dim requestOwnerKey As String = ownerKey & ".ViewMode"
                                                   Dim parentHandle As DRAVOLIOFloatHandle = If(getParentHandle Is Nothing, Nothing, getParentHandle.Invoke())
                                                   Dim request As DRAVOLIOFloatRequest =
                                                   DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                                                       rootHost,
                                                       requestOwnerKey,
                                                       e.CurrentViewMode,
                                                       e.AnchorRectPx,
                                                       parentHandle,
                                                       Sub(mode) explorer.SetViewMode(mode),
                                                       Nothing)

                                                   If request IsNot Nothing Then
                                                       ShowCompatibility(rootHost, request)
                                                   End If
                                               End Sub

        ' Events without an item are ignored. pendingRenameItem is declared inside the handler, so
        ' each menu gets its own copy.
        AddHandler explorer.ItemContextMenuRequested, Sub(sender, e)
                                                          If e Is Nothing OrElse e.Item Is Nothing Then
                                                              Return
                                                          End If

                                                          Dim parentHandle As DRAVOLIOFloatHandle = If(getParentHandle Is Nothing, Nothing, getParentHandle.Invoke())
                                                          Dim pendingRenameItem As DRAVOLIOFileExplorerItem = Nothing
                                                          Dim request As DRAVOLIOFloatRequest =
                                                          DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateRequest(
                                                              rootHost,
                                                              ownerKey & ".ItemContextMenu",
                                                              e.Item,
                                                              e.AnchorRectPx,
                                                              parentHandle,
                                                              Sub(commandId, item)
                                                                  ' A null command id becomes an empty string, and the
                                                                  ' id is trimmed before an ordinal, case-sensitive
                                                                  ' match. Rename is only recorded here; every other
                                                                  ' command runs on the explorer right away.
                                                                  Dim commandKey As String = If(commandId, String.Empty).Trim()
                                                                  If String.Equals(commandKey, "fileExplorer.item.rename",
                                                                                   StringComparison.Ordinal) Then
                                                                      pendingRenameItem = item
                                                                  Else
                                                                      explorer.ExecuteItemContextMenuCommand(commandKey, item)
                                                                  End If
                                                              End Sub,
                                                              Sub(args)
                                                                  ' Inline rename starts only once the menu's close
                                                                  ' callback runs, so the rename editor opens after
                                                                  ' the menu has gone. The pending item is cleared
                                                                  ' first, so a second close cannot start the rename
                                                                  ' again.
                                                                  Dim renameItem As DRAVOLIOFileExplorerItem = pendingRenameItem
                                                                  pendingRenameItem = Nothing
                                                                  If renameItem IsNot Nothing Then
                                                                      explorer.BeginInlineRenameItem(renameItem)
                                                                  End If
                                                              End Sub)

                                                          If request IsNot Nothing Then
                                                              ShowCompatibility(rootHost, request)
                                                          End If
                                                      End Sub

        ' Uses the explorer's CurrentFolder at the moment the menu is requested, under the owner
        ' suffix ".FolderContextMenu". Each chosen command id is passed straight to
        ' ExecuteBackgroundContextMenuCommand.
        AddHandler explorer.EmptySpaceContextMenuRequested, Sub(sender, e)
                                                                If e Is Nothing Then
                                                                    Return
                                                                End If

                                                                Dim parentHandle As DRAVOLIOFloatHandle = If(getParentHandle Is Nothing, Nothing, getParentHandle.Invoke())
                                                                Dim request As DRAVOLIOFloatRequest =
                                                                DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateBackgroundRequest(
                                                                    rootHost,
                                                                    ownerKey & ".FolderContextMenu",
                                                                    explorer.CurrentFolder,
                                                                    e.AnchorRectPx,
                                                                    parentHandle,
                                                                    Sub(commandId) explorer.ExecuteBackgroundContextMenuCommand(commandId),
                                                                    Nothing)

                                                                If request IsNot Nothing Then
                                                                    ShowCompatibility(rootHost, request)
                                                                End If
                                                            End Sub

        ' A blank failure message is shown as "Rename failed.". The warning uses its own owner
        ' suffix, so a new warning replaces an earlier one.
        AddHandler explorer.InlineRenameFailed, Sub(sender, e)
                                                    If e Is Nothing Then
                                                        Return
                                                    End If

                                                    Dim parentHandle As DRAVOLIOFloatHandle = If(getParentHandle Is Nothing, Nothing, getParentHandle.Invoke())
                                                    ShowInlineRenameWarning(
                                                        rootHost,
                                                        ownerKey & ".Rename.Warning",
                                                        If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message),
                                                        parentHandle)
                                                End Sub
    End Sub

    ''' <summary>
    ''' A null action is ignored. With a context, the action is queued through Post and runs later.
    ''' Without one, it runs at once on the calling thread. In both cases an exception is passed to
    ''' the file-system boundary silencer instead of reaching the caller.
    ''' </summary>
    Private Shared Sub PostToSessionContext(ByVal context As SynchronizationContext, ByVal action As Action)
        If action Is Nothing Then
            Return
        End If
        If context IsNot Nothing Then
            context.Post(Sub(state)
                             Try
                                 action()
                             Catch ex As Exception
                                 DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "PostToSessionContext", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\FloatRuntime\Consumers\DRAVOLIOFileExplorer\DRAVOLIOFileExplorerFloatRequestBuilder.vb", 333)
                             End Try
                         End Sub, Nothing)
        Else
            Try
                action()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "PostToSessionContext", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\FloatRuntime\Consumers\DRAVOLIOFileExplorer\DRAVOLIOFileExplorerFloatRequestBuilder.vb", 343)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Without a parent handle, this falls back to the host-wide warning message box. With one, it
    ''' builds a message box float request and attaches it to the explorer float as a popup on the
    ''' SystemCritical layer, with no shield.
    ''' </summary>
    Private Shared Sub ShowInlineRenameWarning(
        ByVal rootHost As DRAVOLIOSkiaRootHost,
        ByVal ownerKey As String,
        ByVal message As String,
        ByVal parentHandle As DRAVOLIOFloatHandle)

        If rootHost Is Nothing Then Return

        ' Blank messages are replaced here as well, since this method does not rely on its caller
        ' having done so.
        Dim displayText As String = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)

        If parentHandle Is Nothing Then
            rootHost.ShowWarningMessageBox(ownerKey, displayText, "Rename", "", Nothing)
            Return
        End If

        Dim request As DRAVOLIOFloatRequest = rootHost.CreateMessageBoxFloatRequest(
        ownerKey,
        MessageBoxRequestFactory.Warning(displayText, "Rename", ""),
        Nothing,
        DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
        Nothing,
        Nothing,
        Nothing)

        ' If the host cannot build a message box request, nothing is shown.
        If request Is Nothing Then Return

        request.ParentHandle = parentHandle
        request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
        request.RequestedSlot = DRAVOLIOFloatSlot.Popup
        request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
        request.Shield = DRAVOLIOFloatShieldOptions.None

        ' The host is asked to repaint after the request is submitted, so the popup can appear
        ' without waiting for other input.
        ShowCompatibility(rootHost, request)
        rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Tries three sources in turn: the explorer's own size contract, then the generic FileExplorer
    ''' surface size, then the whole available rect. It returns SKRect.Empty only when neither the
    ''' given rect nor surface 0's viewport is usable.
    ''' </summary>
    Private Shared Function CreateDefaultCenteredBoundsPx(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal availablePx As SKRect,
            ByVal surface As IMASFloatSurfaceSizeContract) As SKRect

        If rootHost Is Nothing Then Return SKRect.Empty
        If Not IsUsableRect(availablePx) Then
            availablePx = rootHost.GetSurfaceViewportPx(0)
        End If
        If Not IsUsableRect(availablePx) Then Return SKRect.Empty

        ' The DPI is clamped to at least 0.01, so a zero or negative value from the host never
        ' reaches the resolvers.
        Dim dpi As Single = Math.Max(0.01F, rootHost.GetDpi())

        Dim explorerBounds As SKRect =
            DRAVOLIOFloatSurfaceSizeContractResolver.TryResolveCenteredBoundsPixel(
                surface,
                CreateSizeContext(rootHost, availablePx, dpi),
                availablePx,
                dpi,
                DRAVOLIOSize.Default)

        If Not IsUsableRect(explorerBounds) Then
            explorerBounds = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                DRAVOLIOFloatSurfaceKind.FileExplorer,
                availablePx,
                dpi,
                DRAVOLIOSize.Default,
                DRAVOLIOControlDensity.Default)
        End If

        If IsUsableRect(explorerBounds) Then
            Return explorerBounds
        End If

        Return availablePx
    End Function

    ''' <summary>
    ''' Converts the available pixel size to logical units, raising each side to at least 1 px
    ''' first; a 0.5 px width is converted as 1 px. With a theme context, sizing goes through the
    ''' integration gateway. Without one, the current runtime size profile is used directly.
    ''' </summary>
    Private Shared Function CreateSizeContext(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal availableBoundsPx As SkiaSharp.SKRect,
            ByVal dpi As Single) As DRAVOLIOSizeContext

        Dim resolvedDpi As Single = Math.Max(0.01F, dpi)
        Dim availableDip As New SkiaSharp.SKSize(
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Width), resolvedDpi),
            DRAVOLIOLayoutDpiResolver.PixelToLogical(Math.Max(1.0F, availableBoundsPx.Height), resolvedDpi))

        Dim context As DRAVOLIOThemeContext = ResolveContext(rootHost)
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(availableDip, DRAVOLIORuntimeSizeProfileService.Current, resolvedDpi, Nothing)
        End If

        Return New DRAVOLIOSizeContext(
            availableDip,
             DRAVOLIOSizeLayoutIntegrationGateway.Create(context, DRAVOLIORuntimeSizeProfileService.Current, resolvedDpi, Nothing),
            Nothing)
    End Function

    ''' <summary>
    ''' Any exception from TryGetContext is logged as diagnostic only and treated as having no theme
    ''' context, so sizing can still go ahead.
    ''' </summary>
    Private Shared Function ResolveContext(ByVal rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOThemeContext
        If rootHost Is Nothing Then
            Return Nothing
        End If
        Try
            Return rootHost.ThemeHostCore.TryGetContext()
        Catch ex As System.Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "FloatRequestBuilder.ResolveContext", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ResolveContext", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\FloatRuntime\Consumers\DRAVOLIOFileExplorer\DRAVOLIOFileExplorerFloatRequestBuilder.vb", 451)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both sides must be strictly greater than 1 px. A 1x100 rect is rejected and a 2x2 rect is
    ''' accepted.
    ''' </summary>
    Private Shared Function IsUsableRect(ByVal rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso rect.Width > 1 AndAlso rect.Height > 1
    End Function

    ''' <summary>
    ''' Submits through ShowEx. A Rejected status throws, with the runtime's reason in the message,
    ''' and that includes child floats opened from event handlers. A null result gives a Nothing
    ''' handle. Any other status returns the handle the runtime gave.
    ''' </summary>
    Private Shared Function ShowCompatibility(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle

        If rootHost Is Nothing OrElse request Is Nothing Then
            Return Nothing
        End If

        Dim result As DRAVOLIOFloatShowResult = rootHost.FloatRuntimeCore.ShowEx(request)
        If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
            Throw New InvalidOperationException("Float show rejected: " & result.Reason)
        End If

        Return If(result Is Nothing, Nothing, result.Handle)
    End Function

End Class

''' <summary>
''' A read-only snapshot of the explorer state, passed to the session's Accept. Null lists and
''' strings are stored as empty values, so readers never need to check for Nothing on them.
''' </summary>
Friend NotInheritable Class DRAVOLIOFileExplorerFloatResult

    Friend Sub New(ByVal selectedItem As DRAVOLIOFileExplorerItem, ByVal selectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem), ByVal currentFolder As DRAVOLIOFileExplorerItem, ByVal currentPath As String, ByVal currentDisplayPath As String)
        _SelectedItem = selectedItem
        _SelectedItems = If(selectedItems, New List(Of DRAVOLIOFileExplorerItem)())
        _CurrentFolder = currentFolder
        _CurrentPath = If(currentPath, String.Empty)
        _CurrentDisplayPath = If(currentDisplayPath, String.Empty)
    End Sub

    Friend ReadOnly Property SelectedItem As DRAVOLIOFileExplorerItem
    Friend ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
    Friend ReadOnly Property CurrentFolder As DRAVOLIOFileExplorerItem
    Friend ReadOnly Property CurrentPath As String
    Friend ReadOnly Property CurrentDisplayPath As String

    ''' <summary>
    ''' A null explorer gives an empty result. Otherwise the selected items are copied into a new
    ''' list with null entries skipped, so the result does not hold the explorer's own list
    ''' instance.
    ''' </summary>
    Friend Shared Function FromExplorer(ByVal explorer As DRAVOLIOFileExplorerView) As DRAVOLIOFileExplorerFloatResult
        If explorer Is Nothing Then
            Return New DRAVOLIOFileExplorerFloatResult(Nothing, New List(Of DRAVOLIOFileExplorerItem)(), Nothing, String.Empty, String.Empty)
        End If

        Dim selected As New List(Of DRAVOLIOFileExplorerItem)()
        Dim items As IReadOnlyList(Of DRAVOLIOFileExplorerItem) = explorer.SelectedItems
        If items IsNot Nothing Then
            For Each item As DRAVOLIOFileExplorerItem In items
                If item IsNot Nothing Then
                    selected.Add(item)
                End If
            Next
        End If

        Return New DRAVOLIOFileExplorerFloatResult(
            explorer.SelectedItem,
            selected,
            explorer.CurrentFolder,
            explorer.CurrentPath,
            explorer.CurrentDisplayPath)
    End Function

End Class

End Namespace
