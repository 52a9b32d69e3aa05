' Turns pointer positions in picker pixel space into edits of a shared DRAVOLIOColorPickerState,
' using a Layout computed elsewhere for every geometric test. A press goes through HitTest, which
' records the pressed area. For the hue ring or the saturation/brightness area, the press also
' starts a drag and applies the first update at once; slot presses only switch the active slot.
' Moves act only while a drag recorded by the press is active, and release clears both drag and
' pressed area. Each entry point returns True when state changed and does nothing on a null state
' or a layout whose IsValid is False.
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOColorPickerController

    Friend Function BeginPointer(state As DRAVOLIOColorPickerState,
                                 layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                 ptPx As SKPoint) As Boolean
        If state Is Nothing Then Return False
        If Not layout.IsValid Then Return False

        ' PressedArea is set before the switch so a slot press keeps it until EndPointer. Areas
        ' the switch does not handle, including ApplyToggle, fall through: they are reset to None
        ' and return False.
        Dim area = HitTest(state, layout, ptPx)
        state.PressedArea = area

        Select Case area
            Case DRAVOLIOColorPickerState.HitArea.SaturationBrightness
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                UpdateSV(state, layout, ptPx)
                Return True

            Case DRAVOLIOColorPickerState.HitArea.Hue
                state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.Hue
                UpdateHue(state, layout, ptPx)
                Return True

            Case DRAVOLIOColorPickerState.HitArea.PrimarySlot
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Primary
                Return True

            Case DRAVOLIOColorPickerState.HitArea.SecondarySlot
                state.ActiveSlot = DRAVOLIOColorPickerSlot.Secondary
                Return True
        End Select

        state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
        Return False
    End Function

    Friend Function MovePointer(state As DRAVOLIOColorPickerState,
                                layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                ptPx As SKPoint) As Boolean
        If state Is Nothing Then Return False
        If Not layout.IsValid Then Return False

        ' Only the drag mode chosen in BeginPointer matters here, so a drag that wanders off the
        ' ring or disc keeps updating the same channel.
        Select Case state.ActiveDrag
            Case DRAVOLIOColorPickerState.DragMode.Hue
                UpdateHue(state, layout, ptPx)
                Return True

            Case DRAVOLIOColorPickerState.DragMode.SaturationBrightness
                UpdateSV(state, layout, ptPx)
                Return True
        End Select

        Return False
    End Function

    Friend Function EndPointer(state As DRAVOLIOColorPickerState) As Boolean
        If state Is Nothing Then Return False
        ' Reports whether there was anything to end, including a slot press that started no drag.
        Dim changed = state.ActiveDrag <> DRAVOLIOColorPickerState.DragMode.None _
                      OrElse state.PressedArea <> DRAVOLIOColorPickerState.HitArea.None
        state.ActiveDrag = DRAVOLIOColorPickerState.DragMode.None
        state.PressedArea = DRAVOLIOColorPickerState.HitArea.None
        Return changed
    End Function

    Friend Function HitTest(state As DRAVOLIOColorPickerState,
                            layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                            ptPx As SKPoint) As DRAVOLIOColorPickerState.HitArea
        If state Is Nothing Then Return DRAVOLIOColorPickerState.HitArea.None
        If Not layout.IsValid Then Return DRAVOLIOColorPickerState.HitArea.None

        ' Checked first, with a 4 px margin, so the apply toggle wins over any overlapping slot or
        ' ring region; while the option is hidden its rect is ignored.
        If state.ShowApplyColorOption AndAlso Not layout.ApplyColorRect.IsEmpty Then
            If Inflate(layout.ApplyColorRect, 4.0F).Contains(ptPx.X, ptPx.Y) Then
                Return DRAVOLIOColorPickerState.HitArea.ApplyToggle
            End If
        End If

        If layout.PrimarySlotRect.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOColorPickerState.HitArea.PrimarySlot
        If layout.SecondarySlotRect.Contains(ptPx.X, ptPx.Y) Then Return DRAVOLIOColorPickerState.HitArea.SecondarySlot
        ' The ring is tested before the disc, so the band where both accept goes to hue. With a
        ' 258 px HueRect and 202 px SVRect the ring accepts distances 98–135 and the disc up to
        ' 105, so 98–105 selects hue.
        If IsInHueRing(layout, ptPx) Then Return DRAVOLIOColorPickerState.HitArea.Hue
        If IsInSVDisc(layout, ptPx) Then Return DRAVOLIOColorPickerState.HitArea.SaturationBrightness
        Return DRAVOLIOColorPickerState.HitArea.None
    End Function

    Private Shared Sub UpdateHue(state As DRAVOLIOColorPickerState,
                                 layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                 ptPx As SKPoint)
        If layout.HueRect.Width <= 1.0F OrElse layout.HueRect.Height <= 1.0F Then Return

        Dim center = New SKPoint(layout.HueRect.MidX, layout.HueRect.MidY)
        Dim dx = ptPx.X - center.X
        Dim dy = ptPx.Y - center.Y
        ' Screen coordinates have y pointing down: a point right of center gives 0°, directly
        ' below gives 90°, and directly above gives -90°, which becomes 270°.
        Dim angle = CSng(Math.Atan2(dy, dx) * 180.0R / Math.PI)
        If angle < 0.0F Then angle += 360.0F

        state.SetActiveHue(ColorMath.NormalizeHueDegrees(angle))
    End Sub

    Private Shared Sub UpdateSV(state As DRAVOLIOColorPickerState,
                                layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                ptPx As SKPoint)
        If layout.SVRect.Width <= 0.0F OrElse layout.SVRect.Height <= 0.0F Then Return

        ' Clamping keeps points outside the rectangle in range. Saturation grows left to right and
        ' value falls top to bottom; e.g. left 50, width 100, x 75 gives saturation 0.25.
        Dim x = Clamp(ptPx.X, layout.SVRect.Left, layout.SVRect.Right)
        Dim y = Clamp(ptPx.Y, layout.SVRect.Top, layout.SVRect.Bottom)
        Dim sat = (x - layout.SVRect.Left) / layout.SVRect.Width
        Dim val = 1.0F - (y - layout.SVRect.Top) / layout.SVRect.Height
        state.SetActiveSV(ColorMath.ClampUnit(sat), ColorMath.ClampUnit(val))
    End Sub

    Private Shared Function IsInHueRing(layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                        ptPx As SKPoint) As Boolean
        If layout.HueRect.Width <= 1.0F OrElse layout.HueRect.Height <= 1.0F Then Return False

        Dim outerR = Math.Min(layout.HueRect.Width, layout.HueRect.Height) * 0.5F
        ' The inner radius sits 3 px outside half the saturation/brightness area, and both bounds
        ' get 6 px of slack.
        Dim innerR = Math.Min(layout.SVRect.Width, layout.SVRect.Height) * 0.5F + 3.0F
        Dim dx = ptPx.X - layout.HueRect.MidX
        Dim dy = ptPx.Y - layout.HueRect.MidY
        Dim r = CSng(Math.Sqrt(dx * dx + dy * dy))
        Return r >= innerR - 6.0F AndAlso r <= outerR + 6.0F
    End Function

    Private Shared Function IsInSVDisc(layout As DRAVOLIOColorPickerLayoutEngine.Layout,
                                       ptPx As SKPoint) As Boolean
        If layout.SVRect.Width <= 1.0F OrElse layout.SVRect.Height <= 1.0F Then Return False

        Dim r = Math.Min(layout.SVRect.Width, layout.SVRect.Height) * 0.5F
        Dim dx = ptPx.X - layout.SVRect.MidX
        Dim dy = ptPx.Y - layout.SVRect.MidY
        ' Allows 4 px of slack around the circle inscribed in SVRect, while UpdateSV maps points
        ' over the whole rectangle.
        Return CSng(Math.Sqrt(dx * dx + dy * dy)) <= r + 4.0F
    End Function

    Private Shared Function Inflate(r As SKRect, amount As Single) As SKRect
        If r.IsEmpty Then Return r
        Return New SKRect(r.Left - amount, r.Top - amount, r.Right + amount, r.Bottom + amount)
    End Function

    Private Shared Function Clamp(v As Single, minValue As Single, maxValue As Single) As Single
        If v < minValue Then Return minValue
        If v > maxValue Then Return maxValue
        Return v
    End Function

End Class
End Namespace
