Imports Privarex.UI.Application
Imports Privarex.UI.Diagnostics

Namespace Tests

    ''' <summary>
    ''' The packed consumer probe's diagnostics read (PrivarexUIPackedConsumerProbe), after a fault is recorded.
    ''' </summary>
    Public Class ProbeTests

        ''' <summary>
        ''' The unique context string lets the test find its own fault among faults that other tests
        ''' record in the shared application diagnostics. A snapshot requested with 32 must be
        ''' read-only and hold at most 32 recent faults. A request for 0 must return none.
        ''' </summary>
        <Fact>
        Public Sub DiagnosticsSnapshotListsARecordedFaultWithinItsLimit()
            Dim context = "ProbeTests." & Guid.NewGuid().ToString("N")

            DRAVOLIOExceptionSilencer.SwallowRenderFallback(New InvalidOperationException("probe fault"), context)
            Dim snapshot = DRAVOLIOApplication.Diagnostics.GetSnapshot(32)

            Assert.True(snapshot.IsReadOnlySnapshot)
            Assert.True(snapshot.HasFaults)
            Assert.Contains(snapshot.RecentFaults, Function(f) f.Context.Contains(context) AndAlso f.ExceptionTypeName.EndsWith("InvalidOperationException"))
            Assert.True(snapshot.RecentFaults.Count <= 32)
            Assert.Empty(DRAVOLIOApplication.Diagnostics.GetSnapshot(0).RecentFaults)
        End Sub

    End Class

End Namespace
