' Groups the tunable layout numbers of a message box panel: panel size and height cap, gaps around
' content, detail, buttons and checkbox, button width bounds, company icon sizes and readable
' content width. Each value is a settable property whose default lives in its initializer, so each
' instance can be adjusted without affecting others.
Namespace Components
Friend NotInheritable Class MessageBoxMetrics
    ''' <summary>
    ''' The default panel is 468 by 188, and MaxPanelHeight 420 is a separate upper bound on height.
    ''' </summary>
    Friend Property FixedPanelWidth As Single = 468.0F
    Friend Property FixedPanelHeight As Single = 188.0F
    Friend Property MaxPanelHeight As Single = 420.0F
    Friend Property ViewportEdgeMargin As Single = 24.0F
    Friend Property ContentTopGap As Single = 4.0F
    Friend Property ContentBottomGap As Single = 10.0F
    Friend Property MessageTopInset As Single = 4.0F
    Friend Property DetailTopGap As Single = 6.0F
    Friend Property ButtonsBottomGap As Single = 0.0F
    Friend Property ButtonsRowGap As Single = 6.0F
    Friend Property ButtonsColumnGap As Single = 8.0F
    Friend Property SingleLineButtonsTopGap As Single = 8.0F
    Friend Property MultiLineButtonsTopGap As Single = 12.0F
    Friend Property ButtonHeight As Single = 32.0F
    Friend Property ButtonMinWidth As Single = 84.0F
    Friend Property ButtonMaxWidth As Single = 150.0F
    Friend Property ButtonTextHorizontalPadding As Single = 16.0F
    Friend Property CompanyIconMinSize As Single = 0.0F
    Friend Property CompanyIconPreferredSize As Single = 24.0F
    Friend Property CompanyIconMaxSize As Single = 34.0F
    Friend Property CompanyIconBottomGap As Single = 8.0F
    Friend Property ContentMaxReadableWidth As Single = 396.0F
    Friend Property ContentMinViewportHeight As Single = 52.0F
    Friend Property ContentScrollFadeHeightDip As Single = 12.0F
    Friend Property CheckBoxTopGap As Single = 6.0F
    Friend Property CheckBoxHeight As Single = 24.0F
    Friend Property CheckBoxBoxSize As Single = 16.0F
    Friend Property CheckBoxTextGap As Single = 8.0F

    Public Sub New()
    End Sub
End Class
End Namespace
