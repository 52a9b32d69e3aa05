Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture

Namespace Components

	''' <summary>
	''' Static layout tokens for date-range picker fields.
	''' </summary>
	Friend NotInheritable Class DateRangePickerTokens

		''' <summary>
		''' Placeholder copy shown in the start and end endpoint slots of the composite field.
		''' </summary>
		Friend Const StartPlaceholder As String = "Start date"

		Friend Const EndPlaceholder As String = "End date"

		''' <summary>Range separator copy between endpoints.</summary>
		Friend Const RangeSeparatorText As String = "→"

		''' <summary>
		''' Target width for each endpoint text body in the composite field before gap and
		''' separator reservations.
		''' </summary>
		Friend Const EndpointTextDesiredWidthDip As Single = 136.0F

		''' <summary>Gap between composite edges and internal slots.</summary>
		Friend Const EndpointGapDip As Single = 8.0F

		''' <summary>Slot width reserved for the separator glyph row.</summary>
		Friend Const SeparatorSlotWidthDip As Single = 18.0F

		''' <summary>
		''' Contract <c>MinWidthPx</c> cap.
		''' </summary>
		Friend Const ContractMinWidthCapDip As Single = 240.0F

		''' <summary>
		''' Private constructor: this class only holds constants and is never instantiated.
		''' </summary>
		Private Sub New()
		End Sub
	End Class

End Namespace
