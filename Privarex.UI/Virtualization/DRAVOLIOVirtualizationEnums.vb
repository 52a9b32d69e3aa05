Namespace Virtualization
''' <summary>
''' Describes the rollout stage of the virtualization foundation.
''' </summary>
Friend Enum DRAVOLIOVirtualizationIntegrationStage
    ''' <summary>
    ''' An unset stage defaults to 0, which is CatalogedCurrentConsumer.
    ''' </summary>
    CatalogedCurrentConsumer = 0
    ReadyForControlledOptIn = 1
    ActiveSharedControllerConsumer = 2
    ComposedSharedControllerConsumer = 3
End Enum

''' <summary>
''' Reasons that can invalidate the cached projection without immediately discarding realized surfaces.
''' </summary>
Friend Enum DRAVOLIOVirtualizationInvalidationReason
    ''' <summary>
    ''' None is 0, so a newly declared reason field holds None.
    ''' </summary>
    None = 0
    ItemCollectionChanged = 1
    ItemExtentChanged = 2
    ViewportChanged = 3
    ThemeChanged = 4
    DensityChanged = 5
    FontChanged = 6
    DpiChanged = 7
    TemplateChanged = 8
    LocalizationChanged = 9
    ManualReset = 10
    RtlChanged = 11
    ControlSizeChanged = 12
End Enum

''' <summary>
''' Distinguishes viewport projection from surface-owned full projection and domain-specific windows.
''' This avoids enabling logical windowing by accident for consumers that currently own scroll and full
''' item state outside the kernel.
''' </summary>
Friend Enum DRAVOLIOVirtualizationProjectionScope
    ''' <summary>
    ''' Being 0, this is the default scope, so an unset scope never turns on logical windowing.
    ''' </summary>
    RenderWindowRealizationOnly = 0
    SurfaceOwnedFullProjection = 1
    DomainSpecificProjectionWindow = 2
End Enum

''' <summary>
''' Selection policy used by adapters that intentionally delegate selection semantics to the virtualization kernel.
''' </summary>
Friend Enum DRAVOLIOVirtualizationSelectionMode
    None = 0
    SingleItem = 1
    Multiple = 2
End Enum
End Namespace
