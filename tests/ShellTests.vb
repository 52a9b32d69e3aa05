Imports System.IO
Imports System.Reflection
Imports Privarex.UI.Application
Imports Privarex.UI.CommandActions
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Layout

Namespace Tests

    Public Class ShellTests

        ''' <summary>
        ''' FakeContent counts AttachSession calls, which lets the queue test see when the runtime
        ''' hands a session to the content. Detaching records nothing.
        ''' </summary>
        Private NotInheritable Class FakeContent
            Implements IMASFloatContent

            Friend AttachCount As Integer

            Public ReadOnly Property Name As String Implements IMASFloatContent.Name
                Get
                    Return "ShellTests.FakeContent"
                End Get
            End Property

            Public Sub AttachSession(session As IMASFloatSession) Implements IMASFloatContent.AttachSession
                AttachCount += 1
            End Sub

            Public Sub DetachSession() Implements IMASFloatContent.DetachSession
            End Sub
        End Class

        ''' <summary>
        ''' InstantRequest sets no open or close transition and a zero duration. Tests then assert
        ''' open state directly after ShowEx and Close without pumping any frames. The default float
        ''' key is one of the registered defaults, in contrast to the unknown key used further down.
        ''' </summary>
        Private Shared Function InstantRequest(ownerKey As String,
                                               content As IMASFloatContent,
                                               policy As DRAVOLIOFloatShowPolicy,
                                               Optional floatKey As String = "DRAVOLIO.MessageBox") As DRAVOLIOFloatRequest
            Return New DRAVOLIOFloatRequest() With {
                .FloatKey = floatKey,
                .OwnerKey = ownerKey,
                .Content = content,
                .ShowPolicy = policy,
                .RequestedPresentation = New DRAVOLIOFloatPresentation() With {
                    .Transition = DRAVOLIOFloatTransitionKind.None,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.None,
                    .DurationMs = 0
                }
            }
        End Function

        ''' <summary>
        ''' The runtime is built with two Nothing arguments and the default floats registered.
        ''' Callers own it and dispose it through Using.
        ''' </summary>
        Private Shared Function CreateRuntime() As DRAVOLIOFloatRuntime
            Dim runtime As New DRAVOLIOFloatRuntime(Nothing, Nothing)
            runtime.RegisterDefaultFloats()
            Return runtime
        End Function

        ''' <summary>
        ''' RootHost reads the private "_rootHost" field through reflection. If that field is
        ''' renamed, GetField returns Nothing and every caller fails with a null reference at run
        ''' time.
        ''' </summary>
        Private Shared Function RootHost(window As DRAVOLIOApplicationWindow) As DRAVOLIOSkiaRootHost
            Return DirectCast(GetType(DRAVOLIOApplicationWindow).GetField("_rootHost", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(window), DRAVOLIOSkiaRootHost)
        End Function

        ''' <summary>
        ''' OpenFloatContent scans the host's float records and returns the first request content of
        ''' type T. It returns Nothing when no such float is open.
        ''' </summary>
        Private Shared Function OpenFloatContent(Of T As Class)(window As DRAVOLIOApplicationWindow) As T
            Return RootHost(window).FloatRuntimeCore.Host.State.Records.Select(Function(record) TryCast(record.ResolvedRequest.Request.Content, T)).FirstOrDefault(Function(content) content IsNot Nothing)
        End Function

        ''' <summary>
        ''' The test passes once an open tooltip float reports a visible tooltip while the pointer
        ''' rests on the button's centre.
        ''' </summary>
        <Fact>
        Public Sub RegisteredTooltipBecomesVisibleWhileThePointerRestsOnItsControl()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim button = window.Controls.AddButton("Save", Sub(b) b.Tooltip = "Saves the document")
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(button, DRAVOLIOSize.Default))
                    window.Services.Tooltips.Register(button)
                    Dim centre = button.BoundsLogical
                    ' The logical centre is multiplied by window.Dpi and truncated to whole
                    ' numbers to form the coordinates the input core receives.
                    Dim restOnButton As New MouseEventArgs(MouseButtons.None, 0, CInt(centre.MidX * window.Dpi), CInt(centre.MidY * window.Dpi), 0)

                    Assert.True(ConsumerAppTests.PumpUntil(Function()
                                              ' The move is resent on each poll of the wait, so
                                              ' the pointer stays on the button for as long as the
                                              ' test waits.
                                              RootHost(window).InputCore.MouseMove(restOnButton)
                                              Dim content = OpenFloatContent(Of DRAVOLIOTooltipFloatContent)(window)
                                              Return content IsNot Nothing AndAlso content.Tooltip.HasVisibleTooltip
                                          End Function))
                End Sub)
        End Sub

        <Fact>
        Public Sub FilePickerOverATempFolderListsItsEntries()
            ' The temp folder holds one subfolder and one file, so exactly two entries are
            ' expected.
            Dim folder = Path.Combine(Path.GetTempPath(), "PrivarexUI.Tests." & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(folder, "docs"))
            File.WriteAllText(Path.Combine(folder, "notes.txt"), "n")
            Try
                ConsumerAppTests.WithWindow(
                    Sub(app, window)
                        window.Services.FilePicker.ShowOpenFile("tests.picker", "Open File", folder)

                        ' The picker is taken as the first control in the float layer's snapshot.
                        ' The DirectCast throws if another control comes first.
                        Dim picker = DirectCast(OpenFloatContent(Of DRAVOLIOFloatControlsContent)(window).Layer.GetSnapshot()(0), DRAVOLIOFilePickerControl)
                        Assert.True(ConsumerAppTests.PumpUntil(Function() picker.Browser.Items.Count = 2))
                        ' Both the names and their order are checked: the folder "docs" comes
                        ' before the file "notes.txt".
                        Assert.Equal({"docs", "notes.txt"}, picker.Browser.Items.Select(Function(item) item.Name))
                    End Sub)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        ''' <summary>
        ''' Renaming "docs" to "DOCS" must change the name on disk. On a case-insensitive file
        ''' system both names point to the same path, so the rename cannot be skipped as a no-op.
        ''' </summary>
        <Fact>
        Public Sub FilePickerRenameThatOnlyChangesTheLetterCaseRenamesTheFolder()
            Dim folder = Path.Combine(Path.GetTempPath(), "PrivarexUI.Tests." & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(folder, "docs"))
            Try
                ConsumerAppTests.WithWindow(
                    Sub(app, window)
                        window.Services.FilePicker.ShowOpenFile("tests.picker", "Open File", folder)
                        Dim picker = DirectCast(OpenFloatContent(Of DRAVOLIOFloatControlsContent)(window).Layer.GetSnapshot()(0), DRAVOLIOFilePickerControl)
                        Assert.True(ConsumerAppTests.PumpUntil(Function() picker.Browser.Items.Count = 1))
                        ' Keys reach the picker once its float has finished opening.
                        Dim settled = Date.UtcNow.AddMilliseconds(500)
                        ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= settled)

                        ' The rename starts with the whole name selected, so typing replaces it and Return
                        ' commits.
                        Assert.True(picker.BeginInlineRenameEntry(picker.Browser.Items(0)))
                        ' Each letter is sent as its own key press through the root host's input
                        ' core, as typing would arrive.
                        For Each letter In "DOCS"
                            RootHost(window).InputCore.KeyPress(New KeyPressEventArgs(letter))
                        Next
                        RootHost(window).InputCore.KeyDown(New KeyEventArgs(Keys.Enter))

                        ' Exactly one directory must remain, named "DOCS", so the rename did not
                        ' create a second folder.
                        Assert.Equal({"DOCS"}, Directory.GetDirectories(folder).Select(Function(child) Path.GetFileName(child)))
                    End Sub)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        ''' <summary>
        ''' The view is given its root and reads its folder before it is attached to the window.
        ''' Once shown, it must still list both entries, taken from item Text, with the folder
        ''' first.
        ''' </summary>
        <Fact>
        Public Sub ExplorerViewPreparedBeforeItIsShownListsItsFolder()
            Dim folder = Path.Combine(Path.GetTempPath(), "PrivarexUI.Tests." & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(folder, "docs"))
            File.WriteAllText(Path.Combine(folder, "notes.txt"), "n")
            Try
                ConsumerAppTests.WithWindow(
                    Sub(app, window)
                        Dim root As New DRAVOLIOFileExplorerItem("root", DRAVOLIOFileExplorerItemKind.Folder) With {.FullPath = folder}
                        Dim view = DRAVOLIOFileExplorerView.Create().WithRoot(root)
                        ' The view's first read of its folder ends before the view is shown.
                        Threading.Thread.Sleep(500)
                        window.Services.FileExplorer.ShowExplorer(view)

                        Assert.True(ConsumerAppTests.PumpUntil(Function() view.ListView.Items.Count = 2))
                        Assert.Equal({"docs", "notes.txt"}, view.ListView.Items.Select(Function(item) item.Text))
                    End Sub)
            Finally
                Directory.Delete(folder, True)
            End Try
        End Sub

        ''' <summary>
        ''' The first request opens at once. The second is queued, and its content is not attached.
        ''' Closing the first returns True and attaches the queued content exactly once, with no
        ''' pumping, so the queue advances inside Close itself.
        ''' </summary>
        <Fact>
        Public Sub QueuedDialogOpensWhenTheSlotIsFreed()
            Using runtime = CreateRuntime()
                Dim first = runtime.ShowEx(InstantRequest("owner.a", New FakeContent(), DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed))
                Dim secondContent As New FakeContent()
                Dim second = runtime.ShowEx(InstantRequest("owner.b", secondContent, DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed))

                Assert.Equal(DRAVOLIOFloatShowStatus.Opened, first.Status)
                Assert.True(runtime.IsOpen(first.Handle))
                Assert.Equal(DRAVOLIOFloatShowStatus.Queued, second.Status)
                Assert.Equal(0, secondContent.AttachCount)

                Assert.True(runtime.Close(first.Handle))
                Assert.False(runtime.IsOpen(first.Handle))
                Assert.Equal(1, secondContent.AttachCount)
            End Using
        End Sub

        ''' <summary>
        ''' Under FailIfOccupied, a second request for a float key that is already open is Rejected.
        ''' A key never registered is also Rejected and carries no handle.
        ''' </summary>
        <Fact>
        Public Sub OccupiedSlotRejectsAndUnknownKeyRejects()
            Using runtime = CreateRuntime()
                runtime.ShowEx(InstantRequest("owner.a", New FakeContent(), DRAVOLIOFloatShowPolicy.FailIfOccupied))
                Dim occupied = runtime.ShowEx(InstantRequest("owner.b", New FakeContent(), DRAVOLIOFloatShowPolicy.FailIfOccupied))
                Dim unknown = runtime.ShowEx(InstantRequest("owner.c", New FakeContent(), DRAVOLIOFloatShowPolicy.FailIfOccupied, "Not.A.Float"))

                Assert.Equal(DRAVOLIOFloatShowStatus.Rejected, occupied.Status)
                Assert.Equal(DRAVOLIOFloatShowStatus.Rejected, unknown.Status)
                Assert.False(unknown.HasHandle)
            End Using
        End Sub

        ''' <summary>
        ''' With a DecisionRequired shield, closing through the Escape key returns False and the
        ''' float stays open. A Programmatic close still succeeds.
        ''' </summary>
        <Fact>
        Public Sub ShieldRefusesEscapeButAllowsProgrammaticClose()
            Using runtime = CreateRuntime()
                Dim request = InstantRequest("owner.a", New FakeContent(), DRAVOLIOFloatShowPolicy.FailIfOccupied)
                request.Shield = New DRAVOLIOFloatShieldOptions(DRAVOLIOFloatShieldMode.DecisionRequired)
                Dim handle = runtime.ShowEx(request).Handle

                Assert.False(runtime.Close(handle, DRAVOLIOFloatCloseReason.EscapeKey))
                Assert.True(runtime.IsOpen(handle))
                Assert.True(runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic))
                Assert.False(runtime.IsOpen(handle))
            End Using
        End Sub

        ''' <summary>
        ''' Dismissing the waiting toast removes it immediately, so FindItem returns Nothing.
        ''' Dismissing the visible toast only marks it as closing. After a Tick at 1000, PurgeClosed
        ''' returns its id and no toast remains.
        ''' </summary>
        <Fact>
        Public Sub ToastBeyondVisibleSlotsWaitsAndDismissesAtOnce()
            Dim state As New DRAVOLIOToastStateController()
            Dim visibleId = state.ShowToast(DRAVOLIOToastOptions.Info("one"), 1, 4, True)
            Dim waitingId = state.ShowToast(DRAVOLIOToastOptions.Info("two"), 1, 4, True)

            Assert.True(state.Dismiss(waitingId, 1))
            Assert.Null(state.FindItem(waitingId))

            Assert.True(state.Dismiss(visibleId, 1))
            Assert.True(state.FindItem(visibleId).IsClosing)
            state.Tick(1000, 16.0R, 1)
            Assert.Contains(visibleId, state.PurgeClosed(1))
            Assert.False(state.HasAnyToast)
        End Sub

        <Fact>
        Public Sub MenuExecutorRunsItemHandlerOrFallsBack()
            Dim ran As String = Nothing
            Dim fallback As String = Nothing
            Dim builder As New DRAVOLIODropDownMenuBuilder()
            builder.AddAction("Open", "file.open", Sub() ran = "open")
            builder.AddSubMenu("More", Sub(child) child.AddAction("Close", "file.close"))
            Dim execute = builder.CreateCommandExecutor(Sub(id) fallback = id)

            ' "FILE.OPEN" reaches the handler registered as "file.open", so ids match regardless
            ' of case. "file.close" has no handler and reaches the fallback with its id unchanged.
            execute("FILE.OPEN")
            execute("file.close")

            Assert.Equal("open", ran)
            Assert.Equal("file.close", fallback)
            Assert.False(builder.Build().IsEmpty)
        End Sub

        <Fact>
        Public Sub RegistryReportsDisabledMissingAndFailedCommands()
            ' The save command's enabled predicate returns False, so it reports Disabled. An
            ' unregistered id reports Missing. The crash handler's exception is captured as Failed
            ' with the message "boom" instead of escaping TryExecute.
            Dim registry = DRAVOLIOCommandRegistry.Create()
            registry.Register("doc.save", "Save", Sub(context) Return, Function(context) False)
            registry.Register("doc.crash", "Crash", Sub(context) Throw New InvalidOperationException("boom"))

            Assert.Equal(DRAVOLIOCommandInvocationStatus.Disabled, registry.TryExecute("doc.save").Status)
            Assert.Equal(DRAVOLIOCommandInvocationStatus.Missing, registry.TryExecute("doc.none").Status)
            Dim failed = registry.TryExecute("doc.crash")
            Assert.Equal(DRAVOLIOCommandInvocationStatus.Failed, failed.Status)
            Assert.Equal("boom", failed.ErrorMessage)
        End Sub

    End Class

End Namespace
