Imports Privarex.UI.General
Imports Privarex.UI.TextRendering
Imports SkiaSharp

Namespace Values

    ''' <summary>
    ''' The typography scale of one theme snapshot at one DPI scale: each text style has a size in
    ''' logical pixels and a weight, resolved to paints scaled by the DPI. Shared paints belong to
    ''' this instance and are disposed with it; GetPaint and CreatePaint return new paints that the
    ''' caller owns.
    ''' </summary>
    Partial Public Class DRAVOLIOTypography
        Implements IDisposable

        Private Const PrimaryFamily As String = "Segoe UI"
        Private Const MaxSharedPaints As Integer = 1024

        Private ReadOnly _dpi As Single
        Private ReadOnly _sync As New Object()
        Private ReadOnly _typefaces As New Dictionary(Of Integer, SKTypeface)()
        Private ReadOnly _sharedPaints As New Dictionary(Of Long, SKPaint)()
        Private _disposed As Boolean

        ''' <summary>
        ''' dpi is the scale factor (1 = 96 DPI); it is normalized the same way as the theme context.
        ''' </summary>
        Public Sub New(dpi As Single)
            _dpi = PixelSnap.NormalizeDpiScale(dpi)
        End Sub

        ''' <summary>
        ''' Returns the paint this instance keeps for the style and colour. The caller must not
        ''' change or dispose it. Returns Nothing once the typography is disposed.
        ''' </summary>
        Public Function GetSharedPaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            Dim key As Long = (CLng(style) << 32) Or CLng(CUInt(color))
            SyncLock _sync
                If _disposed Then Return Nothing

                Dim paint As SKPaint = Nothing
                If Not _sharedPaints.TryGetValue(key, paint) Then
                    ' Animated colours would grow the cache without end. Past the limit it starts
                    ' over; dropped paints are not disposed, since a caller may still be drawing
                    ' with one, and are left to the collector.
                    If _sharedPaints.Count >= MaxSharedPaints Then _sharedPaints.Clear()
                    paint = BuildPaint(style, color)
                    _sharedPaints(key) = paint
                End If
                Return paint
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns a new paint with the same settings as the shared paint; the caller owns it.
        ''' </summary>
        Public Function GetPaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            Return CreatePaint(style, color)
        End Function

        ''' <summary>
        ''' Creates a new paint for the style and colour; the caller owns and disposes it.
        ''' </summary>
        Public Function CreatePaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            SyncLock _sync
                Return BuildPaint(style, color)
            End SyncLock
        End Function

        ''' <summary>
        ''' The baseline that centres the paint's glyph box vertically in bounds.
        ''' </summary>
        Public Function BaselineY(bounds As SKRect, paint As SKPaint) As Single
            Return DRAVOLIOTextMetrics.ResolveCenteredBaselineY(bounds, paint)
        End Function

        Private Function BuildPaint(style As DRAVOLIOTextStyle, color As SKColor) As SKPaint
            Dim sizeDip As Single
            Dim weight As Integer
            ResolveStyle(style, sizeDip, weight)

            Return New SKPaint() With {
                .IsAntialias = True,
                .SubpixelText = True,
                .Color = color,
                .TextSize = sizeDip * _dpi,
                .Typeface = ResolveTypeface(weight)
            }
        End Function

        ''' <summary>
        ''' One typeface per weight; a family that cannot be found falls back to the default one.
        ''' </summary>
        Private Function ResolveTypeface(weight As Integer) As SKTypeface
            Dim tf As SKTypeface = Nothing
            If Not _typefaces.TryGetValue(weight, tf) Then
                tf = SKTypeface.FromFamilyName(PrimaryFamily, New SKFontStyle(weight, CInt(SKFontStyleWidth.Normal), SKFontStyleSlant.Upright))
                If tf Is Nothing Then tf = SKTypeface.Default
                _typefaces(weight) = tf
            End If
            Return tf
        End Function

        ''' <summary>
        ''' Size in logical pixels and font weight of each style, from the smallest to the largest.
        ''' An unknown value gets the Body style.
        ''' </summary>
        Private Shared Sub ResolveStyle(style As DRAVOLIOTextStyle, ByRef sizeDip As Single, ByRef weight As Integer)
            Const Regular As Integer = 400
            Const Medium As Integer = 500
            Const SemiBold As Integer = 600

            Select Case style
                Case DRAVOLIOTextStyle.Tiny : sizeDip = 9.0F : weight = Regular
                Case DRAVOLIOTextStyle.Micro : sizeDip = 10.0F : weight = Regular
                Case DRAVOLIOTextStyle.Overline : sizeDip = 10.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.Caption : sizeDip = 11.0F : weight = Regular
                Case DRAVOLIOTextStyle.CaptionMedium : sizeDip = 11.0F : weight = Medium
                Case DRAVOLIOTextStyle.Meta : sizeDip = 11.0F : weight = Regular
                Case DRAVOLIOTextStyle.TechnicalTags : sizeDip = 11.0F : weight = Medium
                Case DRAVOLIOTextStyle.Small : sizeDip = 12.0F : weight = Regular
                Case DRAVOLIOTextStyle.Secondary : sizeDip = 12.0F : weight = Regular
                Case DRAVOLIOTextStyle.CompactLabel : sizeDip = 12.0F : weight = Medium
                Case DRAVOLIOTextStyle.Label : sizeDip = 13.0F : weight = Medium
                Case DRAVOLIOTextStyle.FieldText, DRAVOLIOTextStyle.FieldPlaceholder, DRAVOLIOTextStyle.SelectionText
                    sizeDip = 13.0F : weight = Regular
                Case DRAVOLIOTextStyle.Button : sizeDip = 13.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.Header : sizeDip = 14.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.SectionTitle : sizeDip = 14.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.TopBarTitle : sizeDip = 15.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.Heading : sizeDip = 16.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.Title : sizeDip = 18.0F : weight = SemiBold
                Case DRAVOLIOTextStyle.Headline : sizeDip = 22.0F : weight = SemiBold
                Case Else : sizeDip = 13.0F : weight = Regular
            End Select
        End Sub

        ''' <summary>
        ''' Disposes the shared paints; later GetSharedPaint calls return Nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _sync
                If _disposed Then Return
                _disposed = True

                For Each paint In _sharedPaints.Values
                    paint.Dispose()
                Next
                _sharedPaints.Clear()

                ' Typefaces are left to the collector: paints handed out by CreatePaint may
                ' still use them.
                _typefaces.Clear()
            End SyncLock
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
