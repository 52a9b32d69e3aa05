' Acts as a pass/fail gate that checks a failed right-to-left culture request falls back to en-US
' and leaves a diagnostic trail instead of failing silently. Each probe first captures the runtime
' culture snapshot. It then clears the fault channel and the RTL diagnostics so only its own
' request is counted, requests a culture through SetRuntimeCulture, and inspects the returned
' snapshot and the diagnostics report. The first probe requests ar-SA and also searches the recent
' faults with ContainsRtlFallbackFault; the second requests a malformed name and checks the
' reported reason. Both call RestoreRuntimeSnapshot in Finally, and Passes runs the second probe
' only if the first returns True.
Imports Privarex.UI.Localization
Imports Privarex.UI.Diagnostics

Namespace Quality

''' <summary>
''' Internal gate that proves unsupported or invalid RTL culture fallback becomes diagnostic-visible.
''' </summary>
Friend NotInheritable Class DRAVOLIOLocalizationSilentRtlFallbackDiagnosticsGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return ProbeUnsupportedRtlCultureFallbackIsDiagnosticVisible() AndAlso
               ProbeInvalidCultureFallbackIncludesReason()
    End Function

    Private Shared Function ProbeUnsupportedRtlCultureFallbackIsDiagnosticVisible() As Boolean
        ' Taken before the Try so Finally can restore it. An exception from this call is not
        ' handled by the Catch below.
        Dim previousSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
            DRAVOLIOLocalization.GetRuntimeEnvironmentSnapshot()

        Try
            ' Both resets run before the culture request, so FallbackCount and the fault list
            ' reflect this request only and a stale entry from earlier activity cannot satisfy the
            ' checks.
            DRAVOLIORuntimeFaultChannel.ResetForTests()
            DRAVOLIOLocalization.ResetRtlResolutionDiagnosticsForTests()

            Dim runtimeSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
                DRAVOLIOLocalization.SetRuntimeCulture("ar-SA",
                                                 "LocalizationSilentRtlFallbackDiagnosticsGate.UnsupportedRtl")
            Dim report As DRAVOLIOLocalizationRtlResolutionDiagnosticReport =
                DRAVOLIOLocalization.GetRtlResolutionDiagnosticsReport()
            Dim faults As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord) =
                DRAVOLIORuntimeFaultChannel.GetRecentFaultsSnapshot()

            ' Every string test is case-insensitive. A Nothing LastReason would throw inside the
            ' chain and reach the Catch, which also yields False.
            Return runtimeSnapshot IsNot Nothing _
                   AndAlso report IsNot Nothing _
                   AndAlso String.Equals(runtimeSnapshot.CultureName, "en-US", StringComparison.OrdinalIgnoreCase) _
                   AndAlso Not runtimeSnapshot.IsRightToLeft _
                   AndAlso report.FallbackCount > 0 _
                   AndAlso String.Equals(report.LastDiagnosticCode, "UnsupportedRtlCultureFallback", StringComparison.OrdinalIgnoreCase) _
                   AndAlso String.Equals(report.LastRequestedCultureName, "ar-SA", StringComparison.OrdinalIgnoreCase) _
                   AndAlso String.Equals(report.LastFallbackCultureName, "en-US", StringComparison.OrdinalIgnoreCase) _
                   AndAlso report.LastReason.IndexOf("right-to-left", StringComparison.OrdinalIgnoreCase) >= 0 _
                   AndAlso ContainsRtlFallbackFault(faults,
                                                    "UnsupportedRtlCultureFallback",
                                                    "ar-SA",
                                                    "en-US")
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationSilentRtlFallbackDiagnosticsGate.UnsupportedRtl",
                                                       "ProbeUnsupportedRtlCultureFallbackIsDiagnosticVisible")
            Return False
        Finally
            RestoreRuntimeSnapshot(previousSnapshot,
                                   "LocalizationSilentRtlFallbackDiagnosticsGate.UnsupportedRtl.Restore")
        End Try
    End Function

    Private Shared Function ProbeInvalidCultureFallbackIncludesReason() As Boolean
        Dim previousSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
            DRAVOLIOLocalization.GetRuntimeEnvironmentSnapshot()

        Try
            DRAVOLIORuntimeFaultChannel.ResetForTests()
            DRAVOLIOLocalization.ResetRtlResolutionDiagnosticsForTests()

            Dim runtimeSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot =
                DRAVOLIOLocalization.SetRuntimeCulture("invalid culture name!!",
                                                 "LocalizationSilentRtlFallbackDiagnosticsGate.InvalidCulture")
            Dim report As DRAVOLIOLocalizationRtlResolutionDiagnosticReport =
                DRAVOLIOLocalization.GetRtlResolutionDiagnosticsReport()

            ' Unlike the first probe, this one does not search the fault channel. The requested
            ' name only has to contain "invalid culture", and the reason must mention CultureInfo
            ' and also contain the phrase tested in the last condition, which holds when IndexOf
            ' finds it.
            Return runtimeSnapshot IsNot Nothing _
                   AndAlso report IsNot Nothing _
                   AndAlso String.Equals(runtimeSnapshot.CultureName, "en-US", StringComparison.OrdinalIgnoreCase) _
                   AndAlso Not runtimeSnapshot.IsRightToLeft _
                   AndAlso report.FallbackCount > 0 _
                   AndAlso String.Equals(report.LastDiagnosticCode, "InvalidCultureFallback", StringComparison.OrdinalIgnoreCase) _
                   AndAlso report.LastRequestedCultureName.IndexOf("invalid culture", StringComparison.OrdinalIgnoreCase) >= 0 _
                   AndAlso report.LastReason.IndexOf("CultureInfo", StringComparison.OrdinalIgnoreCase) >= 0 _
                   AndAlso Not (report.LastReason.IndexOf("silent False RTL fact", StringComparison.OrdinalIgnoreCase) < 0)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationSilentRtlFallbackDiagnosticsGate.InvalidCulture",
                                                       "ProbeInvalidCultureFallbackIncludesReason")
            Return False
        Finally
            RestoreRuntimeSnapshot(previousSnapshot,
                                   "LocalizationSilentRtlFallbackDiagnosticsGate.InvalidCulture.Restore")
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive substring search. For the code UnsupportedRtlCultureFallback with cultures
    ''' ar-SA and en-US, a record matches when its Context contains
    ''' Localization.RtlResolutionFallback.UnsupportedRtlCultureFallback, its Message contains both
    ''' RequestedCulture=ar-SA and FallbackCulture=en-US, and its ExceptionTypeName contains
    ''' DRAVOLIOLocalizationRtlResolutionFallback.
    ''' </summary>
    Private Shared Function ContainsRtlFallbackFault(faults As IReadOnlyList(Of DRAVOLIORuntimeFaultRecord),
                                                     code As String,
                                                     requestedCulture As String,
                                                     fallbackCulture As String) As Boolean
        ' A Nothing list means no fault is found. Nothing records inside the list are skipped one
        ' by one.
        If faults Is Nothing Then
            Return False
        End If

        For Each fault As DRAVOLIORuntimeFaultRecord In faults
            If fault Is Nothing Then
                Continue For
            End If

            If fault.Context.IndexOf("Localization.RtlResolutionFallback." & code, StringComparison.OrdinalIgnoreCase) >= 0 _
               AndAlso fault.Message.IndexOf("RequestedCulture=" & requestedCulture, StringComparison.OrdinalIgnoreCase) >= 0 _
               AndAlso fault.Message.IndexOf("FallbackCulture=" & fallbackCulture, StringComparison.OrdinalIgnoreCase) >= 0 _
               AndAlso fault.ExceptionTypeName.IndexOf("DRAVOLIOLocalizationRtlResolutionFallback", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns the culture source to its earlier state. A snapshot whose Source is exactly
    ''' ExplicitRuntimeCulture is re-applied by culture name; anything else, including a Nothing
    ''' snapshot, goes back to following the current thread culture.
    ''' </summary>
    Private Shared Sub RestoreRuntimeSnapshot(previousSnapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                                              reason As String)
        ' Restore errors are logged and swallowed so that, when called from Finally, they cannot
        ' replace the probe's result.
        Try
            If previousSnapshot IsNot Nothing _
               AndAlso String.Equals(previousSnapshot.Source,
                                     "ExplicitRuntimeCulture",
                                     StringComparison.Ordinal) Then
                DRAVOLIOLocalization.SetRuntimeCulture(previousSnapshot.CultureName, reason)
            Else
                DRAVOLIOLocalization.UseCurrentThreadCulture(reason)
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
                                                       "DRAVOLIOLocalizationSilentRtlFallbackDiagnosticsGate.Restore",
                                                       "RestoreRuntimeSnapshot")
        End Try
    End Sub

End Class

End Namespace
