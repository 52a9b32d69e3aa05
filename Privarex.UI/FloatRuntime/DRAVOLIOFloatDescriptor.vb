' Describes one kind of float: its identity, its category, and the slot, scope, layer,
' capabilities and presentation it uses by default, plus flags for queuing, replacing a float from
' the same owner and requiring an owner key. Clone gives callers an independent copy they can
' adjust without touching the original.
Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatDescriptor

    Friend Property Key As String = String.Empty
    Friend Property DisplayName As String = String.Empty
    Friend Property Category As DRAVOLIOFloatCategory = DRAVOLIOFloatCategory.Popup

    Friend Property DefaultSlot As DRAVOLIOFloatSlot = DRAVOLIOFloatSlot.Popup
    Friend Property DefaultScope As DRAVOLIOFloatScope = DRAVOLIOFloatScope.Owner
    Friend Property DefaultLayer As DRAVOLIOFloatLayerLevel = DRAVOLIOFloatLayerLevel.Interactive
    Friend Property Capabilities As DRAVOLIOFloatCapabilities = DRAVOLIOFloatCapabilities.None
    ''' <summary>
    ''' Each descriptor starts with its own presentation instance, so changing the presentation of
    ''' one new descriptor does not change another.
    ''' </summary>
    Friend Property DefaultPresentation As DRAVOLIOFloatPresentation = New DRAVOLIOFloatPresentation()

    Friend Property CanQueue As Boolean = False
    Friend Property CanReplaceSameOwner As Boolean = False
    Friend Property RequiresOwnerKey As Boolean = True

    ''' <summary>
    ''' Enum, boolean and string values are copied as they stand. The presentation is cloned, so
    ''' edits to the copy's presentation stay out of this descriptor. A Nothing presentation stays
    ''' Nothing.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOFloatDescriptor
        Return New DRAVOLIOFloatDescriptor() With {
            .Key = Key,
            .DisplayName = DisplayName,
            .Category = Category,
            .DefaultSlot = DefaultSlot,
            .DefaultScope = DefaultScope,
            .DefaultLayer = DefaultLayer,
            .Capabilities = Capabilities,
            .DefaultPresentation = If(DefaultPresentation Is Nothing, Nothing, DefaultPresentation.Clone()),
            .CanQueue = CanQueue,
            .CanReplaceSameOwner = CanReplaceSameOwner,
            .RequiresOwnerKey = RequiresOwnerKey
        }
    End Function

End Class
End Namespace
