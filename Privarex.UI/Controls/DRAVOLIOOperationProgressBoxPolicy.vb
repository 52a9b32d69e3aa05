Imports SkiaSharp

Namespace Controls
    ''' <summary>
    ''' Text and layout rules of DRAVOLIOOperationProgressBox. Stateless; the private constructor
    ''' prevents instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOOperationProgressBoxPolicy
        Private Const PaddingDip As Single = 14.0F
        Private Const GapDip As Single = 8.0F
        Private Const TitleHeightDip As Single = 22.0F
        Private Const ProgressHeightDip As Single = 20.0F
        Private Const StatusHeightDip As Single = 18.0F

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitleText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        Friend Shared Function NormalizeStatusText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Same text as the progress bar's own label, for example "45%".
        ''' </summary>
        Friend Shared Function ResolvePercentText(minimum As Double, maximum As Double, value As Double) As String
            Return DRAVOLIOProgressBarValuePolicy.ResolvePercentText(minimum, maximum, value)
        End Function

        ''' <summary>
        ''' Rows keep their heights and are inset by the padding on the left, right and top. When
        ''' the owner is too small, rows are cut at its bottom edge and never invert.
        ''' </summary>
        Friend Shared Function BuildLayoutPlan(owner As SKRect) As DRAVOLIOOperationProgressBoxLayoutPlan
            Dim left As Single = owner.Left + PaddingDip
            Dim right As Single = Math.Max(left, owner.Right - PaddingDip)
            Dim top As Single = owner.Top + PaddingDip

            Dim title As SKRect = Row(left, top, right, TitleHeightDip, owner.Bottom)
            Dim progress As SKRect = Row(left, title.Top + TitleHeightDip + GapDip, right, ProgressHeightDip, owner.Bottom)
            Dim status As SKRect = Row(left, progress.Top + ProgressHeightDip + GapDip, right, StatusHeightDip, owner.Bottom)
            Return New DRAVOLIOOperationProgressBoxLayoutPlan(title, progress, status)
        End Function

        Private Shared Function Row(left As Single, top As Single, right As Single, height As Single, limitBottom As Single) As SKRect
            Dim clampedTop As Single = Math.Min(top, limitBottom)
            Return New SKRect(left, clampedTop, right, Math.Max(clampedTop, Math.Min(top + height, limitBottom)))
        End Function
    End Class
End Namespace
