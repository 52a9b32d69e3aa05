' Records which public members let callers pick a surface material, and checks that record against
' a built-in catalogue. CreateCurrent passes the catalogue from CreateEntries to the constructor,
' which drops null entries and keeps the rest in a read-only list. The count, lookup and debt
' properties scan that list again on every access, and nothing is cached.
' HasLimitedPublicSurfaceMaterialGateways combines them: the list must match the catalogue size,
' every entry must report itself ready, all four exposure flags must be set, and each pair named
' in ContainsRequiredGatewayMembers must be present.
Imports System.Collections.ObjectModel

Namespace Rendering
    Friend NotInheritable Class DRAVOLIOPublicSurfaceMaterialGatewayManifest

        ''' <summary>
        ''' Holds only the non-null entries from the constructor input, copied into a new private
        ''' List, so later changes to the caller's sequence do not reach the manifest.
        ''' </summary>
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)

        Friend Sub New(ByVal entries As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry),
                       ByVal hasNoPublicRegistry As Boolean,
                       ByVal hasNoPublicRenderer As Boolean,
                       ByVal hasNoPublicFramePainter As Boolean,
                       ByVal hasNoPublicProofApi As Boolean,
                       ByVal notes As String)
            ' The input sequence is enumerated once here, and a Nothing sequence gives an empty
            ' manifest rather than an exception.
            Me._entries = New ReadOnlyCollection(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)(NormalizeEntries(entries))
            Me._HasNoPublicRegistry = hasNoPublicRegistry
            Me._HasNoPublicRenderer = hasNoPublicRenderer
            Me._HasNoPublicFramePainter = hasNoPublicFramePainter
            Me._HasNoPublicProofApi = hasNoPublicProofApi
            ' A Nothing value becomes an empty string and surrounding whitespace is trimmed, so
            ' Notes is never Nothing.
            Me._Notes = (If(notes, String.Empty)).Trim()
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
            Get
                Return _entries
            End Get
        End Property

        ''' <summary>
        ''' These four flags are stored exactly as passed. CreateCurrent passes True for all four,
        ''' and HasLimitedPublicSurfaceMaterialGateways needs every one of them.
        ''' </summary>
        Friend ReadOnly Property HasNoPublicRegistry As Boolean

        Friend ReadOnly Property HasNoPublicRenderer As Boolean

        Friend ReadOnly Property HasNoPublicFramePainter As Boolean

        Friend ReadOnly Property HasNoPublicProofApi As Boolean

        Friend ReadOnly Property Notes As String

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return Me.Entries.Count
            End Get
        End Property

        ''' <summary>
        ''' Recounted on every read. Readiness comes from each entry's own
        ''' IsPublicSurfaceMaterialGateway, not from any check the manifest makes.
        ''' </summary>
        Friend ReadOnly Property ReadyGatewayCount As Integer
            Get
                Dim count As Integer = 0
                For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Me.Entries
                    If gatewayEntry IsNot Nothing AndAlso gatewayEntry.IsPublicSurfaceMaterialGateway Then count += 1
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Example: the catalogue holds 23 entries, so a manifest of those 23 passes the size test.
        ''' Adding a duplicate makes 24 and fails it. Swapping one entry for an unrelated member
        ''' keeps 23 but fails ContainsRequiredGatewayMembers. AndAlso stops at the first false
        ''' term, so the costly required-member scan runs only when every earlier test holds.
        ''' </summary>
        Friend ReadOnly Property HasLimitedPublicSurfaceMaterialGateways As Boolean
            Get
                Return Me.EntryCount = ExpectedGatewayMemberCount _
                    AndAlso Me.ReadyGatewayCount = Me.EntryCount _
                    AndAlso Me.HasNoPublicRegistry _
                    AndAlso Me.HasNoPublicRenderer _
                    AndAlso Me.HasNoPublicFramePainter _
                    AndAlso Me.HasNoPublicProofApi _
                    AndAlso Me.ContainsRequiredGatewayMembers()
            End Get
        End Property

        ''' <summary>
        ''' Returns True as soon as any entry lacks current proof, so an empty manifest reports no
        ''' debt. Every catalogue line passes True for hasCurrentRenderVerificationProof.
        ''' </summary>
        Friend ReadOnly Property HasRenderVerificationCatchUpDebt As Boolean
            Get
                For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Me.Entries
                    If gatewayEntry IsNot Nothing AndAlso Not gatewayEntry.HasCurrentRenderVerificationProof Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Derived from the catalogue rather than stored, so adding a CreateEntries line raises it
        ''' automatically, and each read builds the whole array again. Removing a catalogue line
        ''' still makes HasLimitedPublicSurfaceMaterialGateways False, because
        ''' ContainsRequiredGatewayMembers keeps naming that member.
        ''' </summary>
        Friend Shared ReadOnly Property ExpectedGatewayMemberCount As Integer
            Get
                Dim count As Integer = 0
                For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In CreateEntries()
                    If gatewayEntry IsNot Nothing Then count += 1
                Next
                Return count
            End Get
        End Property

        ''' <summary>
        ''' Stops at the first match. Whether case or whitespace matter depends on the entry's
        ''' Matches.
        ''' </summary>
        Friend Function ContainsGateway(ByVal ownerTypeName As String, ByVal memberName As String) As Boolean
            For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Me.Entries
                If gatewayEntry IsNot Nothing AndAlso gatewayEntry.Matches(ownerTypeName, memberName) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Counts entries, not distinct types, so a type with both a property and a With function
        ''' counts twice. In the catalogue ProgressSurface gives 4 (progress box 2 + progress bar
        ''' 2), CardSurface gives 3, and ApplicationChromeSurface gives 5.
        ''' </summary>
        Friend Function CountForConsumer(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind) As Integer
            Dim count As Integer = 0
            For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In Me.Entries
                If gatewayEntry IsNot Nothing AndAlso gatewayEntry.ConsumerKind = consumerKind Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' With the full catalogue and four True flags, HasLimitedPublicSurfaceMaterialGateways on
        ''' this manifest depends only on each entry reporting itself ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOPublicSurfaceMaterialGatewayManifest
            Return New DRAVOLIOPublicSurfaceMaterialGatewayManifest(
                CreateEntries(),
                True,
                True,
                True,
                True,
                "Limited public surface material gateways are official. Registry, renderer, frame painter, proof reports, and runtime policy remain internal.")
        End Function

        ''' <summary>
        ''' Each line gives owner type, member, member kind, signature text and consumer kind. The
        ''' signatures are plain strings that nothing here compares with the real members. Every
        ''' call builds a new array.
        ''' </summary>
        Private Shared Function CreateEntries() As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
            Return New DRAVOLIOPublicSurfaceMaterialGatewayEntry() {
                Entry("Privarex.UI.Application.DRAVOLIOApplicationWindowTooltips", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationWindowTooltips", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindowTooltips", DRAVOLIOSurfaceTreatmentConsumerKind.TooltipSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOGroupBox", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOGroupBox", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOGroupBox", DRAVOLIOSurfaceTreatmentConsumerKind.GroupBoxSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOOperationProgressBox", "ContainerSurfaceMaterialKey", "Property", "Public Property ContainerSurfaceMaterialKey As String", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOOperationProgressBox", "WithContainerSurfaceMaterial", "Function", "Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOOperationProgressBox", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOProgressBar", "ContainerSurfaceMaterialKey", "Property", "Public Property ContainerSurfaceMaterialKey As String", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOProgressBar", "WithContainerSurfaceMaterial", "Function", "Public Function WithContainerSurfaceMaterial(materialKey As String) As DRAVOLIOProgressBar", DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithCommandBackgroundSurfaceMaterial", "Function", "Public Function WithCommandBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder", DRAVOLIOSurfaceTreatmentConsumerKind.BackgroundSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithRegionBackgroundSurfaceMaterial", "Function", "Public Function WithRegionBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationWindow", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationWindow", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindow", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
                Entry("Privarex.UI.Components.DRAVOLIOToolbar", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface, True),
                Entry("Privarex.UI.Components.DRAVOLIOToolbar", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToolbar", DRAVOLIOSurfaceTreatmentConsumerKind.ToolbarSurface, True),
                Entry("Privarex.UI.Components.DRAVOLIOTopBarComponent", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, True),
                Entry("Privarex.UI.Components.DRAVOLIOTopBarComponent", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTopBarComponent", DRAVOLIOSurfaceTreatmentConsumerKind.TopBarSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOCard", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOCard", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOCard", DRAVOLIOSurfaceTreatmentConsumerKind.CardSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOToastOptions", "SurfaceMaterial", "Property", "Public Property SurfaceMaterial As String = DRAVOLIOSurfaceMaterialIds.Auto", DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface, True),
                Entry("Privarex.UI.Controls.DRAVOLIOToastOptions", "WithSurfaceMaterial", "Function", "Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToastOptions", DRAVOLIOSurfaceTreatmentConsumerKind.ToastSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "GetSelectableMaterials", "Function", "Public Shared Function GetSelectableMaterials() As DRAVOLIOApplicationSurfaceMaterialOption()", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "CreateScope", "Function", "Public Shared Function CreateScope(window As DRAVOLIOApplicationWindow) As DRAVOLIOApplicationSurfaceMaterialScope", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True),
                Entry("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialScope", "Apply", "Function", "Public Function Apply(materialKey As String) As DRAVOLIOApplicationSurfaceMaterialScope", DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface, True)
            }
        End Function

        ''' <summary>
        ''' Passes True for the two Boolean arguments between consumerKind and the proof flag and
        ''' gives every catalogue entry the same notes text, so only the proof flag comes from the
        ''' caller.
        ''' </summary>
        Private Shared Function Entry(ByVal ownerTypeName As String,
                                      ByVal memberName As String,
                                      ByVal memberKind As String,
                                      ByVal publicSignature As String,
                                      ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                                      ByVal hasCurrentRenderVerificationProof As Boolean) As DRAVOLIOPublicSurfaceMaterialGatewayEntry
            Return New DRAVOLIOPublicSurfaceMaterialGatewayEntry(
                ownerTypeName,
                memberName,
                memberKind,
                publicSignature,
                consumerKind,
                True,
                True,
                hasCurrentRenderVerificationProof,
                "Auto preserves the existing default visual path. Explicit material keys resolve through the internal VisualSurface runtime route.")
        End Function

        ''' <summary>
        ''' The required pairs are kept apart from CreateEntries, so a new catalogue line is not
        ''' required until it is also added here. Each ContainsGateway call rescans the whole list,
        ''' and the first missing pair ends the check.
        ''' </summary>
        Private Function ContainsRequiredGatewayMembers() As Boolean
            Return Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationWindowTooltips", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationWindowTooltips", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOGroupBox", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOGroupBox", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOOperationProgressBox", "ContainerSurfaceMaterialKey") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOOperationProgressBox", "WithContainerSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOProgressBar", "ContainerSurfaceMaterialKey") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOProgressBar", "WithContainerSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithCommandBackgroundSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationSurfaceLayoutBuilder", "WithRegionBackgroundSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationWindow", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationWindow", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Components.DRAVOLIOToolbar", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Components.DRAVOLIOToolbar", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Components.DRAVOLIOTopBarComponent", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Components.DRAVOLIOTopBarComponent", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOCard", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOCard", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOToastOptions", "SurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Controls.DRAVOLIOToastOptions", "WithSurfaceMaterial") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "GetSelectableMaterials") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialGateway", "CreateScope") _
                AndAlso Me.ContainsGateway("Privarex.UI.Application.DRAVOLIOApplicationSurfaceMaterialScope", "Apply")
        End Function

        ''' <summary>
        ''' Keeps the non-null entries in their original order, duplicates included. That is what
        ''' lets the size test in HasLimitedPublicSurfaceMaterialGateways catch a repeated entry.
        ''' </summary>
        Private Shared Function NormalizeEntries(ByVal entries As IEnumerable(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)) As List(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)
            Dim result As New List(Of DRAVOLIOPublicSurfaceMaterialGatewayEntry)

            If entries Is Nothing Then Return result

            For Each gatewayEntry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In entries
                If gatewayEntry IsNot Nothing Then result.Add(gatewayEntry)
            Next

            Return result
        End Function

    End Class
End Namespace
