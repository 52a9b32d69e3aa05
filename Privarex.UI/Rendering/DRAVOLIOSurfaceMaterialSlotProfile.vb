Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' A named set of slot assignments (for example the media surface profile).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotProfile

        Private ReadOnly _assignments As DRAVOLIOSurfaceMaterialSlotAssignment()

        Friend Sub New(id As String, displayName As String, notes As String, assignments As IEnumerable(Of DRAVOLIOSurfaceMaterialSlotAssignment))
            Me.Id = If(id, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty)
            Me.Notes = If(notes, String.Empty)
            _assignments = If(assignments Is Nothing, Array.Empty(Of DRAVOLIOSurfaceMaterialSlotAssignment)(), assignments.ToArray())
        End Sub

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Notes As String

        ''' <summary>A copy of the assignments, so callers cannot change the profile.</summary>
        Friend Function Assignments() As DRAVOLIOSurfaceMaterialSlotAssignment()
            Return DirectCast(_assignments.Clone(), DRAVOLIOSurfaceMaterialSlotAssignment())
        End Function

    End Class

End Namespace
