Namespace Components
    ''' <summary>
    ''' Sizes are in device-independent pixels. Alpha values are bytes out of 255.
    ''' </summary>
    Friend NotInheritable Class AppLayoutTokens

        ''' <summary>
        ''' Private constructor: the class only holds constants and cannot be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' These are Const values, so the compiler copies them into each place that uses them; a
        ''' changed value takes effect only where the using code is recompiled.
        ''' </summary>
        Friend Const DefaultTitle As String = "App layout"

        Friend Const DefaultNavigationTitle As String = "Navigation"

        Friend Const DefaultNavigationText As String = "Primary sections and rail context"

        Friend Const DefaultContentTitle As String = "Workspace"

        Friend Const DefaultContentText As String = "Main product content and task surface"

        Friend Const DefaultDetailTitle As String = "Details"

        Friend Const DefaultDetailText As String = "Preview, inspector, or supporting context"

        ''' <summary>
        ''' The bullet "•" is a non-ASCII character, so the source file's encoding must keep it
        ''' intact.
        ''' </summary>
        Friend Const DefaultStatusText As String = "Ready • responsive layout preview"

        ''' <summary>
        ''' Joining literals with &amp; is done at compile time, so the result is still a valid
        ''' Const.
        ''' </summary>
        Friend Const BoundaryText As String =
            "Visual app-layout surface only — routing, content hosting, persistence, " &
            "and responsive shell ownership stay outside."

        ''' <summary>
        ''' Preferred sizes must stay within the min and max bounds: 980 lies between 540 and 1500.
        ''' </summary>
        Friend Const PreferredWidthDip As Single = 980.0F

        ''' <summary>
        ''' Only a minimum height is declared alongside it, so 520 needs only to stay at or above
        ''' MinHeightDip (320).
        ''' </summary>
        Friend Const PreferredHeightDip As Single = 520.0F

        ''' <summary>
        ''' 540 lies below MediumBreakpointDip (720), so a window shrunk to its minimum width falls
        ''' under the medium breakpoint.
        ''' </summary>
        Friend Const MinWidthDip As Single = 540.0F

        Friend Const MinHeightDip As Single = 320.0F

        ''' <summary>
        ''' 1500 lies above WideBreakpointDip (1040), so the range from 540 to 1500 can reach all
        ''' three width bands.
        ''' </summary>
        Friend Const MaxWidthDip As Single = 1500.0F

        Friend Const PaddingDip As Single = 18.0F

        Friend Const HeaderHeightDip As Single = 52.0F

        Friend Const StatusHeightDip As Single = 34.0F

        Friend Const GapDip As Single = 12.0F

        Friend Const SectionPaddingDip As Single = 14.0F

        Friend Const SectionRadiusDip As Single = 18.0F

        Friend Const StatusRadiusDip As Single = 14.0F

        Friend Const ModeChipWidthDip As Single = 96.0F

        Friend Const SlotHintHeightDip As Single = 10.0F

        Friend Const RailWidthDip As Single = 190.0F

        Friend Const CompactRailHeightDip As Single = 56.0F

        Friend Const DetailWidthDip As Single = 260.0F

        ''' <summary>
        ''' Used by ResolveMode and by the width branch in DRAVOLIOAppLayoutLayoutPlan.Create. Medium
        ''' must stay below Wide, or the "Balanced" band disappears.
        ''' </summary>
        Friend Const MediumBreakpointDip As Single = 720.0F

        ''' <summary>
        ''' The preferred width of 980 lies between 720 and 1040, so the preferred size starts in
        ''' the band between the two breakpoints.
        ''' </summary>
        Friend Const WideBreakpointDip As Single = 1040.0F

        ''' <summary>
        ''' As a fraction of 255, 30 is about 11.8% opacity and 44 about 17.3%, so strokes are drawn
        ''' stronger than fills.
        ''' </summary>
        Friend Const ShellFillAlpha As Byte = 30

        Friend Const ShellStrokeAlpha As Byte = 44

        Friend Const SectionFillAlpha As Byte = 26

        Friend Const SectionStrokeAlpha As Byte = 52

        Friend Const HeaderFillAlpha As Byte = 34

        Friend Const DetailFillAlpha As Byte = 22

        Friend Const StatusFillAlpha As Byte = 26

        Friend Const StatusStrokeAlpha As Byte = 42

        Friend Const SlotHintAlpha As Byte = 28

        ''' <summary>
        ''' The strong hint (44) is about 1.6 times the normal hint (28).
        ''' </summary>
        Friend Const SlotHintStrongAlpha As Byte = 44

        ''' <summary>
        ''' Text alphas fall in steps: 236 is about 92.5%, 172 about 67% and 140 about 55%, so
        ''' boundary text is the faintest.
        ''' </summary>
        Friend Const TextAlpha As Byte = 236

        Friend Const MutedTextAlpha As Byte = 172

        Friend Const BoundaryTextAlpha As Byte = 140

    End Class
End Namespace
