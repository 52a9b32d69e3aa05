Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Verification

    ''' <summary>
    ''' The result of one render-verification run: the artifact directories and one entry per
    ''' compared scenario, with counts by outcome.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIORenderVerificationSnapshot

        Private ReadOnly _entries As ReadOnlyCollection(Of DRAVOLIORenderVerificationEntry)

        ''' <summary>
        ''' Nothing directories become empty strings. Entries are filtered for Nothing and copied
        ''' into a new list before being wrapped, so every count below covers only real entries, and
        ''' later changes to the caller's sequence are not seen.
        ''' </summary>
        Friend Sub New(outputDirectory As String, baselineDirectory As String, currentDirectory As String, differenceDirectory As String, entries As IEnumerable(Of DRAVOLIORenderVerificationEntry))
            Me.OutputDirectory = If(outputDirectory, String.Empty)
            Me.CurrentDirectory = If(currentDirectory, String.Empty)
            _entries = New ReadOnlyCollection(Of DRAVOLIORenderVerificationEntry)(If(entries, Array.Empty(Of DRAVOLIORenderVerificationEntry)()).Where(Function(entry) entry IsNot Nothing).ToList())
        End Sub

        Public ReadOnly Property OutputDirectory As String
        Public ReadOnly Property CurrentDirectory As String

        Public ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' This counts entries after the null filtering, so it can be smaller than the sequence
        ''' passed to the constructor.
        ''' </summary>
        Public ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Public ReadOnly Property PassedCount As Integer
            Get
                Return CountOutcome(DRAVOLIORenderVerificationOutcome.Passed)
            End Get
        End Property

        Public ReadOnly Property SeededCount As Integer
            Get
                Return CountOutcome(DRAVOLIORenderVerificationOutcome.BaselineSeeded)
            End Get
        End Property

        Public ReadOnly Property FailedCount As Integer
            Get
                Return CountOutcome(DRAVOLIORenderVerificationOutcome.Failed)
            End Get
        End Property

        Public ReadOnly Property InvalidCount As Integer
            Get
                Return CountOutcome(DRAVOLIORenderVerificationOutcome.Invalid)
            End Get
        End Property

        ''' <summary>Seeded baselines wait for approval.</summary>
        Public ReadOnly Property RequiresApproval As Boolean
            Get
                ' This can be True at the same time as Passed is False. For example, 5 entries
                ' with 4 Passed and 1 BaselineSeeded give RequiresApproval True and Passed False,
                ' because seeded entries are not counted as passed.
                Return SeededCount > 0
            End Get
        End Property

        ''' <summary>At least one entry, and every entry matched its baseline.</summary>
        Public ReadOnly Property Passed As Boolean
            Get
                ' The EntryCount check stops an empty run from passing, since 0 passed out of 0
                ' entries would otherwise satisfy the equality.
                Return EntryCount > 0 AndAlso PassedCount = EntryCount
            End Get
        End Property

        ''' <summary>
        ''' Each outcome property calls this, so every read is a full scan of the entries. Cache the
        ''' result when reading it repeatedly, for example inside a loop.
        ''' </summary>
        Private Function CountOutcome(outcome As DRAVOLIORenderVerificationOutcome) As Integer
            Return _entries.Where(Function(entry) entry.Outcome = outcome).Count()
        End Function

    End Class

End Namespace
