Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Layout

Namespace Application
    ''' <summary>
    ''' Application-scoped public API for the runtime sizing service.
    ''' The actual state is owned by <see cref="DRAVOLIORuntimeSizeProfileService" />; this
    ''' facade exists so applications can write <c>DravolioApplication.Sizing.Current</c> instead
    ''' of reaching for the low-level layout namespace.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSizing
        ''' <summary>
        ''' Only library code creates this facade. It holds no state, and every member forwards to
        ''' the shared DRAVOLIORuntimeSizeProfileService, so all instances read and change the same
        ''' active profile.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>Raised after a sizing profile is applied.</summary>
        Public Custom Event CurrentChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)
            AddHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                ' A Nothing handler is ignored, so adding Nothing never reaches the service.
                ' Subscriptions live in the service, not in this object. The RaiseEvent block is
                ' empty, so only the service can raise the event.
                If value IsNot Nothing Then
                    DRAVOLIORuntimeSizeProfileService.AddPublicCurrentChangedHandler(value)
                End If
            End AddHandler

            RemoveHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                ' Removing Nothing is a no-op, matching the add side.
                If value IsNot Nothing Then
                    DRAVOLIORuntimeSizeProfileService.RemovePublicCurrentChangedHandler(value)
                End If
            End RemoveHandler

            RaiseEvent(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
                ' Notification-only surface.
            End RaiseEvent
        End Event

        ''' <summary>Gets the active sizing profile for new visual resolution.</summary>
        Public ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                Return DRAVOLIORuntimeSizeProfileService.Current
            End Get
        End Property

        ''' <summary>Gets the active deterministic profile kind.</summary>
        Public ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                Return DRAVOLIORuntimeSizeProfileService.CurrentKind
            End Get
        End Property

        ''' <summary>Returns all profiles, including custom profiles registered for the current execution.</summary>
        Public Function [GetAll]() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            Return DRAVOLIORuntimeSizeProfileService.GetAllProfiles()
        End Function

        ''' <summary>Attempts to activate a built-in profile without persisting it.</summary>
        Public Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            ' The Try variants report failure as False. Neither TryUse nor Use persists the
            ' choice; only the ApplyAndSave variants and SaveCurrent write the preference.
            Return DRAVOLIORuntimeSizeProfileService.TryUse(kind)
        End Function

        ''' <summary>Attempts to activate a registered profile without persisting it.</summary>
        Public Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryUse(profile)
        End Function

        ''' <summary>Activates a built-in profile for the current execution only.</summary>
        Public Sub Use(kind As DRAVOLIOSizeProfileKind)
            DRAVOLIORuntimeSizeProfileService.Use(kind)
        End Sub

        ''' <summary>Activates a registered profile for the current execution only.</summary>
        Public Sub Use(profile As DRAVOLIOSizeProfile)
            DRAVOLIORuntimeSizeProfileService.Use(profile)
        End Sub

        ''' <summary>Activates a built-in profile and persists the active kind.</summary>
        Public Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(kind)
        End Function

        ''' <summary>Activates a registered profile and persists its kind.</summary>
        Public Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(profile)
        End Function

        ''' <summary>Activates a built-in profile and persists the active kind.</summary>
        Public Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            DRAVOLIORuntimeSizeProfileService.ApplyAndSave(kind)
        End Sub

        ''' <summary>Activates a registered profile and persists its kind.</summary>
        Public Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            DRAVOLIORuntimeSizeProfileService.ApplyAndSave(profile)
        End Sub

        ''' <summary>Persists the currently active sizing kind.</summary>
        Public Function SaveCurrent() As Boolean
            ' The Boolean result comes from the service unchanged.
            Return DRAVOLIORuntimeSizeProfileService.SaveCurrent()
        End Function

        ''' <summary>Resets sizing to the standard profile without writing the preference file.</summary>
        Public Sub Reset()
            DRAVOLIORuntimeSizeProfileService.Reset()
        End Sub
    End Class
End Namespace
