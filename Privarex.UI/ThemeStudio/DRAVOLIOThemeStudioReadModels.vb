Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace ThemeStudio
    ''' <summary>
    ''' DRAVOLIO Theme Studio contract version.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOThemeStudioContractVersion
        ''' <summary>
        ''' These are constants, so their values are inlined where they are read. A change reaches
        ''' only code compiled after it.
        ''' </summary>
        Friend Const Current As Integer = 1
        Friend Const PhaseName As String = "Phase 5 - Theme Studio / Surface Designer Foundation"

        ' Private constructor prevents instantiation of this static
        ' utility class.
        Private Sub New()
        End Sub
    End Class

    ' ============================================================
    ' Theme Studio read-only diagnostics report models.
    ' Internal-Core diagnostics only.
    ' Not public SDK.
    ' Not a public Theme Studio UI.
    ' ============================================================

    ''' <summary>
    ''' Snapshot row for a Theme.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudioThemeEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOThemeStudioThemeEntry.
        ''' </summary>
        ''' <param name="id">Stable Theme id.</param>
        ''' <param name="displayName">Theme display name.</param>
        ''' <param name="version">Theme version.</param>
        ''' <param name="isCurrent">Value indicating whether this Theme is current.</param>
        ''' <param name="foundationGroupCount">Foundation group count.</param>
        ''' <param name="familyGroupCount">Family group count.</param>
        Friend Sub New(id As String, displayName As String, version As Integer, isCurrent As Boolean, foundationGroupCount As Integer, familyGroupCount As Integer)
            ' Null becomes empty and surrounding spaces are trimmed, so Id and DisplayName are
            ' never Nothing. Ids that differ only by leading or trailing spaces end up equal.
            _Id = Normalize(id)
            _DisplayName = Normalize(displayName)
            ' Unlike the group counts, Version is stored as given and may be zero or negative.
            _Version = version
            _IsCurrent = isCurrent
            ' Negative group counts are stored as 0; for example, -2 becomes 0. Positive values
            ' pass unchanged.
            _FoundationGroupCount = Math.Max(0, foundationGroupCount)
            _FamilyGroupCount = Math.Max(0, familyGroupCount)
        End Sub

        Private _Id As String
        ''' <summary>Stable Theme id value.</summary>
        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Private _DisplayName As String
        ''' <summary>Display name value.</summary>
        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Private _Version As Integer
        ''' <summary>Theme version value.</summary>
        Friend ReadOnly Property Version As Integer
            Get
                Return _Version
            End Get
        End Property

        Private _IsCurrent As Boolean
        ''' <summary>Indicates whether current is true.</summary>
        Friend ReadOnly Property IsCurrent As Boolean
            Get
                Return _IsCurrent
            End Get
        End Property

        Private _FoundationGroupCount As Integer
        ''' <summary>Foundation group count value.</summary>
        Friend ReadOnly Property FoundationGroupCount As Integer
            Get
                Return _FoundationGroupCount
            End Get
        End Property

        Private _FamilyGroupCount As Integer
        ''' <summary>Family group count value.</summary>
        Friend ReadOnly Property FamilyGroupCount As Integer
            Get
                Return _FamilyGroupCount
            End Get
        End Property

        ''' <summary>
        ''' Only the ends are trimmed; whitespace inside the string is kept.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for a Surface Material, including native Material list entries.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerMaterialEntry.
        ''' </summary>
        ''' <param name="id">Stable Surface id.</param>
        ''' <param name="displayName">Display name.</param>
        ''' <param name="isNativeMaterial">Value indicating whether this is a native Material list Surface.</param>
        Friend Sub New(id As String, displayName As String, isNativeMaterial As Boolean)
            ' Id and name are normalized as in the theme row. Nothing checks that the id is
            ' non-empty or unique.
            _Id = Normalize(id)
            _DisplayName = Normalize(displayName)
            _IsNativeMaterial = isNativeMaterial
        End Sub

        Private _Id As String
        ''' <summary>Stable Surface id value.</summary>
        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Private _DisplayName As String
        ''' <summary>Display name value.</summary>
        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Private _IsNativeMaterial As Boolean
        ''' <summary>Indicates whether native Material is true.</summary>
        Friend ReadOnly Property IsNativeMaterial As Boolean
            Get
                Return _IsNativeMaterial
            End Get
        End Property

        ''' <summary>Indicates whether theme aware is true.</summary>
        Friend ReadOnly Property IsThemeAware As Boolean
            Get
                ' This is derived, not stored: a material is theme-aware exactly when it is not
                ' native, so the two flags are never both True or both False.
                Return Not IsNativeMaterial
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for one Surface Material assigned to a Surface Role through a
    ''' material profile assignment.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry.
        ''' </summary>
        ''' <param name="slotName">Slot name.</param>
        ''' <param name="slotValue">Slot value.</param>
        ''' <param name="materialId">Material id.</param>
        ''' <param name="materialDisplayName">Material display name.</param>
        ''' <param name="isNativeMaterial">Value indicating whether this is a native Material list Surface.</param>
        ''' <param name="frameKey">Frame key.</param>
        ''' <param name="frameStrengthName">Frame strength name.</param>
        ''' <param name="surfaceStrengthLevel">Surface strength level.</param>
        Friend Sub New(slotName As String, slotValue As Integer, materialId As String, materialDisplayName As String, isNativeMaterial As Boolean, frameKey As String, frameStrengthName As String, surfaceStrengthLevel As Integer)
            ' All strings are normalized. SlotValue is kept exactly as given, with no range check.
            _SlotName = Normalize(slotName)
            _SlotValue = slotValue
            _MaterialId = Normalize(materialId)
            _MaterialDisplayName = Normalize(materialDisplayName)
            _IsNativeMaterial = isNativeMaterial
            _FrameKey = Normalize(frameKey)
            _FrameStrengthName = Normalize(frameStrengthName)
            ' Strength is forced into 1 to 6: 0 becomes 1, 9 becomes 6, and 4 stays 4. Readers can
            ' rely on that range whatever the caller passed.
            _SurfaceStrengthLevel = Clamp(surfaceStrengthLevel, 1, 6)
        End Sub

        Private _SlotName As String
        ''' <summary>Slot name value.</summary>
        Friend ReadOnly Property SlotName As String
            Get
                Return _SlotName
            End Get
        End Property

        Private _SlotValue As Integer
        ''' <summary>Slot value value.</summary>
        Friend ReadOnly Property SlotValue As Integer
            Get
                Return _SlotValue
            End Get
        End Property

        Private _MaterialId As String
        ''' <summary>Material id value.</summary>
        Friend ReadOnly Property MaterialId As String
            Get
                Return _MaterialId
            End Get
        End Property

        Private _MaterialDisplayName As String
        ''' <summary>Material display name value.</summary>
        Friend ReadOnly Property MaterialDisplayName As String
            Get
                Return _MaterialDisplayName
            End Get
        End Property

        Private _IsNativeMaterial As Boolean
        ''' <summary>Indicates whether native Material is true.</summary>
        Friend ReadOnly Property IsNativeMaterial As Boolean
            Get
                Return _IsNativeMaterial
            End Get
        End Property

        Private _FrameKey As String
        ''' <summary>Frame key value.</summary>
        Friend ReadOnly Property FrameKey As String
            Get
                Return _FrameKey
            End Get
        End Property

        Private _FrameStrengthName As String
        ''' <summary>Frame strength name value.</summary>
        Friend ReadOnly Property FrameStrengthName As String
            Get
                Return _FrameStrengthName
            End Get
        End Property

        Private _SurfaceStrengthLevel As Integer
        ''' <summary>Surface strength level value.</summary>
        Friend ReadOnly Property SurfaceStrengthLevel As Integer
            Get
                Return _SurfaceStrengthLevel
            End Get
        End Property

        ''' <summary>Indicates whether theme aware is true.</summary>
        Friend ReadOnly Property IsThemeAware As Boolean
            Get
                ' This follows the same rule as the material row and is always the negation of
                ' IsNativeMaterial.
                Return Not IsNativeMaterial
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' This assumes minimum is not above maximum. The only call passes 1 and 6.
        ''' </summary>
        Private Shared Function Clamp(value As Integer, minimum As Integer, maximum As Integer) As Integer
            If value < minimum Then Return minimum
            If value > maximum Then Return maximum
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for a packaged Surface Material Profile.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerMaterialProfileEntry
        ''' <summary>
        ''' This is a private list filled at construction, so later changes to the caller's sequence
        ''' do not show up in this row.
        ''' </summary>
        Private ReadOnly _assignments As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)

        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerMaterialProfileEntry.
        ''' </summary>
        ''' <param name="id">Stable Surface id.</param>
        ''' <param name="displayName">Display name.</param>
        ''' <param name="assignments">Snapshot assignment rows.</param>
        ''' <param name="notes">Notes.</param>
        Friend Sub New(id As String, displayName As String, assignments As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry), notes As String)
            _Id = Normalize(id)
            _DisplayName = Normalize(displayName)
            ' Null assignments give an empty list rather than Nothing, so Assignments,
            ' AssignmentCount and both Has flags never throw on a null list.
            _assignments = CopyAssignments(assignments)
            _Notes = Normalize(notes)
        End Sub

        Private _Id As String
        ''' <summary>Stable Surface id value.</summary>
        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Private _DisplayName As String
        ''' <summary>Display name value.</summary>
        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Friend ReadOnly Property Assignments As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
            Get
                Return _assignments
            End Get
        End Property

        Private _Notes As String
        ''' <summary>Notes value.</summary>
        Friend ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        ''' <summary>Assignment count value.</summary>
        Friend ReadOnly Property AssignmentCount As Integer
            Get
                ' Null items are included in the count, so a profile can report a positive count
                ' while both Has flags are False.
                Return Assignments.Count
            End Get
        End Property

        ''' <summary>Indicates whether native Assignments is true.</summary>
        Friend ReadOnly Property HasNativeAssignments As Boolean
            Get
                ' This stops at the first native item and skips null items. An empty list gives
                ' False.
                For Each assignment As DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry In Assignments
                    If assignment IsNot Nothing AndAlso assignment.IsNativeMaterial Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>Indicates whether theme aware Assignments is true.</summary>
        Friend ReadOnly Property HasThemeAwareAssignments As Boolean
            Get
                ' IsThemeAware is the negation of IsNativeMaterial, so a profile mixing native and
                ' theme-aware items has both flags True. An empty profile has both False.
                For Each assignment As DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry In Assignments
                    If assignment IsNot Nothing AndAlso assignment.IsThemeAware Then Return True
                Next
                Return False
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' The sequence is enumerated once, here. The result is a read-only wrapper over a new
        ''' list, so code that casts Assignments to IList gets an exception on Add or Remove.
        ''' </summary>
        Private Shared Function CopyAssignments(items As IEnumerable(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
            Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)()
            ' Only the list is new. Each entry is the same object the caller passed, and null
            ' items are kept as they are.
            If items IsNot Nothing Then result.AddRange(items)
            Return result.AsReadOnly()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for a Surface Slot, including visual-only slots not promoted
    ''' to full semantic/visual Surface Roles.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerSlotEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerSlotEntry.
        ''' </summary>
        ''' <param name="name">Name value.</param>
        ''' <param name="value">Value.</param>
        ''' <param name="roleName">Role name.</param>
        ''' <param name="participatesInDesignerPreview">Value indicating whether participates in Surface Designer preview.</param>
        Friend Sub New(name As String, value As Integer, roleName As String, participatesInDesignerPreview As Boolean)
            ' RoleName becomes empty when none is given. The row does not check that Name or
            ' RoleName match any known slot or role.
            _Name = Normalize(name)
            _Value = value
            _RoleName = Normalize(roleName)
            _ParticipatesInDesignerPreview = participatesInDesignerPreview
        End Sub

        Private _Name As String
        ''' <summary>Name value.</summary>
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _Value As Integer
        ''' <summary>Value value.</summary>
        Friend ReadOnly Property Value As Integer
            Get
                Return _Value
            End Get
        End Property

        Private _RoleName As String
        ''' <summary>Role name value.</summary>
        Friend ReadOnly Property RoleName As String
            Get
                Return _RoleName
            End Get
        End Property

        Private _ParticipatesInDesignerPreview As Boolean
        ''' <summary>Indicates whether participates in Surface Designer preview is true.</summary>
        Friend ReadOnly Property ParticipatesInDesignerPreview As Boolean
            Get
                Return _ParticipatesInDesignerPreview
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for a semantic Surface Role.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerRoleEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerRoleEntry.
        ''' </summary>
        ''' <param name="name">Name value.</param>
        ''' <param name="value">Value.</param>
        ''' <param name="participatesInDesignerPreview">Value indicating whether participates in Surface Designer preview.</param>
        Friend Sub New(name As String, value As Integer, participatesInDesignerPreview As Boolean)
            ' Name is normalized and Value is stored unchecked. Two rows with the same name or
            ' value are not rejected here.
            _Name = Normalize(name)
            _Value = value
            _ParticipatesInDesignerPreview = participatesInDesignerPreview
        End Sub

        Private _Name As String
        ''' <summary>Name value.</summary>
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _Value As Integer
        ''' <summary>Value value.</summary>
        Friend ReadOnly Property Value As Integer
            Get
                Return _Value
            End Get
        End Property

        Private _ParticipatesInDesignerPreview As Boolean
        ''' <summary>Indicates whether participates in Surface Designer preview is true.</summary>
        Friend ReadOnly Property ParticipatesInDesignerPreview As Boolean
            Get
                Return _ParticipatesInDesignerPreview
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for a Surface Role Visual Style resolved against the current Theme.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceDesignerVisualStyleEntry
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOSurfaceDesignerVisualStyleEntry.
        ''' </summary>
        ''' <param name="id">Stable Surface id.</param>
        ''' <param name="materialKey">Material key.</param>
        ''' <param name="frameKey">Frame key.</param>
        ''' <param name="chromeKey">Chrome key.</param>
        ''' <param name="roleName">Role name.</param>
        ''' <param name="usesSurfaceMaterial">Value indicating whether this uses Surface Material.</param>
        ''' <param name="usesSurfaceFrame">Value indicating whether this uses Surface Frame.</param>
        ''' <param name="usesSurfaceChrome">Value indicating whether this uses Surface Chrome.</param>
        Friend Sub New(id As String, materialKey As String, frameKey As String, chromeKey As String, roleName As String, usesSurfaceMaterial As Boolean, usesSurfaceFrame As Boolean, usesSurfaceChrome As Boolean)
            ' Keys and role are normalized independently of the Uses flags. A flag may be True
            ' while its key is empty, and the reverse.
            _Id = Normalize(id)
            _MaterialKey = Normalize(materialKey)
            _FrameKey = Normalize(frameKey)
            _ChromeKey = Normalize(chromeKey)
            _RoleName = Normalize(roleName)
            _UsesSurfaceMaterial = usesSurfaceMaterial
            _UsesSurfaceFrame = usesSurfaceFrame
            _UsesSurfaceChrome = usesSurfaceChrome
        End Sub

        Private _Id As String
        ''' <summary>Stable Surface id value.</summary>
        Friend ReadOnly Property Id As String
            Get
                Return _Id
            End Get
        End Property

        Private _MaterialKey As String
        ''' <summary>Material key value.</summary>
        Friend ReadOnly Property MaterialKey As String
            Get
                Return _MaterialKey
            End Get
        End Property

        Private _FrameKey As String
        ''' <summary>Frame key value.</summary>
        Friend ReadOnly Property FrameKey As String
            Get
                Return _FrameKey
            End Get
        End Property

        Private _ChromeKey As String
        ''' <summary>Chrome key value.</summary>
        Friend ReadOnly Property ChromeKey As String
            Get
                Return _ChromeKey
            End Get
        End Property

        Private _RoleName As String
        ''' <summary>Role name value.</summary>
        Friend ReadOnly Property RoleName As String
            Get
                Return _RoleName
            End Get
        End Property

        Private _UsesSurfaceMaterial As Boolean
        ''' <summary>Indicates whether this uses Surface Material.</summary>
        Friend ReadOnly Property UsesSurfaceMaterial As Boolean
            Get
                Return _UsesSurfaceMaterial
            End Get
        End Property

        Private _UsesSurfaceFrame As Boolean
        ''' <summary>Indicates whether this uses Surface Frame is true.</summary>
        Friend ReadOnly Property UsesSurfaceFrame As Boolean
            Get
                Return _UsesSurfaceFrame
            End Get
        End Property

        Private _UsesSurfaceChrome As Boolean
        ''' <summary>Indicates whether this uses Surface Chrome.</summary>
        Friend ReadOnly Property UsesSurfaceChrome As Boolean
            Get
                Return _UsesSurfaceChrome
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Snapshot row for one readable Theme Studio contrast proof.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOThemeStudioContrastCheck
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOThemeStudioContrastCheck.
        ''' </summary>
        ''' <param name="themeId">Theme id.</param>
        ''' <param name="name">Name value.</param>
        ''' <param name="foregroundHex">Foreground hex.</param>
        ''' <param name="backgroundHex">Background hex.</param>
        ''' <param name="ratio">Ratio.</param>
        ''' <param name="minimumRatio">Minimum ratio.</param>
        ''' <param name="passes">Value indicating whether passes.</param>
        Friend Sub New(themeId As String, name As String, foregroundHex As String, backgroundHex As String, ratio As Double, minimumRatio As Double, passes As Boolean)
            ' Hex strings are only trimmed. They are not validated, padded or changed in case, so
            ' "#FFF" and "#ffffff" stay different strings.
            _ThemeId = Normalize(themeId)
            _Name = Normalize(name)
            _ForegroundHex = Normalize(foregroundHex)
            _BackgroundHex = Normalize(backgroundHex)
            ' Negative ratios become 0, then both values are rounded to 3 decimals using
            ' Math.Round's default round-half-to-even rule. For example, 4.5004 becomes 4.5 and -1
            ' becomes 0. Readers comparing ratios see only the rounded values.
            _Ratio = Math.Round(Math.Max(0R, ratio), 3)
            _MinimumRatio = Math.Round(Math.Max(0R, minimumRatio), 3)
            ' Passes is stored as supplied and never recomputed from Ratio and MinimumRatio. After
            ' rounding, the stored numbers can disagree with it: a ratio of 4.4996 against a
            ' minimum of 4.5 is stored as 4.5 and 4.5, while Passes can still be False.
            _Passes = passes
        End Sub

        Private _ThemeId As String
        ''' <summary>Theme id value.</summary>
        Friend ReadOnly Property ThemeId As String
            Get
                Return _ThemeId
            End Get
        End Property

        Private _Name As String
        ''' <summary>Name value.</summary>
        Friend ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _ForegroundHex As String
        ''' <summary>Foreground hex value.</summary>
        Friend ReadOnly Property ForegroundHex As String
            Get
                Return _ForegroundHex
            End Get
        End Property

        Private _BackgroundHex As String
        ''' <summary>Background hex value.</summary>
        Friend ReadOnly Property BackgroundHex As String
            Get
                Return _BackgroundHex
            End Get
        End Property

        Private _Ratio As Double
        ''' <summary>Ratio value.</summary>
        Friend ReadOnly Property Ratio As Double
            Get
                Return _Ratio
            End Get
        End Property

        Private _MinimumRatio As Double
        ''' <summary>Minimum ratio value.</summary>
        Friend ReadOnly Property MinimumRatio As Double
            Get
                Return _MinimumRatio
            End Get
        End Property

        Private _Passes As Boolean
        ''' <summary>Indicates whether passes.</summary>
        Friend ReadOnly Property Passes As Boolean
            Get
                Return _Passes
            End Get
        End Property

        Private Shared Function Normalize(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
