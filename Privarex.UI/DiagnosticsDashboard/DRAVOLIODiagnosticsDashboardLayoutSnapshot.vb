Option Strict On
Option Explicit On

Namespace DiagnosticsDashboard

    ''' <summary>
    ''' Layout facts that the owning layout surface hands to the dashboard. Empty has no facts;
    ''' FromCounts has facts when it names an owner.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardLayoutSnapshot

        ''' <summary>
        ''' Shared instance with no owner name, so FactsAvailable is False for it.
        ''' </summary>
        Private Shared ReadOnly _empty As New DRAVOLIODiagnosticsDashboardLayoutSnapshot(0L, 0, String.Empty)

        Private Sub New(layoutPassCount As Long, elementCount As Integer, ownerName As String)
            ' Negative counts are clamped to zero, so a pass count of -1 is stored as 0.
            Me.LayoutPassCount = Math.Max(0L, layoutPassCount)
            Me.ElementCount = Math.Max(0, elementCount)
            Me.OwnerName = If(ownerName, String.Empty).Trim()
        End Sub

        Friend Shared ReadOnly Property Empty As DRAVOLIODiagnosticsDashboardLayoutSnapshot
            Get
                Return _empty
            End Get
        End Property

        Friend Shared Function FromCounts(layoutPassCount As Long, elementCount As Integer, ownerName As String) As DRAVOLIODiagnosticsDashboardLayoutSnapshot
            Return New DRAVOLIODiagnosticsDashboardLayoutSnapshot(layoutPassCount, elementCount, ownerName)
        End Function

        Friend ReadOnly Property LayoutPassCount As Long
        Friend ReadOnly Property ElementCount As Integer
        Friend ReadOnly Property OwnerName As String

        Friend ReadOnly Property FactsAvailable As Boolean
            Get
                ' Availability depends only on the owner name: FromCounts(5, 12, "  ") trims the
                ' name to empty and reports no facts despite nonzero counts.
                Return OwnerName.Length > 0
            End Get
        End Property

    End Class

End Namespace
