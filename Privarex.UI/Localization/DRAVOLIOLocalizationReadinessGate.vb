' Decides whether the localization foundation is complete.
' DRAVOLIOLocalizationReadinessGate.Evaluate builds a fresh snapshot, runs a fixed series of
' coverage and completeness checks, and adds one finding per failed check. It passes the snapshot
' counts and those findings to DRAVOLIOLocalizationReadinessReport. The report recomputes
' readiness itself from the counts and its Error findings, so a Warning is visible but never
' blocks IsReady. Findings are immutable holders of trimmed text, and the report keeps its own
' copy of the list it receives.
Imports System.Globalization

#Region "DRAVOLIOLocalizationReadinessFinding"

Namespace Localization

    ''' <summary>
    ''' Describes one actionable finding inside the localization readiness gate.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationReadinessFinding

        #Region "Constructors"

        ''' <summary>
        ''' A null code or message becomes an empty string and surrounding whitespace is trimmed, so
        ''' Code and Message are never Nothing.
        ''' </summary>
        Friend Sub New(ByVal code As String, ByVal message As String, ByVal severity As DRAVOLIOLocalizationReadinessSeverity)
            _Code = Normalize(code)
            _Message = Normalize(message)
            _Severity = severity
        End Sub

        #End Region

        #Region "Properties"

        Friend ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Friend ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

        Friend ReadOnly Property Severity() As DRAVOLIOLocalizationReadinessSeverity
            Get
                Return _Severity
            End Get
        End Property

        Private ReadOnly _Code As String

        Private ReadOnly _Message As String

        Private ReadOnly _Severity As DRAVOLIOLocalizationReadinessSeverity

        #End Region

        #Region "Methods"

        Private Shared Function Normalize(ByVal value As String) As String

            Return (If(value, String.Empty)).Trim()
        End Function

        #End Region

    End Class

End Namespace

#End Region

#Region "DRAVOLIOLocalizationReadinessReport"

