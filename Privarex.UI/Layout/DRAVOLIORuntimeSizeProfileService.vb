' Holds the process-wide active size profile and lets callers switch it, optionally persist it,
' and be notified of changes. The profile is loaded from the persistence store when the class is
' first initialized. TryUse is the one path that changes _current: it swaps the value under
' _syncRoot, then, outside the lock, raises the internal event followed by the separately locked
' list of public handlers. Use, Reset and the ApplyAndSave overloads all route through TryUse, and
' a change is judged by profile Kind alone.
Option Explicit On
Option Strict On
Option Infer Off

Imports Privarex.UI.Diagnostics

Namespace Layout

    ''' <summary>
    ''' Runtime owner of the active Size/Layout profile.
    ''' Imported components should read the current profile from this service, and profile changes should be routed
    ''' through this lane instead of being patched into individual controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeSizeProfileService
        ''' <summary>
        ''' Raised before the public handler list. Its handlers are invoked directly by RaiseEvent,
        ''' without the per-handler try/catch that the public list gets.
        ''' </summary>
        Friend Shared Event CurrentChangedInternal As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)

        ''' <summary>
        ''' This lock guards _current only. _publicEventGate separately guards the handler list, so
        ''' registering a handler never waits on a profile switch.
        ''' </summary>
        Private Shared ReadOnly _syncRoot As New Object()
        Private Shared ReadOnly _publicEventGate As New Object()
        ''' <summary>
        ''' Duplicates are allowed, so a handler added twice runs twice. List.Remove drops only the
        ''' first matching entry, so that handler must also be removed twice.
        ''' </summary>
        Private Shared ReadOnly _publicCurrentChangedHandlers As New List(Of EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))()
        ''' <summary>
        ''' Evaluated by the shared initializer, so the file is read the first time the class is
        ''' used.
        ''' </summary>
        Private Shared _current As DRAVOLIOSizeProfile = DRAVOLIOSizeProfilePersistenceStore.LoadOrDefault()

        Private Sub New()
        End Sub

        Friend Shared Sub AddPublicCurrentChangedHandler(handler As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
            If handler Is Nothing Then Return
            SyncLock _publicEventGate
                _publicCurrentChangedHandlers.Add(handler)
            End SyncLock
        End Sub

        Friend Shared Sub RemovePublicCurrentChangedHandler(handler As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
            If handler Is Nothing Then Return
            SyncLock _publicEventGate
                _publicCurrentChangedHandlers.Remove(handler)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The handler list is copied under the lock and invoked outside it, so a handler can add
        ''' or remove handlers during dispatch without breaking the loop. A handler that throws is
        ''' swallowed, so the handlers after it still run.
        ''' </summary>
        Private Shared Sub RaisePublicCurrentChanged(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            Dim handlers As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)() = Nothing
            SyncLock _publicEventGate
                handlers = _publicCurrentChangedHandlers.ToArray()
            End SyncLock

            For Each handler As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs) In handlers
                Try
                    handler.Invoke(sender, e)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIORuntimeSizeProfileService.PublicCurrentChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "RaisePublicCurrentChanged")
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Normalizes on every read, so callers get the normalized form of whatever was stored.
        ''' </summary>
        Friend Shared ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                SyncLock _syncRoot
                    Return DRAVOLIOSizeProfile.Normalize(_current)
                End SyncLock
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                Return Current.Kind
            End Get
        End Property

        Friend Shared Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return TryUse(DRAVOLIOSizeProfile.FromKind(kind))
        End Function

        ''' <summary>
        ''' A profile with the same Kind as the current one is treated as no change and discarded,
        ''' even if its scale values differ. The Return inside SyncLock releases the lock. Events
        ''' fire after the lock is left, with sender Nothing, so other threads are not blocked while
        ''' handlers run.
        ''' </summary>
        Friend Shared Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            Dim normalized As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Dim oldValue As DRAVOLIOSizeProfile = Nothing
            Dim changed As Boolean = False

            SyncLock _syncRoot
                oldValue = DRAVOLIOSizeProfile.Normalize(_current)
                If oldValue.Kind = normalized.Kind Then Return False
                _current = normalized
                changed = True
            End SyncLock

            If changed Then
                Dim args As New DRAVOLIOSizeProfileChangedEventArgs(oldValue, normalized)
                RaiseEvent CurrentChangedInternal(Nothing, args)
                RaisePublicCurrentChanged(Nothing, args)
            End If

            Return changed
        End Function

        Friend Shared Sub Use(kind As DRAVOLIOSizeProfileKind)
            TryUse(kind)
        End Sub

        Friend Shared Sub Use(profile As DRAVOLIOSizeProfile)
            TryUse(profile)
        End Sub

        Friend Shared Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return TryApplyAndSave(DRAVOLIOSizeProfile.FromKind(kind))
        End Function

        ''' <summary>
        ''' Saves even when TryUse reports no change, which rewrites the file with the current kind.
        ''' Save's result is ignored, so the return value reflects only the in-memory switch.
        ''' </summary>
        Friend Shared Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            Dim normalized As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Dim changed As Boolean = TryUse(normalized)
            DRAVOLIOSizeProfilePersistenceStore.Save(normalized)
            Return changed
        End Function

        Friend Shared Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            TryApplyAndSave(kind)
        End Sub

        Friend Shared Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            TryApplyAndSave(profile)
        End Sub

        ''' <summary>
        ''' Returns the store's success flag, unlike the ApplyAndSave overloads.
        ''' </summary>
        Friend Shared Function SaveCurrent() As Boolean
            Return DRAVOLIOSizeProfilePersistenceStore.Save(Current)
        End Function

        ''' <summary>
        ''' Switches back through TryUse, so events fire if the kind differs, but nothing is written
        ''' to disk.
        ''' </summary>
        Friend Shared Sub Reset()
            TryUse(DRAVOLIOSizeProfile.Default)
        End Sub

        ''' <summary>
        ''' Builds a fresh read-only array on every call, always in the same five-entry order.
        ''' </summary>
        Friend Shared Function GetAllProfiles() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            Return Array.AsReadOnly(New DRAVOLIOSizeProfile() {DRAVOLIOSizeProfile.Compact, DRAVOLIOSizeProfile.Default, DRAVOLIOSizeProfile.Comfortable, DRAVOLIOSizeProfile.Large, DRAVOLIOSizeProfile.TouchFriendly})
        End Function
    End Class

End Namespace
