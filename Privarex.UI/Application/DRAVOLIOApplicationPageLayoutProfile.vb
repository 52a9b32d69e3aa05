' Carries the page padding, section spacing and maximum content width that ResolvePage resolves,
' and clamps the numbers once in the constructor.
Imports Privarex.UI.Layout

Namespace Application
Friend NotInheritable Class DRAVOLIOApplicationPageLayoutProfile
	Private ReadOnly _Padding As DRAVOLIOLayoutInset
	Private ReadOnly _Spacing As Single
	Private ReadOnly _MaxContentWidth As Single
	Private ReadOnly _HasMaxContentWidth As Boolean

	Friend Sub New(ByVal padding As DRAVOLIOLayoutInset, ByVal spacing As Single, ByVal maxContentWidth As Single, ByVal hasMaxContentWidth As Boolean)
		_Padding = padding
		' Negative spacing and widths clamp to zero.
		_Spacing = Math.Max(0.0F, spacing)
		_MaxContentWidth = Math.Max(0.0F, maxContentWidth)
		' The cap flag holds only when requested and the clamped width is positive. For example, a
		' width of -5 requested as a cap becomes 0 with HasMaxContentWidth false.
		_HasMaxContentWidth = hasMaxContentWidth AndAlso Me.MaxContentWidth > 0.0F
	End Sub

	Friend ReadOnly Property Padding As DRAVOLIOLayoutInset
		Get
			Return _Padding
		End Get
	End Property

	Friend ReadOnly Property Spacing As Single
		Get
			Return _Spacing
		End Get
	End Property

	Friend ReadOnly Property MaxContentWidth As Single
		Get
			Return _MaxContentWidth
		End Get
	End Property

	Friend ReadOnly Property HasMaxContentWidth As Boolean
		Get
			Return _HasMaxContentWidth
		End Get
	End Property
End Class
End Namespace
