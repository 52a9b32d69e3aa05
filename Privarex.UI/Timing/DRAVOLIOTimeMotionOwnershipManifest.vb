' Keeps a read-only catalogue of the components that own time or motion. Each record states which
' clocks the component reads, whether it owns a scheduling boundary, and whether it is an approved
' raw-timer exception. CreateDefault builds the fixed set of eight records through the private
' constructor. The constructor drops Nothing entries and copies the rest into a read-only wrapper,
' so later changes to the source sequence do not reach the manifest. HasRequiredOwnershipCoverage
' and FindById are the query side: coverage asks FindById for each required id in turn. Ids are
' matched trimmed and case-insensitively.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Namespace Timing
Friend NotInheritable Class DRAVOLIOTimeMotionOwnershipManifest
    Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOTimeMotionOwnershipRecord)

    ''' <summary>
    ''' Private, so instances come only from CreateDefault. A Nothing sequence yields an empty
    ''' manifest.
    ''' </summary>
    Private Sub New(ByVal records As IEnumerable(Of DRAVOLIOTimeMotionOwnershipRecord))
        Dim values As New List(Of DRAVOLIOTimeMotionOwnershipRecord)()
        If records IsNot Nothing Then
            Dim enumerator As IEnumerator(Of DRAVOLIOTimeMotionOwnershipRecord) = Nothing
            Try
                enumerator = records.GetEnumerator()
                While enumerator.MoveNext()
                    Dim record As DRAVOLIOTimeMotionOwnershipRecord = enumerator.Current
                    If record IsNot Nothing Then
                        values.Add(record)
                    End If
                End While
            Finally
                If enumerator IsNot Nothing Then
                    enumerator.Dispose()
                End If
            End Try
        End If
        ' Copying through ToArray before wrapping detaches the stored list from the caller's list.
        _records = New ReadOnlyCollection(Of DRAVOLIOTimeMotionOwnershipRecord)(values.ToArray())
    End Sub

    Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOTimeMotionOwnershipRecord)
        Get
            Return _records
        End Get
    End Property

    Friend ReadOnly Property Count As Integer
        Get
            Return _records.Count
        End Get
    End Property

    Friend ReadOnly Property HasRequiredOwnershipCoverage As Boolean
        Get
            ' Checks only that each of the eight ids is present. It does not check the flags or
            ' IsStructurallyValid, and duplicate ids still count as covered.
            Return Not FindById("time-provider") Is Nothing AndAlso
                   Not FindById("visual-clock") Is Nothing AndAlso
                   Not FindById("interaction-clock") Is Nothing AndAlso
                   Not FindById("host-frame-scheduler") Is Nothing AndAlso
                   Not FindById("motion-frame-clock") Is Nothing AndAlso
                   Not FindById("host-visual-pulse") Is Nothing AndAlso
                   Not FindById("scroll-repeat-clock") Is Nothing AndAlso
                   Not FindById("dwm-shadow-delay") Is Nothing
        End Get
    End Property

    Friend Function FindById(ByVal ownerId As String) As DRAVOLIOTimeMotionOwnershipRecord
        ' A Nothing or all-blank id returns Nothing without scanning. Trimming matches the
        ' trimming done when a record stores its OwnerId.
        Dim normalizedOwnerId As String = If(ownerId, String.Empty).Trim()
        If normalizedOwnerId.Length = 0 Then
            Return Nothing
        End If

        Dim enumerator As IEnumerator(Of DRAVOLIOTimeMotionOwnershipRecord) = Nothing
        Try
            enumerator = _records.GetEnumerator()
            While enumerator.MoveNext()
                Dim record As DRAVOLIOTimeMotionOwnershipRecord = enumerator.Current
                ' With duplicate ids, the first record in list order wins.
                If record IsNot Nothing AndAlso String.Equals(record.OwnerId, normalizedOwnerId, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            End While
        Finally
            If enumerator IsNot Nothing Then
                enumerator.Dispose()
            End If
        End Try
        Return Nothing
    End Function

    Friend Shared Function CreateDefault() As DRAVOLIOTimeMotionOwnershipManifest
        Dim records As New List(Of DRAVOLIOTimeMotionOwnershipRecord)()
        ' Arguments in order: id, display name, central provider, visual clock, interaction clock,
        ' scheduling boundary, approved timer exception, exception reason.
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("time-provider", "DRAVOLIOTimeProvider", True, False, False, False, False, String.Empty))
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("visual-clock", "DRAVOLIOVisualClock", True, True, False, False, False, String.Empty))
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("interaction-clock", "DRAVOLIOInteractionClock", True, False, True, False, False, String.Empty))
        ' Only the scheduling-boundary flag is set here. That is enough for the record to count as
        ' structurally valid.
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("host-frame-scheduler", "DRAVOLIOSkiaFrameScheduler", False, False, False, True, False, String.Empty))
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("motion-frame-clock", "DRAVOLIOMotionFrameClock", True, True, False, True, False, String.Empty))
        ' Records that set the approved-timer-exception flag also carry a non-blank reason, which
        ' IsStructurallyValid requires.
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("host-visual-pulse", "DRAVOLIOSkiaHostRuntime visual pulse", False, True, False, True, True,
                                                    "Host-owned WinForms timer used only to request low-frequency visual refresh through the official frame scheduler."))
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("scroll-repeat-clock", "DRAVOLIOScrollRepeatClock", False, False, True, True, True,
                                                    "Input hold repeat timer; control-owned repeat pulses must post through the root-owned UI dispatcher and stop on dispatcher rejection instead of falling back to a stale captured SynchronizationContext. If that official dispatcher is supplied and rejects the post, the clock must stop instead of falling back to a captured SynchronizationContext. The captured-context path is reserved only for legacy host-independent direct clock construction. Repeat callback failures are input-boundary faults: they stop the clock and are reported through diagnostics instead of escaping the timer or dispatcher callback."))
        ' Only the exception flag is set, with its required reason.
        records.Add(New DRAVOLIOTimeMotionOwnershipRecord("dwm-shadow-delay", "DRAVOLIODwmShadow delayed apply", False, False, False, False, True,
                                                    "Interop one-shot WinForms timer kept as a shadow application delay and not as a visual Motion owner."))
        Return New DRAVOLIOTimeMotionOwnershipManifest(records)
    End Function
End Class
End Namespace
