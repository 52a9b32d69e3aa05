' Builds and optionally shows the file explorer's view-mode drop-down. It has four checked
' entries, one per list view mode, and the check sits on the current mode. CreateRequest checks
' the owner key, the anchor, the theme context and the viewport, then wraps the built model in
' menu content. A chosen command id is mapped back to a mode in ExecuteViewModeCommand before
' onSelected runs. Show also submits the request to the root host's float runtime and turns a
' rejected status into an exception.
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace FloatRuntime

    ''' <summary>
    ''' FileExplorer view-mode Float request builder.
    ''' It lives under FloatRuntime/Consumers/DRAVOLIOFileExplorer and owns the
    ''' business-level command naming for the view mode menu.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeFloatRequestBuilder
        ''' <summary>
        ''' These ids serve both as menu command ids and as the keys matched in TryMapCommandToMode.
        ''' Changing only one side makes that mode impossible to select.
        ''' </summary>
        Private Const CommandDetails As String = "fileExplorer.viewMode.details"
        Private Const CommandList As String = "fileExplorer.viewMode.list"
        Private Const CommandTiles As String = "fileExplorer.viewMode.tiles"
        Private Const CommandLargeIcons As String = "fileExplorer.viewMode.largeIcons"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The ownerKey is validated before the menu is built and throws when blank. A small
        ''' anchor, a missing theme context, an unusable viewport or an empty model returns Nothing
        ''' instead.
        ''' </summary>
        Friend Shared Function CreateRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentMode As DRAVOLIOListViewMode,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onSelected As Action(Of DRAVOLIOListViewMode) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("ViewMode Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If
            If Not IsUsableRect(anchorRectPx) Then Return Nothing

            Dim context = ResolveContext(rootHost)
            If context Is Nothing Then Return Nothing

            Dim bounds = rootHost.GetSurfaceViewportPx(0F)
            If Not IsUsableRect(bounds) Then Return Nothing

            ' The menu is built only after every validation passes, so a rejected request never
            ' builds a model.
            Dim builder = DRAVOLIODropDownMenuBuilder.Create()
            BuildViewModeMenu(builder, currentMode)
            Dim model = builder.Build()
            If model Is Nothing OrElse model.IsEmpty Then Return Nothing

            ' Selections pass through ExecuteViewModeCommand. Ids that do not map to a mode are
            ' dropped before onSelected sees them.
            Dim content = New DropDownMenuFloatContent(
                context,
                model,
                anchorRectPx,
                Sub(commandId)
                    ExecuteViewModeCommand(commandId, onSelected)
                End Sub,
                Function() ResolveContext(rootHost))

            ' This FloatKey differs from the context menu's key. The trimmed OwnerKey and the
            ' CloseSameOwnerThenShow policy match that builder.
            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.FileExplorer.ViewModeMenu",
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

            ' With a parent handle, the menu is tied to that float through ParentFloat scope.
            ' Otherwise it is scoped to the owner.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            Else
                request.RequestedScope = DRAVOLIOFloatScope.Owner
            End If

            Return request
        End Function

        ''' <summary>
        ''' Returns Nothing when no request can be built. It throws InvalidOperationException,
        ''' carrying the runtime's reason, when the float runtime rejects the request.
        ''' </summary>
        Friend Shared Function Show(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentMode As DRAVOLIOListViewMode,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onSelected As Action(Of DRAVOLIOListViewMode) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            Dim request = CreateRequest(
                rootHost:=rootHost,
                ownerKey:=ownerKey,
                currentMode:=currentMode,
                anchorRectPx:=anchorRectPx,
                parentHandle:=parentHandle,
                onSelected:=onSelected,
                onClosed:=onClosed)
            If request Is Nothing Then Return Nothing
            Return ShowCompatibility(rootHost, request)
        End Function

        ''' <summary>
        ''' All four entries are enabled. The check mark follows currentMode, so a mode other than
        ''' these four leaves every entry unchecked.
        ''' </summary>
        Private Shared Sub BuildViewModeMenu(builder As DRAVOLIODropDownMenuBuilder, currentMode As DRAVOLIOListViewMode)
            If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))
            builder.AddCheckedAction(
                "Details",
                CommandDetails,
                Nothing,
                currentMode = DRAVOLIOListViewMode.Details,
                True,
                "")
            builder.AddCheckedAction(
                "List",
                CommandList,
                Nothing,
                currentMode = DRAVOLIOListViewMode.List,
                True,
                "")
            builder.AddCheckedAction(
                "Tiles",
                CommandTiles,
                Nothing,
                currentMode = DRAVOLIOListViewMode.Tiles,
                True,
                "")
            builder.AddCheckedAction(
                "Large icons",
                CommandLargeIcons,
                Nothing,
                currentMode = DRAVOLIOListViewMode.LargeIcon,
                True,
                "")
        End Sub

        ''' <summary>
        ''' Does nothing when there is no callback or the id does not map to a mode.
        ''' </summary>
        Private Shared Sub ExecuteViewModeCommand(commandId As String, onSelected As Action(Of DRAVOLIOListViewMode))
            Dim mode As DRAVOLIOListViewMode
            If onSelected Is Nothing OrElse Not TryMapCommandToMode(commandId, mode) Then Return
            onSelected(mode)
        End Sub

        ''' <summary>
        ''' A null id becomes empty, and the id is trimmed before matching. For example, "
        ''' fileExplorer.viewMode.list " maps to List. An unknown id sets mode to Details but
        ''' returns False, so the caller ignores that value.
        ''' </summary>
        Private Shared Function TryMapCommandToMode(commandId As String, ByRef mode As DRAVOLIOListViewMode) As Boolean
            Select Case (If(commandId, String.Empty)).Trim()
                Case CommandDetails
                    mode = DRAVOLIOListViewMode.Details
                    Return True
                Case CommandList
                    mode = DRAVOLIOListViewMode.List
                    Return True
                Case CommandTiles
                    mode = DRAVOLIOListViewMode.Tiles
                    Return True
                Case CommandLargeIcons
                    mode = DRAVOLIOListViewMode.LargeIcon
                    Return True
                Case Else
                    mode = DRAVOLIOListViewMode.Details
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Takes the higher of the parent's layer and Interactive. A parent above Interactive keeps
        ''' its layer, and anything else gets Interactive.
        ''' </summary>
        Private Shared Function ResolveMenuLayer(parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
            If parentHandle Is Nothing Then Return DRAVOLIOFloatLayerLevel.Interactive
            If parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive Then Return parentHandle.Layer
            Return DRAVOLIOFloatLayerLevel.Interactive
        End Function

        ''' <summary>
        ''' Uses the anchored drop-down profile instead of the context-menu one.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu()
        End Function

        ''' <summary>
        ''' A failed theme lookup becomes Nothing, and both CreateRequest and the content's later
        ''' resolver treat that as no context.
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
        ''' Width and height must each exceed 1 px. For example, a 1 x 30 rect is rejected.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

        ''' <summary>
        ''' A null result from ShowEx returns Nothing. A Rejected status throws with the runtime's
        ''' reason. Any other status returns the result's handle, which may itself be Nothing.
        ''' </summary>
        Private Shared Function ShowCompatibility(rootHost As DRAVOLIOSkiaRootHost, request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            If rootHost Is Nothing OrElse request Is Nothing Then Return Nothing
            Dim result = rootHost.FloatRuntimeCore.ShowEx(request)
            If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If
            Return If(result Is Nothing, Nothing, result.Handle)
        End Function
    End Class

End Namespace
