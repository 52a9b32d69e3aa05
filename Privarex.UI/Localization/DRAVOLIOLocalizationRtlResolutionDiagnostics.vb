' Tracks the fallbacks taken while resolving RTL direction and layout for a culture. Callers
' report a fallback through RecordFallback. It normalizes the inputs, updates a shared count and
' the last-fallback fields under one lock, and publishes a diagnostic-only
' DRAVOLIORuntimeFaultRecord to DRAVOLIORuntimeFaultChannel. GetReport copies that shared state
' into an immutable DRAVOLIOLocalizationRtlResolutionDiagnosticReport, and ResetForTests clears
' it. Only three of the enum's codes are accepted; any other code is dropped without being counted
' or published.
Imports System.Runtime.CompilerServices
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Timing

#Region "DRAVOLIOLocalizationRtlResolutionDiagnosticCode"

Namespace Localization

    ''' <summary>
    ''' Classifies localization directionality resolution faults surfaced through runtime diagnostics.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationRtlResolutionDiagnosticCode

        ''' <summary>
        ''' Marks the absence of a diagnostic: RecordFallback ignores it and GetReport reports it as
        ''' an empty code string.
        ''' </summary>
        None = 0

        ''' <summary>
        ''' The requested culture could not be resolved and the shared contract fell back to the default product culture.
        ''' </summary>
        CultureResolutionFallback = 1

        ''' <summary>
        ''' The requested culture used an unsupported direction or layout tag and the shared contract used a safe fallback.
        ''' </summary>
        UnsupportedDirectionTag = 2

        ''' <summary>
        ''' A focused child preview was forced to read right-to-left while requesting mirrored layout.
        ''' </summary>
        MixedContentDirectionWithMirroredLayout = 3

        ''' <summary>
        ''' A right-to-left culture the catalog does not support fell back to a supported culture.
        ''' </summary>
        UnsupportedRtlCultureFallback = 4

        ''' <summary>
        ''' An invalid culture name fell back to the default product culture.
        ''' </summary>
        InvalidCultureFallback = 5

        ''' <summary>
        ''' Resolving the right-to-left direction threw and a safe fallback was used.
        ''' </summary>
        RuntimeRtlResolutionException = 6

    End Enum

End Namespace

#End Region

#Region "DRAVOLIOLocalizationRtlResolutionDiagnosticReport"

Namespace Localization

    ''' <summary>
    ''' Describes the most recent RTL resolution fallback diagnostic.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRtlResolutionDiagnosticReport

        #Region "Constructors"

        ''' <summary>
        ''' Null strings become empty and a negative count is clamped to zero, so consumers never
        ''' see Nothing.
        ''' </summary>
        Friend Sub New(ByVal capturedUtc As DateTimeOffset, ByVal fallbackCount As Integer, ByVal lastDiagnosticCode As String, ByVal lastRequestedCultureName As String, ByVal lastFallbackCultureName As String, ByVal lastSource As String, ByVal lastReason As String)
            Me.CapturedUtc = capturedUtc
            Me.FallbackCount = Math.Max(0, fallbackCount)
            Me.LastDiagnosticCode = If(lastDiagnosticCode, String.Empty)
            Me.LastRequestedCultureName = If(lastRequestedCultureName, String.Empty)
            Me.LastFallbackCultureName = If(lastFallbackCultureName, String.Empty)
            Me.LastSource = If(lastSource, String.Empty)
            Me.LastReason = If(lastReason, String.Empty)
        End Sub

        #End Region

        #Region "Properties"

        Friend ReadOnly Property CapturedUtc() As DateTimeOffset

        Friend ReadOnly Property FallbackCount() As Integer

        Friend ReadOnly Property LastDiagnosticCode() As String

        Friend ReadOnly Property LastFallbackCultureName() As String

        Friend ReadOnly Property LastReason() As String

        Friend ReadOnly Property LastRequestedCultureName() As String

        Friend ReadOnly Property LastSource() As String

        Friend ReadOnly Property HasFallbacks() As Boolean
            Get
                Return FallbackCount > 0
            End Get
        End Property

        #End Region

    End Class

End Namespace

#End Region

#Region "DRAVOLIOLocalizationRtlResolutionDiagnostics"

