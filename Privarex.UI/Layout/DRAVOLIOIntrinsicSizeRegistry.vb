Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Single entry point for a control's intrinsic size: asks the control's
    ''' IMASIntrinsicSizeContract, and only when that gives no usable size falls back to the
    ''' generic DRAVOLIOSize.FallbackIntrinsicSize, marked IsFallback.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOIntrinsicSizeRegistry

        ''' <summary>
        ''' The private constructor blocks instantiation, so the class is reached only through the
        ''' shared Resolve.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing only for a Nothing control.
        ''' </summary>
        Friend Shared Function Resolve(control As Controls.DRAVOLIOControlBase, intent As DRAVOLIOSize, context As DRAVOLIOSizeContext) As DRAVOLIOSizeResult
            ' A missing control is the only case that returns Nothing; every other path yields a
            ' result, either measured or fallback.
            If control Is Nothing Then Return Nothing

            ' A Nothing context is replaced by one with unbounded width and height, default
            ' density, a scale of 1.0 and no theme, so the contract and the fallback both receive
            ' a non-Nothing context.
            Dim safeContext As DRAVOLIOSizeContext = If(context, New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, CType(Nothing, Theming.DRAVOLIOThemeContext)))
            ' Controls that do not implement the contract skip measuring and go straight to the
            ' fallback below.
            Dim contract As IMASIntrinsicSizeContract = TryCast(control, IMASIntrinsicSizeContract)
            If contract IsNot Nothing Then
                ' The contract receives the normalized intent, so it does not have to handle raw
                ' intent values itself.
                Dim measured As DRAVOLIOSizeResult = contract.MeasureIntrinsicSize(safeContext, DRAVOLIOSize.Normalize(intent))
                ' A Nothing result, or one without a usable desired size, is discarded rather than
                ' returned, so callers never get an unusable measured size.
                If measured IsNot Nothing AndAlso measured.HasUsableDesiredSize Then Return measured
            End If

            ' The fallback combines the generic intrinsic size with the caller's intent and the
            ' safe context, using empty insets throughout.
            Return DRAVOLIOSizeResolver.FromMeasured(DRAVOLIOSize.FallbackIntrinsicSize,
                                                     SKSize.Empty,
                                                     New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                                     intent,
                                                     safeContext,
                                                     True,
                                                     False,
                                                     DRAVOLIOLayoutInset.Empty,
                                                     DRAVOLIOLayoutInset.Empty,
                                                     DRAVOLIOLayoutInset.Empty,
                                                     True)
        End Function

    End Class

End Namespace
