' Holds the fixed set of cultures the UI supports (en-US, de-DE and ar-SY) and maps requested
' culture names onto them, falling back to en-US when a name is not in the set. Every lookup
' rebuilds the list through CreateCultures, so nothing is cached between calls.
' TryGetSupportedCulture is the single matching rule. ResolveCulture adds a silent en-US fallback.
' ResolveCultureForRuntime adds a diagnostic record when ShouldRecordRtlResolutionFallback finds
' that the request was right-to-left, unresolvable by CultureInfo, or failed while being
' inspected.
Imports System.Collections.Generic
Imports System.Globalization

Namespace Localization
    Friend NotInheritable Class DRAVOLIOLocalizationCultureCatalog

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a new read-only list on every call, and this order is the order lookups scan.
        ''' Direction and layout flow are set explicitly per entry rather than read from
        ''' CultureInfo.
        ''' </summary>
        Friend Shared Function CreateCultures() As IReadOnlyList(Of DRAVOLIOLocalizationCultureEntry)
            Return New List(Of DRAVOLIOLocalizationCultureEntry) From {
                CreateCulture("en-US", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard),
                CreateCulture("de-DE", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard),
                CreateCulture("ar-SY", DRAVOLIOLocalizationTextDirection.RightToLeft, DRAVOLIOLocalizationLayoutFlow.Mirrored)
            }.AsReadOnly()
        End Function


        ''' <summary>
        ''' Returns the entry whose name matches after trimming, ignoring case, and otherwise a
        ''' newly built en-US entry without recording anything. For example, "de-AT" or "de" both
        ''' resolve to en-US, because matching is exact rather than by language prefix.
        ''' </summary>
        Friend Shared Function ResolveCulture(ByVal cultureName As String) As DRAVOLIOLocalizationCultureEntry
            Dim safeEntry As DRAVOLIOLocalizationCultureEntry = Nothing
            If TryGetSupportedCulture(cultureName, safeEntry) Then
                Return safeEntry
            End If

            Return CreateCulture("en-US", DRAVOLIOLocalizationTextDirection.LeftToRight, DRAVOLIOLocalizationLayoutFlow.Standard)
        End Function

        ''' <summary>
        ''' Matches the same way as ResolveCulture, but a miss may also be recorded through the RTL
        ''' resolution diagnostics together with the caller-supplied source.
        ''' </summary>
        Friend Shared Function ResolveCultureForRuntime(ByVal cultureName As String,
                                                        ByVal source As String) As DRAVOLIOLocalizationCultureEntry
            Dim safeEntry As DRAVOLIOLocalizationCultureEntry = Nothing
            If TryGetSupportedCulture(cultureName, safeEntry) Then
                Return safeEntry
            End If

            ' Resolving "en-US" through the catalog supplies the canonical fallback name for the
            ' diagnostic record.
            Dim fallbackEntry As DRAVOLIOLocalizationCultureEntry = ResolveCulture("en-US")
            Dim diagnosticCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None
            Dim reason As String = String.Empty
            ' Only some misses are recorded: an empty name, or a resolvable left-to-right culture
            ' such as "fr-FR", falls back to en-US silently.
            If ShouldRecordRtlResolutionFallback(cultureName, diagnosticCode, reason) Then
                DRAVOLIOLocalizationRtlResolutionDiagnostics.RecordFallback(cultureName,
                                                                       fallbackEntry.CultureName,
                                                                       source,
                                                                       diagnosticCode,
                                                                       reason)
            End If


            Return fallbackEntry
        End Function

        Friend Shared Function TryGetSupportedCulture(ByVal cultureName As String,
                                                      ByRef entry As DRAVOLIOLocalizationCultureEntry) As Boolean
            entry = Nothing
            ' Nothing becomes empty and surrounding spaces are removed, so " AR-sy " matches
            ' ar-SY. An empty result fails early and leaves entry as Nothing.
            Dim safeName As String = If(cultureName, String.Empty).Trim()
            If safeName.Length = 0 Then
                Return False
            End If

            ' The first match wins, and the comparison is ordinal ignoring case, so no
            ' culture-sensitive string rules apply.
            For Each candidate As DRAVOLIOLocalizationCultureEntry In CreateCultures()
                If String.Equals(candidate.CultureName, safeName, StringComparison.OrdinalIgnoreCase) Then
                    entry = candidate
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Both outputs are reset first, so a False result always leaves None and an empty reason.
        ''' </summary>
        Private Shared Function ShouldRecordRtlResolutionFallback(ByVal cultureName As String,
                                                                  ByRef diagnosticCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode,
                                                                  ByRef reason As String) As Boolean
            diagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None
            reason = String.Empty

            Dim safeName As String = If(cultureName, String.Empty).Trim()
            If safeName.Length = 0 Then
                Return False
            End If

            Dim culture As CultureInfo = Nothing
            Try
                ' CultureNotFoundException gives InvalidCultureFallback. Any other exception gives
                ' RuntimeRtlResolutionException, with the exception's type name appended to the
                ' reason.
                culture = CultureInfo.GetCultureInfo(safeName)
            Catch ex As CultureNotFoundException
                diagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.InvalidCultureFallback
                reason = "The requested runtime culture could not be resolved by CultureInfo, so the Localization/RTL runtime fell back to the default LTR product culture instead of returning a silent False RTL fact."
                Return True
            Catch ex As Exception
                diagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.RuntimeRtlResolutionException
                reason = "The requested runtime culture raised an unexpected exception during RTL resolution, so the Localization/RTL runtime fell back with diagnostics instead of returning a silent False RTL fact: " &
                    ex.GetType().Name & "."
                Return True
            End Try

            ' A separate guard around the TextInfo read lets a failure here be reported apart from
            ' a failed culture lookup.
            Try
                If culture IsNot Nothing AndAlso
                   culture.TextInfo IsNot Nothing AndAlso
                   culture.TextInfo.IsRightToLeft Then
                    diagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.UnsupportedRtlCultureFallback
                    reason = "The requested culture is right-to-left according to CultureInfo.TextInfo, but it is not in the Privarex UI product culture catalog. The product culture resolver fell back to en-US with a retained diagnostic reason instead of hiding the unsupported RTL catalog miss."
                    Return True
                End If
            Catch ex As Exception
                diagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.RuntimeRtlResolutionException
                reason = "The requested culture failed while reading TextInfo.IsRightToLeft, so the Localization/RTL runtime fell back with diagnostics instead of returning a silent False RTL fact: " &
                    ex.GetType().Name & "."
                Return True
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Names, the decimal separator and the short date pattern come from .NET culture data, so
        ''' they follow the platform. Direction and layout flow come from the arguments.
        ''' </summary>
        Private Shared Function CreateCulture(ByVal cultureName As String,
                                              ByVal direction As DRAVOLIOLocalizationTextDirection,
                                              ByVal layoutFlow As DRAVOLIOLocalizationLayoutFlow) As DRAVOLIOLocalizationCultureEntry
            ' GetCultureInfo throws CultureNotFoundException for an unknown name, but only the
            ' fixed catalog names reach this call.
            Dim culture As CultureInfo = CultureInfo.GetCultureInfo(cultureName)
            Return New DRAVOLIOLocalizationCultureEntry(
                culture.Name,
                culture.EnglishName,
                culture.NativeName,
                culture.DisplayName,
                direction,
                layoutFlow,
                culture.NumberFormat.NumberDecimalSeparator,
                culture.DateTimeFormat.ShortDatePattern)
        End Function
    End Class
End Namespace