Namespace Localization

    ''' <summary>
    ''' Summarizes the localization foundation gate with coverage counts and actionable findings.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationReadinessReport

        #Region "Constructors"

        ''' <summary>
        ''' Negative counts are clamped to zero. The findings are copied into a new read-only list,
        ''' so later changes to the caller's list do not reach the report.
        ''' </summary>
        Friend Sub New(ByVal cultureCount As Integer, ByVal localizedStringCount As Integer, ByVal formatSampleCount As Integer, ByVal expansionSampleCount As Integer, ByVal hasRightToLeftCulture As Boolean, ByVal hasMirroredLayoutCulture As Boolean, ByVal findings As IEnumerable(Of DRAVOLIOLocalizationReadinessFinding))
            _CultureCount = Math.Max(0, cultureCount)
            _LocalizedStringCount = Math.Max(0, localizedStringCount)
            _FormatSampleCount = Math.Max(0, formatSampleCount)
            _ExpansionSampleCount = Math.Max(0, expansionSampleCount)
            _HasRightToLeftCulture = hasRightToLeftCulture
            _HasMirroredLayoutCulture = hasMirroredLayoutCulture
            _Findings = CopyFindings(findings)
        End Sub

        #End Region

        #Region "Properties"

        Friend ReadOnly Property CultureCount() As Integer
            Get
                Return _CultureCount
            End Get
        End Property

        ''' <summary>
        ''' Counted on every read by scanning Findings, with null entries skipped; WarningCount
        ''' works the same way.
        ''' </summary>
        Friend ReadOnly Property ErrorCount() As Integer
            Get
                Return (From finding In Findings Where finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property ExpansionSampleCount() As Integer
            Get
                Return _ExpansionSampleCount
            End Get
        End Property

        Friend ReadOnly Property Findings() As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)
            Get
                Return _Findings
            End Get
        End Property

        Friend ReadOnly Property FormatSampleCount() As Integer
            Get
                Return _FormatSampleCount
            End Get
        End Property

        Friend ReadOnly Property HasMirroredLayoutCulture() As Boolean
            Get
                Return _HasMirroredLayoutCulture
            End Get
        End Property

        Friend ReadOnly Property HasRightToLeftCulture() As Boolean
            Get
                Return _HasRightToLeftCulture
            End Get
        End Property

        Friend ReadOnly Property LocalizedStringCount() As Integer
            Get
                Return _LocalizedStringCount
            End Get
        End Property

        ''' <summary>
        ''' Requires every threshold at once. Example: 3 cultures, 3 strings, 3 format samples, 3
        ''' expansion samples, an RTL culture, a mirrored culture and no Error findings give True.
        ''' The same counts with only 2 format samples give False, while an added Warning changes
        ''' nothing. These thresholds match the checks in Evaluate but are applied independently of
        ''' its findings.
        ''' </summary>
        Friend ReadOnly Property IsReady() As Boolean
            Get
                Return ErrorCount = 0 AndAlso CultureCount >= 3 AndAlso LocalizedStringCount >= 3 AndAlso FormatSampleCount >= CultureCount AndAlso ExpansionSampleCount >= 3 AndAlso HasRightToLeftCulture AndAlso HasMirroredLayoutCulture
            End Get
        End Property

        Friend ReadOnly Property WarningCount() As Integer
            Get
                Return (From finding In Findings Where finding IsNot Nothing AndAlso finding.Severity = DRAVOLIOLocalizationReadinessSeverity.Warning).Count()
            End Get
        End Property

        Private ReadOnly _Findings As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)

        Private ReadOnly _CultureCount As Integer

        Private ReadOnly _LocalizedStringCount As Integer

        Private ReadOnly _FormatSampleCount As Integer

        Private ReadOnly _ExpansionSampleCount As Integer

        Private ReadOnly _HasRightToLeftCulture As Boolean

        Private ReadOnly _HasMirroredLayoutCulture As Boolean

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' Nothing gives an empty list. Null items in the sequence are kept as they are and are
        ''' only filtered out when errors and warnings are counted.
        ''' </summary>
        Private Shared Function CopyFindings(ByVal items As IEnumerable(Of DRAVOLIOLocalizationReadinessFinding)) As IReadOnlyList(Of DRAVOLIOLocalizationReadinessFinding)

            Dim result As New List(Of DRAVOLIOLocalizationReadinessFinding)()
            If items IsNot Nothing Then result.AddRange(items)
            Return result.AsReadOnly()
        End Function

        #End Region

    End Class

End Namespace

#End Region

#Region "DRAVOLIOLocalizationReadinessGate"

Namespace Localization

    ''' <summary>
    ''' Evaluates localization flows, multilingual strings, number/date formats, mirrored layouts, and text expansion headroom.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationReadinessGate

        #Region "Constructors"

        Private Sub New()
        End Sub

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' Every check runs regardless of earlier failures and adds at most one finding, so
        ''' findings appear in check order. Only the culture-runtime check reads state from outside
        ''' the snapshot.
        ''' </summary>
        Friend Shared Function Evaluate() As DRAVOLIOLocalizationReadinessReport

            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalizationSnapshotBuilder.Build()
            Dim findings As New List(Of DRAVOLIOLocalizationReadinessFinding)()

            ' Must match the version passed by DRAVOLIOLocalizationSnapshotBuilder.Build.
            If snapshot.ContractVersion <> 1 Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.ContractVersion", "Localization snapshot contract version is not current.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' The threshold of three matches CultureCount >= 3 in IsReady. The message names
            ' specific cultures, but only the count is checked here.
            If snapshot.CultureCount < 3 Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.CultureCoverage", "Phase 6 requires English, German, and Arabic culture profiles.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If Not snapshot.HasRightToLeftCulture Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.MissingRtlCulture", "Phase 6 requires at least one RTL culture profile.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If Not snapshot.HasMirroredLayoutCulture Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.MissingMirroredLayout", "Phase 6 requires a culture profile that requests mirrored layout.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            If snapshot.LocalizedStringCount < 3 Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.StringCoverage", "Phase 6 requires localizable product string samples.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' A null entry counts as incomplete. An empty string list passes this check and is
            ' caught only by the count check above.
            If snapshot.LocalizedStrings.Any(Function(entry) entry Is Nothing OrElse Not entry.IsComplete) Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.IncompleteStrings", "All Phase 6 sample strings must contain English, German, and Arabic text.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' Fails when there are fewer samples than cultures, which happens when CreateSamples
            ' skips a culture with a blank name. For example, 3 cultures with one blank name give
            ' 2 samples and this Error.
            If snapshot.FormatSampleCount < snapshot.CultureCount OrElse snapshot.FormatSamples.Any(Function(sample) sample Is Nothing OrElse Not sample.IsComplete) Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.FormatSamples", "Every supported culture requires number, currency, percent, and date preview samples.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' An empty sample list leaves the maximum at zero, because Max on an empty sequence
            ' would throw. The 1.8 bound is inclusive: a ratio of 1.8 warns and 1.79 does not. The
            ' resulting Warning does not affect IsReady.
            Dim maxExpansionRatio As Double = 0.0R
            If snapshot.ExpansionSamples.Count > 0 Then maxExpansionRatio = snapshot.ExpansionSamples.Max(Function(sample) sample.ExpansionRatio)
            If maxExpansionRatio >= 1.8R Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.TextExpansionPressure", "At least one localized sample expands strongly and must be hosted by flexible layouts.", DRAVOLIOLocalizationReadinessSeverity.Warning))
            End If

            If CultureInfo.CurrentCulture Is Nothing OrElse CultureInfo.CurrentUICulture Is Nothing Then
                findings.Add(New DRAVOLIOLocalizationReadinessFinding("DRAVOLIOLocalization.CultureRuntimeUnavailable", "Current culture runtime facts are unavailable.", DRAVOLIOLocalizationReadinessSeverity.Error))
            End If

            ' Counts come from the snapshot. The readiness thresholds are applied separately by
            ' IsReady.
            Return New DRAVOLIOLocalizationReadinessReport(snapshot.CultureCount, snapshot.LocalizedStringCount, snapshot.FormatSampleCount, snapshot.ExpansionSampleCount, snapshot.HasRightToLeftCulture, snapshot.HasMirroredLayoutCulture, findings)
        End Function

        #End Region

    End Class

End Namespace

#End Region
