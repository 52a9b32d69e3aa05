Imports System.ComponentModel
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Application
''' <summary>
''' Authors compact form and filter rows without exposing size slots or relation clauses.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationFormRowLayoutBuilder
	''' <summary>
	''' Children keep insertion order, and both BuildNode and CollectControls walk them in that
	''' order, so the row order is the order of the Label, Input and Add calls.
	''' </summary>
	Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
	''' <summary>
	''' Gap and padding are held as base lengths before any profile scaling. Scaling happens only in
	''' BuildNode, so the same builder can be built for different size profiles.
	''' </summary>
	Private _gap As Single = DRAVOLIOLayoutSpacingResolver.ResolveBase(DRAVOLIOLayoutSpacing.Small)
	Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
	Private _alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Center
	Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
	Private _mainAlignment As DRAVOLIOApplicationFilterBarAlignment = DRAVOLIOApplicationFilterBarAlignment.Start

	Friend Sub New()
	End Sub

	''' <summary>
	''' Adds a label or compact text element using content identity for sizing.
	''' </summary>
	Public Function Label(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
		' A Nothing control adds no entry and the chain still returns this builder, so optional
		' controls can be passed without checks.
		If control IsNot Nothing Then
			' Every row child is registered with Center cross alignment. CenterItems and Stretch
			' change only the row-level alignment passed to StackHorizontal, not this per-entry
			' value.
			_children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
		End If
		Return Me
	End Function

	''' <summary>
	''' Adds an input field. Input uses the same centered intrinsic default as Label unless an intent is explicit.
	''' </summary>
	Public Function Input(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
		If control IsNot Nothing Then
			_children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
		End If
		Return Me
	End Function

	''' <summary>
	''' Adds a generic row child with an optional size or grow intent.
	''' </summary>
	Public Function Add(ByVal control As DRAVOLIOControlBase, Optional ByVal sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationFormRowLayoutBuilder
		If control IsNot Nothing Then
			_children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Center))
		End If
		Return Me
	End Function

	''' <summary>
	''' Uses a semantic horizontal gap between row children.
	''' </summary>
	Public Function Gap(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
		_gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
		Return Me
	End Function

	''' <summary>
	''' Uses a semantic horizontal gap between row groups.
	''' </summary>
	Public Function Spacing(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
		Return Gap(value)
	End Function

	''' <summary>
	''' Sets the row gap using a raw base length before runtime size-profile scaling.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Gap(ByVal value As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
		' A raw gap goes through SafeNonNegative. The semantic overload takes its value from the
		' spacing resolver instead.
		_gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
		Return Me
	End Function

	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Spacing(ByVal value As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
		Return Gap(value)
	End Function

	''' <summary>
	''' Applies equal semantic inset padding around the filter bar.
	''' </summary>
	Public Function Padding(ByVal value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationFormRowLayoutBuilder
		_padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
		Return Me
	End Function

	''' <summary>
	''' Applies equal inset padding around the filter bar using a raw base length.
	''' </summary>
	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Padding(ByVal all As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
		_padding = New DRAVOLIOLayoutInset(all)
		Return Me
	End Function

	<EditorBrowsable(EditorBrowsableState.Advanced)>
	Friend Function Padding(ByVal left As Single, ByVal top As Single, ByVal right As Single, ByVal bottom As Single) As DRAVOLIOApplicationFormRowLayoutBuilder
		_padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
		Return Me
	End Function

	''' <summary>
	''' Centers compact children on the cross axis. Grow fields still stretch on the main axis.
	''' </summary>
	Public Function CenterItems() As DRAVOLIOApplicationFormRowLayoutBuilder
		_alignment = DRAVOLIOLayoutCrossAlignment.Center
		Return Me
	End Function

	''' <summary>
	''' Restores stretched cross-axis alignment when fields should fill the bar height.
	''' </summary>
	Public Function Stretch() As DRAVOLIOApplicationFormRowLayoutBuilder
		_alignment = DRAVOLIOLayoutCrossAlignment.Stretch
		Return Me
	End Function

	''' <summary>
	''' Gives grow children equal width inside this filter bar.
	''' </summary>
	Public Function EqualFieldWidth() As DRAVOLIOApplicationFormRowLayoutBuilder
		_groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
		Return Me
	End Function

	''' <summary>
	''' Restores intrinsic child width and max-width behavior inside this filter bar.
	''' </summary>
	Public Function IntrinsicFieldSize() As DRAVOLIOApplicationFormRowLayoutBuilder
		_groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
		Return Me
	End Function

	''' <summary>
	''' Packs filter children toward the row start.
	''' </summary>
	Public Function AlignStart() As DRAVOLIOApplicationFormRowLayoutBuilder
		_mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Start
		Return Me
	End Function

	''' <summary>
	''' Packs filter children toward the row center.
	''' </summary>
	Public Function AlignCenter() As DRAVOLIOApplicationFormRowLayoutBuilder
		_mainAlignment = DRAVOLIOApplicationFilterBarAlignment.Center
		Return Me
	End Function

	''' <summary>
	''' Packs filter children toward the row end.
	''' </summary>
	Public Function AlignEnd() As DRAVOLIOApplicationFormRowLayoutBuilder
		_mainAlignment = DRAVOLIOApplicationFilterBarAlignment.End
		Return Me
	End Function

	Friend Function BuildNode(Optional ByVal sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
		' The profile is normalized once, so the gap and the padding below are scaled against the
		' same profile.
		Dim profile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
		Dim children As New List(Of DRAVOLIOLayoutNode)()
		For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
			children.Add(child.BuildNode())
		Next

		' The gap and padding are scaled here at build time. Children are built before this call,
		' in insertion order.
		Return DRAVOLIOLayoutBuilder.StackHorizontal(
			children,
			DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, profile),
			DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, profile),
			_alignment,
			_groupSizingMode,
			ResolveMainAlignment(_mainAlignment))
	End Function

	Friend Sub CollectControls(ByVal target As IList(Of DRAVOLIOControlBase))
		' A Nothing target is a no-op rather than an error.
		If target Is Nothing Then
			Return
		End If

		For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
			child.CollectControls(target)
		Next
	End Sub

	''' <summary>
	''' Values outside Center and End, including undefined enum values, map to Start.
	''' </summary>
	Private Shared Function ResolveMainAlignment(ByVal value As DRAVOLIOApplicationFilterBarAlignment) As DRAVOLIOLayoutMainAlignment
		Select Case value
			Case DRAVOLIOApplicationFilterBarAlignment.Center
				Return DRAVOLIOLayoutMainAlignment.Center
			Case DRAVOLIOApplicationFilterBarAlignment.End
				Return DRAVOLIOLayoutMainAlignment.End
			Case Else
				Return DRAVOLIOLayoutMainAlignment.Start
		End Select
	End Function
End Class
End Namespace