Namespace Localization

    ''' <summary>
    ''' Records RTL/layout-direction resolution fallback behavior through the released diagnostic channel.
    ''' </summary>
    ''' <remarks>
    ''' The recorder publishes a diagnostic-only <see cref="DRAVOLIORuntimeFaultRecord"/>; it never rethrows and never alters visual state.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOLocalizationRtlResolutionDiagnostics

        #Region "Private Constants"

        ''' <summary>
        ''' Joined with the code name to form the record's context, for example
        ''' Localization.RtlResolutionFallback.UnsupportedDirectionTag.
        ''' </summary>
        Private Const ContextPrefix As String = "Localization.RtlResolutionFallback."
        ''' <summary>
        ''' Reported as the record's exception type name, although no exception object is ever
        ''' created.
        ''' </summary>
        Private Const SyntheticExceptionTypeName As String = "Privarex.UI.Localization.DRAVOLIOLocalizationRtlResolutionFallback"

        #End Region

        #Region "Private Variables"

        ''' <summary>
        ''' Shared by all callers. Every read and write of these fields in the methods below happens
        ''' inside SyncLock SyncRoot, so the count and the last-fallback details stay consistent
        ''' with each other.
        ''' </summary>
        Private Shared _fallbackCount As Integer
        Private Shared ReadOnly SyncRoot As New Object()
        Private Shared _lastDiagnosticCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None
        Private Shared _lastRequestedCultureName As String = String.Empty
        Private Shared _lastFallbackCultureName As String = String.Empty
        Private Shared _lastSource As String = String.Empty
        Private Shared _lastReason As String = String.Empty

        #End Region

        #Region "Constructors"

        Private Sub New()
        End Sub

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' Blank inputs get defaults: fallback culture en-US, a source taken from the
        ''' compiler-supplied caller name or else Localization.RtlResolution, and a generic reason.
        ''' The requested culture may stay empty. Example: RecordFallback(" ar-XX ", Nothing, "",
        ''' CultureResolutionFallback, Nothing) called from a member named Apply records requested
        ''' ar-XX, fallback en-US and source Apply.
        ''' </summary>
        Friend Shared Sub RecordFallback(ByVal requestedCultureName As String, ByVal fallbackCultureName As String, ByVal source As String, ByVal diagnosticCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode, ByVal reason As String, <CallerMemberName> Optional ByVal memberName As String = Nothing, <CallerFilePath> Optional ByVal sourceFile As String = Nothing, <CallerLineNumber> Optional ByVal sourceLine As Integer = 0)

            Dim normalizedCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode = NormalizeCode(diagnosticCode)
            If normalizedCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None Then Return

            Dim normalizedRequested As String = Normalize(requestedCultureName)
            Dim normalizedFallback As String = Normalize(fallbackCultureName)
            If normalizedFallback.Length = 0 Then normalizedFallback = "en-US"

            Dim normalizedSource As String = Normalize(source)
            If normalizedSource.Length = 0 Then normalizedSource = If(memberName, "Localization.RtlResolution")

            Dim normalizedReason As String = Normalize(reason)
            If normalizedReason.Length = 0 Then normalizedReason = "Localization/RTL resolution fell back to the default product culture."

            ' The count and the last-* fields change together under the lock. currentCount is
            ' captured there so the record carries this call's own occurrence number, and
            ' currentCount = 1 marks the first fallback since start or reset.
            Dim currentCount As Integer
            SyncLock SyncRoot
                _fallbackCount += 1
                currentCount = _fallbackCount
                _lastDiagnosticCode = normalizedCode
                _lastRequestedCultureName = normalizedRequested
                _lastFallbackCultureName = normalizedFallback
                _lastSource = normalizedSource
                _lastReason = normalizedReason
            End SyncLock

            ' Publishing happens after the lock is released, so the channel is never called while
            ' SyncRoot is held. As a result, concurrent calls may publish in a different order
            ' than their counts.
            DRAVOLIORuntimeFaultChannel.Publish(New DRAVOLIORuntimeFaultRecord(DRAVOLIOTimeProvider.UtcNowOffset(), DRAVOLIOExceptionSeverity.Recoverable, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, ContextPrefix & normalizedCode.ToString(), If(sourceFile, "<unknown>"), sourceLine, SyntheticExceptionTypeName, BuildMessage(normalizedRequested, normalizedFallback, normalizedSource, normalizedReason), currentCount, currentCount = 1))
        End Sub

        ''' <summary>
        ''' CapturedUtc is the time of this call, not the time of the last fallback.
        ''' </summary>
        Friend Shared Function GetReport() As DRAVOLIOLocalizationRtlResolutionDiagnosticReport

            SyncLock SyncRoot
                Return New DRAVOLIOLocalizationRtlResolutionDiagnosticReport(DRAVOLIOTimeProvider.UtcNowOffset(), _fallbackCount, If(_lastDiagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None, String.Empty, _lastDiagnosticCode.ToString()), _lastRequestedCultureName, _lastFallbackCultureName, _lastSource, _lastReason)
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the recorder to its initial state, so each test starts with a zero count and
        ''' empty details.
        ''' </summary>
        Friend Shared Sub ResetForTests()

            SyncLock SyncRoot
                _fallbackCount = 0
                _lastDiagnosticCode = DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None
                _lastRequestedCultureName = String.Empty
                _lastFallbackCultureName = String.Empty
                _lastSource = String.Empty
                _lastReason = String.Empty
            End SyncLock
        End Sub

        ''' <summary>
        ''' Passes through only CultureResolutionFallback, UnsupportedDirectionTag and
        ''' MixedContentDirectionWithMirroredLayout. The other three named codes and any undefined
        ''' value map to None, which RecordFallback then discards.
        ''' </summary>
        Private Shared Function NormalizeCode(ByVal diagnosticCode As DRAVOLIOLocalizationRtlResolutionDiagnosticCode) As DRAVOLIOLocalizationRtlResolutionDiagnosticCode

            Select Case diagnosticCode
                Case DRAVOLIOLocalizationRtlResolutionDiagnosticCode.CultureResolutionFallback, DRAVOLIOLocalizationRtlResolutionDiagnosticCode.UnsupportedDirectionTag, DRAVOLIOLocalizationRtlResolutionDiagnosticCode.MixedContentDirectionWithMirroredLayout
                    Return diagnosticCode
                Case Else
                    Return DRAVOLIOLocalizationRtlResolutionDiagnosticCode.None
            End Select
        End Function

        ''' <summary>
        ''' Produces a single key=value line, for example RequestedCulture=ar-XX;
        ''' FallbackCulture=en-US; Source=Apply; Reason=...
        ''' </summary>
        Private Shared Function BuildMessage(ByVal requestedCultureName As String, ByVal fallbackCultureName As String, ByVal source As String, ByVal reason As String) As String

            Return "RequestedCulture=" & (If(requestedCultureName, String.Empty)) & "; FallbackCulture=" & (If(fallbackCultureName, String.Empty)) & "; Source=" & (If(source, String.Empty)) & "; Reason=" & (If(reason, String.Empty))
        End Function

        Private Shared Function Normalize(ByVal value As String) As String

            Return (If(value, String.Empty)).Trim()
        End Function

        #End Region

    End Class

End Namespace

#End Region
