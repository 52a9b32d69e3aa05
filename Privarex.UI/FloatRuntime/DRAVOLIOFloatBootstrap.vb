Namespace FloatRuntime

''' <summary>
''' Registers the descriptors of the library's own floats: dialogs and panels hold the main modal
''' slot, menus, lists and pickers the popup slot, tooltips and toasts their own slots.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatBootstrap

    ''' <summary>
    ''' Only shared members are used, so the private constructor keeps the class from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Flags for the dialog-like floats: pointer, keyboard and text input, ModalBlocking, Escape
    ''' dismissal, focus ownership and Queueable. It has neither OutsideDismiss nor Replaceable, so
    ''' these floats take neither flag unless one is added to them, as the Drawer entry does with
    ''' OutsideDismiss.
    ''' </summary>
    Private Const ModalInput As DRAVOLIOFloatCapabilities =
        DRAVOLIOFloatCapabilities.PointerInput Or DRAVOLIOFloatCapabilities.KeyboardInput Or
        DRAVOLIOFloatCapabilities.TextInput Or DRAVOLIOFloatCapabilities.ModalBlocking Or
        DRAVOLIOFloatCapabilities.EscapeDismiss Or DRAVOLIOFloatCapabilities.OwnsFocus Or
        DRAVOLIOFloatCapabilities.Queueable

    ''' <summary>
    ''' Flags for menus and popups. Compared with ModalInput, this set adds OutsideDismiss and
    ''' Replaceable but drops TextInput, ModalBlocking and Queueable.
    ''' </summary>
    Private Const PopupInput As DRAVOLIOFloatCapabilities =
        DRAVOLIOFloatCapabilities.PointerInput Or DRAVOLIOFloatCapabilities.KeyboardInput Or
        DRAVOLIOFloatCapabilities.OutsideDismiss Or DRAVOLIOFloatCapabilities.EscapeDismiss Or
        DRAVOLIOFloatCapabilities.Replaceable Or DRAVOLIOFloatCapabilities.OwnsFocus

    ''' <summary>
    ''' These are the same sixteen keys that RegisterDefaultFloats registers, in the same order.
    ''' Nothing ties the two lists together, so a key added to or removed from one must be changed
    ''' in the other by hand.
    ''' </summary>
    Friend Shared ReadOnly Property DefaultFloatKeys As String() = {
        "DRAVOLIO.MessageBox", "DRAVOLIO.Panel", "DRAVOLIO.FileExplorer", "DRAVOLIO.FilePicker",
        "DRAVOLIO.Progress", "DRAVOLIO.Drawer", "DRAVOLIO.DropDownMenu", "DRAVOLIO.MenuBar.DropDownMenu",
        "DRAVOLIO.ContextMenu", "DRAVOLIO.FileExplorer.ViewModeMenu", "DRAVOLIO.DropDownList",
        "DRAVOLIO.Popover", "DRAVOLIO.DatePicker.Calendar", "DRAVOLIO.TimePicker.Clock",
        "DRAVOLIO.Tooltip", "DRAVOLIO.Toast"}

    ''' <summary>
    ''' A null registry throws. Otherwise the method registers six MainModal descriptors, four
    ''' menus, four popups, one tooltip and one toast.
    ''' </summary>
    Friend Shared Sub RegisterDefaultFloats(registry As DRAVOLIOFloatRegistry)
        If registry Is Nothing Then Throw New ArgumentNullException(NameOf(registry))

        ' The MainModal entries pass canQueue True. Through Register this gives them CanQueue True
        ' and CanReplaceSameOwner False.
        Register(registry, "DRAVOLIO.MessageBox", "Message box", DRAVOLIOFloatCategory.Message, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal, ModalInput, DRAVOLIOFloatPresentationProfiles.Modal(), True)
        Register(registry, "DRAVOLIO.Panel", "Panel", DRAVOLIOFloatCategory.Panel, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal, ModalInput, DRAVOLIOFloatPresentationProfiles.Modal(), True)
        Register(registry, "DRAVOLIO.FileExplorer", "File explorer", DRAVOLIOFloatCategory.Explorer, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal, ModalInput, DRAVOLIOFloatPresentationProfiles.Modal(), True)
        Register(registry, "DRAVOLIO.FilePicker", "File picker", DRAVOLIOFloatCategory.Picker, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal, ModalInput, DRAVOLIOFloatPresentationProfiles.Modal(), True)
        ' Progress has neither KeyboardInput nor OwnsFocus. The focus manager's CaptureForOpening
        ' therefore never puts it on the focus stack, and it lacks EscapeDismiss.
        Register(registry, "DRAVOLIO.Progress", "Progress", DRAVOLIOFloatCategory.Dialog, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal,
                 DRAVOLIOFloatCapabilities.PointerInput Or DRAVOLIOFloatCapabilities.ModalBlocking Or DRAVOLIOFloatCapabilities.Queueable,
                 DRAVOLIOFloatPresentationProfiles.Progress(), True)
        ' Drawer is the only MainModal entry that adds OutsideDismiss on top of ModalInput.
        Register(registry, "DRAVOLIO.Drawer", "Drawer", DRAVOLIOFloatCategory.Panel, DRAVOLIOFloatSlot.MainModal, DRAVOLIOFloatLayerLevel.Modal,
                 ModalInput Or DRAVOLIOFloatCapabilities.OutsideDismiss, DRAVOLIOFloatPresentationProfiles.Drawer(), True)

        ' The four menu keys share the display name "Menu" and differ only in key and in the
        ' profile that ForKey returns. Because canQueue is False, each gets CanReplaceSameOwner
        ' True.
        For Each menuKey In {"DRAVOLIO.DropDownMenu", "DRAVOLIO.MenuBar.DropDownMenu", "DRAVOLIO.ContextMenu", "DRAVOLIO.FileExplorer.ViewModeMenu"}
            Register(registry, menuKey, "Menu", DRAVOLIOFloatCategory.Menu, DRAVOLIOFloatSlot.Popup, DRAVOLIOFloatLayerLevel.Interactive, PopupInput, DRAVOLIOFloatPresentationProfiles.ForKey(menuKey), False)
        Next
        ' The popup keys follow the same pattern as the menus, under the display name "Popup" and
        ' the Popup category.
        For Each popupKey In {"DRAVOLIO.DropDownList", "DRAVOLIO.Popover", "DRAVOLIO.DatePicker.Calendar", "DRAVOLIO.TimePicker.Clock"}
            Register(registry, popupKey, "Popup", DRAVOLIOFloatCategory.Popup, DRAVOLIOFloatSlot.Popup, DRAVOLIOFloatLayerLevel.Interactive, PopupInput, DRAVOLIOFloatPresentationProfiles.ForKey(popupKey), False)
        Next

        ' Tooltip carries only Replaceable, with no pointer or keyboard flag. The focus manager
        ' skips it for the same reason it skips Progress.
        Register(registry, "DRAVOLIO.Tooltip", "Tooltip", DRAVOLIOFloatCategory.Passive, DRAVOLIOFloatSlot.Tooltip, DRAVOLIOFloatLayerLevel.Passive,
                 DRAVOLIOFloatCapabilities.Replaceable, DRAVOLIOFloatPresentationProfiles.Tooltip(), False)
        ' Toast goes to the System slot and gets PointerInput and Replaceable, but no keyboard or
        ' focus flags.
        Register(registry, "DRAVOLIO.Toast", "Toast", DRAVOLIOFloatCategory.Toast, DRAVOLIOFloatSlot.System, DRAVOLIOFloatLayerLevel.Passive,
                 DRAVOLIOFloatCapabilities.PointerInput Or DRAVOLIOFloatCapabilities.Replaceable, DRAVOLIOFloatPresentationProfiles.Toast(), False)
    End Sub

    ''' <summary>
    ''' Every descriptor built here gets Owner scope and RequiresOwnerKey True. As a result, the
    ''' policy engine's CanShow rejects any request for these keys whose owner token is empty.
    ''' CanReplaceSameOwner is always the negation of canQueue.
    ''' </summary>
    Private Shared Sub Register(registry As DRAVOLIOFloatRegistry,
                                key As String,
                                displayName As String,
                                category As DRAVOLIOFloatCategory,
                                slot As DRAVOLIOFloatSlot,
                                layer As DRAVOLIOFloatLayerLevel,
                                capabilities As DRAVOLIOFloatCapabilities,
                                presentation As DRAVOLIOFloatPresentation,
                                canQueue As Boolean)
        registry.Register(New DRAVOLIOFloatDescriptor() With {
            .Key = key,
            .DisplayName = displayName,
            .Category = category,
            .DefaultSlot = slot,
            .DefaultScope = DRAVOLIOFloatScope.Owner,
            .DefaultLayer = layer,
            .Capabilities = capabilities,
            .DefaultPresentation = presentation,
            .CanQueue = canQueue,
            .CanReplaceSameOwner = Not canQueue,
            .RequiresOwnerKey = True
        })
    End Sub

End Class

End Namespace
