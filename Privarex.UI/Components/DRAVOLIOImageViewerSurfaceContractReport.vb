' Holds the fixed result of one audit run: a status, twelve check flags, the five resolved region
' keys and a list of evidence lines. The constructor trims every string, substitutes a default
' title for a blank name, and copies the evidence into a private read-only list without blanks or
' repeats. IsClosed combines the status with every flag.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.ObjectModel

Namespace Components

	''' <summary>
	''' Diagnostic-only report for the current DRAVOLIOImageViewer surface-material contract.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOImageViewerSurfaceContractReport

		''' <summary>
		''' Built from a fresh list in the constructor, so later changes to the caller's sequence do
		''' not reach the report, and the ReadOnlyCollection wrapper stops consumers from altering
		''' it.
		''' </summary>
		Private ReadOnly _evidence As IReadOnlyList(Of String)

		''' <summary>
		''' A blank name becomes the default title, blank keys become empty strings, and a Nothing
		''' evidence sequence becomes an empty list. The status and flags are stored as given,
		''' without any check that they agree.
		''' </summary>
		Friend Sub New(
			ByVal name As String,
			ByVal status As DRAVOLIOImageViewerSurfaceContractStatus,
			ByVal hasSurfacePolicy As Boolean,
			ByVal hasMediaSurfaceProfile As Boolean,
			ByVal hasRegionBindings As Boolean,
			ByVal hasIndependentRegionMaterials As Boolean,
			ByVal hasExpectedDefaultMaterialMap As Boolean,
			ByVal hasOfficialMaterials As Boolean,
			ByVal hasPanelShellRootProof As Boolean,
			ByVal hasLayoutRegionProof As Boolean,
			ByVal hasRenderRouteProof As Boolean,
			ByVal hasNoLegacyMediaPainterPath As Boolean,
			ByVal hasProfileSwitchProof As Boolean,
			ByVal hasNoMediaShellLiteralInImageViewer As Boolean,
			ByVal rootMaterialKey As String,
			ByVal toolbarMaterialKey As String,
			ByVal viewportMaterialKey As String,
			ByVal footerMaterialKey As String,
			ByVal overlayMaterialKey As String,
			ByVal evidence As IEnumerable(Of String))
			Me.Name = Normalize(name, "DRAVOLIOImageViewer Surface Contract")
			Me.Status = status
			Me.HasSurfacePolicy = hasSurfacePolicy
			Me.HasMediaSurfaceProfile = hasMediaSurfaceProfile
			Me.HasRegionBindings = hasRegionBindings
			Me.HasIndependentRegionMaterials = hasIndependentRegionMaterials
			Me.HasExpectedDefaultMaterialMap = hasExpectedDefaultMaterialMap
			Me.HasOfficialMaterials = hasOfficialMaterials
			Me.HasPanelShellRootProof = hasPanelShellRootProof
			Me.HasLayoutRegionProof = hasLayoutRegionProof
			Me.HasRenderRouteProof = hasRenderRouteProof
			Me.HasNoLegacyMediaPainterPath = hasNoLegacyMediaPainterPath
			Me.HasProfileSwitchProof = hasProfileSwitchProof
			Me.HasNoMediaShellLiteralInImageViewer = hasNoMediaShellLiteralInImageViewer
			Me.RootMaterialKey = Normalize(rootMaterialKey, String.Empty)
			Me.ToolbarMaterialKey = Normalize(toolbarMaterialKey, String.Empty)
			Me.ViewportMaterialKey = Normalize(viewportMaterialKey, String.Empty)
			Me.FooterMaterialKey = Normalize(footerMaterialKey, String.Empty)
			Me.OverlayMaterialKey = Normalize(overlayMaterialKey, String.Empty)
			Me._evidence = New ReadOnlyCollection(Of String)(NormalizeList(evidence))
		End Sub

		Friend ReadOnly Property Name As String
		Friend ReadOnly Property Status As DRAVOLIOImageViewerSurfaceContractStatus
		Friend ReadOnly Property HasSurfacePolicy As Boolean
		Friend ReadOnly Property HasMediaSurfaceProfile As Boolean
		Friend ReadOnly Property HasRegionBindings As Boolean
		Friend ReadOnly Property HasIndependentRegionMaterials As Boolean
		Friend ReadOnly Property HasExpectedDefaultMaterialMap As Boolean
		Friend ReadOnly Property HasOfficialMaterials As Boolean
		Friend ReadOnly Property HasPanelShellRootProof As Boolean
		Friend ReadOnly Property HasLayoutRegionProof As Boolean
		Friend ReadOnly Property HasRenderRouteProof As Boolean
		Friend ReadOnly Property HasNoLegacyMediaPainterPath As Boolean
		Friend ReadOnly Property HasProfileSwitchProof As Boolean
		Friend ReadOnly Property HasNoMediaShellLiteralInImageViewer As Boolean
		Friend ReadOnly Property RootMaterialKey As String
		Friend ReadOnly Property ToolbarMaterialKey As String
		Friend ReadOnly Property ViewportMaterialKey As String
		Friend ReadOnly Property FooterMaterialKey As String
		Friend ReadOnly Property OverlayMaterialKey As String

		Friend ReadOnly Property Evidence As IReadOnlyList(Of String)
			Get
				Return Me._evidence
			End Get
		End Property

		''' <summary>
		''' Requires both a Closed status and every flag True. A report built with status Closed but
		''' any False flag is not closed, and neither is one with all flags True but a different
		''' status.
		''' </summary>
		Friend ReadOnly Property IsClosed As Boolean
			Get
				Return Me.Status = DRAVOLIOImageViewerSurfaceContractStatus.Closed AndAlso
					Me.HasSurfacePolicy AndAlso
					Me.HasMediaSurfaceProfile AndAlso
					Me.HasRegionBindings AndAlso
					Me.HasIndependentRegionMaterials AndAlso
					Me.HasExpectedDefaultMaterialMap AndAlso
					Me.HasOfficialMaterials AndAlso
					Me.HasPanelShellRootProof AndAlso
					Me.HasLayoutRegionProof AndAlso
					Me.HasRenderRouteProof AndAlso
					Me.HasNoLegacyMediaPainterPath AndAlso
					Me.HasProfileSwitchProof AndAlso
					Me.HasNoMediaShellLiteralInImageViewer
			End Get
		End Property

		''' <summary>
		''' Keeps the first occurrence of each trimmed, non-blank item in its original order. The
		''' list's default string equality is ordinal and case-sensitive, so {" a", "a", "", "A"}
		''' yields {"a", "A"}.
		''' </summary>
		Private Shared Function NormalizeList(ByVal values As IEnumerable(Of String)) As List(Of String)
			Dim result As New List(Of String)()
			If values Is Nothing Then Return result

			For Each value As String In values
				Dim item As String = Normalize(value, String.Empty)
				If item.Length > 0 AndAlso Not result.Contains(item) Then
					result.Add(item)
				End If
			Next

			Return result
		End Function

		''' <summary>
		''' Returns the fallback for Nothing, empty or whitespace-only input, and the trimmed value
		''' otherwise.
		''' </summary>
		Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
			Dim normalized As String = (If(value, String.Empty)).Trim()
			If normalized.Length = 0 Then Return fallback
			Return normalized
		End Function

	End Class

End Namespace
