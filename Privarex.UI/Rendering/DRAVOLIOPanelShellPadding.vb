' Content padding in dip for each side, where a negative side asks the layout engine for its
' density default. Every side passes through the shared normalizer, and ThemeDefault passes -1 for
' all four.
Namespace Rendering
Friend Structure DRAVOLIOPanelShellPadding
    Friend Shared ReadOnly ThemeDefault As New DRAVOLIOPanelShellPadding(-1.0F, -1.0F, -1.0F, -1.0F)

    Friend ReadOnly LeftDip As Single
    Friend ReadOnly TopDip As Single
    Friend ReadOnly RightDip As Single
    Friend ReadOnly BottomDip As Single

    Friend Sub New(leftDip As Single, topDip As Single, rightDip As Single, bottomDip As Single)
        Me.LeftDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(leftDip)
        Me.TopDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(topDip)
        Me.RightDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(rightDip)
        Me.BottomDip = DRAVOLIOPanelShellValueNormalizer.NormalizePaddingDip(bottomDip)
    End Sub

    Friend Shared Function All(valueDip As Single) As DRAVOLIOPanelShellPadding
        Return New DRAVOLIOPanelShellPadding(valueDip, valueDip, valueDip, valueDip)
    End Function

    ''' <summary>
    ''' Horizontal feeds the left and right sides, vertical the top and bottom.
    ''' </summary>
    Friend Shared Function Symmetric(horizontalDip As Single, verticalDip As Single) As DRAVOLIOPanelShellPadding
        Return New DRAVOLIOPanelShellPadding(horizontalDip, verticalDip, horizontalDip, verticalDip)
    End Function
End Structure

End Namespace
