Imports System.Threading

Namespace FloatRuntime

''' <summary>
''' Shared lock, id counters and the per-slot states of one float runtime. Every slot has a state
''' from the start.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatRuntimeState

    ''' <summary>
    ''' Filled by the constructor with one state per slot value, so lookups for defined slots never
    ''' create a state.
    ''' </summary>
    Private ReadOnly _slots As New Dictionary(Of DRAVOLIOFloatSlot, DRAVOLIOFloatSlotState)()
    ''' <summary>
    ''' The three counters start at zero, so the first id, generation and sequence each come out as
    ''' 1. Interlocked.Increment keeps each value unique without SyncRoot being held.
    ''' </summary>
    Private _lastHandleId As Long
    Private _lastGeneration As Long
    Private _lastQueueSequence As Long

    Friend ReadOnly Property SyncRoot As New Object()

    Friend Sub New()
        ' Enum.GetValues lists each defined member. Members that share a number map to one
        ' dictionary key, and the later assignment overwrites the earlier one.
        For Each slot As DRAVOLIOFloatSlot In [Enum].GetValues(GetType(DRAVOLIOFloatSlot))
            _slots(slot) = New DRAVOLIOFloatSlotState(slot)
        Next
    End Sub

    Friend Function NextHandleId() As Long
        Return Interlocked.Increment(_lastHandleId)
    End Function

    Friend Function NextGeneration() As Long
        Return Interlocked.Increment(_lastGeneration)
    End Function

    Friend Function NextQueueSequence() As Long
        Return Interlocked.Increment(_lastQueueSequence)
    End Function

    Friend Function GetSlotState(slot As DRAVOLIOFloatSlot) As DRAVOLIOFloatSlotState
        Dim state As DRAVOLIOFloatSlotState = Nothing
        ' Only a slot value outside the defined members reaches here. It gets a new empty state,
        ' which is stored for later lookups.
        If Not _slots.TryGetValue(slot, state) Then
            state = New DRAVOLIOFloatSlotState(slot)
            _slots(slot) = state
        End If
        Return state
    End Function

    Friend Function GetAllSlotStates() As List(Of DRAVOLIOFloatSlotState)
        ' Returns a new list each call. The state objects inside it are the same ones the runtime
        ' uses.
        Return New List(Of DRAVOLIOFloatSlotState)(_slots.Values)
    End Function

End Class

End Namespace
