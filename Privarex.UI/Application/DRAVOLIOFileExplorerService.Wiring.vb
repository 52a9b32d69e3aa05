' Connects the hosted explorer view's events to the float it lives in and to child floats opened
' on top of it. A close request cancels the float's session. View-mode and context-menu requests
' build child float requests under the explorer's owner key plus a suffix, parented to the
' explorer's handle when it is known, and show them through ShowRequest. A failed inline rename
' shows a warning, either as a child float or as a plain message box.
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host

Namespace Application

    Partial Friend NotInheritable Class DRAVOLIOFileExplorerService

        ''' <summary>
        ''' getParentHandle is called at event time rather than once here, because the explorer's
        ''' handle is only assigned when its float opens.
        ''' </summary>
        Private Sub WireExplorerToFloat(explorer As DRAVOLIOFileExplorerView,
                                        content As DRAVOLIOFloatControlsContent,
                                        ownerKey As String,
                                        getParentHandle As Func(Of DRAVOLIOFloatHandle))

            AddHandler explorer.CloseRequested,
                Sub(sender, e)
                    ' If the content has no session yet, the close request does nothing.
                    Dim session = content.Session
                    If session IsNot Nothing Then
                        session.Cancel()
                    End If
                End Sub

            AddHandler explorer.ViewModeRequested,
                Sub(sender, e)
                    If e Is Nothing Then
                        Return
                    End If

                    ' The event is marked handled before the request is built, so it stays handled
                    ' even when the builder returns Nothing.
                    e.Handled = True

                    Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                    If getParentHandle IsNot Nothing Then
                        parentHandle = getParentHandle()
                    End If

                    ' The ".ViewMode" suffix gives the picker its own owner key, counted
                    ' separately in _activeOwnerKeys from the explorer's key.
                    Dim viewModeRequest = DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                        _rootHost,
                        ownerKey & ".ViewMode",
                        e.CurrentViewMode,
                        e.AnchorRectPx,
                        parentHandle,
                        Sub(mode) explorer.SetViewMode(mode),
                        Nothing)

                    If viewModeRequest IsNot Nothing Then
                        ShowRequest(viewModeRequest)
                    End If
                End Sub

            AddHandler explorer.ItemContextMenuRequested,
                Sub(sender, e)
                    If e Is Nothing OrElse e.Item Is Nothing Then
                        Return
                    End If

                    Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                    If getParentHandle IsNot Nothing Then
                        parentHandle = getParentHandle()
                    End If

                    ' Holds the item chosen for rename until the menu's closed callback runs, and
                    ' inline rename starts there rather than inside the command callback.
                    Dim pendingRenameItem As DRAVOLIOFileExplorerItem = Nothing
                    Dim contextMenuRequest = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateRequest(
                        _rootHost,
                        ownerKey & ".ItemContextMenu",
                        e.Item,
                        e.AnchorRectPx,
                        parentHandle,
                        Sub(commandId, item)
                            ' A null command id becomes an empty string, and surrounding spaces
                            ' are trimmed before the ordinal comparison.
                            Dim normalizedCommandId = If(commandId, String.Empty).Trim()
                            If String.Equals(normalizedCommandId, "fileExplorer.item.rename", StringComparison.Ordinal) Then
                                pendingRenameItem = item
                                Return
                            End If

                            explorer.ExecuteItemContextMenuCommand(normalizedCommandId, item)
                        End Sub,
                        Sub(args)
                            ' The pending item is cleared before use, so a later close of the menu
                            ' does not start the same rename again.
                            Dim renameItem = pendingRenameItem
                            pendingRenameItem = Nothing

                            If renameItem IsNot Nothing Then
                                explorer.BeginInlineRenameItem(renameItem)
                            End If
                        End Sub)

                    If contextMenuRequest IsNot Nothing Then
                        ShowRequest(contextMenuRequest)
                    End If
                End Sub


            AddHandler explorer.EmptySpaceContextMenuRequested,
                Sub(sender, e)
                    If e Is Nothing Then
                        Return
                    End If

                    Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                    If getParentHandle IsNot Nothing Then
                        parentHandle = getParentHandle()
                    End If

                    ' The background menu acts on the explorer's CurrentFolder as read when the
                    ' event fires.
                    Dim contextMenuRequest = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateBackgroundRequest(
                        _rootHost,
                        ownerKey & ".FolderContextMenu",
                        explorer.CurrentFolder,
                        e.AnchorRectPx,
                        parentHandle,
                        Sub(commandId) explorer.ExecuteBackgroundContextMenuCommand(commandId),
                        Nothing)

                    If contextMenuRequest IsNot Nothing Then
                        ShowRequest(contextMenuRequest)
                    End If
                End Sub

            AddHandler explorer.InlineRenameFailed,
                Sub(sender, e)
                    If e Is Nothing Then
                        Return
                    End If

                    Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                    If getParentHandle IsNot Nothing Then
                        parentHandle = getParentHandle()
                    End If

                    ' A blank message is replaced by "Rename failed."; ShowInlineRenameWarning
                    ' applies the same default again.
                    ShowInlineRenameWarning(ownerKey & ".Rename.Warning", If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message), parentHandle)
                End Sub
        End Sub

        Private Sub ShowInlineRenameWarning(ownerKey As String,
                                            message As String,
                                            parentHandle As DRAVOLIOFloatHandle)
            Dim text = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)

            ' Without a parent handle a plain warning box is shown through the root host. With a
            ' parent, the warning becomes a popup in the SystemCritical layer scoped to the
            ' explorer float.
            If parentHandle Is Nothing Then
                _rootHost.ShowWarningMessageBox(ownerKey, text, "Rename", "", Nothing)
                Return
            End If

            Dim warningRequest = _rootHost.CreateMessageBoxFloatRequest(
                ownerKey,
                MessageBoxRequestFactory.Warning(text, "Rename", ""),
                New SKRect(),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Nothing,
                Nothing,
                Nothing)

            If warningRequest IsNot Nothing Then
                warningRequest.ParentHandle = parentHandle
                warningRequest.RequestedScope = DRAVOLIOFloatScope.ParentFloat
                warningRequest.RequestedSlot = DRAVOLIOFloatSlot.Popup
                warningRequest.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
                warningRequest.Shield = DRAVOLIOFloatShieldOptions.None

                ShowRequest(warningRequest)
            End If
        End Sub

    End Class

End Namespace
