Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' One control row of the migration audit: the contract surfaces it should expose, the ones
    ''' it does, and the resulting status. Nothing strings become empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditItem

        Friend Sub New(controlName As String, category As String, expectedSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface, actualSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface, status As DRAVOLIOSizeLayoutMigrationAuditStatus, note As String)
            Me.ControlName = If(controlName, String.Empty)
            Me.Category = If(category, String.Empty)
            Me.ExpectedSurfaces = expectedSurfaces
            Me.ActualSurfaces = actualSurfaces
            Me.Status = status
            Me.Note = If(note, String.Empty)
        End Sub

        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property Category As String
        Friend ReadOnly Property ExpectedSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface
        Friend ReadOnly Property ActualSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutMigrationAuditStatus
        Friend ReadOnly Property Note As String

    End Class

End Namespace
