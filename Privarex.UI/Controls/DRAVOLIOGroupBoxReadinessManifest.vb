' Holds a fixed set of readiness flags for group-box surface work and reduces them to one IsReady
' verdict. The constructor is private, and inside the class only CreateCurrent calls it.
' CreateCurrent sets the status to Ready, passes True for the surface-policy flag and copies the
' other flags from DRAVOLIOGroupBoxSurfacePolicy's shared properties. The fields are written only
' in the constructor and then exposed through read-only properties, so an instance does not change
' after it is built.
Namespace Controls
Friend NotInheritable Class DRAVOLIOGroupBoxReadinessManifest
    ''' <summary>
    ''' Set once by the constructor; IsReady is False unless this equals
    ''' DRAVOLIOGroupBoxReadinessStatus.Ready.
    ''' </summary>
    Private _Status As DRAVOLIOGroupBoxReadinessStatus
    Private _HasSurfacePolicy As Boolean
    Private _HasSurfaceMaterialRoute As Boolean
    Private _HasChildSlotPolicy As Boolean
    Private _HasTitlePlatePolicy As Boolean
    ''' <summary>
    ''' The two "Absent" flags are True when the named thing is missing, and IsReady needs both of
    ''' them to be True.
    ''' </summary>
    Private _NativeGroupBoxWrapperAbsent As Boolean
    Private _ParallelSurfaceRouteAbsent As Boolean

    ''' <summary>
    ''' Private, so instances come only from CreateCurrent; the arguments are stored as given, with
    ''' no checks.
    ''' </summary>
    Private Sub New(ByVal status As DRAVOLIOGroupBoxReadinessStatus,
                    ByVal hasSurfacePolicy As Boolean,
                    ByVal hasSurfaceMaterialRoute As Boolean,
                    ByVal hasChildSlotPolicy As Boolean,
                    ByVal hasTitlePlatePolicy As Boolean,
                    ByVal nativeGroupBoxWrapperAbsent As Boolean,
                    ByVal parallelSurfaceRouteAbsent As Boolean)
        _Status = status
        _HasSurfacePolicy = hasSurfacePolicy
        _HasSurfaceMaterialRoute = hasSurfaceMaterialRoute
        _HasChildSlotPolicy = hasChildSlotPolicy
        _HasTitlePlatePolicy = hasTitlePlatePolicy
        _NativeGroupBoxWrapperAbsent = nativeGroupBoxWrapperAbsent
        _ParallelSurfaceRouteAbsent = parallelSurfaceRouteAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOGroupBoxReadinessStatus
        Get
            Return _Status
        End Get
    End Property

    Friend ReadOnly Property HasSurfacePolicy As Boolean
        Get
            Return _HasSurfacePolicy
        End Get
    End Property

    Friend ReadOnly Property HasSurfaceMaterialRoute As Boolean
        Get
            Return _HasSurfaceMaterialRoute
        End Get
    End Property

    Friend ReadOnly Property HasChildSlotPolicy As Boolean
        Get
            Return _HasChildSlotPolicy
        End Get
    End Property

    Friend ReadOnly Property HasTitlePlatePolicy As Boolean
        Get
            Return _HasTitlePlatePolicy
        End Get
    End Property

    Friend ReadOnly Property NativeGroupBoxWrapperAbsent As Boolean
        Get
            Return _NativeGroupBoxWrapperAbsent
        End Get
    End Property

    Friend ReadOnly Property ParallelSurfaceRouteAbsent As Boolean
        Get
            Return _ParallelSurfaceRouteAbsent
        End Get
    End Property

    ''' <summary>
    ''' AndAlso stops at the first False operand, so the result is True only when the status is
    ''' Ready and all six Boolean flags are True. For example, ParallelSurfaceRouteAbsent = False
    ''' alone makes IsReady False.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Status = DRAVOLIOGroupBoxReadinessStatus.Ready AndAlso
                   HasSurfacePolicy AndAlso
                   HasSurfaceMaterialRoute AndAlso
                   HasChildSlotPolicy AndAlso
                   HasTitlePlatePolicy AndAlso
                   NativeGroupBoxWrapperAbsent AndAlso
                   ParallelSurfaceRouteAbsent
        End Get
    End Property

    ''' <summary>
    ''' Builds a new manifest on each call. Because every policy property it reads currently returns
    ''' True, the returned manifest reports IsReady = True.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOGroupBoxReadinessManifest
        ' The surface policy flag is passed as a literal True. The other flags are read from
        ' DRAVOLIOGroupBoxSurfacePolicy, so changing any of its properties changes IsReady.
        Return New DRAVOLIOGroupBoxReadinessManifest(
            DRAVOLIOGroupBoxReadinessStatus.Ready,
            True,
            DRAVOLIOGroupBoxSurfacePolicy.HasSurfaceMaterialRoute,
            DRAVOLIOGroupBoxSurfacePolicy.HasChildSlotPolicy,
            DRAVOLIOGroupBoxSurfacePolicy.HasTitlePlatePolicy,
            DRAVOLIOGroupBoxSurfacePolicy.HasNoNativeGroupBoxWrapper,
            DRAVOLIOGroupBoxSurfacePolicy.HasNoParallelSurfaceRoute)
    End Function
End Class
End Namespace
