' Gathers everything a theme studio view needs into one object: the theme entries, the surface
' designer catalog lists and the contrast checks. The constructor copies each incoming sequence
' into its own list and exposes it through a read-only wrapper, so later changes to the caller's
' collections do not show through. The entry objects themselves are shared by reference, not
' cloned. The count properties read those lists. ReadyForDesignerPreview combines minimum counts
' with per-entry non-empty rules into one gate.
Imports System.Collections.Generic
Imports System.Linq

Namespace ThemeStudio
''' <summary>
''' Immutable snapshot of theme, surface designer and contrast data.
''' </summary>
Friend NotInheritable Class DRAVOLIOThemeStudioSnapshot
    ''' <summary>
    ''' Every argument may be Nothing. A null sequence becomes an empty list, and a null theme id
    ''' becomes an empty string. Element order is kept as given.
    ''' </summary>
    Friend Sub New(contractVersion As Integer,
            currentThemeId As String,
            themes As IEnumerable(Of DRAVOLIOThemeStudioThemeEntry),
            materials As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialEntry),
            materialProfiles As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry),
            slots As IEnumerable(Of DRAVOLIOSurfaceDesignerSlotEntry),
            roles As IEnumerable(Of DRAVOLIOSurfaceDesignerRoleEntry),
            visualStyles As IEnumerable(Of DRAVOLIOSurfaceDesignerVisualStyleEntry),
            contrastChecks As IEnumerable(Of DRAVOLIOThemeStudioContrastCheck))
        _ContractVersion = contractVersion
        _CurrentThemeId = Normalize(currentThemeId)
        _Themes = CopyThemes(themes)
        _Materials = CopyMaterials(materials)
        _MaterialProfiles = CopyMaterialProfiles(materialProfiles)
        _Slots = CopySlots(slots)
        _Roles = CopyRoles(roles)
        _VisualStyles = CopyVisualStyles(visualStyles)
        _ContrastChecks = CopyContrastChecks(contrastChecks)
    End Sub

    ''' <summary>
    ''' These properties have no setters. Their backing fields are assigned once, in the
    ''' constructor.
    ''' </summary>
    Friend ReadOnly Property ContractVersion As Integer
    Friend ReadOnly Property CurrentThemeId As String
    Friend ReadOnly Property Themes As IReadOnlyList(Of DRAVOLIOThemeStudioThemeEntry)
    Friend ReadOnly Property Materials As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
    Friend ReadOnly Property MaterialProfiles As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
    Friend ReadOnly Property Slots As IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
    Friend ReadOnly Property Roles As IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
    Friend ReadOnly Property VisualStyles As IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
    Friend ReadOnly Property ContrastChecks As IReadOnlyList(Of DRAVOLIOThemeStudioContrastCheck)

    ''' <summary>
    ''' The count properties never fail, because the constructor guarantees that every list exists,
    ''' even when it is empty.
    ''' </summary>
    Friend ReadOnly Property ThemeCount As Integer
        Get
            Return Themes.Count
        End Get
    End Property

    Friend ReadOnly Property MaterialCount As Integer
        Get
            Return Materials.Count
        End Get
    End Property

    Friend ReadOnly Property MaterialProfileCount As Integer
        Get
            Return MaterialProfiles.Count
        End Get
    End Property

    Friend ReadOnly Property SlotCount As Integer
        Get
            Return Slots.Count
        End Get
    End Property

    Friend ReadOnly Property RoleCount As Integer
        Get
            Return Roles.Count
        End Get
    End Property

    Friend ReadOnly Property VisualStyleCount As Integer
        Get
            Return VisualStyles.Count
        End Get
    End Property

    Friend ReadOnly Property ContrastCheckCount As Integer
        Get
            Return ContrastChecks.Count
        End Get
    End Property

    ''' <summary>
    ''' True only when the snapshot is complete enough to preview. That means contract version 1, a
    ''' non-empty current theme id, at least 3 themes, 8 materials, 5 profiles, 10 slots, 8 roles, 1
    ''' visual style, and at least three contrast checks per theme. For example, with 4 themes at
    ''' least 12 checks are needed, which matches the three checks Analyze adds for each theme.
    ''' </summary>
    Friend ReadOnly Property ReadyForDesignerPreview As Boolean
        Get
            ' Exactly one theme must be flagged current and carry CurrentThemeId, so two flagged
            ' themes fail. Every entry in every list must be non-null with its key strings
            ' non-empty. Slots and roles must also participate in the preview. Because All is true
            ' on an empty sequence, the minimum counts and AssignmentCount > 0 are what stop empty
            ' lists from passing.
            Return ContractVersion = 1 _
                   AndAlso CurrentThemeId.Length > 0 _
                   AndAlso ThemeCount >= 3 _
                   AndAlso MaterialCount >= 8 _
                   AndAlso MaterialProfileCount >= 5 _
                   AndAlso SlotCount >= 10 _
                   AndAlso RoleCount >= 8 _
                   AndAlso VisualStyleCount >= 1 _
                   AndAlso ContrastCheckCount >= ThemeCount * 3 _
                   AndAlso Themes.Where(Function(theme) theme IsNot Nothing AndAlso theme.IsCurrent AndAlso theme.Id = CurrentThemeId).Count() = 1 _
                   AndAlso Themes.All(Function(theme) theme IsNot Nothing AndAlso theme.Id.Length > 0 AndAlso theme.DisplayName.Length > 0 AndAlso theme.FoundationGroupCount > 0 AndAlso theme.FamilyGroupCount > 0) _
                   AndAlso Materials.All(Function(material) material IsNot Nothing AndAlso material.Id.Length > 0 AndAlso material.DisplayName.Length > 0) _
                   AndAlso MaterialProfiles.All(Function(profile) profile IsNot Nothing AndAlso profile.Id.Length > 0 AndAlso profile.DisplayName.Length > 0 AndAlso profile.AssignmentCount > 0 AndAlso profile.Assignments.All(Function(assignment) assignment IsNot Nothing AndAlso assignment.SlotName.Length > 0 AndAlso assignment.MaterialId.Length > 0 AndAlso assignment.MaterialDisplayName.Length > 0)) _
                   AndAlso Slots.All(Function(slot) slot IsNot Nothing AndAlso slot.Name.Length > 0 AndAlso slot.RoleName.Length > 0 AndAlso slot.ParticipatesInDesignerPreview) _
                   AndAlso Roles.All(Function(role) role IsNot Nothing AndAlso role.Name.Length > 0 AndAlso role.ParticipatesInDesignerPreview) _
                   AndAlso VisualStyles.All(Function(style) style IsNot Nothing AndAlso style.Id.Length > 0 AndAlso style.MaterialKey.Length > 0 AndAlso style.FrameKey.Length > 0 AndAlso style.ChromeKey.Length > 0 AndAlso style.RoleName.Length > 0) _
                   AndAlso ContrastChecks.All(Function(check) check IsNot Nothing AndAlso check.ThemeId.Length > 0 AndAlso check.Name.Length > 0 AndAlso check.ForegroundHex.Length > 0 AndAlso check.BackgroundHex.Length > 0)
        End Get
    End Property

    ''' <summary>
    ''' Example: "  dark " becomes "dark", and Nothing becomes "".
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' All the Copy helpers share this shape: an empty list for Nothing, otherwise the items in
    ''' order, wrapped read-only.
    ''' </summary>
    Private Shared Function CopyThemes(items As IEnumerable(Of DRAVOLIOThemeStudioThemeEntry)) As IReadOnlyList(Of DRAVOLIOThemeStudioThemeEntry)
        Dim result As New List(Of DRAVOLIOThemeStudioThemeEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyMaterials(items As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyMaterialProfiles(items As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopySlots(items As IEnumerable(Of DRAVOLIOSurfaceDesignerSlotEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerSlotEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyRoles(items As IEnumerable(Of DRAVOLIOSurfaceDesignerRoleEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerRoleEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    Private Shared Function CopyVisualStyles(items As IEnumerable(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Contrast checks are copied like the other lists, so the number of checks counted by
    ''' ReadyForDesignerPreview is fixed at construction.
    ''' </summary>
    Private Shared Function CopyContrastChecks(items As IEnumerable(Of DRAVOLIOThemeStudioContrastCheck)) As IReadOnlyList(Of DRAVOLIOThemeStudioContrastCheck)
        Dim result As New List(Of DRAVOLIOThemeStudioContrastCheck)()
        If items IsNot Nothing Then
            result.AddRange(items)
        End If
        Return result.AsReadOnly()
    End Function
End Class
End Namespace
