Namespace Values

    ''' <summary>
    ''' Row and icon sizes of list, tree and list box rows for each icon size mode, with the ranges
    ''' custom sizes are clamped to.
    ''' </summary>
    Friend NotInheritable Class CollectionTokens

        Private Const SurfacePaddingDip As Single = 6.0F
        Private Const RowIconGapDip As Single = 8.0F
        Private Const MaxRowHeightFactor As Single = 3.0F

        Private Sub New()
        End Sub

        ''' <summary>A value outside the enum becomes Medium.</summary>
        Friend Shared Function NormalizeMode(mode As DRAVOLIOListTreeIconSizeMode) As DRAVOLIOListTreeIconSizeMode
            Select Case mode
                Case DRAVOLIOListTreeIconSizeMode.Small, DRAVOLIOListTreeIconSizeMode.Medium, DRAVOLIOListTreeIconSizeMode.Large
                    Return mode
                Case Else
                    Return DRAVOLIOListTreeIconSizeMode.Medium
            End Select
        End Function

        ''' <summary>Default row height: Small 28, Medium 34, Large 64 dip.</summary>
        Friend Shared Function RowHeightDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
            Select Case NormalizeMode(mode)
                Case DRAVOLIOListTreeIconSizeMode.Small : Return 28.0F
                Case DRAVOLIOListTreeIconSizeMode.Large : Return 64.0F
                Case Else : Return 34.0F
            End Select
        End Function

        ''' <summary>Default icon size: Small 16, Medium 20, Large 48 dip.</summary>
        Friend Shared Function IconSizeDip(mode As DRAVOLIOListTreeIconSizeMode) As Single
            Select Case NormalizeMode(mode)
                Case DRAVOLIOListTreeIconSizeMode.Small : Return 16.0F
                Case DRAVOLIOListTreeIconSizeMode.Large : Return 48.0F
                Case Else : Return 20.0F
            End Select
        End Function

        ''' <summary>
        ''' Clamps an icon size into the mode's range (Small 12..20, Medium 16..28, Large 32..96 dip).
        ''' NaN or infinity gives the mode default.
        ''' </summary>
        Friend Shared Function ClampIconSizeDip(value As Single, mode As DRAVOLIOListTreeIconSizeMode) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return IconSizeDip(mode)

            Dim minDip, maxDip As Single
            Select Case NormalizeMode(mode)
                Case DRAVOLIOListTreeIconSizeMode.Small : minDip = 12.0F : maxDip = 20.0F
                Case DRAVOLIOListTreeIconSizeMode.Large : minDip = 32.0F : maxDip = 96.0F
                Case Else : minDip = 16.0F : maxDip = 28.0F
            End Select
            Return Math.Max(minDip, Math.Min(maxDip, value))
        End Function

        ''' <summary>
        ''' Clamps a row height between the larger of minDip and the mode's icon plus 8 dip, and
        ''' three times the mode's default height. NaN or infinity gives the mode default.
        ''' </summary>
        Friend Shared Function ClampRowHeightDip(value As Single, mode As DRAVOLIOListTreeIconSizeMode, minDip As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return RowHeightDip(mode)

            Dim lower = Math.Max(If(Single.IsNaN(minDip), 0.0F, minDip), IconSizeDip(mode) + RowIconGapDip)
            Dim upper = Math.Max(lower, RowHeightDip(mode) * MaxRowHeightFactor)
            Return Math.Max(lower, Math.Min(upper, value))
        End Function

        Friend Shared Function RowHeightPx(mode As DRAVOLIOListTreeIconSizeMode, dpi As Single) As Single
            Return RowHeightDip(mode) * General.PixelSnap.SafeDpi(dpi)
        End Function

        Friend Shared Function SurfacePaddingPx(dpi As Single) As Single
            Return SurfacePaddingDip * General.PixelSnap.SafeDpi(dpi)
        End Function

    End Class

End Namespace
