' Lets callers add, remove, place, focus and lay out the controls hosted on one window's controls
' layer. Most public members run their work on the owning UI thread through the root host, or
' inline on the constructing thread before the form's handle exists. Two ownership sets share
' state with the retained layout sessions. Controls that Add* factory gateways host outside a
' build are tracked so ClearAndDisposeCreatedControls can dispose them. Controls owned by a
' retained layout are tracked so a later layout, or any direct Remove, Clear or Place, can dispose
' them, and each successful Layout* call clears the older sessions before storing its own. Refresh
' failures reported through the Friend Record* members become the Last* properties and raise
' LayoutRefreshFailed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.TextInput

Namespace Application
    ''' <summary>
    ''' Can be created only through the Friend constructor, so every instance is bound for its whole
    ''' life to one root host, one shell and the controls layer the root host exposed at
    ''' construction time.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowControls
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _shell As DRAVOLIOApplicationWindowShell
        Private ReadOnly _layer As ControlsLayer
        ''' <summary>
        ''' Managed thread id taken in the constructor; CanExecuteControlsInlineBeforeActiveHost
        ''' allows the inline startup fallback only on this thread.
        ''' </summary>
        Private ReadOnly _ownerThreadId As Integer
        ''' <summary>
        ''' Retained layout sessions. Each successful Layout* call disposes all three before storing
        ''' its own, so after such a call at most one is set. ClearRetainedLayoutSessionsInternal
        ''' disposes whichever are present.
        ''' </summary>
        Private _layoutPageSession As DRAVOLIOApplicationControlsLayoutSession
        Private _layoutRegionsSession As DRAVOLIOApplicationControlsRegionLayoutSession
        Private _layoutApplicationSurfaceSession As DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession
        ''' <summary>
        ''' Controls owned by the retained layout: admitted during a build admission or added by
        ''' ReconcileLayoutHostedControlsInternal. A later layout that no longer lists them, or a
        ''' direct mutation that releases the retained layout, disposes them. A direct Add outside a
        ''' build takes a control out of this set and hands it to the caller.
        ''' </summary>
        Private ReadOnly _layoutHostedControls As New HashSet(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Controls that an Add* factory gateway newly hosted outside a build admission. Only
        ''' ClearAndDisposeCreatedControls disposes them. Remove and Clear just drop entries whose
        ''' control has left the layer, so the caller becomes responsible for disposing those
        ''' controls.
        ''' </summary>
        Private ReadOnly _factoryCreatedControls As New HashSet(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Nesting depth of build admissions. While it is above zero, AddCore passes newly added
        ''' controls to the layout ownership check instead of handing them to the caller.
        ''' </summary>
        Private _retainedLayoutBuildAdmissionDepth As Integer
        ''' <summary>
        ''' The failure record below is written only by ClearLayoutRefreshFailureInternal and
        ''' RecordLayoutRefreshFailureInternal. The strings start empty, and both writers replace
        ''' Nothing with empty, so the public getters never return Nothing.
        ''' </summary>
        Private _hasLastLayoutRefreshFailure As Boolean
        Private _lastLayoutRefreshFailureScope As String = String.Empty
        Private _lastLayoutRefreshFailureReason As String = String.Empty
        Private _lastLayoutRefreshFailureStage As String = String.Empty
        Private _lastLayoutRefreshFailureCode As String = String.Empty
        Private _lastLayoutRefreshFailureMessage As String = String.Empty
        Private _lastLayoutRefreshFailureDetail As String = String.Empty
        Private _lastLayoutRefreshFailureExceptionType As String = String.Empty
        ''' <summary>
        ''' DateTime.MinValue marks "no failure recorded"; a recorded failure stores DateTime.UtcNow
        ''' at the moment of recording.
        ''' </summary>
        Private _lastLayoutRefreshFailureUtc As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Raised synchronously by RecordLayoutRefreshFailureInternal only after every failure
        ''' field is written, so handlers can read a complete record from the Last* properties. It
        ''' is not raised when the record is cleared.
        ''' </summary>
        Public Event LayoutRefreshFailed As EventHandler

        ''' <summary>
        ''' Runs action on the owning UI thread through the root host. The closure sets invoked, so
        ''' the caller can tell whether the action really ran. If the host returns False, or returns
        ''' True without running it, the inline startup path is tried. Exceptions from the action
        ''' are captured, not thrown inside the host callback, and are then rethrown here wrapped in
        ''' InvalidOperationException with the captured exception as InnerException. If nothing ran
        ''' at all, a missing-host InvalidOperationException is thrown instead.
        ''' </summary>
        Private Sub ExecuteControlsUiThread(operationName As String, action As Action)
            ' The name only labels the marshalled call and the exception texts, so a blank one is
            ' replaced rather than rejected.
            If String.IsNullOrWhiteSpace(operationName) Then
                operationName = "Operation"
            End If
            If action Is Nothing Then
                Throw New ArgumentNullException(NameOf(action))
            End If
            ' Checked before any marshalling, so a disposed host fails at once with the host's own
            ' exception instead of reaching the missing-host message below.
            ThrowIfDisposed()

            ' Both locals are captured by the lambda and read right after InvokeOnUiThreadCore
            ' returns. That is how the run flag and any fault are carried back out of the host
            ' callback.
            Dim invoked As Boolean = False
            Dim operationFault As Exception = Nothing
            ' The operation name is appended to a fixed prefix to label the call; for example
            ' "Remove" becomes DRAVOLIOApplicationWindow.Controls.Remove.
            If Not RootHost.InvokeOnUiThreadCore(
                Sub()
                    invoked = True
                    operationFault = InvokeControlsUiAction(action)
                End Sub,
                "DRAVOLIOApplicationWindow.Controls." & operationName) OrElse Not invoked Then
                ' Covers field initializers and other startup code that runs on the constructing
                ' thread before the WinForms handle exists. Anywhere else the gate refuses,
                ' invoked stays False, and the missing-host exception below is thrown.
                If CanExecuteControlsInlineBeforeActiveHost() Then
                    invoked = True
                    operationFault = InvokeControlsUiAction(action)
                End If
            End If

            ' The fault check comes first because an action that threw had already set invoked. A
            ' misuse or runtime fault is therefore reported as itself, not as a missing host.
            If operationFault IsNot Nothing Then
                Throw New InvalidOperationException(
                    "DRAVOLIOApplicationWindow.Controls." & operationName &
                    " failed on the owning UI thread. See InnerException for the original misuse or runtime fault.",
                    operationFault)
            End If

            ' Reached only when neither the host nor the inline gate ran the action. Disposal is
            ' checked again first, so a host disposed during the attempt reports disposal instead
            ' of the missing-host message.
            If Not invoked Then
                ThrowIfDisposed()
                Throw New InvalidOperationException(
                    "DRAVOLIOApplicationWindow.Controls." & operationName &
                    " requires an active UI-thread host before controls can be accessed or mutated.")
            End If
        End Sub

        ''' <summary>
        ''' Turns a thrown exception into a return value so it can leave the host callback and be
        ''' rethrown on the calling side with the operation name attached. Nothing means the action
        ''' completed.
        ''' </summary>
        Private Shared Function InvokeControlsUiAction(action As Action) As Exception
            Try
                action.Invoke()
                Return Nothing
            Catch ex As Exception
                Return ex
            End Try
        End Function

        ''' <summary>
        ''' Allows inline execution only when all of these hold: the caller is on the constructing
        ''' thread, the owner form exists and is not disposed, and its handle has not been created
        ''' yet. Once the handle exists, a failed host invocation becomes an error rather than
        ''' quietly running inline.
        ''' </summary>
        Private Function CanExecuteControlsInlineBeforeActiveHost() As Boolean
            ' Startup field initializers can use AddXxx(...) before the WinForms handle exists.
            ' This is not a manual Application lifecycle path and must not be treated as one.
            If Environment.CurrentManagedThreadId <> _ownerThreadId Then
                Return False
            End If

            ' Any exception while reading the form is logged as diagnostic-only and treated as
            ' "not allowed", so the caller falls through to the missing-host exception instead of
            ' seeing this secondary failure.
            Try
                Dim form As System.Windows.Forms.Form = _rootHost.OwnerForm
                If form Is Nothing OrElse form.IsDisposed Then
                    Return False
                End If

                ' True only while the handle is still missing; after it is created the host path
                ' is the only route.
                Return Not form.IsHandleCreated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOApplicationWindow.Controls.InlineUiThreadGate",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "CanExecuteControlsInlineBeforeActiveHost",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowControls.vb",
                    104)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Generic form: wraps func in an Action that stores its return value in a captured local,
        ''' then returns that local. The non-generic overload throws whenever the action faulted or
        ''' never ran, so the default TResult is never silently returned.
        ''' </summary>
        Private Function ExecuteControlsUiThread(Of TResult)(operationName As String, func As Func(Of TResult)) As TResult
            ' Checked here because the wrapping Action handed on is never Nothing, so the inner
            ' overload's null check cannot catch a missing func.
            If func Is Nothing Then
                Throw New ArgumentNullException(NameOf(func))
            End If

            Dim result As TResult = Nothing
            ExecuteControlsUiThread(
                operationName,
                Sub()
                    result = func()
                End Sub)
            Return result
        End Function

        ''' <summary>
        ''' Disposal state lives on the root host; this object keeps no disposal flag of its own.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            _rootHost.ThrowIfDisposedCore()
        End Sub

        ''' <summary>
        ''' Guarded accessors. Each read of RootHost or Layer checks host disposal again, so a
        ''' lambda that runs later on the UI thread still fails if the host was disposed in the
        ''' meantime. Code that reads _rootHost or _layer directly skips this check.
        ''' </summary>
        Private ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _rootHost
            End Get
        End Property

        Private ReadOnly Property Layer As ControlsLayer
            Get
                _rootHost.ThrowIfDisposedCore()
                Return _layer
            End Get
        End Property

        ''' <summary>
        ''' Must run on the thread that should later qualify for the inline startup path, because
        ''' that thread's id is captured here.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, shell As DRAVOLIOApplicationWindowShell)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If
            If shell Is Nothing Then
                Throw New ArgumentNullException(NameOf(shell))
            End If

            _rootHost = rootHost
            _shell = shell
            ' The layer is read once and cached for the object's lifetime. It is checked after the
            ' fields are assigned, and a missing layer is reported with ControlsLayerCore as the
            ' parameter name.
            _layer = rootHost.ControlsLayerCore
            _ownerThreadId = Environment.CurrentManagedThreadId
            If _layer Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost.ControlsLayerCore))
            End If
        End Sub

        ''' <summary>
        ''' Even this read goes through the UI-thread gate, so it follows the same host-or-inline
        ''' rules as the mutators and throws in the same situations.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return ExecuteControlsUiThread(Of Integer)(
                    "Count",
                    Function()
                        Return Layer.Count
                    End Function)
            End Get
        End Property

        ''' <summary>
        ''' Detaches a control without disposing it. The retained layout is released first, which
        ''' disposes every layout-owned control. Factory ownership is dropped only if the control
        ''' has really left the layer, and the Finally keeps that bookkeeping right even when
        ''' Layer.Remove throws. A Nothing control does nothing at all, not even the layout release.
        ''' </summary>
        Public Sub Remove(control As DRAVOLIOControlBase)
            ExecuteControlsUiThread(
                "Remove",
                Sub()
                    If control IsNot Nothing Then
                        ' Because the release comes first, any direct Remove, even of a control
                        ' unrelated to the layout, tears down the retained session and disposes
                        ' its owned controls.
                        ReleaseRetainedLayoutForDirectMutationInternal()
                        ' Read before removal because membership at that moment decides whether
                        ' the set may need cleanup afterwards.
                        Dim wasFactoryCreated As Boolean = _factoryCreatedControls.Contains(control)
                        Try
                            Layer.Remove(control)
                        Finally
                            ' The layer is checked again instead of assuming Remove succeeded. If
                            ' the control is still hosted, its entry stays, so a later
                            ' ClearAndDisposeCreatedControls still disposes it.
                            If wasFactoryCreated AndAlso Not ContainsCore(control) Then
                                _factoryCreatedControls.Remove(control)
                            End If
                        End Try
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Detaches every control without disposing any. Only factory controls that were hosted
        ''' before the clear are candidates for ownership release, and only those actually gone
        ''' afterwards lose their entry. If Layer.Clear throws part-way, controls still on the layer
        ''' stay tracked.
        ''' </summary>
        Public Sub Clear()
            ExecuteControlsUiThread(
                "Clear",
                Sub()
                    ReleaseRetainedLayoutForDirectMutationInternal()
                    ' Taken before Clear because afterwards the layer can no longer say which
                    ' tracked controls it hosted. Tracked entries that were already off the layer
                    ' are left out of the snapshot and stay in the set.
                    Dim factoryCreated As DRAVOLIOControlBase() = GetFactoryCreatedHostedSnapshotInternal()
                    Try
                        Layer.Clear()
                    Finally
                        ReleaseFactoryCreatedOwnershipForDetachedControlsInternal(factoryCreated)
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' Disposes the control only if it is currently hosted, but always forgets its factory
        ''' ownership. A control that was never hosted, or was already removed, is therefore not
        ''' disposed here and simply stops being tracked.
        ''' </summary>
        Public Sub RemoveAndDispose(control As DRAVOLIOControlBase)
            ExecuteControlsUiThread(
                "RemoveAndDispose",
                Sub()
                    If control IsNot Nothing Then
                        ReleaseRetainedLayoutForDirectMutationInternal()
                        Try
                            If ContainsCore(control) Then
                                Layer.RemoveAndDispose(control)
                            End If
                        Finally
                            _factoryCreatedControls.Remove(control)
                        End Try
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Disposes every tracked factory control still on the layer within one update batch. Each
        ''' control gets its own Try, so one failing disposal does not stop the rest. Failures are
        ''' collected and thrown together as one AggregateException after the batch closes. Entries
        ''' leave the set whether or not disposal worked, and controls added through Add or
        ''' AddControl are never touched.
        ''' </summary>
        Public Sub ClearAndDisposeCreatedControls()
            ExecuteControlsUiThread(
                "ClearAndDisposeCreatedControls",
                Sub()
                    ReleaseRetainedLayoutForDirectMutationInternal()
                    ' Copied to an array because the loop removes entries from the same set;
                    ' enumerating the HashSet while changing it would throw.
                    Dim created As DRAVOLIOControlBase() = _factoryCreatedControls.ToArray()
                    ' With nothing tracked, the update batch and the loop are skipped, although
                    ' the retained layout has already been released above.
                    If created.Length <> 0 Then
                        Dim faults As New List(Of Exception)()
                        ' Begin and EndUpdateInternal bracket all removals so the layer handles
                        ' them as one batch. The Finally makes sure the batch is closed even if
                        ' something escapes the per-control handling.
                        Layer.BeginUpdateInternal()
                        Try
                            For Each control As DRAVOLIOControlBase In created
                                If control IsNot Nothing Then
                                    Try
                                        ' Tracked controls the caller already detached are not
                                        ' disposed here; their entries are still dropped in the
                                        ' Finally.
                                        If ContainsCore(control) Then
                                            Layer.RemoveAndDispose(control)
                                        End If
                                    Catch ex As Exception
                                        faults.Add(ex)
                                    Finally
                                        _factoryCreatedControls.Remove(control)
                                    End Try
                                End If
                            Next
                        Finally
                            Layer.EndUpdateInternal()
                        End Try
                        ' Thrown only after EndUpdateInternal. For example, with three tracked
                        ' controls and one failing disposal, the two others are still disposed and
                        ' the AggregateException holds one inner exception.
                        If faults.Count > 0 Then
                            Throw New AggregateException(
                                "One or more factory-created controls failed during ClearAndDisposeCreatedControls after disposal was attempted for every tracked control.",
                                faults)
                        End If
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Returns the tracked factory controls that are currently on the layer. An empty set
        ''' returns the shared empty array without reading the layer. Otherwise each ContainsCore
        ''' call scans a fresh layer snapshot.
        ''' </summary>
        Private Function GetFactoryCreatedHostedSnapshotInternal() As DRAVOLIOControlBase()
            If _factoryCreatedControls.Count = 0 Then
                Return Array.Empty(Of DRAVOLIOControlBase)()
            End If

            Dim hosted As New List(Of DRAVOLIOControlBase)()
            For Each control As DRAVOLIOControlBase In _factoryCreatedControls
                If control IsNot Nothing AndAlso ContainsCore(control) Then
                    hosted.Add(control)
                End If
            Next
            Return hosted.ToArray()
        End Function

        ''' <summary>
        ''' Drops ownership only for controls no longer on the layer. A control still hosted, for
        ''' example because the clear failed before reaching it, keeps its entry. A Nothing list or
        ''' Nothing entries are ignored.
        ''' </summary>
        Private Sub ReleaseFactoryCreatedOwnershipForDetachedControlsInternal(controls As IEnumerable(Of DRAVOLIOControlBase))
            If controls IsNot Nothing Then
                For Each control As DRAVOLIOControlBase In controls
                    If control IsNot Nothing AndAlso Not ContainsCore(control) Then
                        _factoryCreatedControls.Remove(control)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Does not release the retained layout. A reordering therefore lasts until the next
        ''' reconcile, which moves the layout's controls back to the end of the layer if they no
        ''' longer end it in order.
        ''' </summary>
        Public Sub BringToFront(control As DRAVOLIOControlBase)
            ExecuteControlsUiThread(
                "BringToFront",
                Sub()
                    If control IsNot Nothing Then
                        Layer.BringToFront(control)
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Runs updateAction inside one layer update batch on the UI thread. updateAction receives
        ''' this object, so Add, Remove and similar calls it makes pass through
        ''' ExecuteControlsUiThread again while the outer call is still running. The Finally closes
        ''' the batch even when updateAction throws; that exception then reaches the caller wrapped
        ''' by the outer gate.
        ''' </summary>
        Public Sub PerformUpdate(updateAction As Action(Of DRAVOLIOApplicationWindowControls))
            If updateAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(updateAction))
            End If
            ExecuteControlsUiThread(
                "PerformUpdate",
                Sub()
                    Layer.BeginUpdateInternal()
                    Try
                        updateAction(Me)
                    Finally
                        Layer.EndUpdateInternal()
                    End Try
                End Sub)
        End Sub

        ''' <summary>
        ''' The three overloads differ only in the size profile passed to the session: Nothing, a
        ''' profile derived from a density, or a normalized explicit profile. The Boolean result
        ''' reports whether the new layout was applied and kept.
        ''' </summary>
        Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As Boolean
            Return LayoutPageInternal(buildAction, Nothing)
        End Function

        Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder), density As DRAVOLIOControlDensity) As Boolean
            Return LayoutPageInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
        End Function

        Public Function LayoutPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder), sizeProfile As DRAVOLIOSizeProfile) As Boolean
            Return LayoutPageInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
        End Function

        ''' <summary>
        ''' Builds a page layout session and applies it at once. A session that throws is disposed
        ''' and the exception propagates, wrapped by the gate. A session that reports "not applied"
        ''' is disposed and False is returned, leaving the earlier retained session and its owned
        ''' controls in place. Only on success are the earlier sessions disposed and the new one
        ''' stored.
        ''' </summary>
        Private Function LayoutPageInternal(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder), fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If
            Return ExecuteControlsUiThread(Of Boolean)(
                "LayoutPage",
                Function()
                    ' The session receives the root host, this object, the build callback and the
                    ' fixed size profile; for the plain overload that profile is Nothing.
                    Dim session As New DRAVOLIOApplicationControlsLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
                    Dim applied As Boolean = False
                    Try
                        applied = session.ApplyNow()
                    Catch ex As Exception
                        session.Dispose()
                        Throw
                    End Try
                    ' A False apply keeps whatever was retained before, so a failed relayout
                    ' leaves the previous layout's session intact.
                    If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
                        session.Dispose()
                        Return False
                    End If
                    ' Earlier sessions are disposed only after the new one has applied, so a
                    ' failed replacement never drops the layout that was retained before.
                    ClearRetainedLayoutSessionsInternal()
                    _layoutPageSession = session
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Same three-overload pattern as LayoutPage but visible only inside the assembly. The
        ''' EditorBrowsable attribute affects only how editors list these members.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder)) As Boolean
            Return LayoutRegionsInternal(buildAction, Nothing)
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder), density As DRAVOLIOControlDensity) As Boolean
            Return LayoutRegionsInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function LayoutRegions(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder), sizeProfile As DRAVOLIOSizeProfile) As Boolean
            Return LayoutRegionsInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
        End Function

        ''' <summary>
        ''' Follows LayoutPageInternal step by step with a region builder. Only the stored field
        ''' differs, and clearing all three fields first keeps a single kind of retained session
        ''' alive.
        ''' </summary>
        Private Function LayoutRegionsInternal(buildAction As Action(Of DRAVOLIOApplicationLayoutRegionsBuilder), fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If
            Return ExecuteControlsUiThread(Of Boolean)(
                "LayoutRegions",
                Function()
                    Dim session As New DRAVOLIOApplicationControlsRegionLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
                    Dim applied As Boolean = False
                    Try
                        applied = session.ApplyNow()
                    Catch ex As Exception
                        session.Dispose()
                        Throw
                    End Try
                    If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
                        session.Dispose()
                        Return False
                    End If
                    ClearRetainedLayoutSessionsInternal()
                    _layoutRegionsSession = session
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' The failure getters check disposal but are not marshalled, so they read the fields
        ''' directly on whatever thread calls them.
        ''' </summary>
        Public ReadOnly Property HasLastLayoutRefreshFailure As Boolean
            Get
                ThrowIfDisposed()
                Return _hasLastLayoutRefreshFailure
            End Get
        End Property

        ''' <summary>
        ''' After a clear this still holds the scope passed to ClearLayoutRefreshFailureInternal. It
        ''' therefore names the scope of the last success or failure, not only of failures.
        ''' </summary>
        Public ReadOnly Property LastLayoutRefreshFailureScope As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureScope
            End Get
        End Property

        Public ReadOnly Property LastLayoutRefreshFailureReason As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureReason
            End Get
        End Property

        Public ReadOnly Property LastLayoutRefreshFailureStage As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureStage
            End Get
        End Property

        ''' <summary>
        ''' Holds the code of the first error diagnostic, the generic
        ''' ApplicationRefreshDiagnosticFailure code, or the fixed ApplicationRefreshException code,
        ''' depending on which Record method wrote it.
        ''' </summary>
        Public ReadOnly Property LastLayoutRefreshFailureCode As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureCode
            End Get
        End Property

        Public ReadOnly Property LastLayoutRefreshFailureMessage As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureMessage
            End Get
        End Property

        Public ReadOnly Property LastLayoutRefreshFailureDetail As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureDetail
            End Get
        End Property

        ''' <summary>
        ''' Empty for diagnostic failures, and for exception failures recorded with a Nothing
        ''' exception; otherwise the full type name.
        ''' </summary>
        Public ReadOnly Property LastLayoutRefreshFailureExceptionType As String
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureExceptionType
            End Get
        End Property

        ''' <summary>
        ''' DateTime.MinValue while no failure is recorded; otherwise the UTC time of recording.
        ''' </summary>
        Public ReadOnly Property LastLayoutRefreshFailureUtc As DateTime
            Get
                ThrowIfDisposed()
                Return _lastLayoutRefreshFailureUtc
            End Get
        End Property

        ''' <summary>
        ''' Resets the record after a successful refresh. The flag is cleared and every field except
        ''' the scope goes back to empty or MinValue. No event is raised.
        ''' </summary>
        Friend Sub ClearLayoutRefreshFailureInternal(scope As String)
            _hasLastLayoutRefreshFailure = False
            _lastLayoutRefreshFailureScope = If(scope, String.Empty)
            _lastLayoutRefreshFailureReason = String.Empty
            _lastLayoutRefreshFailureStage = String.Empty
            _lastLayoutRefreshFailureCode = String.Empty
            _lastLayoutRefreshFailureMessage = String.Empty
            _lastLayoutRefreshFailureDetail = String.Empty
            _lastLayoutRefreshFailureExceptionType = String.Empty
            _lastLayoutRefreshFailureUtc = DateTime.MinValue
        End Sub

        ''' <summary>
        ''' Takes code, message and detail from the first Error-severity diagnostic in the bag's
        ''' order and ignores warnings. With no bag, or no error entry, the generic code and message
        ''' are recorded with an empty detail. The exception type is always empty on this path.
        ''' </summary>
        Friend Sub RecordLayoutRefreshDiagnosticsFailureInternal(scope As String, refreshReason As String, stage As String, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag)
            Dim code As String = "DRAVOLIOLayout.ApplicationRefreshDiagnosticFailure"
            Dim message As String = "The retained Application layout refresh failed with diagnostics."
            Dim detail As String = String.Empty
            If diagnostics IsNot Nothing Then
                For Each diagnostic As DRAVOLIOSizeLayoutDiagnostic In diagnostics.Items
                    ' For example, a bag holding a warning followed by two errors records only the
                    ' first of the two errors.
                    If diagnostic IsNot Nothing AndAlso diagnostic.Severity = DRAVOLIOSizeLayoutDiagnosticSeverity.Error Then
                        code = diagnostic.Code
                        message = diagnostic.Message
                        detail = diagnostic.Detail
                        Exit For
                    End If
                Next
            End If
            RecordLayoutRefreshFailureInternal(scope, refreshReason, stage, code, message, detail, String.Empty)
        End Sub

        ''' <summary>
        ''' Records an exception failure under the fixed exception code. The message is the
        ''' exception's own, and the detail repeats the full type name in the form
        ''' ExceptionType=&lt;name&gt;. A Nothing exception keeps the generic message, with empty
        ''' type and detail.
        ''' </summary>
        Friend Sub RecordLayoutRefreshExceptionFailureInternal(scope As String, refreshReason As String, stage As String, exception As Exception)
            Dim exceptionType As String = String.Empty
            Dim message As String = "The retained Application layout refresh failed with an exception."
            Dim detail As String = String.Empty
            If exception IsNot Nothing Then
                exceptionType = exception.GetType().FullName
                message = exception.Message
                detail = "ExceptionType=" & exceptionType
            End If
            RecordLayoutRefreshFailureInternal(scope, refreshReason, stage, "DRAVOLIOLayout.ApplicationRefreshException", message, detail, exceptionType)
        End Sub

        ''' <summary>
        ''' The only writer of the failure record. Any Nothing input becomes empty, and the time is
        ''' taken in UTC at recording. The event is raised last, so handlers see the complete
        ''' record.
        ''' </summary>
        Private Sub RecordLayoutRefreshFailureInternal(scope As String, refreshReason As String, stage As String, code As String, message As String, detail As String, exceptionType As String)
            _hasLastLayoutRefreshFailure = True
            _lastLayoutRefreshFailureScope = If(scope, String.Empty)
            _lastLayoutRefreshFailureReason = If(refreshReason, String.Empty)
            _lastLayoutRefreshFailureStage = If(stage, String.Empty)
            _lastLayoutRefreshFailureCode = If(code, String.Empty)
            _lastLayoutRefreshFailureMessage = If(message, String.Empty)
            _lastLayoutRefreshFailureDetail = If(detail, String.Empty)
            _lastLayoutRefreshFailureExceptionType = If(exceptionType, String.Empty)
            _lastLayoutRefreshFailureUtc = DateTime.UtcNow
            ' Handler exceptions are logged as diagnostic-only, so a failing subscriber cannot
            ' turn a recorded refresh failure into a new exception on the refresh path. Standard
            ' delegate invocation still stops at the throwing handler, so later subscribers are
            ' not called.
            Try
                RaiseEvent LayoutRefreshFailed(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOApplicationWindow.Controls.LayoutRefreshFailed",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RecordLayoutRefreshFailureInternal",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowControls.LayoutDiagnostics.vb",
                    196)
            End Try
        End Sub

        ''' <summary>
        ''' Same overload pattern as LayoutPage: no profile, a profile from a density, or a
        ''' normalized explicit profile.
        ''' </summary>
        Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder)) As Boolean
            Return LayoutApplicationSurfaceInternal(buildAction, Nothing)
        End Function

        Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder), density As DRAVOLIOControlDensity) As Boolean
            Return LayoutApplicationSurfaceInternal(buildAction, DRAVOLIOSizeProfile.FromDensity(density))
        End Function

        Public Function LayoutApplicationSurface(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder), sizeProfile As DRAVOLIOSizeProfile) As Boolean
            Return LayoutApplicationSurfaceInternal(buildAction, DRAVOLIOSizeProfile.Normalize(sizeProfile))
        End Function

        ''' <summary>
        ''' A third copy of the session pattern, using the application surface builder. On success
        ''' it replaces any retained page or region session.
        ''' </summary>
        Private Function LayoutApplicationSurfaceInternal(buildAction As Action(Of DRAVOLIOApplicationSurfaceLayoutBuilder), fixedSizeProfile As DRAVOLIOSizeProfile) As Boolean
            If buildAction Is Nothing Then
                Throw New ArgumentNullException(NameOf(buildAction))
            End If
            Return ExecuteControlsUiThread(Of Boolean)(
                "LayoutApplicationSurface",
                Function()
                    Dim session As New DRAVOLIOApplicationControlsApplicationSurfaceLayoutSession(_rootHost, Me, buildAction, fixedSizeProfile)
                    Dim applied As Boolean = False
                    Try
                        applied = session.ApplyNow()
                    Catch ex As Exception
                        session.Dispose()
                        Throw
                    End Try
                    If ShouldRetainExistingLayoutSessionAfterFailedApply(applied) Then
                        session.Dispose()
                        Return False
                    End If
                    ClearRetainedLayoutSessionsInternal()
                    _layoutApplicationSurfaceSession = session
                    Return True
                End Function)
        End Function

        ''' <summary>
        ''' Encodes the retention rule as a Friend Shared predicate: a False apply result means keep
        ''' the existing retained session and discard the new one.
        ''' </summary>
        Friend Shared Function ShouldRetainExistingLayoutSessionAfterFailedApply(applied As Boolean) As Boolean
            Return Not applied
        End Function

        ''' <summary>
        ''' Disposes and clears whichever retained sessions exist, in the order page, regions,
        ''' surface. Each field is set to Nothing only after its Dispose returns, so a Dispose that
        ''' throws leaves that field and the later ones still set.
        ''' </summary>
        Friend Sub ClearRetainedLayoutSessionsInternal()
            If _layoutPageSession IsNot Nothing Then
                _layoutPageSession.Dispose()
                _layoutPageSession = Nothing
            End If
            If _layoutRegionsSession IsNot Nothing Then
                _layoutRegionsSession.Dispose()
                _layoutRegionsSession = Nothing
            End If
            If _layoutApplicationSurfaceSession IsNot Nothing Then
                _layoutApplicationSurfaceSession.Dispose()
                _layoutApplicationSurfaceSession = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Returns True when retained state was released. With no session and no layout-owned
        ''' control it returns False without touching the layer. Otherwise it disposes the sessions,
        ''' then every layout-owned control. Remove, Clear, RemoveAndDispose,
        ''' ClearAndDisposeCreatedControls and Place all call it before they mutate.
        ''' </summary>
        Friend Function ReleaseRetainedLayoutForDirectMutationInternal() As Boolean
            Dim hasRetainedLayoutState As Boolean = _layoutPageSession IsNot Nothing OrElse
                _layoutRegionsSession IsNot Nothing OrElse
                _layoutApplicationSurfaceSession IsNot Nothing OrElse
                _layoutHostedControls.Count > 0
            ' Both helper predicates pass their input through. With retained state present the
            ' result is therefore always True, even when releasing owned controls changed nothing
            ' on the layer.
            If Not ShouldReleaseRetainedLayoutForDirectMutation(hasRetainedLayoutState) Then
                Return False
            End If

            ClearRetainedLayoutSessionsInternal()
            Dim hostedControlsChanged As Boolean = ReleaseLayoutHostedControlsInternal()
            Return ShouldReportRetainedLayoutStateReleased(hasRetainedLayoutState, hostedControlsChanged)
        End Function

        Friend Shared Function ShouldReleaseRetainedLayoutForDirectMutation(hasRetainedLayoutState As Boolean) As Boolean
            Return hasRetainedLayoutState
        End Function

        ''' <summary>
        ''' For example: (True, False) gives True, (False, True) gives True, (False, False) gives
        ''' False. The caller above only reaches this with hadRetainedLayoutState True.
        ''' </summary>
        Friend Shared Function ShouldReportRetainedLayoutStateReleased(hadRetainedLayoutState As Boolean, hostedControlsChanged As Boolean) As Boolean
            If Not hadRetainedLayoutState Then
                Return hostedControlsChanged
            End If
            Return True
        End Function

        ''' <summary>
        ''' Opens a build admission. Calls can nest, so controls keep going through the admission
        ''' check until every Begin has been matched by an End.
        ''' </summary>
        Friend Sub BeginRetainedLayoutBuildAdmissionInternal()
            _retainedLayoutBuildAdmissionDepth += 1
        End Sub

        ''' <summary>
        ''' Clamped decrement: an End without a matching Begin resets the depth to zero instead of
        ''' making it negative.
        ''' </summary>
        Friend Sub EndRetainedLayoutBuildAdmissionInternal()
            If _retainedLayoutBuildAdmissionDepth <= 0 Then
                _retainedLayoutBuildAdmissionDepth = 0
                Return
            End If
            _retainedLayoutBuildAdmissionDepth -= 1
        End Sub

        Friend Function IsRetainedLayoutBuildAdmissionActiveInternal() As Boolean
            Return _retainedLayoutBuildAdmissionDepth > 0
        End Function

        ''' <summary>
        ''' Marks a control as layout-owned when it was added during a build admission. Returns
        ''' False for Nothing, outside an admission, or when the control was already on the layer
        ''' without being layout-owned, so caller-added controls stay caller-owned even if a build
        ''' adds them again. Otherwise HashSet.Add returns True for a newly owned control and False
        ''' for one already owned.
        ''' </summary>
        Friend Function AdmitRetainedLayoutBuildControlInternal(control As DRAVOLIOControlBase, wasAlreadyHosted As Boolean) As Boolean
            If control Is Nothing Then
                Return False
            End If
            If Not IsRetainedLayoutBuildAdmissionActiveInternal() Then
                Return False
            End If
            ' For example, a button the caller added directly and the builder adds again:
            ' wasAlreadyHosted is True and the button is not in the set, so it stays caller-owned.
            If wasAlreadyHosted AndAlso Not _layoutHostedControls.Contains(control) Then
                Return False
            End If
            Return _layoutHostedControls.Add(control)
        End Function

        ''' <summary>
        ''' Makes the layout-owned controls match the given list. Owned controls not in the list are
        ''' removed and disposed. Listed controls not on the layer are added and become
        ''' layout-owned. The listed controls are then moved to the end of the layer in list order,
        ''' unless they already end it that way. Returns True when a control was disposed from the
        ''' layer or newly added; reordering alone does not count.
        ''' </summary>
        Friend Function ReconcileLayoutHostedControlsInternal(controls As IEnumerable(Of DRAVOLIOControlBase)) As Boolean
            ' Nothing entries and duplicates are dropped while first-occurrence order is kept: the
            ' list keeps the order and the set gives fast membership tests. For example, [A, B, A,
            ' Nothing] becomes [A, B].
            Dim desiredControls As New List(Of DRAVOLIOControlBase)()
            Dim desiredSet As New HashSet(Of DRAVOLIOControlBase)()
            If controls IsNot Nothing Then
                For Each control As DRAVOLIOControlBase In controls
                    If control IsNot Nothing AndAlso desiredSet.Add(control) Then
                        desiredControls.Add(control)
                    End If
                Next
            End If

            Dim changed As Boolean = False
            Layer.BeginUpdateInternal()
            Try
                For Each hosted As DRAVOLIOControlBase In _layoutHostedControls.ToArray()
                    ' The first argument is always True because every entry of the set is
                    ' layout-owned, so the test reduces to "not in the desired set".
                    If ShouldRemoveStaleLayoutHostedControl(True, desiredSet.Contains(hosted)) Then
                        ' Membership is read before disposal, since afterwards the control is
                        ' gone. Only a control that was actually on the layer counts as a change.
                        ' The public Contains is used here, so this check goes through the
                        ' UI-thread gate again.
                        Dim wasHosted As Boolean = Contains(hosted)
                        DisposeLayoutHostedControlInternal(hosted)
                        If wasHosted Then
                            changed = True
                        End If
                        _layoutHostedControls.Remove(hosted)
                    End If
                Next

                ' A listed control already on the layer is not added again and is not claimed as
                ' layout-owned here, so caller-owned controls in the list stay caller-owned.
                For Each desired As DRAVOLIOControlBase In desiredControls
                    If Not Contains(desired) Then
                        Layer.Add(desired)
                        _layoutHostedControls.Add(desired)
                        changed = True
                    End If
                Next

                ' Raising controls that already end the layer in order would redraw on every apply.
                Dim snapshot As DRAVOLIOControlBase() = Layer.GetSnapshot()
                ' Compares the last N layer entries with the desired list. Layer [X, A, B] with
                ' desired [A, B] matches, so nothing moves. Layer [A, X, B] does not match, so A
                ' then B are brought to front, giving [X, A, B]. An empty list always matches.
                If Not snapshot.Skip(snapshot.Length - desiredControls.Count).SequenceEqual(desiredControls) Then
                    For Each desired As DRAVOLIOControlBase In desiredControls
                        Layer.BringToFront(desired)
                    Next
                End If
            Finally
                Layer.EndUpdateInternal()
            End Try
            Return changed
        End Function

        ''' <summary>
        ''' Disposes every layout-owned control and empties the set, inside one update batch.
        ''' Returns True if any of them was still on the layer. Owned controls already detached are
        ''' disposed as well but do not count as a change.
        ''' </summary>
        Friend Function ReleaseLayoutHostedControlsInternal() As Boolean
            Dim changed As Boolean = False
            Layer.BeginUpdateInternal()
            Try
                For Each hosted As DRAVOLIOControlBase In _layoutHostedControls.ToArray()
                    If hosted IsNot Nothing Then
                        Dim wasHosted As Boolean = Contains(hosted)
                        DisposeLayoutHostedControlInternal(hosted)
                        If wasHosted Then
                            changed = True
                        End If
                    End If
                Next
                ' The set is cleared only after the loop. If a removal throws, all entries stay in
                ' the set and the exception propagates once the batch is closed.
                _layoutHostedControls.Clear()
            Finally
                Layer.EndUpdateInternal()
            End Try
            Return changed
        End Function

        ''' <summary>
        ''' True only for a control that the layout owns and that the next layout does not list.
        ''' </summary>
        Friend Shared Function ShouldRemoveStaleLayoutHostedControl(isLayoutHosted As Boolean, isDesiredByNextLayout As Boolean) As Boolean
            Return isLayoutHosted AndAlso Not isDesiredByNextLayout
        End Function

        ''' <summary>
        ''' A hosted control is removed and disposed by the layer. A control no longer on the layer
        ''' is disposed here directly, with failures only logged, so a detached layout-owned control
        ''' is still released.
        ''' </summary>
        Private Sub DisposeLayoutHostedControlInternal(control As DRAVOLIOControlBase)
            If control IsNot Nothing Then
                If Contains(control) Then
                    Layer.RemoveAndDispose(control)
                    Return
                End If
                Try
                    control.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "DRAVOLIOApplicationWindowControls.LayoutHostedControlDispose",
                        "DisposeLayoutHostedControlInternal",
                        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Application\Facade\DRAVOLIOApplicationWindowControls.LayoutOwnership.vb",
                        221)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Called before a direct Add outside a build. A layout-owned control stops being
        ''' layout-owned, so later layout releases and reconciles no longer dispose it. Returns True
        ''' only when ownership actually changed.
        ''' </summary>
        Friend Function AdoptConsumerOwnedControlInternal(control As DRAVOLIOControlBase) As Boolean
            If control Is Nothing Then
                Return False
            End If
            ' ShouldReleaseLayoutOwnershipForDirectAdd passes its input through, so this gate is
            ' just the membership test.
            If Not ShouldReleaseLayoutOwnershipForDirectAdd(_layoutHostedControls.Contains(control)) Then
                Return False
            End If
            Return _layoutHostedControls.Remove(control)
        End Function

        Friend Shared Function ShouldReleaseLayoutOwnershipForDirectAdd(isLayoutHosted As Boolean) As Boolean
            Return isLayoutHosted
        End Function

        ''' <summary>
        ''' Applies each plan slot to its control inside one update batch, but only when the slot or
        ''' the clip differs from what the control already holds by more than 0.01 on some value.
        ''' Entries with a Nothing control or slot are skipped. Returns True if any control was
        ''' updated.
        ''' </summary>
        Private Function ApplySizeLayoutPlanCore(plan As DRAVOLIOLayoutPlan, Optional clipBounds As IDictionary(Of DRAVOLIOControlBase, SKRect) = Nothing) As Boolean
            If plan Is Nothing Then
                Return False
            End If

            Dim changed As Boolean = False
            Layer.BeginUpdateInternal()
            Try
                For Each entry As KeyValuePair(Of DRAVOLIOControlBase, DRAVOLIOLayoutSlot) In plan.Slots
                    If entry.Key IsNot Nothing AndAlso entry.Value IsNot Nothing Then
                        ' Starts as Nothing, so a control missing from clipBounds, or a Nothing
                        ' dictionary, means "no clip" rather than an empty rectangle. A control
                        ' that currently has a clip therefore counts as changed and loses it.
                        Dim clip As SKRect? = Nothing
                        If clipBounds IsNot Nothing Then
                            Dim bounds As SKRect = SKRect.Empty
                            If clipBounds.TryGetValue(entry.Key, bounds) Then
                                clip = bounds
                            End If
                        End If
                        If Not IsSamePlacement(entry.Key.LastLayoutSlotInternal, entry.Value, entry.Key.ClipBoundsLogicalInternal, clip) Then
                            changed = True
                            entry.Key.SetLayoutPlacementInternal(entry.Value, clip)
                        End If
                    End If
                Next
            Finally
                Layer.EndUpdateInternal()
            End Try
            Return changed
        End Function

        ''' <summary>
        ''' Gate for applying a plan. Errors already in the bag block it. A missing plan adds an
        ''' error and blocks it. Only a plan with an error-free bag, or no bag, reaches
        ''' ApplySizeLayoutPlanCore. False therefore means either blocked or nothing changed.
        ''' </summary>
        Friend Function TryApplySizeLayoutPlanInternal(plan As DRAVOLIOLayoutPlan, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag, Optional clipBounds As IDictionary(Of DRAVOLIOControlBase, SKRect) = Nothing) As Boolean
            If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then
                Return False
            End If
            If ShouldBlockMissingApplicationLayoutPlan(plan, diagnostics) Then
                Return False
            End If
            If diagnostics IsNot Nothing AndAlso diagnostics.HasErrors Then
                Return False
            End If
            Return ApplySizeLayoutPlanCore(plan, clipBounds)
        End Function

        ''' <summary>
        ''' Returns True whenever plan is Nothing. The missing-plan error is added only when a bag
        ''' is supplied and holds no error yet, so an earlier, more specific error stays first and
        ''' is the one RecordLayoutRefreshDiagnosticsFailureInternal would pick.
        ''' </summary>
        Friend Shared Function ShouldBlockMissingApplicationLayoutPlan(plan As DRAVOLIOLayoutPlan, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag) As Boolean
            If plan IsNot Nothing Then
                Return False
            End If
            If diagnostics IsNot Nothing AndAlso Not diagnostics.HasErrors Then
                diagnostics.AddError(
                    "DRAVOLIOLayout.ApplicationPlanMissing",
                    "DRAVOLIOLayout did not produce an Application layout plan.",
                    "Application layout recipes must fail without hosting controls or mutating geometry when no plan is available.")
            End If
            Return True
        End Function

        ''' <summary>
        ''' Region version of the same rule with a caller-chosen code and detail. A blank code falls
        ''' back to the default region code and a Nothing detail to the default text, while an
        ''' empty, non-Nothing detail is kept as empty.
        ''' </summary>
        Friend Shared Function ShouldBlockMissingApplicationRegionLayoutPlan(plan As DRAVOLIOLayoutPlan, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag, code As String, detail As String) As Boolean
            If plan IsNot Nothing Then
                Return False
            End If
            If diagnostics IsNot Nothing AndAlso Not diagnostics.HasErrors Then
                diagnostics.AddError(
                    If(String.IsNullOrWhiteSpace(code), "DRAVOLIOLayout.ApplicationRegionPlanMissing", code),
                    "DRAVOLIOLayout did not produce an Application region layout plan.",
                    If(detail, "Application region layout recipes must fail without hosting controls or replacing retained sessions when a region emits no plan."))
            End If
            Return True
        End Function

        ''' <summary>
        ''' A placement is the same only when both the slot and the clip match; otherwise the
        ''' control is updated.
        ''' </summary>
        Private Shared Function IsSamePlacement(currentSlot As DRAVOLIOLayoutSlot, newSlot As DRAVOLIOLayoutSlot, currentClip As SKRect?, newClip As SKRect?) As Boolean
            If Not IsSameSlot(currentSlot, newSlot) Then
                Return False
            End If
            Return IsSameNullableRect(currentClip, newClip)
        End Function

        ''' <summary>
        ''' Two Nothing slots are equal, one Nothing slot is not. Otherwise six rectangles and the
        ''' baseline are compared within 0.01, and the z-order hint and navigation order must match
        ''' exactly. For example, outer bounds that differ only by 0.005 on Left count as the same.
        ''' </summary>
        Private Shared Function IsSameSlot(left As DRAVOLIOLayoutSlot, right As DRAVOLIOLayoutSlot) As Boolean
            If left Is Nothing AndAlso right Is Nothing Then
                Return True
            End If
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If
            Return IsSameRect(left.OuterBounds, right.OuterBounds) AndAlso
                IsSameRect(left.VisualBounds, right.VisualBounds) AndAlso
                IsSameRect(left.ContentBounds, right.ContentBounds) AndAlso
                IsSameRect(left.HitBounds, right.HitBounds) AndAlso
                IsSameRect(left.FocusBounds, right.FocusBounds) AndAlso
                IsSameRect(left.FloatAnchorBounds, right.FloatAnchorBounds) AndAlso
                Math.Abs(left.Baseline - right.Baseline) <= 0.01F AndAlso
                left.ZOrderHint = right.ZOrderHint AndAlso
                left.NavigationOrder = right.NavigationOrder
        End Function

        ''' <summary>
        ''' Two absent clips are equal. A present clip never equals an absent one, even when the
        ''' present clip is an empty rectangle.
        ''' </summary>
        Private Shared Function IsSameNullableRect(left As SKRect?, right As SKRect?) As Boolean
            If left.HasValue <> right.HasValue Then
                Return False
            End If
            If Not left.HasValue Then
                Return True
            End If
            Return IsSameRect(left.Value, right.Value)
        End Function

        ''' <summary>
        ''' Each edge is compared within 0.01, so tiny floating-point differences in recomputed
        ''' bounds do not count as a placement change and cause no update.
        ''' </summary>
        Private Shared Function IsSameRect(left As SKRect, right As SKRect) As Boolean
            Return Math.Abs(left.Left - right.Left) <= 0.01F AndAlso
                Math.Abs(left.Top - right.Top) <= 0.01F AndAlso
                Math.Abs(left.Right - right.Right) <= 0.01F AndAlso
                Math.Abs(left.Bottom - right.Bottom) <= 0.01F
        End Function

        ''' <summary>
        ''' Builds the slot for a direct placement from the current theme context, the runtime size
        ''' profile, the host's DPI and the control's size intent. This is the same slot kind a
        ''' layout plan would supply.
        ''' </summary>
        Private Function CreateDirectPlacementSlot(control As DRAVOLIOControlBase, bounds As SKRect) As DRAVOLIOLayoutSlot
            Dim context As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(
                RootHost.ThemeHostCore.TryGetContext(),
                DRAVOLIORuntimeSizeProfileService.Current,
                RootHost.GetDpi(),
                Nothing)
            Return DRAVOLIOLayoutSlotFactory.CreateForControl(control, bounds, context, control.SizeIntent, 0)
        End Function

        ''' <summary>
        ''' Positions a control without a layout plan. The retained layout is released first,
        ''' inverted bounds are put in order, and the slot is applied only if it differs from the
        ''' current one. The control's existing clip is passed through unchanged, so the clip never
        ''' counts as a change here. This member does not go through ExecuteControlsUiThread; it
        ''' runs on the calling thread.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub Place(control As DRAVOLIOControlBase, bounds As SKRect)
            If control IsNot Nothing Then
                ReleaseRetainedLayoutForDirectMutationInternal()
                ' Each axis is ordered on its own. For example, (100, 50, 20, 80) becomes (20, 50,
                ' 100, 80): only Left and Right were swapped.
                If bounds.Left > bounds.Right OrElse bounds.Top > bounds.Bottom Then
                    bounds = New SKRect(
                        Math.Min(bounds.Left, bounds.Right),
                        Math.Min(bounds.Top, bounds.Bottom),
                        Math.Max(bounds.Left, bounds.Right),
                        Math.Max(bounds.Top, bounds.Bottom))
                End If
                Dim slot As DRAVOLIOLayoutSlot = CreateDirectPlacementSlot(control, bounds)
                If Not IsSamePlacement(control.LastLayoutSlotInternal, slot, control.ClipBoundsLogicalInternal, control.ClipBoundsLogicalInternal) Then
                    control.SetLayoutPlacementInternal(slot, control.ClipBoundsLogicalInternal)
                    ' A visual update is requested only when the placement changed, so repeated
                    ' Place calls with the same bounds cause no redraw.
                    Layer.RequestVisualUpdateInternal()
                End If
            End If
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub Place(control As DRAVOLIOControlBase, x As Single, y As Single, width As Single, height As Single)
            Place(control, New SKRect(x, y, x + Math.Max(0F, width), y + Math.Max(0F, height)))
        End Sub

        ''' <summary>
        ''' Adds a caller-owned control. A Nothing control makes AddCore throw
        ''' ArgumentNullException, which reaches the caller wrapped in the gate's
        ''' InvalidOperationException.
        ''' </summary>
        Public Sub Add(control As DRAVOLIOControlBase)
            ExecuteControlsUiThread(
                "Add",
                Sub()
                    AddCore(control)
                End Sub)
        End Sub

        ''' <summary>
        ''' DRAVOLIOMenuBar is always rejected here because it belongs to shell chrome through
        ''' AddMenuBar. During a build admission the layout decides ownership and no adoption
        ''' happens. Outside a build, a layout-owned control becomes caller-owned before it is
        ''' added. Unlike Remove, adding does not release the retained layout.
        ''' </summary>
        Private Sub AddCore(control As DRAVOLIOControlBase)
            ' The null and menu-bar checks run before any ownership change, so a rejected control
            ' leaves both ownership sets untouched.
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If
            If TypeOf control Is DRAVOLIOMenuBar Then
                Throw New InvalidOperationException("DRAVOLIOMenuBar is application chrome and cannot be added as a page/direct control. Use window.Controls.AddMenuBar(...), which attaches the standard full-width MainMenuBar below the TopBar through the shell-owned chrome slot.")
            End If
            ' Read before Layer.Add so the admission check can tell a control the build newly
            ' hosted from one the caller had already added.
            Dim wasAlreadyHosted As Boolean = ContainsCore(control)
            ' Inside a build the control is hosted and passed to the admission check, which may or
            ' may not claim it. The adoption step below is skipped.
            If IsRetainedLayoutBuildAdmissionActiveInternal() Then
                Layer.Add(control)
                AdmitRetainedLayoutBuildControlInternal(control, wasAlreadyHosted)
                Return
            End If
            ' Outside a build the control first leaves layout ownership and is then hosted, so a
            ' later layout release will not dispose it.
            AdoptConsumerOwnedControlInternal(control)
            Layer.Add(control)
        End Sub

        ''' <summary>
        ''' configure runs before the control is hosted, so configuration sees an unattached
        ''' control. Controls added this way are never tracked as factory-created, so
        ''' ClearAndDisposeCreatedControls leaves them alone.
        ''' </summary>
        Public Function AddControl(Of TControl As DRAVOLIOControlBase)(control As TControl, Optional configure As Action(Of TControl) = Nothing) As TControl
            Return ExecuteControlsUiThread(Of TControl)(
                "AddControl",
                Function()
                    If control Is Nothing Then
                        Throw New ArgumentNullException(NameOf(control))
                    End If
                    If configure IsNot Nothing Then
                        configure(control)
                    End If
                    AddCore(control)
                    Return control
                End Function)
        End Function

        ''' <summary>
        ''' Tracks factory ownership only when the add happens outside a build admission, the
        ''' control was not on the layer before, and it is on the layer afterwards. Inside a build
        ''' the layout decides ownership instead, and adding again a control the caller already
        ''' hosted does not make it factory-owned.
        ''' </summary>
        Private Function AddCreatedControlInternal(Of TControl As DRAVOLIOControlBase)(control As TControl) As TControl
            Return ExecuteControlsUiThread(Of TControl)(
                "AddCreatedControl",
                Function()
                    If control Is Nothing Then
                        Throw New ArgumentNullException(NameOf(control))
                    End If
                    Dim tracksFactoryOwnership As Boolean = Not IsRetainedLayoutBuildAdmissionActiveInternal()
                    Dim wasAlreadyHosted As Boolean = ContainsCore(control)
                    AddCore(control)
                    ' For example, AddButton outside a build with a fresh button: not in a build,
                    ' not hosted before, hosted after, so it is tracked. The same call inside a
                    ' build admission leaves tracking to the layout.
                    If tracksFactoryOwnership AndAlso Not wasAlreadyHosted AndAlso ContainsCore(control) Then
                        _factoryCreatedControls.Add(control)
                    End If
                    Return control
                End Function)
        End Function

        ''' <summary>
        ''' Shared helper for the Create* methods. configure runs at once on the calling thread
        ''' before any hosting, so Create* methods never touch the layer or the UI-thread gate
        ''' themselves.
        ''' </summary>
        Private Shared Function ConfigureControl(Of TControl As DRAVOLIOControlBase)(control As TControl, configure As Action(Of TControl)) As TControl
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If
            If configure IsNot Nothing Then
                configure(control)
            End If
            Return control
        End Function

        Friend Function CreateButton(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOButton) = Nothing) As DRAVOLIOButton
            Return ConfigureControl(DRAVOLIOButton.Create(text), configure)
        End Function

        Public Function AddButton(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOButton) = Nothing) As DRAVOLIOButton
            Return AddCreatedControlInternal(CreateButton(text, configure))
        End Function

        Friend Function CreateSplitButton(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOSplitButton) = Nothing) As DRAVOLIOSplitButton
            Return ConfigureControl(DRAVOLIOSplitButton.Create(text), configure)
        End Function

        Public Function AddSplitButton(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOSplitButton) = Nothing) As DRAVOLIOSplitButton
            Return AddCreatedControlInternal(CreateSplitButton(text, configure))
        End Function

        Friend Function CreateCheckBox(Optional text As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIOCheckBox) = Nothing) As DRAVOLIOCheckBox
            Return ConfigureControl(DRAVOLIOCheckBox.Create(text, checked), configure)
        End Function

        Public Function AddCheckBox(Optional text As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIOCheckBox) = Nothing) As DRAVOLIOCheckBox
            Return AddCreatedControlInternal(CreateCheckBox(text, checked, configure))
        End Function

        Friend Function CreateRadioButton(Optional text As String = Nothing, Optional groupName As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIORadioButton) = Nothing) As DRAVOLIORadioButton
            ' The group is set only for a non-empty name and the checked state only when True, so
            ' the control's own defaults hold otherwise. Both are applied before configure, which
            ' can still override them.
            Dim radioButton As DRAVOLIORadioButton = DRAVOLIORadioButton.Create().WithText(text)
            If Not String.IsNullOrEmpty(groupName) Then
                radioButton.WithGroup(groupName)
            End If
            If checked Then
                radioButton.CheckedState(True)
            End If
            Return ConfigureControl(radioButton, configure)
        End Function

        Public Function AddRadioButton(Optional text As String = Nothing, Optional groupName As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIORadioButton) = Nothing) As DRAVOLIORadioButton
            Return AddCreatedControlInternal(CreateRadioButton(text, groupName, checked, configure))
        End Function

        Friend Function CreateToggleSwitch(Optional text As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIOToggleSwitch) = Nothing) As DRAVOLIOToggleSwitch
            Return ConfigureControl(DRAVOLIOToggleSwitch.Create(text, checked), configure)
        End Function

        Public Function AddToggleSwitch(Optional text As String = Nothing, Optional checked As Boolean = False, Optional configure As Action(Of DRAVOLIOToggleSwitch) = Nothing) As DRAVOLIOToggleSwitch
            Return AddCreatedControlInternal(CreateToggleSwitch(text, checked, configure))
        End Function

        Friend Function CreateRating(Optional value As Double = 0, Optional maximum As Integer = 5, Optional configure As Action(Of DRAVOLIORating) = Nothing) As DRAVOLIORating
            Return ConfigureControl(DRAVOLIORating.Create(value, maximum), configure)
        End Function

        Public Function AddRating(Optional value As Double = 0, Optional maximum As Integer = 5, Optional configure As Action(Of DRAVOLIORating) = Nothing) As DRAVOLIORating
            Return AddCreatedControlInternal(CreateRating(value, maximum, configure))
        End Function

        Friend Function CreateSegmentedControl(Optional segments As IEnumerable(Of DRAVOLIOSegmentEntry) = Nothing, Optional configure As Action(Of DRAVOLIOSegmentedControl) = Nothing) As DRAVOLIOSegmentedControl
            ' Segments are applied only when supplied, before configure; with Nothing the control
            ' keeps whatever segments Create gave it.
            Dim segmentedControl As DRAVOLIOSegmentedControl = DRAVOLIOSegmentedControl.Create()
            If segments IsNot Nothing Then
                segmentedControl.WithSegments(segments)
            End If
            Return ConfigureControl(segmentedControl, configure)
        End Function

        Public Function AddSegmentedControl(Optional segments As IEnumerable(Of DRAVOLIOSegmentEntry) = Nothing, Optional configure As Action(Of DRAVOLIOSegmentedControl) = Nothing) As DRAVOLIOSegmentedControl
            Return AddCreatedControlInternal(CreateSegmentedControl(segments, configure))
        End Function

        Friend Function CreateSelectorItemList(Optional items As IEnumerable(Of DRAVOLIOSelectorItemEntry) = Nothing, Optional configure As Action(Of DRAVOLIOSelectorItemControl) = Nothing) As DRAVOLIOSelectorItemControl
            ' Same pattern as the segmented control: items are applied only when given, and
            ' configure sees the populated selector.
            Dim selector As DRAVOLIOSelectorItemControl = DRAVOLIOSelectorItemControl.Create()
            If items IsNot Nothing Then
                selector.WithItems(items)
            End If
            Return ConfigureControl(selector, configure)
        End Function

        Public Function AddSelectorItemList(Optional items As IEnumerable(Of DRAVOLIOSelectorItemEntry) = Nothing, Optional configure As Action(Of DRAVOLIOSelectorItemControl) = Nothing) As DRAVOLIOSelectorItemControl
            Return AddCreatedControlInternal(CreateSelectorItemList(items, configure))
        End Function

        Friend Function CreateComboBox(Optional items As IEnumerable(Of String) = Nothing, Optional selectedIndex As Integer = -1, Optional configure As Action(Of DRAVOLIOComboBox) = Nothing) As DRAVOLIOComboBox
            Dim comboBox As DRAVOLIOComboBox = DRAVOLIOComboBox.Create()
            If items IsNot Nothing Then
                comboBox.SetItems(items)
            End If
            ' A negative selectedIndex, including the default -1, leaves the selection as Create
            ' and SetItems left it; items are set first so a given index refers to the supplied
            ' list.
            If selectedIndex >= 0 Then
                comboBox.SelectIndex(selectedIndex)
            End If
            Return ConfigureControl(comboBox, configure)
        End Function

        Public Function AddComboBox(Optional items As IEnumerable(Of String) = Nothing, Optional selectedIndex As Integer = -1, Optional configure As Action(Of DRAVOLIOComboBox) = Nothing) As DRAVOLIOComboBox
            Return AddCreatedControlInternal(CreateComboBox(items, selectedIndex, configure))
        End Function

        Friend Function CreateDatePicker(Optional selectedDate As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIODatePicker) = Nothing) As DRAVOLIODatePicker
            Dim datePicker As DRAVOLIODatePicker = DRAVOLIODatePicker.Create()
            ' Only a supplied date is assigned, so the picker's own default remains when the
            ' argument is omitted.
            If selectedDate.HasValue Then
                datePicker.SelectedDate = selectedDate
            End If
            Return ConfigureControl(datePicker, configure)
        End Function

        Public Function AddDatePicker(Optional selectedDate As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIODatePicker) = Nothing) As DRAVOLIODatePicker
            Return AddCreatedControlInternal(CreateDatePicker(selectedDate, configure))
        End Function

        Friend Function CreateDateRangePicker(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIODateRangePicker) = Nothing) As DRAVOLIODateRangePicker
            Return ConfigureControl(DRAVOLIODateRangePicker.Create(startDate, endDate), configure)
        End Function

        Public Function AddDateRangePicker(Optional startDate As DateTime? = Nothing, Optional endDate As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIODateRangePicker) = Nothing) As DRAVOLIODateRangePicker
            Return AddCreatedControlInternal(CreateDateRangePicker(startDate, endDate, configure))
        End Function

        Friend Function CreateTimePicker(Optional selectedTime As TimeSpan? = Nothing, Optional configure As Action(Of DRAVOLIOTimePicker) = Nothing) As DRAVOLIOTimePicker
            Dim timePicker As DRAVOLIOTimePicker = DRAVOLIOTimePicker.Create()
            ' Same rule as the date picker: an omitted time leaves the picker's default selection
            ' in place.
            If selectedTime.HasValue Then
                timePicker.SelectedTime = selectedTime
            End If
            Return ConfigureControl(timePicker, configure)
        End Function

        Public Function AddTimePicker(Optional selectedTime As TimeSpan? = Nothing, Optional configure As Action(Of DRAVOLIOTimePicker) = Nothing) As DRAVOLIOTimePicker
            Return AddCreatedControlInternal(CreateTimePicker(selectedTime, configure))
        End Function

        Friend Function CreateTagInput(Optional tags As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOTagInput) = Nothing) As DRAVOLIOTagInput
            Return ConfigureControl(DRAVOLIOTagInput.Create(tags), configure)
        End Function

        Public Function AddTagInput(Optional tags As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOTagInput) = Nothing) As DRAVOLIOTagInput
            Return AddCreatedControlInternal(CreateTagInput(tags, configure))
        End Function

        Friend Function CreateSlider(Optional minimum As Double = 0, Optional maximum As Double = 100, Optional value As Double = 0, Optional configure As Action(Of DRAVOLIOSlider) = Nothing) As DRAVOLIOSlider
            Return ConfigureControl(DRAVOLIOSlider.Create(minimum, maximum, value), configure)
        End Function

        Public Function AddSlider(Optional minimum As Double = 0, Optional maximum As Double = 100, Optional value As Double = 0, Optional configure As Action(Of DRAVOLIOSlider) = Nothing) As DRAVOLIOSlider
            Return AddCreatedControlInternal(CreateSlider(minimum, maximum, value, configure))
        End Function

        Friend Function CreateTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOTextBox) = Nothing) As DRAVOLIOTextBox
            Return ConfigureControl(DRAVOLIOTextBox.Create(text), configure)
        End Function

        Public Function AddTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOTextBox) = Nothing) As DRAVOLIOTextBox
            Return AddCreatedControlInternal(CreateTextBox(text, configure))
        End Function

        Friend Function CreateMultilineTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOMultilineTextBox) = Nothing) As DRAVOLIOMultilineTextBox
            Return ConfigureControl(DRAVOLIOMultilineTextBox.Create(text), configure)
        End Function

        Public Function AddMultilineTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOMultilineTextBox) = Nothing) As DRAVOLIOMultilineTextBox
            Return AddCreatedControlInternal(CreateMultilineTextBox(text, configure))
        End Function

        Friend Function CreateSearchTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOSearchTextBox) = Nothing) As DRAVOLIOSearchTextBox
            Return ConfigureControl(DRAVOLIOSearchTextBox.Create(text), configure)
        End Function

        Public Function AddSearchTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOSearchTextBox) = Nothing) As DRAVOLIOSearchTextBox
            Return AddCreatedControlInternal(CreateSearchTextBox(text, configure))
        End Function

        Friend Function CreatePasswordTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOPasswordTextBox) = Nothing) As DRAVOLIOPasswordTextBox
            Return ConfigureControl(DRAVOLIOPasswordTextBox.Create(text), configure)
        End Function

        Public Function AddPasswordTextBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOPasswordTextBox) = Nothing) As DRAVOLIOPasswordTextBox
            Return AddCreatedControlInternal(CreatePasswordTextBox(text, configure))
        End Function

        Friend Function CreateNumericTextBox(Optional configure As Action(Of DRAVOLIONumericTextBox) = Nothing) As DRAVOLIONumericTextBox
            Return ConfigureControl(DRAVOLIONumericTextBox.Create(), configure)
        End Function

        Public Function AddNumericTextBox(Optional configure As Action(Of DRAVOLIONumericTextBox) = Nothing) As DRAVOLIONumericTextBox
            Return AddCreatedControlInternal(CreateNumericTextBox(configure))
        End Function

        Friend Function CreatePathTextBox(Optional path As String = Nothing, Optional configure As Action(Of DRAVOLIOPathTextBox) = Nothing) As DRAVOLIOPathTextBox
            Return ConfigureControl(DRAVOLIOPathTextBox.Create(path), configure)
        End Function

        Public Function AddPathTextBox(Optional path As String = Nothing, Optional configure As Action(Of DRAVOLIOPathTextBox) = Nothing) As DRAVOLIOPathTextBox
            Return AddCreatedControlInternal(CreatePathTextBox(path, configure))
        End Function

        Friend Function CreateColorPicker(Optional configure As Action(Of DRAVOLIOColorPicker) = Nothing) As DRAVOLIOColorPicker
            Return ConfigureControl(DRAVOLIOColorPicker.Create(), configure)
        End Function

        Public Function AddColorPicker(Optional configure As Action(Of DRAVOLIOColorPicker) = Nothing) As DRAVOLIOColorPicker
            Return AddCreatedControlInternal(CreateColorPicker(configure))
        End Function

        Friend Function CreatePropertyGrid(Optional source As Object = Nothing, Optional configure As Action(Of DRAVOLIOPropertyGrid) = Nothing) As DRAVOLIOPropertyGrid
            Return ConfigureControl(DRAVOLIOPropertyGrid.Create(source), configure)
        End Function

        Public Function AddPropertyGrid(Optional source As Object = Nothing, Optional configure As Action(Of DRAVOLIOPropertyGrid) = Nothing) As DRAVOLIOPropertyGrid
            Return AddCreatedControlInternal(CreatePropertyGrid(source, configure))
        End Function

        Friend Function CreateValidationMessage(Optional text As String = Nothing, Optional state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information, Optional configure As Action(Of DRAVOLIOValidationMessage) = Nothing) As DRAVOLIOValidationMessage
            Dim validationMessage As DRAVOLIOValidationMessage = DRAVOLIOValidationMessage.Create(text)
            ' State is always assigned, so the Information default replaces whatever state Create
            ' set.
            validationMessage.State = state
            Return ConfigureControl(validationMessage, configure)
        End Function

        Public Function AddValidationMessage(Optional text As String = Nothing, Optional state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Information, Optional configure As Action(Of DRAVOLIOValidationMessage) = Nothing) As DRAVOLIOValidationMessage
            Return AddCreatedControlInternal(CreateValidationMessage(text, state, configure))
        End Function

        Friend Function CreateFormValidationSummary(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOFormValidationSummary) = Nothing) As DRAVOLIOFormValidationSummary
            Return ConfigureControl(DRAVOLIOFormValidationSummary.Create(title), configure)
        End Function

        Public Function AddFormValidationSummary(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOFormValidationSummary) = Nothing) As DRAVOLIOFormValidationSummary
            Return AddCreatedControlInternal(CreateFormValidationSummary(title, configure))
        End Function

        Friend Function CreateCallout(Optional title As String = Nothing, Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOCallout) = Nothing) As DRAVOLIOCallout
            Return ConfigureControl(DRAVOLIOCallout.Create(title, text), configure)
        End Function

        Public Function AddCallout(Optional title As String = Nothing, Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOCallout) = Nothing) As DRAVOLIOCallout
            Return AddCreatedControlInternal(CreateCallout(title, text, configure))
        End Function

        ''' <summary>
        ''' Unlike the Create* helpers above, a popover is built against the root host and is
        ''' neither added to the layer nor tracked here, so the caller manages its lifetime. Title
        ''' and text pass through the callout normalizers before configure runs.
        ''' </summary>
        Public Function CreatePopover(Optional title As String = Nothing, Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOPopover) = Nothing) As DRAVOLIOPopover
            Dim popover As New DRAVOLIOPopover(_rootHost)
            popover.Title = DRAVOLIOCalloutVisualPolicy.NormalizeTitle(title)
            popover.Text = DRAVOLIOCalloutVisualPolicy.NormalizeBody(text)
            If configure IsNot Nothing Then
                configure(popover)
            End If
            Return popover
        End Function

        ''' <summary>
        ''' Built against the root host and not hosted or tracked here. Side is set before
        ''' configure, so configure can still change it.
        ''' </summary>
        Public Function CreateDrawer(Optional title As String = Nothing, Optional side As DRAVOLIODrawerSide = DRAVOLIODrawerSide.Right, Optional configure As Action(Of DRAVOLIODrawer) = Nothing) As DRAVOLIODrawer
            Dim drawer As New DRAVOLIODrawer(_rootHost, title)
            drawer.Side = side
            If configure IsNot Nothing Then
                configure(drawer)
            End If
            Return drawer
        End Function

        Friend Function CreateBadge(Optional text As String = Nothing, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral, Optional configure As Action(Of DRAVOLIOBadge) = Nothing) As DRAVOLIOBadge
            Return ConfigureControl(DRAVOLIOBadge.Create(text, tone), configure)
        End Function

        Public Function AddBadge(Optional text As String = Nothing, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Neutral, Optional configure As Action(Of DRAVOLIOBadge) = Nothing) As DRAVOLIOBadge
            Return AddCreatedControlInternal(CreateBadge(text, tone, configure))
        End Function

        Friend Function CreateStatusBanner(Optional title As String = Nothing, Optional message As String = Nothing, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info, Optional configure As Action(Of DRAVOLIOStatusBanner) = Nothing) As DRAVOLIOStatusBanner
            Return ConfigureControl(DRAVOLIOStatusBanner.Create(title, message, tone), configure)
        End Function

        Public Function AddStatusBanner(Optional title As String = Nothing, Optional message As String = Nothing, Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info, Optional configure As Action(Of DRAVOLIOStatusBanner) = Nothing) As DRAVOLIOStatusBanner
            Return AddCreatedControlInternal(CreateStatusBanner(title, message, tone, configure))
        End Function

        Friend Function CreateNotificationPanel(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIONotificationPanel) = Nothing) As DRAVOLIONotificationPanel
            Return ConfigureControl(DRAVOLIONotificationPanel.Create(title), configure)
        End Function

        Public Function AddNotificationPanel(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIONotificationPanel) = Nothing) As DRAVOLIONotificationPanel
            Return AddCreatedControlInternal(CreateNotificationPanel(title, configure))
        End Function

        Friend Function CreateEmptyState(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOEmptyState) = Nothing) As DRAVOLIOEmptyState
            Return ConfigureControl(DRAVOLIOEmptyState.Create(title, description), configure)
        End Function

        Public Function AddEmptyState(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOEmptyState) = Nothing) As DRAVOLIOEmptyState
            Return AddCreatedControlInternal(CreateEmptyState(title, description, configure))
        End Function

        Friend Function CreateLoadingSkeleton(Optional rowCount As Integer = 4, Optional configure As Action(Of DRAVOLIOLoadingSkeleton) = Nothing) As DRAVOLIOLoadingSkeleton
            Return ConfigureControl(DRAVOLIOLoadingSkeleton.Create(rowCount), configure)
        End Function

        Public Function AddLoadingSkeleton(Optional rowCount As Integer = 4, Optional configure As Action(Of DRAVOLIOLoadingSkeleton) = Nothing) As DRAVOLIOLoadingSkeleton
            Return AddCreatedControlInternal(CreateLoadingSkeleton(rowCount, configure))
        End Function

        Friend Function CreateAvatar(Optional displayName As String = Nothing, Optional initials As String = Nothing, Optional configure As Action(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatar
            Return ConfigureControl(DRAVOLIOAvatar.Create(displayName, initials), configure)
        End Function

        Public Function AddAvatar(Optional displayName As String = Nothing, Optional initials As String = Nothing, Optional configure As Action(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatar
            Return AddCreatedControlInternal(CreateAvatar(displayName, initials, configure))
        End Function

        Friend Function CreateAvatarGroup(Optional avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing, Optional configure As Action(Of DRAVOLIOAvatarGroup) = Nothing) As DRAVOLIOAvatarGroup
            Return ConfigureControl(DRAVOLIOAvatarGroup.Create(avatars), configure)
        End Function

        Public Function AddAvatarGroup(Optional avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing, Optional configure As Action(Of DRAVOLIOAvatarGroup) = Nothing) As DRAVOLIOAvatarGroup
            Return AddCreatedControlInternal(CreateAvatarGroup(avatars, configure))
        End Function

        Friend Function CreateMetricCard(Optional title As String = Nothing, Optional valueText As String = Nothing, Optional configure As Action(Of DRAVOLIOMetricCard) = Nothing) As DRAVOLIOMetricCard
            Return ConfigureControl(DRAVOLIOMetricCard.Create(title, valueText), configure)
        End Function

        Public Function AddMetricCard(Optional title As String = Nothing, Optional valueText As String = Nothing, Optional configure As Action(Of DRAVOLIOMetricCard) = Nothing) As DRAVOLIOMetricCard
            Return AddCreatedControlInternal(CreateMetricCard(title, valueText, configure))
        End Function

        Friend Function CreateTimeline(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOTimeline) = Nothing) As DRAVOLIOTimeline
            Return ConfigureControl(DRAVOLIOTimeline.Create(title, description), configure)
        End Function

        Public Function AddTimeline(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOTimeline) = Nothing) As DRAVOLIOTimeline
            Return AddCreatedControlInternal(CreateTimeline(title, description, configure))
        End Function

        Friend Function CreateOperationProgressBox(Optional titleText As String = Nothing, Optional statusText As String = Nothing, Optional configure As Action(Of DRAVOLIOOperationProgressBox) = Nothing) As DRAVOLIOOperationProgressBox
            Return ConfigureControl(DRAVOLIOOperationProgressBox.Create(titleText, statusText), configure)
        End Function

        Public Function AddOperationProgressBox(Optional titleText As String = Nothing, Optional statusText As String = Nothing, Optional configure As Action(Of DRAVOLIOOperationProgressBox) = Nothing) As DRAVOLIOOperationProgressBox
            Return AddCreatedControlInternal(CreateOperationProgressBox(titleText, statusText, configure))
        End Function

        Friend Function CreateProgressBar(Optional configure As Action(Of DRAVOLIOProgressBar) = Nothing) As DRAVOLIOProgressBar
            Return ConfigureControl(DRAVOLIOProgressBar.Create(), configure)
        End Function

        Public Function AddProgressBar(Optional configure As Action(Of DRAVOLIOProgressBar) = Nothing) As DRAVOLIOProgressBar
            Return AddCreatedControlInternal(CreateProgressBar(configure))
        End Function

        Friend Function CreateImageViewer(Optional title As String = Nothing, Optional subtitle As String = Nothing, Optional configure As Action(Of DRAVOLIOImageViewer) = Nothing) As DRAVOLIOImageViewer
            Return ConfigureControl(DRAVOLIOImageViewer.Create(title, subtitle), configure)
        End Function

        Public Function AddImageViewer(Optional title As String = Nothing, Optional subtitle As String = Nothing, Optional configure As Action(Of DRAVOLIOImageViewer) = Nothing) As DRAVOLIOImageViewer
            Return AddCreatedControlInternal(CreateImageViewer(title, subtitle, configure))
        End Function

        Friend Function CreateFileDropZone(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOFileDropZone) = Nothing) As DRAVOLIOFileDropZone
            Return ConfigureControl(DRAVOLIOFileDropZone.Create(title, description), configure)
        End Function

        Public Function AddFileDropZone(Optional title As String = Nothing, Optional description As String = Nothing, Optional configure As Action(Of DRAVOLIOFileDropZone) = Nothing) As DRAVOLIOFileDropZone
            Return AddCreatedControlInternal(CreateFileDropZone(title, description, configure))
        End Function

        Friend Function CreateCalendarView(Optional selectedDate As DateTime? = Nothing, Optional displayMonth As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIOCalendarView) = Nothing) As DRAVOLIOCalendarView
            Return ConfigureControl(DRAVOLIOCalendarView.Create(selectedDate, displayMonth), configure)
        End Function

        Public Function AddCalendarView(Optional selectedDate As DateTime? = Nothing, Optional displayMonth As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIOCalendarView) = Nothing) As DRAVOLIOCalendarView
            Return AddCreatedControlInternal(CreateCalendarView(selectedDate, displayMonth, configure))
        End Function

        Friend Function CreateFilePickerControl(Optional configure As Action(Of DRAVOLIOFilePickerControl) = Nothing) As DRAVOLIOFilePickerControl
            Return ConfigureControl(DRAVOLIOFilePickerControl.Create(), configure)
        End Function

        Public Function AddFilePickerControl(Optional configure As Action(Of DRAVOLIOFilePickerControl) = Nothing) As DRAVOLIOFilePickerControl
            Return AddCreatedControlInternal(CreateFilePickerControl(configure))
        End Function

        Friend Function CreateFileExplorerView(Optional configure As Action(Of DRAVOLIOFileExplorerView) = Nothing) As DRAVOLIOFileExplorerView
            Return ConfigureControl(DRAVOLIOFileExplorerView.Create(), configure)
        End Function

        Public Function AddFileExplorerView(Optional configure As Action(Of DRAVOLIOFileExplorerView) = Nothing) As DRAVOLIOFileExplorerView
            Return AddCreatedControlInternal(CreateFileExplorerView(configure))
        End Function

        Friend Function CreateFilterBuilder(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing, Optional configure As Action(Of DRAVOLIOFilterBuilder) = Nothing) As DRAVOLIOFilterBuilder
            Return ConfigureControl(DRAVOLIOFilterBuilder.Create(rules), configure)
        End Function

        Public Function AddFilterBuilder(Optional rules As IEnumerable(Of DRAVOLIOFilterRule) = Nothing, Optional configure As Action(Of DRAVOLIOFilterBuilder) = Nothing) As DRAVOLIOFilterBuilder
            Return AddCreatedControlInternal(CreateFilterBuilder(rules, configure))
        End Function

        Friend Function CreateAppliedFiltersBar(Optional title As String = Nothing, Optional savedViewName As String = Nothing, Optional configure As Action(Of DRAVOLIOAppliedFiltersBar) = Nothing) As DRAVOLIOAppliedFiltersBar
            Return ConfigureControl(DRAVOLIOAppliedFiltersBar.Create(title, savedViewName), configure)
        End Function

        Public Function AddAppliedFiltersBar(Optional title As String = Nothing, Optional savedViewName As String = Nothing, Optional configure As Action(Of DRAVOLIOAppliedFiltersBar) = Nothing) As DRAVOLIOAppliedFiltersBar
            Return AddCreatedControlInternal(CreateAppliedFiltersBar(title, savedViewName, configure))
        End Function

        Friend Function CreateKanbanBoard(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOKanbanBoard) = Nothing) As DRAVOLIOKanbanBoard
            Return ConfigureControl(DRAVOLIOKanbanBoard.Create(title), configure)
        End Function

        Public Function AddKanbanBoard(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOKanbanBoard) = Nothing) As DRAVOLIOKanbanBoard
            Return AddCreatedControlInternal(CreateKanbanBoard(title, configure))
        End Function

        Friend Function CreateAgendaView(Optional title As String = Nothing, Optional day As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIOAgendaView) = Nothing) As DRAVOLIOAgendaView
            Return ConfigureControl(DRAVOLIOAgendaView.Create(title, day), configure)
        End Function

        Public Function AddAgendaView(Optional title As String = Nothing, Optional day As DateTime? = Nothing, Optional configure As Action(Of DRAVOLIOAgendaView) = Nothing) As DRAVOLIOAgendaView
            Return AddCreatedControlInternal(CreateAgendaView(title, day, configure))
        End Function

        Friend Function CreateTreeGrid(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOTreeGrid) = Nothing) As DRAVOLIOTreeGrid
            Return ConfigureControl(DRAVOLIOTreeGrid.Create(title), configure)
        End Function

        Public Function AddTreeGrid(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOTreeGrid) = Nothing) As DRAVOLIOTreeGrid
            Return AddCreatedControlInternal(CreateTreeGrid(title, configure))
        End Function

        Friend Function CreatePivotTable(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOPivotTable) = Nothing) As DRAVOLIOPivotTable
            Return ConfigureControl(DRAVOLIOPivotTable.Create(title), configure)
        End Function

        Public Function AddPivotTable(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOPivotTable) = Nothing) As DRAVOLIOPivotTable
            Return AddCreatedControlInternal(CreatePivotTable(title, configure))
        End Function

        Friend Function CreateDashboardGrid(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIODashboardGrid) = Nothing) As DRAVOLIODashboardGrid
            Return ConfigureControl(DRAVOLIODashboardGrid.Create(title), configure)
        End Function

        Public Function AddDashboardGrid(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIODashboardGrid) = Nothing) As DRAVOLIODashboardGrid
            Return AddCreatedControlInternal(CreateDashboardGrid(title, configure))
        End Function

        Friend Function CreateMasterDetailView(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOMasterDetailView) = Nothing) As DRAVOLIOMasterDetailView
            Return ConfigureControl(DRAVOLIOMasterDetailView.Create(title), configure)
        End Function

        Public Function AddMasterDetailView(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOMasterDetailView) = Nothing) As DRAVOLIOMasterDetailView
            Return AddCreatedControlInternal(CreateMasterDetailView(title, configure))
        End Function

        Friend Function CreateChartLegend(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOChartLegend) = Nothing) As DRAVOLIOChartLegend
            Return ConfigureControl(DRAVOLIOChartLegend.Create(title), configure)
        End Function

        Public Function AddChartLegend(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOChartLegend) = Nothing) As DRAVOLIOChartLegend
            Return AddCreatedControlInternal(CreateChartLegend(title, configure))
        End Function

        Friend Function CreateDataGrid(Optional configure As Action(Of DRAVOLIODataGrid) = Nothing) As DRAVOLIODataGrid
            ' Uses the constructor instead of a Create factory; configure still runs before any
            ' hosting.
            Return ConfigureControl(New DRAVOLIODataGrid(), configure)
        End Function

        Public Function AddDataGrid(Optional configure As Action(Of DRAVOLIODataGrid) = Nothing) As DRAVOLIODataGrid
            Return AddCreatedControlInternal(CreateDataGrid(configure))
        End Function

        ''' <summary>
        ''' Two callbacks: the form builder callback goes into DRAVOLIODataForm.Create, and the
        ''' control callback runs afterwards on the finished control.
        ''' </summary>
        Friend Function CreateDataForm(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing, Optional configureDataForm As Action(Of DRAVOLIODataForm) = Nothing) As DRAVOLIODataForm
            Return ConfigureControl(DRAVOLIODataForm.Create(configure), configureDataForm)
        End Function

        Public Function AddDataForm(Optional configure As Action(Of DRAVOLIOFormBuilder) = Nothing, Optional configureControl As Action(Of DRAVOLIODataForm) = Nothing) As DRAVOLIODataForm
            Return AddCreatedControlInternal(CreateDataForm(configure, configureControl))
        End Function

        Friend Function CreateChart(Optional configure As Action(Of DRAVOLIOChart) = Nothing) As DRAVOLIOChart
            Return ConfigureControl(DRAVOLIOChart.Create(), configure)
        End Function

        Public Function AddChart(Optional configure As Action(Of DRAVOLIOChart) = Nothing) As DRAVOLIOChart
            Return AddCreatedControlInternal(CreateChart(configure))
        End Function

        Friend Function CreateListBox(Optional items As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOListBox) = Nothing) As DRAVOLIOListBox
            ' Items are added only when supplied, before configure; with Nothing the list box
            ' starts as Create left it.
            Dim listBox As DRAVOLIOListBox = DRAVOLIOListBox.Create()
            If items IsNot Nothing Then
                listBox.AddItems(items)
            End If
            Return ConfigureControl(listBox, configure)
        End Function

        Public Function AddListBox(Optional items As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOListBox) = Nothing) As DRAVOLIOListBox
            Return AddCreatedControlInternal(CreateListBox(items, configure))
        End Function

        Friend Function CreateListView(Optional textItems As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOListView) = Nothing) As DRAVOLIOListView
            ' Text items are appended before configure runs, so configure can read or replace
            ' them.
            Dim listView As DRAVOLIOListView = DRAVOLIOListView.Create()
            If textItems IsNot Nothing Then
                listView.AddTextRange(textItems)
            End If
            Return ConfigureControl(listView, configure)
        End Function

        Public Function AddListView(Optional textItems As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOListView) = Nothing) As DRAVOLIOListView
            Return AddCreatedControlInternal(CreateListView(textItems, configure))
        End Function

        Friend Function CreateTreeView(Optional configure As Action(Of DRAVOLIOTreeView) = Nothing) As DRAVOLIOTreeView
            Return ConfigureControl(DRAVOLIOTreeView.Create(), configure)
        End Function

        Public Function AddTreeView(Optional configure As Action(Of DRAVOLIOTreeView) = Nothing) As DRAVOLIOTreeView
            Return AddCreatedControlInternal(CreateTreeView(configure))
        End Function

        Friend Function CreateTransferList(Optional availableItems As IEnumerable(Of String) = Nothing, Optional selectedItems As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOTransferList) = Nothing) As DRAVOLIOTransferList
            Return ConfigureControl(DRAVOLIOTransferList.Create(availableItems, selectedItems), configure)
        End Function

        Public Function AddTransferList(Optional availableItems As IEnumerable(Of String) = Nothing, Optional selectedItems As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOTransferList) = Nothing) As DRAVOLIOTransferList
            Return AddCreatedControlInternal(CreateTransferList(availableItems, selectedItems, configure))
        End Function

        Friend Function CreateContentCarousel(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOContentCarousel) = Nothing) As DRAVOLIOContentCarousel
            Return ConfigureControl(DRAVOLIOContentCarousel.Create(title), configure)
        End Function

        Public Function AddContentCarousel(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOContentCarousel) = Nothing) As DRAVOLIOContentCarousel
            Return AddCreatedControlInternal(CreateContentCarousel(title, configure))
        End Function

        Friend Function CreateNavigationRail(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIONavigationRail) = Nothing) As DRAVOLIONavigationRail
            Return ConfigureControl(DRAVOLIONavigationRail.Create(title), configure)
        End Function

        Public Function AddNavigationRail(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIONavigationRail) = Nothing) As DRAVOLIONavigationRail
            Return AddCreatedControlInternal(CreateNavigationRail(title, configure))
        End Function

        Friend Function CreateCommandPalette(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOCommandPalette) = Nothing) As DRAVOLIOCommandPalette
            Return ConfigureControl(DRAVOLIOCommandPalette.Create(title), configure)
        End Function

        Public Function AddCommandPalette(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOCommandPalette) = Nothing) As DRAVOLIOCommandPalette
            Return AddCreatedControlInternal(CreateCommandPalette(title, configure))
        End Function

        ''' <summary>
        ''' Handled by the shell rather than the layer, which is why AddCore rejects menu bars. This
        ''' call does not go through the UI-thread gate, ownership tracking or the retained layout
        ''' release.
        ''' </summary>
        Public Function AddMenuBar(Optional configure As Action(Of DRAVOLIOMenuBar) = Nothing) As DRAVOLIOMenuBar
            Return _shell.AttachStandardMenuBar(configure)
        End Function

        Friend Function CreateBreadcrumb(Optional items As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOBreadcrumb) = Nothing) As DRAVOLIOBreadcrumb
            Return ConfigureControl(DRAVOLIOBreadcrumb.Create(items), configure)
        End Function

        Public Function AddBreadcrumb(Optional items As IEnumerable(Of String) = Nothing, Optional configure As Action(Of DRAVOLIOBreadcrumb) = Nothing) As DRAVOLIOBreadcrumb
            Return AddCreatedControlInternal(CreateBreadcrumb(items, configure))
        End Function

        Friend Function CreatePagination(Optional currentPage As Integer = 1, Optional totalPages As Integer = 1, Optional configure As Action(Of DRAVOLIOPagination) = Nothing) As DRAVOLIOPagination
            Return ConfigureControl(DRAVOLIOPagination.Create(currentPage, totalPages), configure)
        End Function

        Public Function AddPagination(Optional currentPage As Integer = 1, Optional totalPages As Integer = 1, Optional configure As Action(Of DRAVOLIOPagination) = Nothing) As DRAVOLIOPagination
            Return AddCreatedControlInternal(CreatePagination(currentPage, totalPages, configure))
        End Function

        Friend Function CreateTabControl(Optional configure As Action(Of DRAVOLIOTabControl) = Nothing) As DRAVOLIOTabControl
            Return ConfigureControl(DRAVOLIOTabControl.Create(), configure)
        End Function

        Public Function AddTabControl(Optional configure As Action(Of DRAVOLIOTabControl) = Nothing) As DRAVOLIOTabControl
            Return AddCreatedControlInternal(CreateTabControl(configure))
        End Function

        Friend Function CreateToolbar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
            Return ConfigureControl(DRAVOLIOToolbar.Create(), configure)
        End Function

        Public Function AddToolbar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
            Return AddCreatedControlInternal(CreateToolbar(configure))
        End Function

        ''' <summary>
        ''' A command bar is a toolbar with command-bar defaults applied before configure, so
        ''' configure can override any of those defaults.
        ''' </summary>
        Friend Function CreateCommandBar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
            Dim commandBar As DRAVOLIOToolbar = DRAVOLIOToolbar.Create()
            commandBar.ApplyCommandBarDefaultsInternal()
            Return ConfigureControl(commandBar, configure)
        End Function

        Public Function AddCommandBar(Optional configure As Action(Of DRAVOLIOToolbar) = Nothing) As DRAVOLIOToolbar
            Return AddCreatedControlInternal(CreateCommandBar(configure))
        End Function

        Friend Function CreatePathDisplayBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOPathDisplayBox) = Nothing) As DRAVOLIOPathDisplayBox
            Return ConfigureControl(DRAVOLIOPathDisplayBox.Create(text), configure)
        End Function

        ''' <summary>
        ''' Friend, unlike the neighbouring Add* methods, so only code inside the assembly can add a
        ''' path display box through this facade.
        ''' </summary>
        Friend Function AddPathDisplayBox(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOPathDisplayBox) = Nothing) As DRAVOLIOPathDisplayBox
            Return AddCreatedControlInternal(CreatePathDisplayBox(text, configure))
        End Function

        Friend Function CreateSplitView(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOSplitView) = Nothing) As DRAVOLIOSplitView
            Return ConfigureControl(DRAVOLIOSplitView.Create(title), configure)
        End Function

        Public Function AddSplitView(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOSplitView) = Nothing) As DRAVOLIOSplitView
            Return AddCreatedControlInternal(CreateSplitView(title, configure))
        End Function

        Friend Function CreateAppLayout(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOAppLayout) = Nothing) As DRAVOLIOAppLayout
            Return ConfigureControl(DRAVOLIOAppLayout.Create(title), configure)
        End Function

        Public Function AddAppLayout(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOAppLayout) = Nothing) As DRAVOLIOAppLayout
            Return AddCreatedControlInternal(CreateAppLayout(title, configure))
        End Function

        Friend Function CreateGroupBox(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOGroupBox) = Nothing) As DRAVOLIOGroupBox
            ' A blank or whitespace title uses the parameterless Create rather than passing the
            ' title along.
            Return ConfigureControl(If(String.IsNullOrWhiteSpace(title), DRAVOLIOGroupBox.Create(), DRAVOLIOGroupBox.Create(title)), configure)
        End Function

        Public Function AddGroupBox(Optional title As String = Nothing, Optional configure As Action(Of DRAVOLIOGroupBox) = Nothing) As DRAVOLIOGroupBox
            Return AddCreatedControlInternal(CreateGroupBox(title, configure))
        End Function

        Friend Function CreateExpander(Optional title As String = Nothing, Optional expanded As Boolean = True, Optional configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander
            Return ConfigureControl(DRAVOLIOExpander.Create(title, expanded), configure)
        End Function

        Public Function AddExpander(Optional title As String = Nothing, Optional expanded As Boolean = True, Optional configure As Action(Of DRAVOLIOExpander) = Nothing) As DRAVOLIOExpander
            Return AddCreatedControlInternal(CreateExpander(title, expanded, configure))
        End Function

        Friend Function CreateAccordion(Optional allowMultipleExpanded As Boolean = False, Optional configure As Action(Of DRAVOLIOAccordion) = Nothing) As DRAVOLIOAccordion
            Return ConfigureControl(DRAVOLIOAccordion.Create(allowMultipleExpanded), configure)
        End Function

        Public Function AddAccordion(Optional allowMultipleExpanded As Boolean = False, Optional configure As Action(Of DRAVOLIOAccordion) = Nothing) As DRAVOLIOAccordion
            Return AddCreatedControlInternal(CreateAccordion(allowMultipleExpanded, configure))
        End Function

        Friend Function CreateStepper(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal, Optional configure As Action(Of DRAVOLIOStepper) = Nothing) As DRAVOLIOStepper
            Return ConfigureControl(DRAVOLIOStepper.Create(orientation), configure)
        End Function

        Public Function AddStepper(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal, Optional configure As Action(Of DRAVOLIOStepper) = Nothing) As DRAVOLIOStepper
            Return AddCreatedControlInternal(CreateStepper(orientation, configure))
        End Function

        Friend Function CreateWizard(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal, Optional configure As Action(Of DRAVOLIOWizard) = Nothing) As DRAVOLIOWizard
            Return ConfigureControl(DRAVOLIOWizard.Create(orientation), configure)
        End Function

        Public Function AddWizard(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal, Optional configure As Action(Of DRAVOLIOWizard) = Nothing) As DRAVOLIOWizard
            Return AddCreatedControlInternal(CreateWizard(orientation, configure))
        End Function

        Friend Function CreateTileBox(Optional configure As Action(Of DRAVOLIOTileBox) = Nothing) As DRAVOLIOTileBox
            Return ConfigureControl(DRAVOLIOTileBox.Create(), configure)
        End Function

        Public Function AddTileBox(Optional configure As Action(Of DRAVOLIOTileBox) = Nothing) As DRAVOLIOTileBox
            Return AddCreatedControlInternal(CreateTileBox(configure))
        End Function

        Friend Function CreateLabel(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOLabel) = Nothing) As DRAVOLIOLabel
            Return ConfigureControl(DRAVOLIOLabel.Create(text), configure)
        End Function

        Public Function AddLabel(Optional text As String = Nothing, Optional configure As Action(Of DRAVOLIOLabel) = Nothing) As DRAVOLIOLabel
            Return AddCreatedControlInternal(CreateLabel(text, configure))
        End Function

        Friend Function CreateTitle(text As String, Optional configure As Action(Of DRAVOLIOTitle) = Nothing) As DRAVOLIOTitle
            ' A Nothing text becomes an empty string before reaching DRAVOLIOTitle.Create.
            Return ConfigureControl(DRAVOLIOTitle.Create(If(text, String.Empty)), configure)
        End Function

        ''' <summary>
        ''' The title text parameter is not optional, unlike the other Add* methods, yet Nothing is
        ''' still accepted because CreateTitle replaces it.
        ''' </summary>
        Public Function AddTitle(text As String, Optional configure As Action(Of DRAVOLIOTitle) = Nothing) As DRAVOLIOTitle
            Return AddCreatedControlInternal(CreateTitle(text, configure))
        End Function

        ''' <summary>
        ''' Does not release the retained layout; a Nothing control is ignored.
        ''' </summary>
        Public Sub Focus(control As DRAVOLIOControlBase)
            ExecuteControlsUiThread(
                "Focus",
                Sub()
                    If control IsNot Nothing Then
                        Layer.FocusControl(control)
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Alias of Focus with identical behaviour.
        ''' </summary>
        Public Sub RequestFocus(control As DRAVOLIOControlBase)
            Focus(control)
        End Sub

        ''' <summary>
        ''' Gated public check. Most internal callers use ContainsCore, but
        ''' ReconcileLayoutHostedControlsInternal, ReleaseLayoutHostedControlsInternal and
        ''' DisposeLayoutHostedControlInternal call this version.
        ''' </summary>
        Public Function Contains(control As DRAVOLIOControlBase) As Boolean
            Return ExecuteControlsUiThread(Of Boolean)(
                "Contains",
                Function()
                    Return ContainsCore(control)
                End Function)
        End Function

        ''' <summary>
        ''' Compares by reference against a fresh layer snapshot, so each call scans all hosted
        ''' controls and ignores any equality override on controls. Nothing is never contained.
        ''' </summary>
        Private Function ContainsCore(control As DRAVOLIOControlBase) As Boolean
            If control Is Nothing Then
                Return False
            End If
            For Each hosted As DRAVOLIOControlBase In Layer.GetSnapshot()
                If hosted Is control Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the layer's snapshot array, read inside the gate, so it follows the same
        ''' threading rules as the mutators.
        ''' </summary>
        Friend Function GetSnapshot() As DRAVOLIOControlBase()
            Return ExecuteControlsUiThread(Of DRAVOLIOControlBase())(
                "GetSnapshot",
                Function()
                    Return Layer.GetSnapshot()
                End Function)
        End Function

        ''' <summary>
        ''' Obsolete with the error flag set, so any reference to it fails compilation. Reading it
        ''' still checks host disposal through Layer.
        ''' </summary>
        <Obsolete("AdvancedLayer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Controls.Add/Remove/Clear or Create*/Add* gateways for new SDK code.", True)>
        Friend ReadOnly Property AdvancedLayer As ControlsLayer
            Get
                Return Layer
            End Get
        End Property
    End Class
End Namespace
