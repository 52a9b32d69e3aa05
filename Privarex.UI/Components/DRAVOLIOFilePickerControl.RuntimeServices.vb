' Builds, replaces and tears down the controller and browser, and keeps the picker's child
' controls and events in step with them. CreateController wraps a clone of the options in a new
' FilePickerController, registers its browser, creates the file name box in Save mode, fills in
' the buttons and wires events. DestroyController undoes those steps, and RebuildWithOptions runs
' destroy then create while carrying the folder and selected name across. Controller and browser
' events are re-raised as the control's own events after the buttons, name box or navigation bar
' are resynchronised. The navigation bar, buttons and footer label are configured once and survive
' every rebuild.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Theming

Namespace Components

    ''' <summary>
    ''' Runtime controller lifetime, event wiring and child composition.
    ''' </summary>
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

        Private Sub CreateController(options As DRAVOLIOFilePickerOptions)
            CreateController(options, Nothing)
        End Sub

        ''' <summary>
        ''' The options are cloned again so later changes to the argument don't reach the
        ''' controller. The file name box is created before WireEvents, so its TextChanged handler
        ''' gets attached in the same pass.
        ''' </summary>
        Private Sub CreateController(options As DRAVOLIOFilePickerOptions,
                                     provider As IFileSystemProvider)
            _controller = New FilePickerController(
            DRAVOLIOFilePickerOptions.SafeClone(options),
            provider
        )

            _browser = _controller.Browser

            If _browser IsNot Nothing Then
                _browser.Name = "FilePickerBrowser"
                RegisterChild(_browser)
            End If

            CreateOrDestroyFileNameBox()
            BuildButtons()
            WireEvents()

            SyncNavigationBarState()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Replaces the controller with one built from options. The folder and the selected name
        ''' are read before DestroyController, because it sets both fields to Nothing. With
        ''' keepPath, the new browser goes to the old folder, else to options.InitialPath, else to
        ''' the root list; the previous selection is then restored by name. For example, with
        ''' C:\Docs open and a.txt selected, toggling ShowHidden reopens C:\Docs and reselects
        ''' a.txt. The closing steps resync the name box and navigation bar, raise StateChanged and
        ''' request a size layout refresh.
        ''' </summary>
        Private Sub RebuildWithOptions(options As DRAVOLIOFilePickerOptions,
                                       fullRebuild As Boolean,
                                       keepPath As Boolean)
            ' After disposal no rebuild happens, so option setters that rebuild become no-ops.
            If _disposedLocal Then
                Return
            End If

            Dim oldPath As String = String.Empty
            Dim selectedName As String = String.Empty

            If keepPath AndAlso _controller IsNot Nothing Then
                oldPath = _controller.CurrentPath

                If _controller.SelectedItem IsNot Nothing Then
                    selectedName = _controller.SelectedItem.Name
                End If
            End If

            DestroyController()
            CreateController(options)

            If keepPath AndAlso
           _browser IsNot Nothing Then

                If Not String.IsNullOrWhiteSpace(oldPath) Then
                    _browser.CurrentPath = oldPath

                ElseIf Not String.IsNullOrWhiteSpace(options.InitialPath) Then
                    _browser.CurrentPath = options.InitialPath

                Else
                    _browser.LoadRoots()
                End If
            End If

            If fullRebuild Then
                BuildButtons()
            End If

            SyncFileNameBoxFromController()
            RestoreSelectionByName(selectedName)

            SyncNavigationBarState()

            RaiseStateChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.RebuildWithOptions")
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Selects the first browser item whose Name equals name, compared case-insensitively under
        ''' the current culture, and scrolls it into view. A blank name, no browser or no match
        ''' leaves the selection as it is. It is used after a rebuild or a rename, where matching by
        ''' name rather than by entry instance is what finds the item again.
        ''' </summary>
        Private Sub RestoreSelectionByName(name As String)
            If String.IsNullOrWhiteSpace(name) OrElse
           _browser Is Nothing Then
                Return
            End If

            For i As Integer = 0 To _browser.Items.Count - 1
                Dim entry As FileSystemEntry = _browser.Items(i)

                If entry Is Nothing Then
                    Continue For
                End If

                If String.Equals(
                entry.Name,
                name,
                StringComparison.CurrentCultureIgnoreCase) Then

                    _browser.SelectIndex(i)
                    _browser.EnsureVisible(i)
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Tears down in reverse order. Handlers go first so no controller or browser event reaches
        ''' the picker during teardown; then the name box, the browser registration and the
        ''' controller follow. Each removal is guarded on its own so one failure does not stop the
        ''' rest, and both fields end as Nothing even if disposal threw.
        ''' </summary>
        Private Sub DestroyController()
            UnwireEvents()
            RemoveFileNameBox()

            If _browser IsNot Nothing Then
                Try
                    UnregisterChild(_browser)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(DestroyController))
                End Try
            End If

            If _controller IsNot Nothing Then
                Try
                    _controller.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(DestroyController))
                End Try
            End If

            _controller = Nothing
            _browser = Nothing
        End Sub

        ''' <summary>
        ''' The Click handlers are attached once here, not in WireEvents, so they stay attached
        ''' across controller rebuilds, which rewire only controller, browser and name box events.
        ''' </summary>
        Private Sub ConfigureButtons()
            _primaryButton.Name = "FilePickerPrimaryButton"
            _primaryButton.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            _primaryButton.Intent = DRAVOLIOButtonIntent.Default
            _primaryButton.IsDefaultButton = False

            _cancelButton.Name = "FilePickerCancelButton"
            _cancelButton.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            _cancelButton.Intent = DRAVOLIOButtonIntent.Default
            _cancelButton.IsDefaultButton = False

            AddHandler _primaryButton.Click, AddressOf OnPrimaryButtonClick
            AddHandler _cancelButton.Click, AddressOf OnCancelButtonClick
        End Sub

        ''' <summary>
        ''' Navigation bar requests are attached once, like the buttons, and each one goes through
        ''' the public navigation methods.
        ''' </summary>
        Private Sub ConfigureNavigationBar()
            _navigationBar.Name = "FilePickerNavigationBar"

            AddHandler _navigationBar.UpRequested, AddressOf OnNavigationUpRequested
            AddHandler _navigationBar.RefreshRequested, AddressOf OnNavigationRefreshRequested
            AddHandler _navigationBar.BackRequested, AddressOf OnNavigationBackRequested
            AddHandler _navigationBar.ForwardRequested, AddressOf OnNavigationForwardRequested

            SyncNavigationBarState()
        End Sub

        Private Sub RegisterPermanentChildren()
            RegisterChild(_navigationBar)
            RegisterChild(_primaryButton)
            RegisterChild(_cancelButton)
            RegisterChild(_footerLabel)
        End Sub

        ''' <summary>
        ''' Makes the file name box match the controller's mode. In Save mode an existing box is
        ''' reused, and only a newly created one triggers a size layout refresh; the text is loaded
        ''' from the controller's SaveFileName. In other modes, or without a controller, the box is
        ''' removed.
        ''' </summary>
        Private Sub CreateOrDestroyFileNameBox()
            If _controller Is Nothing Then
                RemoveFileNameBox()
                Return
            End If

            If _controller.IsSaveMode Then
                If _fileNameBox Is Nothing Then
                    _fileNameBox = New DRAVOLIOTextBox() With {
                    .Name = "FilePickerFileNameTextBox",
                    .Placeholder = "File name"
                }

                    RegisterChild(_fileNameBox)
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameBoxCreated")
                End If

                _fileNameBox.Text = _controller.SaveFileName
                _fileNameBox.Visible = True
            Else
                RemoveFileNameBox()
            End If
        End Sub

        ''' <summary>
        ''' Detaches, unregisters and disposes the box, guarding each step separately. It then
        ''' requests a size layout refresh, since removing the box is treated as a size-affecting
        ''' change.
        ''' </summary>
        Private Sub RemoveFileNameBox()
            If _fileNameBox IsNot Nothing Then
                Try
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(RemoveFileNameBox))
                End Try

                Try
                    UnregisterChild(_fileNameBox)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(RemoveFileNameBox))
                End Try

                Try
                    _fileNameBox.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(RemoveFileNameBox))
                End Try

                _fileNameBox = Nothing
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameBoxRemoved")
            End If
        End Sub

        ''' <summary>
        ''' Attaches handlers for the current controller, browser and name box, and does nothing
        ''' without a controller. Every handler attached here is removed again in UnwireEvents.
        ''' </summary>
        Private Sub WireEvents()
            If _controller Is Nothing Then
                Return
            End If

            AddHandler _controller.Accepted, AddressOf OnPickerAccepted
            AddHandler _controller.Cancelled, AddressOf OnPickerCancelled
            AddHandler _controller.StateChanged, AddressOf OnPickerStateChanged

            If _browser IsNot Nothing Then
                AddHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                AddHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                AddHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                AddHandler _browser.ItemContextMenuRequested, AddressOf OnBrowserItemContextMenuRequested
                AddHandler _browser.EmptySpaceContextMenuRequested, AddressOf OnBrowserEmptySpaceContextMenuRequested
                AddHandler _browser.InlineRenameCommitted, AddressOf OnBrowserInlineRenameCommitted
            End If

            If _fileNameBox IsNot Nothing Then
                AddHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
            End If
        End Sub

        ''' <summary>
        ''' Each RemoveHandler sits in its own Try so that one failure cannot stop the others from
        ''' being removed.
        ''' </summary>
        Private Sub UnwireEvents()
            If _controller IsNot Nothing Then
                Try
                    RemoveHandler _controller.Accepted, AddressOf OnPickerAccepted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _controller.Cancelled, AddressOf OnPickerCancelled
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _controller.StateChanged, AddressOf OnPickerStateChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try
            End If

            If _browser IsNot Nothing Then
                Try
                    RemoveHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _browser.ItemsChanged, AddressOf OnBrowserItemsChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _browser.ItemContextMenuRequested,
                              AddressOf OnBrowserItemContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _browser.EmptySpaceContextMenuRequested,
                              AddressOf OnBrowserEmptySpaceContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try

                Try
                    RemoveHandler _browser.InlineRenameCommitted,
                              AddressOf OnBrowserInlineRenameCommitted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try
            End If

            If _fileNameBox IsNot Nothing Then
                Try
                    RemoveHandler _fileNameBox.TextChanged, AddressOf OnFileNameTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(UnwireEvents))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Refreshes button and footer state from the controller. The primary button's text and
        ''' enabled state follow the controller, so this runs again whenever state, selection or the
        ''' typed name changes. The footer label is shown only for non-blank text and takes its
        ''' enabled state from this control.
        ''' </summary>
        Private Sub BuildButtons()
            _primaryButton.Text = If(_controller IsNot Nothing,
                                     _controller.PrimaryButtonText,
                                     "OK")

            _primaryButton.Enabled = If(_controller IsNot Nothing,
                                        _controller.CanAccept,
                                        False)

            _cancelButton.Text = "Cancel"
            _cancelButton.Enabled = True

            _footerLabel.Text = If(CurrentOptions.FooterText, String.Empty)
            _footerLabel.Visible = Not String.IsNullOrWhiteSpace(_footerLabel.Text)
            _footerLabel.Enabled = Me.Enabled

        End Sub
        ''' <summary>
        ''' CanGoUp is True for any non-blank path, and Refresh is always available. Back and
        ''' Forward come from the controller and are False without one.
        ''' </summary>
        Private Sub SyncNavigationBarState()
            Dim activePath As String =
            If(_controller IsNot Nothing,
               _controller.CurrentPath,
               String.Empty)

            _navigationBar.PathText = activePath
            _navigationBar.CanGoUp = Not String.IsNullOrWhiteSpace(activePath)
            _navigationBar.CanGoBack = If(_controller IsNot Nothing,
                                         _controller.CanGoBack,
                                         False)

            _navigationBar.CanGoForward = If(_controller IsNot Nothing,
                                             _controller.CanGoForward,
                                             False)

            _navigationBar.CanRefresh = True

        End Sub

        ''' <summary>
        ''' Copies the name box text into the controller, only in Save mode. It is called before
        ''' accepting, so the typed name is what gets accepted.
        ''' </summary>
        Private Sub SyncControllerSaveFileNameFromTextBox()
            If _controller IsNot Nothing AndAlso
                   _controller.IsSaveMode AndAlso
                   _fileNameBox IsNot Nothing Then
                _controller.SaveFileName = _fileNameBox.Text
            End If
        End Sub

        ''' <summary>
        ''' Copies the controller's name into the box, writing the text only when it differs, so an
        ''' equal value causes no text change.
        ''' </summary>
        Private Sub SyncFileNameBoxFromController()
            If _controller Is Nothing OrElse
               _fileNameBox Is Nothing Then
                Return
            End If

            Dim controllerValue As String =
            _controller.SaveFileName

            If Not String.Equals(_fileNameBox.Text,
                                 controllerValue,
                                 StringComparison.Ordinal) Then
                _fileNameBox.Text = controllerValue
            End If
        End Sub

        ''' <summary>
        ''' The typed name is pushed to the controller before accepting. The control's Accepted
        ''' event is raised from OnPickerAccepted when the controller raises its own Accepted.
        ''' </summary>
        Private Sub OnPrimaryButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then
                Return
            End If

            SyncControllerSaveFileNameFromTextBox()
            _controller.AcceptSelection()
        End Sub

        Private Sub OnCancelButtonClick(sender As Object, e As EventArgs)
            If _disposedLocal OrElse _controller Is Nothing Then
                Return
            End If

            _controller.CancelSelection()
        End Sub

        Private Sub OnNavigationUpRequested(sender As Object, e As EventArgs)
            NavigateUp()
        End Sub

        Private Sub OnNavigationRefreshRequested(sender As Object, e As EventArgs)
            RefreshItems()
        End Sub

        Private Sub OnNavigationBackRequested(sender As Object, e As EventArgs)
            GoBack()
        End Sub

        Private Sub OnNavigationForwardRequested(sender As Object, e As EventArgs)
            GoForward()
        End Sub

        ''' <summary>
        ''' Re-raises the controller's result args as this control's Accepted event, with the
        ''' control as sender, and then raises StateChanged.
        ''' </summary>
        Private Sub OnPickerAccepted(sender As Object, e As DRAVOLIOFilePickerResultEventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent Accepted(Me, e)
            RaiseStateChanged()
        End Sub

        Private Sub OnPickerCancelled(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent Cancelled(Me, EventArgs.Empty)
            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' A controller state change can alter the save name, whether accepting is allowed, and the
        ''' path. The name box, buttons and navigation bar are all resynchronised before
        ''' StateChanged.
        ''' </summary>
        Private Sub OnPickerStateChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncFileNameBoxFromController()
            BuildButtons()
            SyncNavigationBarState()

            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' The navigation bar is updated before CurrentPathChanged is raised, so it already shows
        ''' the new folder when subscribers run.
        ''' </summary>
        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncNavigationBarState()

            RaiseEvent CurrentPathChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' A new selection can change the save name and whether accepting is allowed, so the name
        ''' box and buttons are updated before SelectionChanged.
        ''' </summary>
        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            SyncFileNameBoxFromController()
            BuildButtons()

            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        Private Sub OnBrowserItemsChanged(sender As Object, e As EventArgs)
            If _disposedLocal Then
                Return
            End If

            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseStateChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Item requests without an entry are dropped; the rest are passed on unchanged for the
        ''' owner to fill with commands.
        ''' </summary>
        Private Sub OnBrowserItemContextMenuRequested(
        sender As Object,
        e As DRAVOLIOFilePickerItemContextMenuRequestedEventArgs)

            If _disposedLocal OrElse
               e Is Nothing OrElse
               e.Entry Is Nothing Then
                Return
            End If

            RaiseEvent ItemContextMenuRequested(Me, e)
        End Sub

        Private Sub OnBrowserEmptySpaceContextMenuRequested(
        sender As Object,
        e As DRAVOLIOFilePickerEmptySpaceContextMenuRequestedEventArgs)

            If _disposedLocal OrElse e Is Nothing Then
                Return
            End If

            RaiseEvent EmptySpaceContextMenuRequested(Me, e)
        End Sub

        ''' <summary>
        ''' Applies a committed inline rename to disk. On success the handler returns and leaves the
        ''' args untouched. On failure it sets e.Cancel and e.ErrorMessage, with "Rename failed." as
        ''' the default message. It then raises InlineRenameFailed with the entry, the attempted
        ''' text and that message.
        ''' </summary>
        Private Sub OnBrowserInlineRenameCommitted(
        sender As Object,
        e As DRAVOLIOFilePickerInlineRenameCommittedEventArgs)
            If _disposedLocal OrElse
               e Is Nothing OrElse
               e.Entry Is Nothing Then
                Return
            End If

            Dim errorMessage As String = String.Empty

            If TryRenameEntry(e.Entry, e.NewText, errorMessage) Then
                Return
            End If

            e.Cancel = True
            e.ErrorMessage = If(String.IsNullOrWhiteSpace(errorMessage),
                            "Rename failed.",
                            errorMessage)

            RaiseEvent InlineRenameFailed(
            Me,
            New DRAVOLIOFilePickerInlineRenameFailedEventArgs(
                e.Entry,
                e.NewText,
                e.ErrorMessage
            )
        )
        End Sub

        ''' <summary>
        ''' Runs on each text change of the name box. The controller's SaveFileName is updated
        ''' immediately, BuildButtons re-reads the primary button state from the controller, and a
        ''' size layout refresh is requested.
        ''' </summary>
        Private Sub OnFileNameTextChanged(sender As Object, e As EventArgs)
            If _disposedLocal OrElse
           _controller Is Nothing OrElse
           _fileNameBox Is Nothing Then
                Return
            End If

            _controller.SaveFileName = _fileNameBox.Text

            BuildButtons()
            RaiseStateChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFilePickerControl.FileNameTextChanged")
            SafeInvalidate()
        End Sub

        Private Sub RaiseStateChanged()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
