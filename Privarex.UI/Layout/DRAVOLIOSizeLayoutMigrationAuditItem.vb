Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' One control row of the migration audit: the contract surfaces it should expose, the ones
    ''' it does, and the resulting status. Nothing strings become empty.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutMigrationAuditItem

        Friend Sub New(controlName As String, category As String, expectedSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface, actualSurfaces As DRAVOLIOSizeLayoutMigrationAuditSurface, status As DRAVOLIOSizeLayoutMigrationAuditStatus, note As String)
            Me.Category = If(category, String.Empty)
            Me.Status = status
            Me.Note = If(note, String.Empty)
        End Sub

        Friend ReadOnly Property Category As String
        Friend ReadOnly Property Status As DRAVOLIOSizeLayoutMigrationAuditStatus
        Friend ReadOnly Property Note As String

    End Class

End Namespace
