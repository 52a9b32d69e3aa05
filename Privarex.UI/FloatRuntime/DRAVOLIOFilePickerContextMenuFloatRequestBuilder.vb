' Builds floating context-menu requests for a file picker, one for a right-clicked entry and one
' for the empty area of a folder. Both public entry points fill a drop-down menu builder with
' actions, then pass it to a shared routine. That routine checks the host, owner key, anchor,
' theme context and viewport, then wraps the built model in a popup request. Menu items are
' enabled or shown from live checks against the disk and clipboard, made at the moment the menu is
' built. A chosen command comes back to the caller as its string id, together with the entry for
' item menus.
Imports System.IO
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Host
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime
    ''' <summary>
    ''' Holds only shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerContextMenuFloatRequestBuilder
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when there is nothing to show, and throws only for a null root host or a
        ''' blank owner key.
        ''' </summary>
        Friend Shared Function CreateItemRequest(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            ByVal entry As FileSystemEntry,
            ByVal anchorRectPx As SKRect,
            Optional ByVal parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional ByVal onCommand As Action(Of String, FileSystemEntry) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing
        ) As DRAVOLIOFloatRequest
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' A null entry yields no request at all, so callers must handle a Nothing result
            ' rather than an empty menu.
            If entry Is Nothing Then
                Return Nothing
            End If

            Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
            BuildItemMenu(builder, entry)
            Return CreateMenuRequest(
                rootHost,
                ownerKey,
                anchorRectPx,
                parentHandle,
                builder,
                Sub(commandId As String)
                    ' The closure captures the entry, so the caller's handler receives the same
                    ' entry the menu was built for, alongside the chosen command id.
                    If onCommand IsNot Nothing Then
                        onCommand(commandId, entry)
                    End If
                End Sub,
                onClosed)
        End Function

        ''' <summary>
        ''' The folder path is not validated here; a null or blank path simply leaves Paste disabled
        ''' while Refresh stays available.
        ''' </summary>
        Friend Shared Function CreateBackgroundRequest(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            ByVal currentFolderPath As String,
            ByVal anchorRectPx As SKRect,
            Optional ByVal parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional ByVal onCommand As Action(Of String) = Nothing,
            Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing
        ) As DRAVOLIOFloatRequest
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
            BuildBackgroundMenu(builder, currentFolderPath)
            Return CreateMenuRequest(
                rootHost,
                ownerKey,
                anchorRectPx,
                parentHandle,
                builder,
                Sub(commandId As String)
                    If onCommand IsNot Nothing Then
                        onCommand(commandId)
                    End If
                End Sub,
                onClosed)
        End Function

        ''' <summary>
        ''' The checks run in a fixed order: a null host throws, a null builder returns Nothing, and
        ''' only then does a blank owner key throw, so a null builder never reaches the owner key
        ''' check. Each failed precondition after that returns Nothing instead of throwing.
        ''' </summary>
        Private Shared Function CreateMenuRequest(
            ByVal rootHost As DRAVOLIOSkiaRootHost,
            ByVal ownerKey As String,
            ByVal anchorRectPx As SKRect,
            ByVal parentHandle As DRAVOLIOFloatHandle,
            ByVal builder As DRAVOLIODropDownMenuBuilder,
            ByVal executeCommand As Action(Of String),
            ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs)
        ) As DRAVOLIOFloatRequest
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If builder Is Nothing Then
                Return Nothing
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FilePicker context menu requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            ' Anchors of one pixel or less in either direction are rejected, since the menu would
            ' have nothing to attach to.
            If Not IsUsableRect(anchorRectPx) Then
                Return Nothing
            End If

            ' Without a theme context the menu cannot be styled, so the request is dropped rather
            ' than shown unthemed.
            Dim context As DRAVOLIOThemeContext = ResolveContext(rootHost)
            If context Is Nothing Then
                Return Nothing
            End If

            ' The viewport serves as both the available and the initial bounds, so the menu is
            ' placed anywhere within the visible surface.
            Dim availableBounds As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            If Not IsUsableRect(availableBounds) Then
                Return Nothing
            End If

            ' An empty model produces no request, so the host never opens a menu with no items.
            Dim model As DRAVOLIODropDownMenuModel = builder.Build()
            If model Is Nothing OrElse model.IsEmpty Then
                Return Nothing
            End If

            ' Trimming makes keys like " picker " and "picker" the same owner, which matters
            ' because the show policy closes any open float of that owner first.
            Dim normalizedOwnerKey As String = ownerKey.Trim()
            ' The content gets both the context resolved now and a function that resolves it again
            ' from the host later.
            Dim content As DropDownMenuFloatContent = New DropDownMenuFloatContent(
                context,
                model,
                anchorRectPx,
                Sub(commandId As String)
                    If executeCommand IsNot Nothing Then
                        executeCommand(commandId)
                    End If
                End Sub,
                Function() ResolveContext(rootHost))

            ' Every request shares the same float key. With no parent it is scoped to the owner;
            ' with a parent it becomes a child of that float, on a layer no lower than the
            ' parent's.
            Return New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.ContextMenu",
                .OwnerKey = normalizedOwnerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedLayer = ResolveMenuLayer(parentHandle),
                .RequestedPresentation = CreateMenuPresentation(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AnchorRectPx = anchorRectPx,
                .AvailableBoundsPx = availableBounds,
                .InitialBoundsPx = availableBounds,
                .OnClosed = onClosed,
                .ParentHandle = If(parentHandle Is Nothing, Nothing, parentHandle),
                .RequestedScope = If(parentHandle Is Nothing, DRAVOLIOFloatScope.Owner, DRAVOLIOFloatScope.ParentFloat)
            }
        End Function

        ''' <summary>
        ''' Filling the builder decides which items appear and whether each is enabled.
        ''' </summary>
        Private Shared Sub BuildItemMenu(ByVal builder As DRAVOLIODropDownMenuBuilder, ByVal entry As FileSystemEntry)
            If builder Is Nothing Then
                Throw New ArgumentNullException(NameOf(builder))
            End If

            If entry Is Nothing Then
                Return
            End If

            ' These flags all come from checks against the disk, so a file deleted after listing
            ' shows Open in Windows, Copy and Properties disabled.
            Dim openInWindowsEnabled As Boolean = CanOpenInWindows(entry)
            Dim hasCopyablePath As Boolean = ResolveEntryPath(entry).Length > 0
            Dim hasExistingPhysicalEntry As Boolean = ResolveExistingPhysicalPath(entry).Length > 0
            Dim modifyEnabled As Boolean = CanModifyPhysicalEntry(entry)
            Dim canOpenProperties As Boolean = ResolveExistingPhysicalPath(entry).Length > 0

            ' Open is always present and enabled, whatever the entry type or its presence on disk.
            builder.AddAction("Open", "filePicker.open", Nothing, True, "Enter", DRAVOLIODropDownMenuItemIntent.Default)

            ' Files and folders get the full set, drives leave out Cut, Rename and Delete, and
            ' other types list only the items that apply instead of showing them disabled.
            Select Case entry.EntryType
                Case FileSystemEntryType.FileItem, FileSystemEntryType.Folder
                    builder.AddAction("Open in Windows", "filePicker.openInWindows", Nothing, openInWindowsEnabled, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Cut", "filePicker.cut", Nothing, modifyEnabled, "Ctrl+X", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction("Copy", "filePicker.copy", Nothing, hasExistingPhysicalEntry, "Ctrl+C", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction("Copy path", "filePicker.copyPath", Nothing, hasCopyablePath, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Rename", "filePicker.rename", Nothing, modifyEnabled, "F2", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddDangerAction("Delete", "filePicker.delete", Nothing, modifyEnabled, "Del")
                    builder.AddSeparator()
                    builder.AddAction("Properties", "filePicker.properties", Nothing, canOpenProperties, "", DRAVOLIODropDownMenuItemIntent.Default)
                ' Drives have no modify actions; CanModifyPhysicalEntry also excludes them by
                ' type.
                Case FileSystemEntryType.Drive
                    builder.AddAction("Open in Windows", "filePicker.openInWindows", Nothing, openInWindowsEnabled, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Copy path", "filePicker.copyPath", Nothing, hasCopyablePath, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Properties", "filePicker.properties", Nothing, canOpenProperties, "", DRAVOLIODropDownMenuItemIntent.Default)
                ' Here items are omitted rather than disabled, and each separator is added only
                ' with its item, so an entry with no path ends up with just Open.
                Case Else
                    If openInWindowsEnabled Then
                        builder.AddAction("Open in Windows", "filePicker.openInWindows", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If hasCopyablePath Then
                        builder.AddSeparator()
                        builder.AddAction("Copy path", "filePicker.copyPath", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canOpenProperties Then
                        builder.AddSeparator()
                        builder.AddAction("Properties", "filePicker.properties", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' The background menu always has exactly two actions, Paste and Refresh, split by one
        ''' separator.
        ''' </summary>
        Private Shared Sub BuildBackgroundMenu(ByVal builder As DRAVOLIODropDownMenuBuilder, ByVal currentFolderPath As String)
            If builder Is Nothing Then
                Throw New ArgumentNullException(NameOf(builder))
            End If

            ' Paste is enabled only when the folder exists and the clipboard holds a file drop
            ' list.
            Dim canPaste As Boolean = CanPasteIntoFolder(currentFolderPath)
            builder.AddAction("Paste", "filePicker.paste", Nothing, canPaste, "Ctrl+V", DRAVOLIODropDownMenuItemIntent.Default)
            builder.AddSeparator()
            builder.AddAction("Refresh", "filePicker.refresh", Nothing, True, "F5", DRAVOLIODropDownMenuItemIntent.Default)
        End Sub

        ''' <summary>
        ''' Any exception from the directory check or clipboard access, such as the clipboard being
        ''' unavailable on a non-STA thread, is swallowed and reported as no paste.
        ''' </summary>
        Private Shared Function CanPasteIntoFolder(ByVal folderPath As String) As Boolean
            Dim normalizedPath As String = (If(folderPath, String.Empty)).Trim()
            If normalizedPath.Length <= 0 Then
                Return False
            End If

            Try
                If Not Directory.Exists(normalizedPath) Then
                    Return False
                End If

                Return System.Windows.Forms.Clipboard.ContainsFileDropList()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(CanPasteIntoFolder))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opening in Windows needs only a path that exists on disk as a file or directory.
        ''' </summary>
        Private Shared Function CanOpenInWindows(ByVal entry As FileSystemEntry) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            Return ResolveExistingPhysicalPath(entry).Length > 0
        End Function

        ''' <summary>
        ''' Only existing files and folders that are not a volume root can be cut, renamed or
        ''' deleted.
        ''' </summary>
        Private Shared Function CanModifyPhysicalEntry(ByVal entry As FileSystemEntry) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            ' File and folder fall through to the checks below; every other type is refused at
            ' once.
            Select Case entry.EntryType
                Case FileSystemEntryType.FileItem, FileSystemEntryType.Folder
                Case Else
                    Return False
            End Select

            Dim resolvedPath As String = ResolveExistingPhysicalPath(entry)
            If resolvedPath.Length <= 0 Then
                Return False
            End If

            ' Both sides lose trailing backslashes before comparison, so "C:\" becomes "C:",
            ' matches its root "C:" and is refused, while "C:\Data\" becomes "C:\Data" and passes.
            Try
                Dim rootPath As String = Path.GetPathRoot(resolvedPath)
                Dim normalizedPath As String = resolvedPath.TrimEnd("\"c)
                Dim normalizedRoot As String = (If(rootPath, String.Empty)).TrimEnd("\"c)
                If normalizedRoot.Length > 0 AndAlso String.Equals(normalizedPath, normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(CanModifyPhysicalEntry))
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Gives the trimmed path when a file or directory exists there, otherwise an empty string,
        ''' so callers test Length instead of Nothing; errors during the check also yield empty.
        ''' </summary>
        Private Shared Function ResolveExistingPhysicalPath(ByVal entry As FileSystemEntry) As String
            Dim candidatePath As String = ResolveEntryPath(entry)
            If candidatePath.Length <= 0 Then
                Return String.Empty
            End If

            Try
                If File.Exists(candidatePath) OrElse Directory.Exists(candidatePath) Then
                    Return candidatePath
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ResolveExistingPhysicalPath))
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Never returns Nothing: a null entry or null path gives an empty string.
        ''' </summary>
        Private Shared Function ResolveEntryPath(ByVal entry As FileSystemEntry) As String
            If entry Is Nothing Then
                Return String.Empty
            End If

            Return (If(entry.FullPath, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Raises the menu to at least the Interactive layer: with a parent above Interactive the
        ''' menu takes the parent's layer, otherwise it uses Interactive.
        ''' </summary>
        Private Shared Function ResolveMenuLayer(ByVal parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
            If parentHandle Is Nothing Then
                Return DRAVOLIOFloatLayerLevel.Interactive
            End If

            Return If(parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive, parentHandle.Layer, DRAVOLIOFloatLayerLevel.Interactive)
        End Function

        ''' <summary>
        ''' Every menu uses the anchored context-menu presentation profile.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredContextMenu()
        End Function

        ''' <summary>
        ''' Used both for the up-front check and as the content's later context lookup, so a failing
        ''' theme host gives Nothing instead of an exception in either place.
        ''' </summary>
        Private Shared Function ResolveContext(ByVal rootHost As DRAVOLIOSkiaRootHost) As DRAVOLIOThemeContext
            If rootHost Is Nothing Then
                Return Nothing
            End If

            Try
                Return rootHost.ThemeHostCore.TryGetContext()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ResolveContext))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Requires a non-empty rectangle larger than one pixel in both directions: 1 by 50 is
        ''' rejected, 2 by 2 passes.
        ''' </summary>
        Private Shared Function IsUsableRect(ByVal rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function
    End Class
End Namespace
