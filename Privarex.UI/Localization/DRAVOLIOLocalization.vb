' A static gateway for localization that hands each request to a culture catalog, a string
' catalog, a runtime environment coordinator, RTL diagnostics or a readiness gate. Culture and
' right-to-left answers come first from the coordinator's runtime snapshot, when one exists, and
' otherwise from the thread's .NET cultures. Culture-change notifications also reach subscribers
' through the coordinator, because this class only forwards handlers to it.
Imports Privarex.UI.Diagnostics
Imports System.Globalization

Namespace Localization

    Friend NotInheritable Class DRAVOLIOLocalization

        ''' <summary>
        ''' The constructor is private, so no instance can be created and every member is called as
        ''' a shared member.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function CreateSnapshot() As DRAVOLIOLocalizationSnapshot
            Return DRAVOLIOLocalizationSnapshotBuilder.Build()
        End Function

        Friend Shared Function GetCultures() As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
            Return DRAVOLIOLocalizationCultureCatalog.CreateCultures()
        End Function

        Friend Shared Function ResolveCulture(cultureName As String) As DRAVOLIOLocalizationCultureEntry
            Return DRAVOLIOLocalizationCultureCatalog.ResolveCulture(cultureName)
        End Function

        Friend Shared Function GetStrings() As IReadOnlyList(Of DRAVOLIOLocalizationStringEntry)
            Return DRAVOLIOLocalizationStringCatalog.CreateStrings()
        End Function

        ''' <summary>
        ''' The key, the culture name and the optional fallback text are passed on unchanged, so the
        ''' string catalog alone decides what a missing key or culture returns.
        ''' </summary>
        Friend Shared Function ResolveText(key As String, cultureName As String, Optional fallbackText As String = Nothing) As String
            Return DRAVOLIOLocalizationStringCatalog.ResolveText(key, cultureName, fallbackText)
        End Function

        Friend Shared Function ResolveCurrentCulture() As DRAVOLIOLocalizationCultureEntry
            ' The runtime snapshot has priority over the thread, so a culture set through
            ' SetRuntimeCulture wins over CultureInfo.CurrentUICulture; the thread's UI culture
            ' name is used only when the coordinator has no snapshot.
            Dim runtimeSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = GetRuntimeEnvironmentSnapshot()
            Return ResolveCulture(If(runtimeSnapshot Is Nothing, CultureInfo.CurrentUICulture.Name, runtimeSnapshot.CultureName))
        End Function

        ''' <summary>
        ''' The checks run in a fixed order, and the first one that decides wins: the snapshot's own
        ''' IsRightToLeft flag, then the resolved catalog entry, then the .NET cultures.
        ''' </summary>
        Friend Shared Function IsCurrentRightToLeft() As Boolean
            Try
                Dim runtimeSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = GetRuntimeEnvironmentSnapshot()

                If runtimeSnapshot IsNot Nothing Then
                    Return runtimeSnapshot.IsRightToLeft
                End If

                ' This is reached only when there is no snapshot, so this call asks the
                ' coordinator again and, if it still has none, resolves
                ' CultureInfo.CurrentUICulture.Name.
                Dim currentCulture As DRAVOLIOLocalizationCultureEntry = ResolveCurrentCulture()

                If currentCulture IsNot Nothing AndAlso currentCulture.IsRightToLeft Then
                    Return True
                End If

                ' Either .NET culture can make the answer True. For example, an RTL formatting
                ' culture with an LTR UI culture still returns True.
                Return CultureInfo.CurrentCulture.TextInfo.IsRightToLeft _
                    OrElse CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft
            Catch ex As Exception
                ' Boundary: RTL detection must not break layout code. Diagnostic-only fallback.
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOLocalization.IsCurrentRightToLeft", "IsCurrentRightToLeft", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Gateway\DRAVOLIOLocalization.vb", 77)
                ' Any exception in the chain gives False, so callers doing layout get
                ' left-to-right instead of an exception.
                Return False
            End Try
        End Function

        Friend Shared Function GetRuntimeEnvironmentSnapshot() As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Return DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.GetCurrentSnapshot()
        End Function

        Friend Shared Function GetRtlResolutionDiagnosticsReport() As DRAVOLIOLocalizationRtlResolutionDiagnosticReport
            Return DRAVOLIOLocalizationRtlResolutionDiagnostics.GetReport()
        End Function

        ''' <summary>
        ''' This clears the state that GetRtlResolutionDiagnosticsReport reports, so each test
        ''' starts from empty diagnostics.
        ''' </summary>
        Friend Shared Sub ResetRtlResolutionDiagnosticsForTests()
            DRAVOLIOLocalizationRtlResolutionDiagnostics.ResetForTests()
        End Sub

        ''' <summary>
        ''' The reason and the notification choice are passed to the coordinator as given, and the
        ''' coordinator's resulting snapshot is returned.
        ''' </summary>
        Friend Shared Function SynchronizeRuntimeEnvironmentWithCurrentThread(reason As String, raiseNotification As Boolean) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Return DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.SynchronizeWithCurrentThreadCulture(reason, raiseNotification)
        End Function

        Friend Shared Function SetRuntimeCulture(cultureName As String, reason As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Return DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.SetRuntimeCulture(cultureName, reason)
        End Function

        Friend Shared Function UseCurrentThreadCulture(reason As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Return DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.UseCurrentThreadCulture(reason)
        End Function

        ''' <summary>
        ''' Subscribing or unsubscribing here attaches the handler directly to the coordinator's
        ''' RuntimeChanged event. Notifications therefore come from the coordinator, and the empty
        ''' RaiseEvent block means raising this event has no effect.
        ''' </summary>
        Friend Shared Custom Event RuntimeEnvironmentChanged As EventHandler(Of DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs)
            AddHandler(value As EventHandler(Of DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs))
                AddHandler DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.RuntimeChanged, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs))
                RemoveHandler DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.RuntimeChanged, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' The readiness evaluation is done entirely by the readiness gate, and its report is
        ''' returned unchanged.
        ''' </summary>
        Friend Shared Function EvaluateReadiness() As DRAVOLIOLocalizationReadinessReport
            Return DRAVOLIOLocalizationReadinessGate.Evaluate()
        End Function

    End Class

End Namespace
