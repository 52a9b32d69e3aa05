Option Strict On
Option Explicit On

Namespace Virtualization

    ''' <summary>
    ''' Hands out container lease ids. A released id goes back to the pool and the next Acquire
    ''' reuses it (last released first) before a new id is created. Ids start at 1.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRecyclePool

        Private ReadOnly _available As New Stack(Of Integer)()
        Private ReadOnly _leased As New HashSet(Of Integer)()
        Private _nextLeaseId As Integer = 1

        Friend ReadOnly Property CreatedLeaseCount As Integer
        Friend ReadOnly Property ReusedLeaseCount As Integer

        Friend ReadOnly Property AvailableLeaseCount As Integer
            Get
                Return _available.Count
            End Get
        End Property

        ''' <summary>Returns a lease id; reused tells whether it came from the pool.</summary>
        Friend Function Acquire(ByRef reused As Boolean) As Integer
            Dim leaseId As Integer
            If _available.Count > 0 Then
                leaseId = _available.Pop()
                reused = True
                _ReusedLeaseCount += 1
            Else
                leaseId = _nextLeaseId
                _nextLeaseId += 1
                reused = False
                _CreatedLeaseCount += 1
            End If
            _leased.Add(leaseId)
            Return leaseId
        End Function

        ''' <summary>An id that is not leased (already released or never issued) is ignored.</summary>
        Friend Sub Release(leaseId As Integer)
            If _leased.Remove(leaseId) Then
                _available.Push(leaseId)
            End If
        End Sub

    End Class

End Namespace
