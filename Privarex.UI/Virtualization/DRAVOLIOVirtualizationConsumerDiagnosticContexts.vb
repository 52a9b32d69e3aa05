' Constant context strings in Type.Method form that name where a virtualization consumer fallback
' came from. There are eleven: six for tile box mouse handlers and five for drop-down list float
' content steps, the same counts as the non-None fallback codes in
' DRAVOLIOVirtualizationConsumerDiagnosticCode.
Namespace Virtualization

    ''' <summary>
    ''' Because these are Const members of a Module, code in this namespace can use them by bare
    ''' name, with no module prefix.
    ''' </summary>
    Friend Module DRAVOLIOVirtualizationConsumerDiagnosticContexts

        Friend Const TileBoxOnMouseMove As String = "DRAVOLIOTileBox.OnMouseMove"
        Friend Const TileBoxOnMouseDown As String = "DRAVOLIOTileBox.OnMouseDown"
        Friend Const TileBoxOnMouseUp As String = "DRAVOLIOTileBox.OnMouseUp"
        Friend Const TileBoxOnMouseWheel As String = "DRAVOLIOTileBox.OnMouseWheel"
        Friend Const TileBoxOnMouseLeave As String = "DRAVOLIOTileBox.OnMouseLeave"
        ''' <summary>
        ''' This context text reads OnMouseCancel, while the matching code is named
        ''' PointerCancelFallback, so a search by one word will not find the other.
        ''' </summary>
        Friend Const TileBoxOnMouseCancel As String = "DRAVOLIOTileBox.OnMouseCancel"
        ''' <summary>
        ''' The drop-down strings carry the full DRAVOLIODropDownListFloatContent type name, while
        ''' their codes use the shorter DropDown prefix.
        ''' </summary>
        Friend Const DropDownResolveContext As String = "DRAVOLIODropDownListFloatContent.ResolveContext"
        Friend Const DropDownCreateScroll As String = "DRAVOLIODropDownListFloatContent.CreateScroll"
        Friend Const DropDownRequestInvalidate As String = "DRAVOLIODropDownListFloatContent.RequestInvalidate"
        Friend Const DropDownRestoreScrollOffset As String = "DRAVOLIODropDownListFloatContent.RestoreScrollOffset"
        Friend Const DropDownEnsureSelectedVisible As String = "DRAVOLIODropDownListFloatContent.EnsureSelectedVisible"

    End Module

End Namespace
