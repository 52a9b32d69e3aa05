' Fixed lists of the surface consumer kinds that receive surface treatment, grouped by purpose,
' with membership tests, counts, default frame strengths and display names built on them. Each
' list function returns a new array on every call, so a caller that edits the result leaves the
' catalog unchanged. Every count is just the length of such an array. The list-based membership
' tests go through the private linear Contains scan. The visual capture and frame runtime proof
' lists are the low-risk list under other names, so changing that list changes all three.
Option Explicit On
Option Strict On

Imports Privarex.UI.Values

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceTreatmentConsumerCatalog

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Covers the ten ownership kinds plus FloatingOverlaySurface, which appears in no list here,
    ''' so eleven kinds return True and Unknown returns False.
    ''' </summary>
    Friend Shared Function IsSurfaceTreatmentConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        Return Contains(CurrentOwnershipConsumers(), consumerKind) OrElse
               consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface
    End Function

    Friend Shared Function IsLowRiskRuntimeAlignedConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        Return Contains(LowRiskRuntimeAlignedConsumers(), consumerKind)
    End Function

    Friend Shared Function IsRuntimeSurfaceVisualConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        Return Contains(RuntimeSurfaceVisualConsumers(), consumerKind)
    End Function

    ''' <summary>
    ''' Ten kinds. RuntimeSurfaceVisualConsumers holds the same ten in another order, so membership
    ''' tests against either agree but index-based use does not.
    ''' </summary>
    Friend Shared Function CurrentOwnershipConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
        Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
            DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
        }
    End Function

    Friend Shared Function CurrentVisualCaptureConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
        Return LowRiskRuntimeAlignedConsumers()
    End Function

    ''' <summary>
    ''' These three kinds also back CurrentVisualCaptureConsumers and FrameRuntimeProofConsumers, so
    ''' those counts are 3 as well.
    ''' </summary>
    Friend Shared Function LowRiskRuntimeAlignedConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
        Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
            DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
        }
    End Function

    ''' <summary>
    ''' Unlike IsPublicSurfaceGateway, this list includes PanelShellSurface. A gateway entry needs
    ''' its kind in both.
    ''' </summary>
    Friend Shared Function RuntimeSurfaceVisualConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
        Return New DRAVOLIOSurfaceTreatmentConsumerKind() {
            DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
            DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
        }
    End Function

    Friend Shared Function FrameRuntimeProofConsumers() As DRAVOLIOSurfaceTreatmentConsumerKind()
        Return LowRiskRuntimeAlignedConsumers()
    End Function

    ''' <summary>
    ''' Each count property builds its list afresh and returns its length: currently 10 for
    ''' ownership and runtime visual, and 3 for visual capture, low-risk and frame runtime proof.
    ''' </summary>
    Friend Shared ReadOnly Property CurrentOwnershipConsumerCount As Integer
        Get
            Return CurrentOwnershipConsumers().Length
        End Get
    End Property

    Friend Shared ReadOnly Property CurrentVisualCaptureConsumerCount As Integer
        Get
            Return CurrentVisualCaptureConsumers().Length
        End Get
    End Property

    Friend Shared ReadOnly Property LowRiskRuntimeAlignedConsumerCount As Integer
        Get
            Return LowRiskRuntimeAlignedConsumers().Length
        End Get
    End Property

    Friend Shared ReadOnly Property RuntimeSurfaceVisualConsumerCount As Integer
        Get
            Return RuntimeSurfaceVisualConsumers().Length
        End Get
    End Property

    Friend Shared ReadOnly Property FrameRuntimeProofConsumerCount As Integer
        Get
            Return FrameRuntimeProofConsumers().Length
        End Get
    End Property

    ''' <summary>
    ''' One plan per low-risk consumer per material profile, so 4 profiles give 3 * 4 = 12. A
    ''' negative count is treated as 0 and gives 0 plans.
    ''' </summary>
    Friend Shared Function ExpectedFrameRuntimeProofPlanCount(materialProfileCount As Integer) As Integer
        If materialProfileCount < 0 Then materialProfileCount = 0
        Return FrameRuntimeProofConsumerCount * materialProfileCount
    End Function

    ''' <summary>
    ''' ApplicationChromeSurface gets Level4. Every other kind falls to Level3, including kinds
    ''' outside the low-risk list.
    ''' </summary>
    Friend Shared Function DefaultLowRiskRuntimeFrameStrength(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceFrameStrength
        Select Case consumerKind
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                Return DRAVOLIOSurfaceFrameStrength.Level4
            Case Else
                Return DRAVOLIOSurfaceFrameStrength.Level3
        End Select
    End Function

    ''' <summary>
    ''' Ignores its argument and returns Level3 for every kind. ApplicationChromeSurface therefore
    ''' gets Level3 here but Level4 from the low-risk default, even though both lists hold the same
    ''' kinds.
    ''' </summary>
    Friend Shared Function DefaultCurrentVisualCaptureFrameStrength(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As DRAVOLIOSurfaceFrameStrength
        Return DRAVOLIOSurfaceFrameStrength.Level3
    End Function

    ''' <summary>
    ''' Each named kind has a fixed label. Any other value, such as Unknown or an undefined numeric
    ''' value, gets "Unknown surface".
    ''' </summary>
    Friend Shared Function ConsumerDisplayName(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As String
        Select Case consumerKind
            Case DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface
                Return "Application background / form surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface
                Return "Application chrome / ready form shell"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface
                Return "PanelShell / dialog surfaces"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface
                Return "Progress container surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface
                Return "Card / application region background surfaces"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface
                Return "Toast panel surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface
                Return "Tooltip surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface
                Return "TopBar chrome surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface
                Return "Toolbar strip surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                Return "GroupBox container surface"
            Case DRAVOLIOSurfaceTreatmentConsumerKind.FloatingOverlaySurface
                Return "Floating overlay surface"
            Case Else
                Return "Unknown surface"
        End Select
    End Function

    ''' <summary>
    ''' Nine kinds: all ownership kinds except PanelShellSurface. FloatingOverlaySurface and Unknown
    ''' return False.
    ''' </summary>
    Friend Shared Function IsPublicSurfaceGateway(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        Select Case consumerKind
            Case DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface,
                 DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True for Unknown and for the eleven surface treatment kinds, False for any other value.
    ''' </summary>
    Friend Shared Function ExcludesInteractiveControlConsumer(consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        Return consumerKind = DRAVOLIOSurfaceTreatmentConsumerKind.Unknown OrElse
               IsSurfaceTreatmentConsumer(consumerKind)
    End Function

    ''' <summary>
    ''' Six labels for control areas kept outside surface treatment. A new array is built on each
    ''' call.
    ''' </summary>
    Friend Shared Function ExcludedInteractiveControlNames() As String()
        Return New String() {
            "Button/action state overlays",
            "Input/text editing state overlays",
            "ComboBox/dropdown item interaction",
            "List rows and item internals",
            "Tile items",
            "DataGrid internals"
        }
    End Function

    ''' <summary>
    ''' Holds only while the list above has at least six entries. With the current six it returns
    ''' True, and removing one would make it False.
    ''' </summary>
    Friend Shared ReadOnly Property InteractiveControlsAreOutOfScope As Boolean
        Get
            Return ExcludedInteractiveControlNames().Length >= 6
        End Get
    End Property

    ''' <summary>
    ''' Linear scan comparing enum values. A Nothing array yields False rather than an exception,
    ''' and an empty array also yields False.
    ''' </summary>
    Private Shared Function Contains(consumers As DRAVOLIOSurfaceTreatmentConsumerKind(),
                                    consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Boolean
        If consumers Is Nothing Then Return False
        Dim i As Integer
        For i = 0 To consumers.Length - 1
            If consumers(i) = consumerKind Then Return True
        Next
        Return False
    End Function

End Class
End Namespace
