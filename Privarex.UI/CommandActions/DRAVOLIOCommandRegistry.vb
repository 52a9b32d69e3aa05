' Keeps a case-insensitive catalog of named commands and connects UI surfaces to it: buttons,
' drop-down menus, menu bars, toolbars, command bars, command palettes and keyboard shortcuts.
' Every invocation from a surface goes through TryExecute, which checks CanExecute and turns
' exceptions into a result value. Each binding writes deduplicated binding and lifecycle records
' for the two snapshot methods. Bindings that change a control, such as a button's Command or a
' toolbar's click handler, also store a lease that can undo the change. A command must be
' registered before any binding names it, because the binding methods call RequireDefinition,
' which throws for unknown ids.
Imports Privarex.UI.Components
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Controls
Imports Privarex.UI.Icons
Imports Privarex.UI.Theming

Namespace CommandActions

    Friend NotInheritable Class DRAVOLIOCommandRegistry
        ''' <summary>
        ''' Passed into every registry snapshot as the system name.
        ''' </summary>
        Friend Const OfficialSystemName As String = "Privarex UI Command / Action System Foundation"

        ''' <summary>
        ''' Keyed case-insensitively, so "Save" and "save" resolve to the same definition. When an
        ''' existing key is overwritten, the dictionary keeps the key spelling it was first added
        ''' with.
        ''' </summary>
        Private ReadOnly _commands As New Dictionary(Of String, DRAVOLIOCommandDefinition)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds each id once, in first-registration order. TryHandleShortcut scans this list, so
        ''' the earliest registered command with a matching gesture wins. CreateSnapshot also uses
        ''' it to order the catalog.
        ''' </summary>
        Private ReadOnly _commandOrder As New List(Of String)()
        ''' <summary>
        ''' Deduplicated records of which surface and source name each command was bound to. They
        ''' are only reported through CreateSnapshot and never drive execution.
        ''' </summary>
        Private ReadOnly _bindings As New List(Of DRAVOLIOCommandBindingRecord)()
        ''' <summary>
        ''' Undo handles for control changes made by BindButton, BindToolbar and BindCommandBar.
        ''' HasActiveSurfaceLease and ReleaseOwnedBinding search this list by target and surface
        ''' kind.
        ''' </summary>
        Private ReadOnly _surfaceLeases As New List(Of DRAVOLIOCommandSurfaceBindingLease)()
        ''' <summary>
        ''' Static lifecycle evidence for surfaces that hold no lease. CreateLifecycleSnapshot
        ''' merges these records with one record per lease.
        ''' </summary>
        Private ReadOnly _lifecycleRecords As New List(Of DRAVOLIOCommandBindingLifecycleRecord)()

        ''' <summary>
        ''' Construction goes through Create only.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOCommandRegistry
            Return New DRAVOLIOCommandRegistry()
        End Function

        Friend ReadOnly Property CommandCount As Integer
            Get
                Return _commands.Count
            End Get
        End Property

        Friend ReadOnly Property BindingCount As Integer
            Get
                Return _bindings.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds or replaces a command. On replacement the command keeps its original position in
        ''' _commandOrder, and records from earlier registrations stay. Returns Me so that calls can
        ''' be chained.
        ''' </summary>
        Friend Function Register(commandId As String, text As String, execute As Action(Of DRAVOLIOCommandExecutionContext), Optional canExecute As Func(Of DRAVOLIOCommandExecutionContext, Boolean) = Nothing, Optional shortcut As DRAVOLIOCommandShortcutGesture = Nothing, Optional category As String = "", Optional description As String = "") As DRAVOLIOCommandRegistry
            Dim definition = New DRAVOLIOCommandDefinition(commandId, text, execute, canExecute, shortcut, category, description)
            ' Uses the id as the definition object reports it, not the raw argument, as both the
            ' dictionary key and the order entry.
            Dim id As String = definition.CommandId
            ' Only a new id is appended, so re-registering "Save" does not move it to the end of
            ' the shortcut precedence order.
            If Not _commands.ContainsKey(id) Then
                _commandOrder.Add(id)
            End If

            _commands(id) = definition

            ' A shortcut given at registration is recorded as Shortcut evidence, with the
            ' gesture's display text as the source name. No lease is created, because keyboard
            ' dispatch happens through TryHandleShortcut rather than through a control.
            If definition.HasShortcut Then
                RememberBinding(id, DRAVOLIOCommandBindingSurfaceKind.Shortcut, definition.Shortcut.DisplayText)
                RememberLifecycle(id, DRAVOLIOCommandBindingSurfaceKind.Shortcut, definition.Shortcut.DisplayText, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            End If

            Return Me
        End Function

        Friend Function HasCommand(commandId As String) As Boolean
            ' Trims the id and treats Nothing as an empty string before the case-insensitive
            ' lookup.
            Return _commands.ContainsKey(NormalizeCommandId(commandId))
        End Function

        ''' <summary>
        ''' Reports False for an unknown id instead of throwing. Otherwise it builds the same kind
        ''' of context that TryExecute would build and asks the definition.
        ''' </summary>
        Friend Function CanExecute(commandId As String, Optional sourceKind As DRAVOLIOCommandBindingSurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Programmatic, Optional sourceName As String = "", Optional parameter As Object = Nothing) As Boolean
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            Dim id As String = NormalizeCommandId(commandId)
            If Not _commands.TryGetValue(id, definition) Then
                Return False
            End If

            Return definition.CanExecute(New DRAVOLIOCommandExecutionContext(id, sourceKind, sourceName, parameter))
        End Function

        Friend Function TryGetCommand(commandId As String, ByRef definition As DRAVOLIOCommandDefinition) As Boolean
            Return _commands.TryGetValue(NormalizeCommandId(commandId), definition)
        End Function

        ''' <summary>
        ''' Replaces the button's Command with a delegate that routes clicks through TryExecute. The
        ''' earlier Command is kept so that a later release can put it back. Does nothing for a
        ''' Nothing button, and throws for an unregistered command.
        ''' </summary>
        Friend Function BindButton(button As DRAVOLIOButton, commandId As String, Optional sourceName As String = "", Optional parameter As Object = Nothing) As DRAVOLIOCommandRegistry
            If button Is Nothing Then Return Me

            Dim definition = RequireDefinition(commandId)
            Dim id As String = definition.CommandId
            Dim source As String = ResolveSourceName(sourceName, button.Name)
            ' Fills in the text and tooltip from the definition only when they are blank, so
            ' values the caller set explicitly survive.
            If String.IsNullOrWhiteSpace(button.Text) Then button.Text = definition.Text
            If String.IsNullOrWhiteSpace(button.Tooltip) Then button.Tooltip = definition.Description
            ' Undoes any earlier binding on this button first. This restores the button's previous
            ' Command, so the delegate captured on the next line is the caller's own handler and
            ' not a stale registry delegate.
            ReleaseOwnedBinding(button, DRAVOLIOCommandBindingSurfaceKind.Button)

            ' The delegate lives on the button, so it holds the registry only weakly. If the
            ' registry has been collected, a click silently does nothing.
            Dim registryReference As New WeakReference(Me)
            Dim previousCommand As Action(Of DRAVOLIOButton) = button.Command
            Dim buttonCommandBinding As Action(Of DRAVOLIOButton) = Sub(owner As DRAVOLIOButton)
                                                                   Dim registry = TryCast(registryReference.Target, DRAVOLIOCommandRegistry)
                                                                   If registry IsNot Nothing Then
                                                                       ' When no parameter was bound, the clicked button
                                                                       ' itself becomes the execution parameter. The
                                                                       ' invocation result is discarded.
                                                                       registry.TryExecute(id, DRAVOLIOCommandBindingSurfaceKind.Button, source, If(parameter, owner))
                                                                   End If
                                                               End Sub
            button.Command = buttonCommandBinding
            RememberBinding(id, DRAVOLIOCommandBindingSurfaceKind.Button, source)
            RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(id, DRAVOLIOCommandBindingSurfaceKind.Button, source, button,
                                                                   Sub(target)
                                                                       Dim ownedButton = TryCast(target, DRAVOLIOButton)
                                                                       ' Restores the previous Command only while the
                                                                       ' button still holds this exact delegate. If other
                                                                       ' code has since assigned a different Command, it is
                                                                       ' left untouched.
                                                                       If ownedButton IsNot Nothing AndAlso ReferenceEquals(ownedButton.Command, buttonCommandBinding) Then
                                                                           ownedButton.Command = previousCommand
                                                                       End If
                                                                   End Sub,
                                                                   weakInvocationRoute:=True))
            Return Me
        End Function

        ''' <summary>
        ''' Adds one action item to a drop-down builder whose click runs TryExecute through a weak
        ''' registry reference. There is no lease, so the lifecycle record is marked as not
        ''' releasable.
        ''' </summary>
        Friend Function BindMenuAction(builder As DRAVOLIODropDownMenuBuilder, commandId As String, Optional sourceName As String = "", Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default, Optional parameter As Object = Nothing) As DRAVOLIOCommandRegistry
            If builder Is Nothing Then Return Me

            Dim definition = RequireDefinition(commandId)
            Dim id As String = definition.CommandId
            Dim source As String = ResolveSourceName(sourceName, "DropDownMenu")
            ' This context exists only to evaluate CanExecute once while the item is built. The
            ' item's enabled flag is therefore a snapshot, although TryExecute re-checks
            ' CanExecute on every click.
            Dim context = New DRAVOLIOCommandExecutionContext(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source, parameter)
            ' The shortcut is shown as text only. The menu item does not handle keys itself.
            Dim shortcutText As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)
            Dim registryReference As New WeakReference(Me)

            builder.AddAction(definition.Text, id,
                              Sub()
                                  Dim registry = TryCast(registryReference.Target, DRAVOLIOCommandRegistry)
                                  If registry IsNot Nothing Then
                                      registry.TryExecute(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source, parameter)
                                  End If
                              End Sub,
                              definition.CanExecute(context),
                              shortcutText,
                              intent)
            RememberBinding(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source)
            RememberLifecycle(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)

            Return Me
        End Function

        ''' <summary>
        ''' Builds a detached menu node for the command and records the binding. The node is given
        ''' Nothing where BindMenuAction gives a delegate, so only the node's id links it back to
        ''' the command.
        ''' </summary>
        Friend Function CreateMenuNode(commandId As String, Optional sourceName As String = "",
                                       Optional intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default,
                                       Optional parameter As Object = Nothing) As DRAVOLIODropDownMenuNode
            Dim definition = RequireDefinition(commandId)
            Dim id As String = definition.CommandId
            Dim source As String = ResolveSourceName(sourceName, "DropDownMenuNode")
            Dim context = New DRAVOLIOCommandExecutionContext(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source, parameter)
            Dim shortcutText As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)
            RememberBinding(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source)
            RememberLifecycle(id, DRAVOLIOCommandBindingSurfaceKind.Menu, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            ' As in BindMenuAction, the enabled state is evaluated once, here, from a Menu-kind
            ' context.
            Return DRAVOLIODropDownMenuNode.Action(definition.Text, id, False, definition.CanExecute(context), shortcutText, Nothing, intent)
        End Function

        ''' <summary>
        ''' Replaces the stored definition with a copy carrying the new gesture. The command keeps
        ''' its slot in _commandOrder, so its shortcut precedence does not change.
        ''' </summary>
        Friend Function BindShortcut(commandId As String, shortcut As DRAVOLIOCommandShortcutGesture, Optional sourceName As String = "") As DRAVOLIOCommandRegistry
            Dim definition = RequireDefinition(commandId)
            ' Nothing is treated as the empty gesture, which writes no binding or lifecycle
            ' record.
            Dim gesture As DRAVOLIOCommandShortcutGesture = If(shortcut, DRAVOLIOCommandShortcutGesture.Empty)
            _commands(definition.CommandId) = definition.WithShortcut(gesture)

            If Not gesture.IsEmpty Then
                ' With no source name, the gesture's display text is used, matching what Register
                ' records.
                Dim source As String = ResolveSourceName(sourceName, gesture.DisplayText)
                RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, source)
                RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            End If

            Return Me
        End Function

        Friend Function BindToolbar(toolbar As DRAVOLIOToolbar, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return BindToolbar(toolbar, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Attaches at most one ButtonClicked handler per toolbar for the Toolbar kind. Later calls
        ''' for the same toolbar only add records. The handler executes whatever command id the
        ''' clicked item carries, so the listed ids serve only as binding evidence, and clicks on
        ''' items without a registered id return Missing, which is discarded.
        ''' </summary>
        Friend Function BindToolbar(toolbar As DRAVOLIOToolbar, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me

            Dim source As String = ResolveSourceName(sourceName, toolbar.Name)
            ' If both the given name and the toolbar's Name are blank, the source falls back to
            ' "Toolbar".
            If String.IsNullOrWhiteSpace(source) Then source = "Toolbar"
            ' This check is what prevents a second handler, and therefore a double execution per
            ' click, when the same toolbar is bound again.
            If Not HasActiveSurfaceLease(toolbar, DRAVOLIOCommandBindingSurfaceKind.Toolbar) Then
                Dim registryReference As New WeakReference(Me)
                Dim handler = New EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs)(
                    Sub(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
                        If e Is Nothing Then Return
                        Dim registry = TryCast(registryReference.Target, DRAVOLIOCommandRegistry)
                        If registry IsNot Nothing Then
                            ' The clicked control is passed as the execution parameter.
                            registry.TryExecute(e.Id, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source, e.Control)
                        End If
                    End Sub)
                AddHandler toolbar.ButtonClicked, handler
                ' The lease's command id is empty because the handler serves every command on the
                ' toolbar. Releasing the lease detaches the exact handler instance captured here.
                RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(String.Empty, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source, toolbar,
                                                                       Sub(target)
                                                                           Dim ownedToolbar = TryCast(target, DRAVOLIOToolbar)
                                                                           If ownedToolbar IsNot Nothing Then
                                                                               RemoveHandler ownedToolbar.ButtonClicked, handler
                                                                           End If
                                                                       End Sub,
                                                                       weakInvocationRoute:=True))
            End If

            Dim ids As String() = If(commandIds, New String() {})
            ' With no ids, a single command-less record still shows that the toolbar is wired.
            If ids.Length = 0 Then
                RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source)
                RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
                Return Me
            End If

            For Each rawCommandId As String In ids
                ' Validates each id in order. An unknown id throws, while records already written
                ' for earlier ids and the attached handler remain.
                Dim definition = RequireDefinition(rawCommandId)
                RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source)
                RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.Toolbar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        Friend Function BindCommandBar(toolbar As DRAVOLIOToolbar, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return BindCommandBar(toolbar, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Works like BindToolbar, but first applies the toolbar's command-bar defaults and adds a
        ''' button for each listed command. Its lease is kept under the CommandBar kind, separately
        ''' from any Toolbar-kind lease on the same control.
        ''' </summary>
        Friend Function BindCommandBar(toolbar As DRAVOLIOToolbar, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me

            ' Runs before the lease check, so command-bar defaults are applied on every call, not
            ' only the first.
            toolbar.ApplyCommandBarDefaultsInternal()
            Dim source As String = ResolveSourceName(sourceName, toolbar.Name)
            If String.IsNullOrWhiteSpace(source) Then source = "CommandBar"
            If Not HasActiveSurfaceLease(toolbar, DRAVOLIOCommandBindingSurfaceKind.CommandBar) Then
                Dim registryReference As New WeakReference(Me)
                Dim handler = New EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs)(
                    Sub(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
                        If e Is Nothing Then Return
                        Dim registry = TryCast(registryReference.Target, DRAVOLIOCommandRegistry)
                        If registry IsNot Nothing Then
                            registry.TryExecute(e.Id, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source, e.Control)
                        End If
                    End Sub)
                AddHandler toolbar.ButtonClicked, handler
                RememberSurfaceLease(New DRAVOLIOCommandSurfaceBindingLease(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source, toolbar,
                                                                       Sub(target)
                                                                           Dim ownedToolbar = TryCast(target, DRAVOLIOToolbar)
                                                                           If ownedToolbar IsNot Nothing Then
                                                                               RemoveHandler ownedToolbar.ButtonClicked, handler
                                                                           End If
                                                                       End Sub,
                                                                       weakInvocationRoute:=True))
            End If

            Dim ids As String() = If(commandIds, New String() {})
            If ids.Length = 0 Then
                RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source)
                RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
                Return Me
            End If

            For Each rawCommandId As String In ids
                Dim definition = RequireDefinition(rawCommandId)
                ' The command id is passed as the button id, and the click handler looks commands
                ' up by e.Id. The button takes its text and tooltip from the definition, with no
                ' icon, default intent and left alignment.
                toolbar.EnsureCommandButtonInternal(definition.CommandId, definition.Text, definition.Description, DRAVOLIOIconKind.None, Nothing, DRAVOLIOButtonIntent.Default, 0.0F, DRAVOLIOToolbarItemAlignment.Left)
                RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source)
                RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandBar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=True, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        Friend Function BindCommandPalette(palette As DRAVOLIOCommandPalette, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return BindCommandPalette(palette, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' The palette gets no lease or handler here. Instead, the palette receives the registry
        ''' itself, the source name and the id list, which may be empty, and all records are marked
        ''' as not releasable.
        ''' </summary>
        Friend Function BindCommandPalette(palette As DRAVOLIOCommandPalette, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If palette Is Nothing Then Return Me

            Dim source As String = ResolveSourceName(sourceName, palette.Name)
            If String.IsNullOrWhiteSpace(source) Then source = "CommandPalette"

            Dim ids As String() = If(commandIds, New String() {})
            If ids.Length = 0 Then
                RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, source)
                RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            Else
                For Each rawCommandId As String In ids
                    Dim definition = RequireDefinition(rawCommandId)
                    RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, source)
                    RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.CommandPalette, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
                Next
            End If

            ' Runs after the records are written, and also when ids is empty.
            palette.AttachCommandRegistryInternal(Me, source, ids)
            Return Me
        End Function

        Friend Function BindMenuBar(menuBar As DRAVOLIOMenuBar, menuText As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            Return BindMenuBar(menuBar, menuText, String.Empty, commandIds)
        End Function

        ''' <summary>
        ''' Adds one top-level menu titled menuText, which defaults to "Commands" when blank. The
        ''' menu is filled with an action per listed command. With no ids, it records evidence and
        ''' adds no menu at all.
        ''' </summary>
        Friend Function BindMenuBar(menuBar As DRAVOLIOMenuBar, menuText As String, sourceName As String, ParamArray commandIds() As String) As DRAVOLIOCommandRegistry
            If menuBar Is Nothing Then Return Me

            Dim title As String = If(menuText, String.Empty).Trim()
            If title.Length = 0 Then title = "Commands"
            Dim source As String = ResolveSourceName(sourceName, menuBar.Name)
            If String.IsNullOrWhiteSpace(source) Then source = "MenuBar"
            Dim registryReference As New WeakReference(Me)
            Dim ids As String() = If(commandIds, New String() {})
            If ids.Length = 0 Then
                RememberBinding(String.Empty, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source)
                RememberLifecycle(String.Empty, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
                Return Me
            End If
            ' The builder callback resolves definitions at the time it runs. If it runs after a
            ' listed command was released, RequireDefinition throws inside the callback.
            menuBar.AddMenu(title,
                            Sub(builder As DRAVOLIODropDownMenuBuilder)
                                If builder Is Nothing Then Return
                                For Each rawCommandId As String In ids
                                    Dim definition = RequireDefinition(rawCommandId)
                                    Dim id As String = definition.CommandId
                                    ' The context has no parameter, and MenuBar-kind items always
                                    ' execute with a Nothing parameter.
                                    Dim context = New DRAVOLIOCommandExecutionContext(id, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source, Nothing)
                                    Dim shortcutText As String = If(definition.HasShortcut, definition.Shortcut.DisplayText, String.Empty)
                                    builder.AddAction(definition.Text, id,
                                                      Sub()
                                                          Dim registry = TryCast(registryReference.Target, DRAVOLIOCommandRegistry)
                                                          If registry IsNot Nothing Then
                                                              registry.TryExecute(id, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source, Nothing)
                                                          End If
                                                      End Sub,
                                                      definition.CanExecute(context),
                                                      shortcutText,
                                                      DRAVOLIODropDownMenuItemIntent.Default)
                                Next
                            End Sub,
                            Nothing)
            ' Records are written after AddMenu. An unknown id throws here, after the menu has
            ' already been added.
            For Each rawCommandId As String In ids
                Dim definition = RequireDefinition(rawCommandId)
                RememberBinding(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source)
                RememberLifecycle(definition.CommandId, DRAVOLIOCommandBindingSurfaceKind.MenuBar, source, DRAVOLIOCommandBindingLifecycleStatus.EvidenceOnly, canRelease:=False, weakInvocationRoute:=True)
            Next

            Return Me
        End Function

        ''' <summary>
        ''' Restores the button's previous Command if this registry's delegate is still assigned.
        ''' Does nothing when no binding is active.
        ''' </summary>
        Friend Function ReleaseButton(button As DRAVOLIOButton) As DRAVOLIOCommandRegistry
            If button Is Nothing Then Return Me
            ReleaseOwnedBinding(button, DRAVOLIOCommandBindingSurfaceKind.Button)
            Return Me
        End Function

        ''' <summary>
        ''' Detaches only the Toolbar-kind handler. A CommandBar-kind handler on the same control
        ''' needs ReleaseCommandBar.
        ''' </summary>
        Friend Function ReleaseToolbar(toolbar As DRAVOLIOToolbar) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me
            ReleaseOwnedBinding(toolbar, DRAVOLIOCommandBindingSurfaceKind.Toolbar)
            Return Me
        End Function

        Friend Function ReleaseCommandBar(toolbar As DRAVOLIOToolbar) As DRAVOLIOCommandRegistry
            If toolbar Is Nothing Then Return Me
            ReleaseOwnedBinding(toolbar, DRAVOLIOCommandBindingSurfaceKind.CommandBar)
            Return Me
        End Function

        ''' <summary>
        ''' Iterates over a copy so that a lease's release cannot invalidate the enumeration.
        ''' </summary>
        Friend Sub ReleaseAllBindings()
            Dim leases As DRAVOLIOCommandSurfaceBindingLease() = _surfaceLeases.ToArray()
            For Each lease As DRAVOLIOCommandSurfaceBindingLease In leases
                lease.Release()
            Next
        End Sub

        ''' <summary>
        ''' Removes the command and every binding and lifecycle record for it, matching the id
        ''' case-insensitively. Returns True only if a definition was actually present. A blank id
        ''' is rejected up front.
        ''' </summary>
        Friend Function ReleaseRegisteredCommand(commandId As String) As Boolean
            Dim id As String = NormalizeCommandId(commandId)
            If id.Length = 0 Then Return False
            Dim removed As Boolean = _commands.Remove(id)
            ' RemoveAll is used even though the list holds each id once, so any spelling of the id
            ' is cleared and the list stays in step with the dictionary.
            _commandOrder.RemoveAll(Function(existing As String) String.Equals(existing, id, StringComparison.OrdinalIgnoreCase))
            _bindings.RemoveAll(Function(binding As DRAVOLIOCommandBindingRecord) String.Equals(binding.CommandId, id, StringComparison.OrdinalIgnoreCase))
            _lifecycleRecords.RemoveAll(Function(record As DRAVOLIOCommandBindingLifecycleRecord) String.Equals(record.CommandId, id, StringComparison.OrdinalIgnoreCase))
            Return removed
        End Function

        ''' <summary>
        ''' Used for keyboard dispatch. The first command in registration order whose gesture
        ''' matches keyData is executed, and the source name falls back to that gesture's display
        ''' text. If nothing matches, NoShortcutMatch is returned.
        ''' </summary>
        Friend Function TryHandleShortcut(keyData As Keys, Optional sourceName As String = "", Optional parameter As Object = Nothing) As DRAVOLIOCommandInvocationResult
            For Each commandId As String In _commandOrder
                ' The indexer relies on _commandOrder and _commands staying in step, which
                ' Register and ReleaseRegisteredCommand maintain.
                Dim definition = _commands(commandId)
                If definition.HasShortcut AndAlso definition.Shortcut.Matches(keyData) Then
                    Return TryExecute(commandId, DRAVOLIOCommandBindingSurfaceKind.Shortcut, ResolveSourceName(sourceName, definition.Shortcut.DisplayText), parameter)
                End If
            Next

            Return DRAVOLIOCommandInvocationResult.NoShortcutMatch()
        End Function

        ''' <summary>
        ''' This is the single execution path for all surfaces. The outcome is Missing for an
        ''' unknown id, Disabled when CanExecute is False, and otherwise Success or Failed. Only
        ''' exceptions thrown by Execute are caught; an exception from CanExecute propagates to the
        ''' caller.
        ''' </summary>
        Friend Function TryExecute(commandId As String, Optional sourceKind As DRAVOLIOCommandBindingSurfaceKind = DRAVOLIOCommandBindingSurfaceKind.Programmatic, Optional sourceName As String = "", Optional parameter As Object = Nothing) As DRAVOLIOCommandInvocationResult
            Dim id As String = NormalizeCommandId(commandId)
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            If Not _commands.TryGetValue(id, definition) Then
                Return DRAVOLIOCommandInvocationResult.Missing(id, sourceKind)
            End If

            ' The normalized id is placed in the context, so handlers see "Save" even when they
            ' were called with " Save ".
            Dim context = New DRAVOLIOCommandExecutionContext(id, sourceKind, sourceName, parameter)
            If Not definition.CanExecute(context) Then
                Return DRAVOLIOCommandInvocationResult.Disabled(id, sourceKind)
            End If

            Try
                definition.Execute(context)
                Return DRAVOLIOCommandInvocationResult.Success(id, sourceKind)
            Catch ex As Exception
                ' Only the exception message is kept in the result.
                Return DRAVOLIOCommandInvocationResult.Failed(id, sourceKind, ex.Message)
            End Try
        End Function

        Friend Function CreateSnapshot() As DRAVOLIOCommandRegistrySnapshot
            ' The Where clause skips any id with no definition, and ToCatalogEntry is then applied
            ' in registration order.
            Dim catalog = _commandOrder _
                .Where(Function(id As String) _commands.ContainsKey(id)) _
                .Select(Function(id As String) _commands(id).ToCatalogEntry()) _
                .ToArray()
            ' The binding array is a copy, so later bindings do not appear in an existing
            ' snapshot.
            Return New DRAVOLIOCommandRegistrySnapshot(catalog, _bindings.ToArray(), OfficialSystemName)
        End Function

        Friend Function CreateLifecycleSnapshot() As DRAVOLIOCommandRegistryLifecycleSnapshot
            ' Static records come first, followed by one record per lease in the order the leases
            ' were added, including leases that have already been released.
            Return New DRAVOLIOCommandRegistryLifecycleSnapshot((_lifecycleRecords.Concat(_surfaceLeases.Select(Function(surfaceLease As DRAVOLIOCommandSurfaceBindingLease) surfaceLease.ToRecord()))).ToArray())
        End Function

        ''' <summary>
        ''' Maps Nothing to an empty string and trims the value, so "  Save " becomes "Save". Casing
        ''' is kept, because the dictionary comparer handles it.
        ''' </summary>
        Friend Shared Function NormalizeCommandId(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Private Function RequireDefinition(commandId As String) As DRAVOLIOCommandDefinition
            Dim definition As DRAVOLIOCommandDefinition = Nothing
            Dim id As String = NormalizeCommandId(commandId)
            If _commands.TryGetValue(id, definition) Then
                Return definition
            End If

            ' The message includes the normalized id, which is empty when the input was Nothing or
            ' blank.
            Throw New InvalidOperationException("Command is not registered: " & id)
        End Function

        ''' <summary>
        ''' Skips a record equal to an existing one. The command id is compared case-insensitively
        ''' and the source name ordinally, so sources "Main" and "main" produce two records.
        ''' </summary>
        Private Sub RememberBinding(commandId As String, surfaceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String)
            Dim id As String = NormalizeCommandId(commandId)
            Dim source As String = If(sourceName, String.Empty)
            If _bindings.Any(Function(binding As DRAVOLIOCommandBindingRecord) _
                                 String.Equals(binding.CommandId, id, StringComparison.OrdinalIgnoreCase) AndAlso
                                 binding.SurfaceKind = surfaceKind AndAlso
                                 String.Equals(binding.SourceName, source, StringComparison.Ordinal)) Then
                Return
            End If

            _bindings.Add(New DRAVOLIOCommandBindingRecord(id, surfaceKind, source))
        End Sub

        Private Sub RememberSurfaceLease(lease As DRAVOLIOCommandSurfaceBindingLease)
            If lease Is Nothing Then Return
            _surfaceLeases.Add(lease)
        End Sub

        ''' <summary>
        ''' Deduplicates on all six fields. The same command and surface with a different canRelease
        ''' value therefore produces a second record.
        ''' </summary>
        Private Sub RememberLifecycle(commandId As String, surfaceKind As DRAVOLIOCommandBindingSurfaceKind, sourceName As String, status As DRAVOLIOCommandBindingLifecycleStatus, canRelease As Boolean, weakInvocationRoute As Boolean)
            Dim id As String = NormalizeCommandId(commandId)
            Dim source As String = If(sourceName, String.Empty)
            If _lifecycleRecords.Any(Function(record As DRAVOLIOCommandBindingLifecycleRecord) _
                                         String.Equals(record.CommandId, id, StringComparison.OrdinalIgnoreCase) AndAlso
                                         record.SurfaceKind = surfaceKind AndAlso
                                         String.Equals(record.SourceName, source, StringComparison.Ordinal) AndAlso
                                         record.Status = status AndAlso
                                         record.CanRelease = canRelease AndAlso
                                         record.WeakInvocationRoute = weakInvocationRoute) Then
                Return
            End If

            _lifecycleRecords.Add(New DRAVOLIOCommandBindingLifecycleRecord(id, surfaceKind, source, status, canRelease, weakInvocationRoute))
        End Sub

        ''' <summary>
        ''' What counts as active is decided by each lease's IsActiveForTarget for the given target
        ''' and kind.
        ''' </summary>
        Private Function HasActiveSurfaceLease(target As Object, surfaceKind As DRAVOLIOCommandBindingSurfaceKind) As Boolean
            Return _surfaceLeases.Any(Function(surfaceLease As DRAVOLIOCommandSurfaceBindingLease) surfaceLease.IsActiveForTarget(target, surfaceKind))
        End Function

        ''' <summary>
        ''' Releases every active lease for this target and kind, working on a copy of the list.
        ''' Released leases are not removed from _surfaceLeases.
        ''' </summary>
        Private Sub ReleaseOwnedBinding(target As Object, surfaceKind As DRAVOLIOCommandBindingSurfaceKind)
            If target Is Nothing Then Return
            For Each surfaceLease As DRAVOLIOCommandSurfaceBindingLease In _surfaceLeases.ToArray()
                If surfaceLease.IsActiveForTarget(target, surfaceKind) Then
                    surfaceLease.Release()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Uses the preferred name when it is non-blank and otherwise the fallback, both trimmed.
        ''' For example, ("", " btnSave ") gives "btnSave", and (Nothing, Nothing) gives an empty
        ''' string.
        ''' </summary>
        Private Shared Function ResolveSourceName(preferred As String, fallback As String) As String
            If Not String.IsNullOrWhiteSpace(preferred) Then Return preferred.Trim()
            Return If(fallback, String.Empty).Trim()
        End Function
    End Class

End Namespace
