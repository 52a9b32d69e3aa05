' Holds the editable state of a two-slot color picker. Each slot keeps hue, saturation, value and
' alpha in separate fields, and ActiveSlot decides which slot the Active* getters and SetActive*
' methods read and write. The color properties convert between those fields and SKColor through
' ColorMath, with alpha kept apart from HSV. The remaining fields track the apply-color option and
' pointer state: HitArea for hover and press, and DragMode for an ongoing drag.
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOColorPickerState
    ''' <summary>
    ''' Default primary slot is hue 195 degrees, saturation 0.58, value 1 and opaque; the secondary
    ''' slot defaults to hue 275 and saturation 0.44.
    ''' </summary>
    Friend PrimaryHue As Single = 195.0F
    Friend PrimarySaturation As Single = 0.58F
    Friend PrimaryValue As Single = 1.0F
    Friend PrimaryAlpha As Byte = 255
    Friend SecondaryHue As Single = 275.0F
    Friend SecondarySaturation As Single = 0.44F
    Friend SecondaryValue As Single = 1.0F
    Friend SecondaryAlpha As Byte = 255
    ''' <summary>
    ''' Every Active* getter and SetActiveHSV treat any value other than Secondary as Primary.
    ''' </summary>
    Friend ActiveSlot As DRAVOLIOColorPickerSlot = DRAVOLIOColorPickerSlot.Primary
    Friend ShowApplyColorOption As Boolean = False
    Friend ApplyColorChecked As Boolean = False
    Friend ApplyColorText As String = "Apply color"
    Friend IsHover As Boolean = False
    Friend HoverArea As HitArea = HitArea.None
    Friend PressedArea As HitArea = HitArea.None
    Friend ActiveDrag As DragMode = DragMode.None

    Friend Property PrimaryColor As SKColor
        Get
            ' Builds an opaque color from the HSV fields, then WithAlpha swaps in PrimaryAlpha, so
            ' alpha never passes through the HSV conversion.
            Return ColorMath.FromHsv(PrimaryHue, PrimarySaturation, PrimaryValue, 255).WithAlpha(PrimaryAlpha)
        End Get
        Set(value As SKColor)
            Dim hsv = ColorMath.ToHsv(value)
            PrimaryHue = hsv.H
            PrimarySaturation = hsv.S
            PrimaryValue = hsv.V
            PrimaryAlpha = value.Alpha
        End Set
    End Property

    Friend Property SecondaryColor As SKColor
        Get
            Return ColorMath.FromHsv(SecondaryHue, SecondarySaturation, SecondaryValue, 255).WithAlpha(SecondaryAlpha)
        End Get
        Set(value As SKColor)
            Dim hsv = ColorMath.ToHsv(value)
            SecondaryHue = hsv.H
            SecondarySaturation = hsv.S
            SecondaryValue = hsv.V
            SecondaryAlpha = value.Alpha
        End Set
    End Property

    Friend ReadOnly Property ActiveColor As SKColor
        Get
            Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryColor, PrimaryColor)
        End Get
    End Property

    Friend ReadOnly Property ActiveHue As Single
        Get
            Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryHue, PrimaryHue)
        End Get
    End Property

    Friend ReadOnly Property ActiveSaturation As Single
        Get
            Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondarySaturation, PrimarySaturation)
        End Get
    End Property

    Friend ReadOnly Property ActiveValue As Single
        Get
            Return If(ActiveSlot = DRAVOLIOColorPickerSlot.Secondary, SecondaryValue, PrimaryValue)
        End Get
    End Property

    ''' <summary>
    ''' Runs h through NormalizeHueDegrees and s and v through ClampUnit, then writes all three to
    ''' the active slot together; alpha is left untouched.
    ''' </summary>
    Friend Sub SetActiveHSV(h As Single, s As Single, v As Single)
        h = ColorMath.NormalizeHueDegrees(h)
        s = ColorMath.ClampUnit(s)
        v = ColorMath.ClampUnit(v)

        If ActiveSlot = DRAVOLIOColorPickerSlot.Secondary Then
            SecondaryHue = h
            SecondarySaturation = s
            SecondaryValue = v
        Else
            PrimaryHue = h
            PrimarySaturation = s
            PrimaryValue = v
        End If
    End Sub

    Friend Sub SetActiveHue(h As Single)
        ' Re-reads the active slot's current saturation and value so that only the hue changes.
        SetActiveHSV(h, ActiveSaturation, ActiveValue)
    End Sub

    Friend Sub SetActiveSV(s As Single, v As Single)
        SetActiveHSV(ActiveHue, s, v)
    End Sub

    Friend Enum HitArea
        None = 0
        SaturationBrightness = 1
        Hue = 2
        ApplyToggle = 4
        PrimarySlot = 5
        SecondarySlot = 6
    End Enum

    Friend Enum DragMode
        None = 0
        Hue = 1
        SaturationBrightness = 2
    End Enum
End Class
End Namespace
