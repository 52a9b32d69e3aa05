Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.IO
Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' One scenario row of a render-verification snapshot: where the scenario came from, its
    ''' comparison outcome and the paths of its baseline, current and difference PNGs.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIORenderVerificationEntry

        ''' <summary>
        ''' Carries one scenario's result from a render-verification run. The constructor stores the
        ''' target name, scenario id, display name, size, the three PNG paths, the outcome, the
        ''' difference measures and the message, turning null strings into empty strings. The
        ''' Has*Image properties check the disk on each read, so they reflect files written or
        ''' removed after the entry was built. The Create*Bitmap functions decode the same paths
        ''' through the baseline store.
        ''' </summary>
        Friend Sub New(targetId As String,
                       targetName As String,
                       scenarioId As String,
                       displayName As String,
                       componentKey As String,
                       stateKey As String,
                       themeKey As String,
                       dpiScale As Single,
                       widthPx As Integer,
                       heightPx As Integer,
                       baselinePath As String,
                       currentPath As String,
                       differencePath As String,
                       outcome As DRAVOLIORenderVerificationOutcome,
                       pixelCount As Integer,
                       differentPixelCount As Integer,
                       maxChannelDelta As Integer,
                       differenceRatio As Double,
                       message As String)
            ' After this no string property is Nothing, so File.Exists and the bitmap loaders
            ' always receive a string; an empty path makes File.Exists return False.
            Me.TargetName = If(targetName, String.Empty)
            Me.ScenarioId = If(scenarioId, String.Empty)
            Me.DisplayName = If(displayName, String.Empty)
            Me.WidthPx = widthPx
            Me.HeightPx = heightPx
            Me.BaselinePath = If(baselinePath, String.Empty)
            Me.CurrentPath = If(currentPath, String.Empty)
            Me.DifferencePath = If(differencePath, String.Empty)
            ' The element coverage builder maps this outcome to Matched, Visual review, Changed or
            ' Invalid.
            Me.Outcome = outcome
            Me.DifferentPixelCount = differentPixelCount
            Me.MaxChannelDelta = maxChannelDelta
            ' Stored as given; the constructor does not check it against DifferentPixelCount or
            ' the size.
            Me.DifferenceRatio = differenceRatio
            Me.Message = If(message, String.Empty)
        End Sub

        Public ReadOnly Property TargetName As String
        Public ReadOnly Property ScenarioId As String
        Public ReadOnly Property DisplayName As String
        Public ReadOnly Property WidthPx As Integer
        Public ReadOnly Property HeightPx As Integer
        Public ReadOnly Property BaselinePath As String
        Public ReadOnly Property CurrentPath As String
        Public ReadOnly Property DifferencePath As String
        Public ReadOnly Property Outcome As DRAVOLIORenderVerificationOutcome
        Public ReadOnly Property DifferentPixelCount As Integer
        Public ReadOnly Property MaxChannelDelta As Integer
        Public ReadOnly Property DifferenceRatio As Double
        Public ReadOnly Property Message As String

        Public ReadOnly Property HasBaselineImage As Boolean
            Get
                ' File.Exists returns False, not an error, for an empty path, a missing file or a
                ' location it cannot read.
                Return File.Exists(BaselinePath)
            End Get
        End Property

        Public ReadOnly Property HasCurrentImage As Boolean
            Get
                Return File.Exists(CurrentPath)
            End Get
        End Property

        Public ReadOnly Property HasDifferenceImage As Boolean
            Get
                Return File.Exists(DifferencePath)
            End Get
        End Property

        ''' <summary>Decodes the baseline PNG; Nothing when it is missing. The caller disposes it.</summary>
        Friend Function CreateBaselineBitmap() As SKBitmap
            Return DRAVOLIORenderBaselineStore.LoadPng(BaselinePath)
        End Function

        Friend Function CreateCurrentBitmap() As SKBitmap
            ' Same loading rule as the baseline, applied to the path of the current capture.
            Return DRAVOLIORenderBaselineStore.LoadPng(CurrentPath)
        End Function

        Friend Function CreateDifferenceBitmap() As SKBitmap
            ' Same loading rule, applied to the path of the difference image.
            Return DRAVOLIORenderBaselineStore.LoadPng(DifferencePath)
        End Function

    End Class

End Namespace
