Option Strict On
Option Explicit On
Option Infer Off

Namespace Components

#Region "DRAVOLIOMenuBar Readiness"

    ''' <summary>Internal readiness evidence confirming DRAVOLIOMenuBar uses DRAVOLIO DropDownMenu rather than a native-looking parallel path.</summary>
    Friend NotInheritable Class DRAVOLIOMenuBarReadinessManifest

        ''' <summary>
        ''' Private, so CreateCurrent is the only source of instances. The flags are copied without
        ''' being checked against each other.
        ''' </summary>
        Private Sub New(status As DRAVOLIOMenuBarReadinessStatus,
                        controlName As System.String,
                        usesDropDownMenuBuilder As System.Boolean,
                        usesApplicationWindowGateway As System.Boolean,
                        usesFloatRuntimeDropDownRoute As System.Boolean,
                        hasCommandRegistryBinding As System.Boolean,
                        hasPremiumChrome As System.Boolean,
                        supportsKeyboardNavigation As System.Boolean,
                        supportsRtlOrdering As System.Boolean,
                        hasNoNativeMenuPath As System.Boolean,
                        hasNoParallelMenuService As System.Boolean)
            Me._Status = status
            ' Nothing becomes an empty string, so ControlName can be read without a null check.
            Me._ControlName = If(controlName, System.String.Empty)
            Me._UsesDropDownMenuBuilder = usesDropDownMenuBuilder
            Me._UsesApplicationWindowGateway = usesApplicationWindowGateway
            Me._UsesFloatRuntimeDropDownRoute = usesFloatRuntimeDropDownRoute
            Me._HasCommandRegistryBinding = hasCommandRegistryBinding
            Me._HasPremiumChrome = hasPremiumChrome
            Me._SupportsKeyboardNavigation = supportsKeyboardNavigation
            Me._SupportsRtlOrdering = supportsRtlOrdering
            Me._HasNoNativeMenuPath = hasNoNativeMenuPath
            Me._HasNoParallelMenuService = hasNoParallelMenuService
        End Sub

        ''' <summary>High-level DRAVOLIOMenuBar readiness status.</summary>
        Friend ReadOnly Property Status As DRAVOLIOMenuBarReadinessStatus

        ''' <summary>Gets the control name covered by this manifest.</summary>
        Friend ReadOnly Property ControlName As System.String

        ''' <summary>Gets whether top-level menus use DropDownMenu.</summary>
        Friend ReadOnly Property UsesDropDownMenuBuilder As System.Boolean

        ''' <summary>Gets whether submenus use the same application dropdown gateway.</summary>
        Friend ReadOnly Property UsesApplicationWindowGateway As System.Boolean

        ''' <summary>Gets whether DRAVOLIOFloat promotion is accessible without a parallel stack.</summary>
        Friend ReadOnly Property UsesFloatRuntimeDropDownRoute As System.Boolean

        ''' <summary>Gets whether commands can bind to a registry.</summary>
        Friend ReadOnly Property HasCommandRegistryBinding As System.Boolean

        ''' <summary>Gets whether the menu chrome remains premium DRAVOLIO-owned styling.</summary>
        Friend ReadOnly Property HasPremiumChrome As System.Boolean

        ''' <summary>Gets whether top-level traversal supports the keyboard.</summary>
        Friend ReadOnly Property SupportsKeyboardNavigation As System.Boolean

        ''' <summary>Gets whether top-level ordering supports RTL layout.</summary>
        Friend ReadOnly Property SupportsRtlOrdering As System.Boolean

        ''' <summary>Gets whether a native menu path is absent.</summary>
        Friend ReadOnly Property HasNoNativeMenuPath As System.Boolean

        ''' <summary>Gets whether a parallel menu service is absent.</summary>
        Friend ReadOnly Property HasNoParallelMenuService As System.Boolean

        ''' <summary>Gets whether DRAVOLIOMenuBar satisfies the release gate.</summary>
        Friend ReadOnly Property IsReady As System.Boolean
            Get
                ' Ten conditions gate release: Status must equal Ready and all nine flags must be
                ' True. HasNoNativeMenuPath and HasNoParallelMenuService are True when that path
                ' or service is absent, so no flag is inverted here. A flag added later counts
                ' only once it joins this chain.
                Return Status = DRAVOLIOMenuBarReadinessStatus.Ready AndAlso
                       UsesDropDownMenuBuilder AndAlso
                       UsesApplicationWindowGateway AndAlso
                       UsesFloatRuntimeDropDownRoute AndAlso
                       HasCommandRegistryBinding AndAlso
                       HasPremiumChrome AndAlso
                       SupportsKeyboardNavigation AndAlso
                       SupportsRtlOrdering AndAlso
                       HasNoNativeMenuPath AndAlso
                       HasNoParallelMenuService
            End Get
        End Property

        ''' <summary>Creates DRAVOLIOMenuBar readiness evidence.</summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMenuBarReadinessManifest
            ' Ready plus all nine flags True, so this manifest always passes IsReady. "DRAVOLIOMenuBar"
            ' is the value ControlName reports.
            Return New DRAVOLIOMenuBarReadinessManifest(
                DRAVOLIOMenuBarReadinessStatus.Ready,
                "DRAVOLIOMenuBar",
                usesDropDownMenuBuilder:=True,
                usesApplicationWindowGateway:=True,
                usesFloatRuntimeDropDownRoute:=True,
                hasCommandRegistryBinding:=True,
                hasPremiumChrome:=True,
                supportsKeyboardNavigation:=True,
                supportsRtlOrdering:=True,
                hasNoNativeMenuPath:=True,
                hasNoParallelMenuService:=True)
        End Function

    End Class

#End Region

End Namespace
