Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Privarex.UI.Quality

Namespace Verification

    ''' <summary>
    ''' Element coverage of all component descriptors, with counts by state and the component
    ''' relation graph. Unclassified, changed, invalid and missing-snapshot rows block.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageReport

        ''' <summary>
        ''' Holds the coverage rows and the component graph and derives every count from the rows on
        ''' each read. The constructor drops null rows and copies the rest into a read-only list, so
        ''' later changes to the caller's collection do not reach the report. Each count property
        ''' filters that list by state through CountState. BlockingCount adds the unclassified,
        ''' changed, missing-snapshot and invalid counts, so matched, visual-review and
        ''' contract-proof rows never block.
        ''' </summary>
        Private ReadOnly _entries As ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageEntry)

        Friend Sub New(entries As IEnumerable(Of DRAVOLIORenderVerificationElementCoverageEntry), graphReport As DRAVOLIOComponentGraph)
            ' A Nothing sequence gives an empty report, in which ComponentCount and every state
            ' count read 0.
            _entries = New ReadOnlyCollection(Of DRAVOLIORenderVerificationElementCoverageEntry)(If(entries, Array.Empty(Of DRAVOLIORenderVerificationElementCoverageEntry)()).Where(Function(entry) entry IsNot Nothing).ToList())
            Me.GraphReport = graphReport
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIORenderVerificationElementCoverageEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' The graph is stored as given and may be Nothing.
        ''' </summary>
        Friend ReadOnly Property GraphReport As DRAVOLIOComponentGraph

        Friend ReadOnly Property ComponentCount As Integer
            Get
                ' Counts rows after null removal, one for each coverage item the builder kept.
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property ChangedCount As Integer
            Get
                Return CountState(DRAVOLIORenderVerificationElementCoverageState.Changed)
            End Get
        End Property

        Friend ReadOnly Property MissingSnapshotCount As Integer
            Get
                Return CountState(DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot)
            End Get
        End Property

        Friend ReadOnly Property UnclassifiedCount As Integer
            Get
                Return CountState(DRAVOLIORenderVerificationElementCoverageState.Unclassified)
            End Get
        End Property

        Friend ReadOnly Property BlockingCount As Integer
            Get
                ' Example: 2 unclassified, 1 changed, 4 missing-snapshot and 0 invalid rows give
                ' 7.
                Return UnclassifiedCount + ChangedCount + MissingSnapshotCount + CountState(DRAVOLIORenderVerificationElementCoverageState.Invalid)
            End Get
        End Property

        ''' <summary>For example "42 component(s): 30 matched, 2 visual review, 0 changed, 0 invalid, 4 missing snapshot, 6 contract proof, 0 unclassified."</summary>
        Friend ReadOnly Property Summary As String
            Get
                ' Each count is formatted with the invariant culture, so the text does not change
                ' with the user's locale; the seven state counts add up to ComponentCount when
                ' every row carries one of these seven states.
                Return ComponentCount.ToString(CultureInfo.InvariantCulture) & " component(s): " &
                    CountState(DRAVOLIORenderVerificationElementCoverageState.Matched).ToString(CultureInfo.InvariantCulture) & " matched, " &
                    CountState(DRAVOLIORenderVerificationElementCoverageState.VisualReview).ToString(CultureInfo.InvariantCulture) & " visual review, " &
                    ChangedCount.ToString(CultureInfo.InvariantCulture) & " changed, " &
                    CountState(DRAVOLIORenderVerificationElementCoverageState.Invalid).ToString(CultureInfo.InvariantCulture) & " invalid, " &
                    MissingSnapshotCount.ToString(CultureInfo.InvariantCulture) & " missing snapshot, " &
                    CountState(DRAVOLIORenderVerificationElementCoverageState.ContractProof).ToString(CultureInfo.InvariantCulture) & " contract proof, " &
                    UnclassifiedCount.ToString(CultureInfo.InvariantCulture) & " unclassified."
            End Get
        End Property

        Private Function CountState(state As DRAVOLIORenderVerificationElementCoverageState) As Integer
            ' A linear scan on each call; Summary runs it seven times.
            Return _entries.Where(Function(entry) entry.State = state).Count()
        End Function

    End Class

End Namespace
