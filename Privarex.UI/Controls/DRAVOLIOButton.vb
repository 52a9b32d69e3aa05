' Declares the button's services, backing fields, events and constructors, which the other parts
' of this class read and write. Interaction state in _state is replaced by ApplyResult, and the
' option fields change only through the property setters.
Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Composition
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports System.ComponentModel

Namespace Controls
''' <summary>
''' Desktop button control component for DRAVOLIO.
''' Keeps behavior modular:
''' - State / interaction policy -> Components\Button
''' - Rendering                -> Rendering\Button
''' - Theme / DPI / bounds     -> DRAVOLIOControlBase
''' - Lifetime                 -> DRAVOLIOVisualSurfaceRenderer (via base)
''' </summary>
Partial Public NotInheritable Class DRAVOLIOButton
    Inherits DRAVOLIOControlBase
    Implements IMASTooltipProvider
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract
    Implements IMASLayoutSemanticBoundsProvider

    ''' <summary>
    ''' Owned by this instance and disposed in Dispose.
    ''' </summary>
    Private ReadOnly _renderer As New DRAVOLIOButtonRenderer()
    Private ReadOnly _interactionController As New DRAVOLIOButtonInteractionController()
    ''' <summary>
    ''' Resolved once per instance when the field initializes; it is used by the focus checks and by
    ''' rendering.
    ''' </summary>
    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))

    ' ----------------------------
    ' Mutable state
    ' ----------------------------
    Private _state As DRAVOLIOButtonState = DRAVOLIOButtonState.CreateDefault(isEnabled:=True)
    ''' <summary>
    ''' Non-null only while a press pulse is running.
    ''' </summary>
    Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner = Nothing
    ''' <summary>
    ''' Read by Render to force the pressed look while set.
    ''' </summary>
    Private _motionPressActive As Boolean = False

    ''' <summary>
    ''' The text fields start empty rather than Nothing.
    ''' </summary>
    Private _text As String = String.Empty
    Private _busyText As String = String.Empty
    Private _tooltip As String = String.Empty

    Private _intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default
    Private _personality As DRAVOLIOButtonPersonality = DRAVOLIOButtonPersonality.DRAVOLIO
    Private _isDefaultButton As Boolean = False
    Private _isSelected As Boolean = False
    Private _isBusy As Boolean = False
    ''' <summary>
    ''' Defaults to on, so the busy flag takes part in CanActivate and CanRenderAsEnabled unless it
    ''' is turned off.
    ''' </summary>
    Private _disableWhileBusy As Boolean = True
    Private _command As Action(Of DRAVOLIOButton) = Nothing

    Private _drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
    Private _drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor) = Nothing
    Private _iconPlacement As DRAVOLIOButtonIconPlacement = DRAVOLIOButtonIconPlacement.Left

    ''' <summary>
    ''' Zero hints mean no minimum and no preference is applied by SetBounds.
    ''' </summary>
    Private _minWidth As Single = 0.0F
    Private _minHeight As Single = 0.0F
    Private _preferredWidth As Single = 0.0F
    Private _preferredHeight As Single = 0.0F

    ' ----------------------------
    ' Events
    ' ----------------------------
    Public Event Click As EventHandler
    Public Event IntentChanged As EventHandler
    Public Event PersonalityChanged As EventHandler
    Public Event DefaultButtonChanged As EventHandler
    Public Event SelectedChanged As EventHandler
    Public Event CommandChanged As EventHandler
    Public Event BusyChanged As EventHandler
    Public Event TooltipChanged As EventHandler

    Public Event IconChanged As EventHandler

    Public Event SizeHintsChanged As EventHandler

    ' ----------------------------
    ' Ctors
    ' ----------------------------
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Goes through the Text setter, so normalization and events apply.
    ''' </summary>
    Public Sub New(text As String)
        Me.New()
        Me.Text = text
    End Sub


    ''' <summary>
    ''' Passing Nothing skips the setter entirely, so the text stays empty and no change event is
    ''' raised.
    ''' </summary>
    Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOButton
        Dim button As New DRAVOLIOButton()

        If text IsNot Nothing Then
            button.Text = text
        End If

        Return button
    End Function

End Class
End Namespace
