' Records a claim about how menus, context menus and flyouts are built, as a status value plus
' eight flags, and folds them into one IsPremiumAligned answer. The constructor is private, so
' CreateCurrent is the only way to get an instance. It sets every flag to True and the status to
' PremiumAligned. Nothing here inspects the rest of the program, so IsPremiumAligned reflects only
' the constants that CreateCurrent passes.
Namespace Components.DropDownMenu

    ''' <summary>
    ''' Documents the premium alignment contract between DRAVOLIO Menu, DRAVOLIO ContextMenu,
    ''' and the flyout path.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest
        ''' <summary>
        ''' Private so that instances come only from CreateCurrent; a null name is stored as an
        ''' empty string.
        ''' </summary>
        Private Sub New(name As String,
                        status As DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus,
                        preservesPublicMenuApi As Boolean,
                        usesDropDownMenuBuilder As Boolean,
                        contextMenusUseFloatRuntime As Boolean,
                        dropDownMenusUseFloatRuntime As Boolean,
                        menuButtonKeepsToolboxContract As Boolean,
                        menuButtonUsesPremiumChrome As Boolean,
                        hasNoParallelMenuService As Boolean,
                        hasNoNativeContextMenuPath As Boolean)
            Me.Name = If(name, String.Empty)
            Me.Status = status
            Me.PreservesPublicMenuApi = preservesPublicMenuApi
            Me.UsesDropDownMenuBuilder = usesDropDownMenuBuilder
            Me.ContextMenusUseFloatRuntime = contextMenusUseFloatRuntime
            Me.DropDownMenusUseFloatRuntime = dropDownMenusUseFloatRuntime
            Me.MenuButtonKeepsToolboxContract = menuButtonKeepsToolboxContract
            Me.MenuButtonUsesPremiumChrome = menuButtonUsesPremiumChrome
            Me.HasNoParallelMenuService = hasNoParallelMenuService
            Me.HasNoNativeContextMenuPath = hasNoNativeContextMenuPath
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus
        Friend ReadOnly Property PreservesPublicMenuApi As Boolean
        Friend ReadOnly Property UsesDropDownMenuBuilder As Boolean
        Friend ReadOnly Property ContextMenusUseFloatRuntime As Boolean
        Friend ReadOnly Property DropDownMenusUseFloatRuntime As Boolean
        Friend ReadOnly Property MenuButtonKeepsToolboxContract As Boolean
        Friend ReadOnly Property MenuButtonUsesPremiumChrome As Boolean
        Friend ReadOnly Property HasNoParallelMenuService As Boolean
        Friend ReadOnly Property HasNoNativeContextMenuPath As Boolean

        ''' <summary>
        ''' True only when the status is PremiumAligned and all eight flags are True; a single False
        ''' flag or any other status makes it False, and AndAlso stops at the first condition that
        ''' fails.
        ''' </summary>
        Friend ReadOnly Property IsPremiumAligned As Boolean
            Get
                Return Me.Status = DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus.PremiumAligned _
                    AndAlso Me.PreservesPublicMenuApi _
                    AndAlso Me.UsesDropDownMenuBuilder _
                    AndAlso Me.ContextMenusUseFloatRuntime _
                    AndAlso Me.DropDownMenusUseFloatRuntime _
                    AndAlso Me.MenuButtonKeepsToolboxContract _
                    AndAlso Me.MenuButtonUsesPremiumChrome _
                    AndAlso Me.HasNoParallelMenuService _
                    AndAlso Me.HasNoNativeContextMenuPath
            End Get
        End Property

        ''' <summary>
        ''' Builds a new manifest on each call, with all eight flags True and the PremiumAligned
        ''' status, so IsPremiumAligned on the result is True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest
            Return New DRAVOLIOMenuContextFlyoutPremiumAlignmentManifest(
                name:="DRAVOLIO Menu / ContextMenu / Flyout Premium Alignment",
                status:=DRAVOLIOMenuContextFlyoutPremiumAlignmentStatus.PremiumAligned,
                preservesPublicMenuApi:=True,
                usesDropDownMenuBuilder:=True,
                contextMenusUseFloatRuntime:=True,
                dropDownMenusUseFloatRuntime:=True,
                menuButtonKeepsToolboxContract:=True,
                menuButtonUsesPremiumChrome:=True,
                hasNoParallelMenuService:=True,
                hasNoNativeContextMenuPath:=True)
        End Function
    End Class
End Namespace
