' Builds float requests for the file explorer's right-click menus: one for a clicked item and one
' for the empty background of the current folder. Each entry point fills a drop-down menu builder
' with command ids. Their enabled state comes from probes of the item's path against the file
' system and clipboard. A shared request factory then checks the owner key, the anchor, the theme
' context and the viewport, and wraps the built model in menu content. A chosen command id travels
' back through closures to the caller's callback, and the item variant also passes the clicked
' item. The file-system and clipboard probes catch exceptions and report false or an empty path
' instead of throwing.
Imports System.IO
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Icons
Imports Privarex.UI.Theming

Namespace FloatRuntime

    ''' <summary>
    ''' FileExplorer clicked/keyboard item context menu Float request builder.
    ''' It lives under FloatRuntime/Consumers/DRAVOLIOFileExplorer and holds the
    ''' FileExplorer item menu command names.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder
        ''' <summary>
        ''' The private constructor keeps the class from being created outside itself, so callers
        ''' reach it only through the shared entry points.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null rootHost throws, but a null item returns Nothing. A caller with no item under the
        ''' pointer therefore gets no menu instead of an exception. Command ids reach onCommand
        ''' together with the item instance captured here.
        ''' </summary>
        Friend Shared Function CreateRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            item As DRAVOLIOFileExplorerItem,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onCommand As Action(Of String, DRAVOLIOFileExplorerItem) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If item Is Nothing Then Return Nothing

            Dim builder = DRAVOLIODropDownMenuBuilder.Create()
            BuildItemMenu(builder, item)
            Return CreateMenuRequest(
                rootHost:=rootHost,
                ownerKey:=ownerKey,
                anchorRectPx:=anchorRectPx,
                parentHandle:=parentHandle,
                builder:=builder,
                executeCommand:=Sub(commandId)
                                    ' The closure binds the clicked item, so the callback learns
                                    ' which entry the menu was opened for. Without onCommand, a
                                    ' selection does nothing.
                                    If onCommand IsNot Nothing Then onCommand(commandId, item)
                                End Sub,
                onClosed:=onClosed)
        End Function

        ''' <summary>
        ''' Unlike the item menu, a null currentFolder does not stop the request.
        ''' BuildBackgroundMenu still adds Paste, just disabled, so the menu appears with nothing
        ''' actionable.
        ''' </summary>
        Friend Shared Function CreateBackgroundRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentFolder As DRAVOLIOFileExplorerItem,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onCommand As Action(Of String) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            Dim builder = DRAVOLIODropDownMenuBuilder.Create()
            BuildBackgroundMenu(builder, currentFolder)
            Return CreateMenuRequest(
                rootHost:=rootHost,
                ownerKey:=ownerKey,
                anchorRectPx:=anchorRectPx,
                parentHandle:=parentHandle,
                builder:=builder,
                executeCommand:=Sub(commandId)
                                    If onCommand IsNot Nothing Then onCommand(commandId)
                                End Sub,
                onClosed:=onClosed)
        End Function

        ''' <summary>
        ''' Shared tail of both menus. A null rootHost or a blank ownerKey throws. A null builder,
        ''' an anchor or viewport of 1 px or less, a missing theme context, or an empty model
        ''' returns Nothing, and the caller shows no menu. The builder check runs before the
        ''' ownerKey check, so a null builder with a blank key returns Nothing rather than throwing.
        ''' </summary>
        Private Shared Function CreateMenuRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            anchorRectPx As SKRect,
            parentHandle As DRAVOLIOFloatHandle,
            builder As DRAVOLIODropDownMenuBuilder,
            executeCommand As Action(Of String),
            onClosed As Action(Of DRAVOLIOFloatClosedEventArgs)) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If builder Is Nothing Then Return Nothing
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FileExplorer context menu requires a non-empty ownerKey.", NameOf(ownerKey))
            End If
            ' The anchor is checked before any theme or viewport lookup. For example, a 0.5 x 20
            ' px rect fails because the width must exceed 1.
            If Not IsUsableRect(anchorRectPx) Then Return Nothing

            Dim context = ResolveContext(rootHost)
            If context Is Nothing Then Return Nothing

            ' The same viewport rectangle is stored below as both AvailableBoundsPx and
            ' InitialBoundsPx.
            Dim bounds = rootHost.GetSurfaceViewportPx(0F)
            If Not IsUsableRect(bounds) Then Return Nothing

            Dim model = builder.Build()
            If model Is Nothing OrElse model.IsEmpty Then Return Nothing

            ' The content gets the current theme context as well as a resolver function, so it can
            ' fetch the context again later. Wrapping executeCommand lets a null delegate pass
            ' through without failing at selection time.
            Dim content = New DropDownMenuFloatContent(
                context,
                model,
                anchorRectPx,
                Sub(commandId)
                    If executeCommand IsNot Nothing Then executeCommand(commandId)
                End Sub,
                Function() ResolveContext(rootHost))

            ' The item and background menus share this FloatKey. OwnerKey is trimmed, so keys that
            ' differ only by surrounding whitespace count as one owner.
            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.ContextMenu",
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedLayer = ResolveMenuLayer(parentHandle),
                .RequestedPresentation = CreateMenuPresentation(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AnchorRectPx = anchorRectPx,
                .AvailableBoundsPx = bounds,
                .InitialBoundsPx = bounds,
                .OnClosed = onClosed
            }

            ' A menu opened from another float carries that parent handle and ParentFloat scope.
            ' Otherwise it is scoped to its owner. In both cases ResolveMenuLayer keeps the layer
            ' at Interactive or above.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            Else
                request.RequestedScope = DRAVOLIOFloatScope.Owner
            End If

            Return request
        End Function

        ''' <summary>
        ''' Every non-null item gets an enabled Open entry first, and a VirtualRoot stops there.
        ''' Folders and files get the full edit set. Drive roots leave out Cut, Copy, Rename and
        ''' Delete. Special folders and other kinds add only entries that apply, instead of showing
        ''' them disabled.
        ''' </summary>
        Private Shared Sub BuildItemMenu(builder As DRAVOLIODropDownMenuBuilder, item As DRAVOLIOFileExplorerItem)
            If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))
            If item Is Nothing Then Return

            ' Each probe below that uses ResolveExistingPhysicalPath hits the file system on its
            ' own, so one menu build checks existence several times. canCopy and
            ' canInspectProperties run the identical test, so both follow whether the path exists
            ' right now.
            Dim canOpenInShell = CanOpenInWindows(item)
            Dim canCopyPath = ResolveItemPath(item).Length > 0
            Dim canCopy = ResolveExistingPhysicalPath(item).Length > 0
            Dim canModify = CanModifyPhysicalItem(item)
            Dim canInspectProperties = ResolveExistingPhysicalPath(item).Length > 0

            builder.AddAction(
                "Open",
                "fileExplorer.item.open",
                Nothing,
                True,
                "Enter",
                DRAVOLIODropDownMenuItemIntent.Default)

            ' The branch depends only on LocationKind. The enabled flags computed above are the
            ' same in every branch.
            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                    Return

                Case DRAVOLIOFileExplorerLocationKind.Folder,
                     DRAVOLIOFileExplorerLocationKind.FileItem
                    builder.AddAction(
                        "Open in Windows",
                        "fileExplorer.item.openInWindows",
                        Nothing,
                        canOpenInShell,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction(
                        "Cut",
                        "fileExplorer.item.cut",
                        Nothing,
                        canModify,
                        "Ctrl+X",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction(
                        "Copy",
                        "fileExplorer.item.copy",
                        Nothing,
                        canCopy,
                        "Ctrl+C",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction(
                        "Copy path",
                        "fileExplorer.item.copyPath",
                        Nothing,
                        canCopyPath,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction(
                        "Rename",
                        "fileExplorer.item.rename",
                        Nothing,
                        canModify,
                        "F2",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    ' Delete goes through AddDangerAction but uses the same canModify flag as Cut
                    ' and Rename. A drive root is never modifiable, and a path that no longer
                    ' exists disables all three together.
                    builder.AddDangerAction(
                        "Delete",
                        "fileExplorer.item.delete",
                        Nothing,
                        canModify,
                        "Del")
                    builder.AddSeparator()
                    builder.AddAction(
                        "Properties",
                        "fileExplorer.item.properties",
                        Nothing,
                        canInspectProperties,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)

                ' Drive roots show Open in Windows, Copy path and Properties with their computed
                ' flags. No edit commands are offered, even when the root exists.
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    builder.AddAction(
                        "Open in Windows",
                        "fileExplorer.item.openInWindows",
                        Nothing,
                        canOpenInShell,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction(
                        "Copy path",
                        "fileExplorer.item.copyPath",
                        Nothing,
                        canCopyPath,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction(
                        "Properties",
                        "fileExplorer.item.properties",
                        Nothing,
                        canInspectProperties,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)

                ' Special folders hide entries instead of disabling them. Copy and Copy path
                ' appear as a pair when either is possible, and each keeps its own flag. For
                ' example, a path that resolves but no longer exists gives a disabled Copy next to
                ' an enabled Copy path.
                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    If canOpenInShell Then
                        builder.AddAction(
                            "Open in Windows",
                            "fileExplorer.item.openInWindows",
                            Nothing,
                            True,
                            "",
                            DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canCopyPath OrElse canCopy Then
                        builder.AddSeparator()
                        builder.AddAction(
                            "Copy",
                            "fileExplorer.item.copy",
                            Nothing,
                            canCopy,
                            "Ctrl+C",
                            DRAVOLIODropDownMenuItemIntent.Default)
                        builder.AddAction(
                            "Copy path",
                            "fileExplorer.item.copyPath",
                            Nothing,
                            canCopyPath,
                            "",
                            DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canInspectProperties Then
                        builder.AddSeparator()
                        builder.AddAction(
                            "Properties",
                            "fileExplorer.item.properties",
                            Nothing,
                            True,
                            "",
                            DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                ' Any other kind offers only Open in Windows and Copy path. Their enabled flag is
                ' hard-coded True because the surrounding If already guarantees it.
                Case Else
                    If canOpenInShell Then
                        builder.AddAction(
                            "Open in Windows",
                            "fileExplorer.item.openInWindows",
                            Nothing,
                            True,
                            "",
                            DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canCopyPath Then
                        builder.AddSeparator()
                        builder.AddAction(
                            "Copy path",
                            "fileExplorer.item.copyPath",
                            Nothing,
                            True,
                            "",
                            DRAVOLIODropDownMenuItemIntent.Default)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The background menu has a single Paste entry. Its enabled state depends on the current
        ''' folder and the clipboard.
        ''' </summary>
        Private Shared Sub BuildBackgroundMenu(builder As DRAVOLIODropDownMenuBuilder, currentFolder As DRAVOLIOFileExplorerItem)
            If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))

            Dim canPaste = CanPasteIntoCurrentFolder(currentFolder)
            builder.AddAction(
                "Paste",
                "fileExplorer.folder.paste",
                Nothing,
                canPaste,
                "Ctrl+V",
                DRAVOLIODropDownMenuItemIntent.Default)
        End Sub

        ''' <summary>
        ''' The cheap checks on the item and the directory run first, so the clipboard is queried
        ''' only when the target folder exists. A file path fails the directory check even if
        ''' IsFolder is set.
        ''' </summary>
        Private Shared Function CanPasteIntoCurrentFolder(currentFolder As DRAVOLIOFileExplorerItem) As Boolean
            If currentFolder Is Nothing Then Return False
            If Not currentFolder.IsFolder Then Return False
            If ResolveExistingDirectoryPath(currentFolder).Length <= 0 Then Return False

            ' Clipboard.ContainsFileDropList performs COM/OLE access.
            Try
                Return Clipboard.ContainsFileDropList()
            Catch ex As Exception
                ' A failed clipboard query is logged through the silencer and treated as nothing
                ' to paste.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    "CanPasteIntoCurrentFolder")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Desktop, This PC and cloud-drive icons enable Open in Windows without a path check.
        ''' Every other item needs a path that currently exists as a file or directory.
        ''' </summary>
        Private Shared Function CanOpenInWindows(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False
            If IsExternalShellLocation(item) Then Return True
            Return ResolveExistingPhysicalPath(item).Length > 0
        End Function

        ''' <summary>
        ''' Only Folder and FileItem kinds whose path exists can be modified, and never the root of
        ''' a volume. For example, "C:\" trims to "C:", which equals the trimmed root "C:", so the
        ''' result is False. "C:\Temp\" trims to "C:\Temp", which differs from "C:", so the result
        ''' is True.
        ''' </summary>
        Private Shared Function CanModifyPhysicalItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.Folder,
                     DRAVOLIOFileExplorerLocationKind.FileItem
                    Dim itemPath = ResolveExistingPhysicalPath(item)
                    If itemPath.Length <= 0 Then Return False

                    Try
                        Dim root = Path.GetPathRoot(itemPath)
                        Dim trimmedPath = itemPath.TrimEnd("\"c)
                        ' GetPathRoot may return Nothing or an empty string. Both leave
                        ' trimmedRoot empty, which skips the comparison and lets the item count as
                        ' modifiable.
                        Dim trimmedRoot = (If(root, String.Empty)).TrimEnd("\"c)
                        If trimmedRoot.Length > 0 AndAlso
                           String.Equals(trimmedPath, trimmedRoot, StringComparison.OrdinalIgnoreCase) Then
                            Return False
                        End If
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                            ex,
                            Nothing,
                            "CanModifyPhysicalItem")
                        ' Any exception while examining the path disables modification instead of
                        ' reaching the menu build.
                        Return False
                    End Try

                    Return True

                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Returns the trimmed path only when a file or directory exists there at call time. Any
        ''' other outcome, including an exception from the existence checks, returns an empty
        ''' string.
        ''' </summary>
        Private Shared Function ResolveExistingPhysicalPath(item As DRAVOLIOFileExplorerItem) As String
            Dim path = ResolveItemPath(item)
            If path.Length <= 0 Then Return String.Empty

            Try
                If File.Exists(path) OrElse Directory.Exists(path) Then
                    Return path
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    "ResolveExistingPhysicalPath")
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Like ResolveExistingPhysicalPath, but accepts only directories. A path that names an
        ''' existing file gives an empty string.
        ''' </summary>
        Private Shared Function ResolveExistingDirectoryPath(item As DRAVOLIOFileExplorerItem) As String
            Dim path = ResolveItemPath(item)
            If path.Length <= 0 Then Return String.Empty

            Try
                If Directory.Exists(path) Then
                    Return path
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    "ResolveExistingDirectoryPath")
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' EffectivePath is preferred. If it is null or whitespace, BuildCanonicalPath is used
        ''' instead. The result is trimmed and never Nothing, so callers can read Length without a
        ''' null check.
        ''' </summary>
        Private Shared Function ResolveItemPath(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then Return String.Empty

            Dim path = item.EffectivePath
            If String.IsNullOrWhiteSpace(path) Then path = item.BuildCanonicalPath()

            Return (If(path, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Decided by IconKind, not LocationKind. Only Desktop, ThisPc and CloudDrive return True.
        ''' </summary>
        Private Shared Function IsExternalShellLocation(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then Return False

            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.Desktop,
                     DRAVOLIOIconObjectKind.ThisPc,
                     DRAVOLIOIconObjectKind.CloudDrive
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Takes the higher of the parent's layer and Interactive. A child of a float above
        ''' Interactive keeps that parent's layer, while a parent below it is raised to Interactive.
        ''' </summary>
        Private Shared Function ResolveMenuLayer(parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
            If parentHandle Is Nothing Then Return DRAVOLIOFloatLayerLevel.Interactive
            If parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive Then Return parentHandle.Layer
            Return DRAVOLIOFloatLayerLevel.Interactive
        End Function

        ''' <summary>
        ''' The context menu uses the AnchoredContextMenu profile, while the view-mode menu uses
        ''' AnchoredDropDownMenu.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredContextMenu()
        End Function

        ''' <summary>
        ''' An exception while reading the theme context becomes Nothing. CreateMenuRequest treats
        ''' that as no menu, and the content's later resolver gets Nothing in the same way.
        ''' </summary>
        Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOThemeContext
            If rootHost Is Nothing Then Return Nothing
            Try
                Return rootHost.ThemeHostCore.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    "ResolveContext")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Both sides must be strictly greater than 1 px. For example, a 1 x 40 rect is rejected,
        ''' while a 1.5 x 40 rect passes.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function
    End Class

End Namespace
