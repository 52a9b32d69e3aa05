Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel

Namespace Layout

    ''' <summary>
    ''' Result of the layout surface boundary audit: the status, the facts it was built from and
    ''' the roles that resolved.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSurfaceBoundaryReport

        Friend Sub New(status As DRAVOLIOLayoutSurfaceBoundaryStatus,
                       hasNeutralLayoutSurfaceRole As Boolean,
                       hasNoRenderingSurfaceRoleDependency As Boolean,
                       hasCompleteRoleCoverage As Boolean,
                       hasValidSurfaceMetrics As Boolean,
                       resolvedRoles As IEnumerable(Of DRAVOLIOLayoutSurfaceRole),
                       summary As String)
            Me.Status = status
            ' A Nothing summary becomes String.Empty, so callers can format or concatenate Summary
            ' without a null check.
            Me.Summary = If(summary, String.Empty)
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOLayoutSurfaceBoundaryStatus
        Friend ReadOnly Property Summary As String

        ''' <summary>
        ''' Derived only from Status: the Complete value gives True and every other status value
        ''' gives False.
        ''' </summary>
        Friend ReadOnly Property IsComplete As Boolean
            Get
                Return Status = DRAVOLIOLayoutSurfaceBoundaryStatus.Complete
            End Get
        End Property

    End Class

End Namespace
