' Builds the read-only entry lists that a surface designer shows, by reading the rendering
' registries for materials, slot profiles and slots, the surface role enum, and one named visual
' style. The class holds no state of its own. Each Create method walks its source in order, skips
' null items where it checks for them, and returns a fresh list wrapped with AsReadOnly. Profile
' entries carry assignment entries built by a private helper, which resolves each assignment's
' material key against the material registry. Visual styles are looked up by id through
' AddVisualStyle, which drops any id the registry cannot resolve.
Imports System.Collections.Generic
Imports Privarex.UI.Rendering

Namespace ThemeStudio
Friend NotInheritable Class DRAVOLIOSurfaceDesignerCatalog
    ''' <summary>
    ''' The private constructor stops instances from being created, so the class is used only
    ''' through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Produces one entry per non-null public material definition, in the order the registry yields
    ''' them.
    ''' </summary>
    Friend Shared Function CreateMaterialEntries() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialEntry)()
        For Each definition In DRAVOLIOSurfaceMaterialRegistry.RegisteredPublicDefinitions()
            If definition Is Nothing Then
                Continue For
            End If

            ' The third argument is True when the definition is a native variant or its theme
            ' influence mode is IdentityPreserving. Either condition alone is enough.
            result.Add(New DRAVOLIOSurfaceDesignerMaterialEntry(definition.Id, definition.DisplayName, definition.IsNativeVariant OrElse definition.ThemeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving))
        Next

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Each profile entry gets its assignment list built here, at creation time, together with the
    ''' profile's notes.
    ''' </summary>
    Friend Shared Function CreateMaterialProfileEntries() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialProfileEntry)()
        For Each profile In DRAVOLIOSurfaceMaterialSlotProfileRegistry.RegisteredProfiles()
            If profile Is Nothing Then
                Continue For
            End If

            result.Add(New DRAVOLIOSurfaceDesignerMaterialProfileEntry(profile.Id,
                                                                 profile.DisplayName,
                                                                 CreateProfileAssignmentEntries(profile),
                                                                 profile.Notes))
        Next

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Every known slot becomes an entry. Its role is resolved with Unknown as the fallback, so a
    ''' slot without a mapped role shows "Unknown" instead of being skipped.
    ''' </summary>
    Friend Shared Function CreateSlotEntries() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerSlotEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerSlotEntry)()
        For Each slot In DRAVOLIOSurfaceSlotCatalog.KnownSlots()
            Dim role = DRAVOLIOSurfaceSlotCatalog.ResolveRole(slot, DRAVOLIOSurfaceRole.Unknown)
            ' The last argument is always True, and the snapshot's readiness check requires this
            ' flag on every slot entry.
            result.Add(New DRAVOLIOSurfaceDesignerSlotEntry(DRAVOLIOSurfaceSlotCatalog.DisplayName(slot), CInt(slot), role.ToString(), True))
        Next

        Return result.AsReadOnly()
    End Function

    Friend Shared Function CreateRoleEntries() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerRoleEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerRoleEntry)()
        ' System.Enum.GetValues returns the values in ascending order of their underlying numbers,
        ' and that order becomes the list order.
        For Each value As DRAVOLIOSurfaceRole In System.Enum.GetValues(GetType(DRAVOLIOSurfaceRole))
            ' Unknown is a fallback value and not a real role, so it is left out of the role list.
            If value = DRAVOLIOSurfaceRole.Unknown Then
                Continue For
            End If

            result.Add(New DRAVOLIOSurfaceDesignerRoleEntry(value.ToString(), CInt(value), True))
        Next

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Only one style id is requested. If the registry cannot resolve it, the list is empty, and
    ''' the snapshot readiness rule requiring at least one style then fails.
    ''' </summary>
    Friend Shared Function CreateVisualStyleEntries() As IReadOnlyList(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry)()
        AddVisualStyle(result, "platform.dialog-frame")
        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' A null profile yields an empty list instead of an exception.
    ''' </summary>
    Private Shared Function CreateProfileAssignmentEntries(profile As DRAVOLIOSurfaceMaterialSlotProfile) As IReadOnlyList(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)
        Dim result As New List(Of DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry)()
        If profile Is Nothing Then
            Return result.AsReadOnly()
        End If

        For Each assignment In profile.Assignments()
            If assignment Is Nothing Then
                Continue For
            End If

            ' When the key does not resolve, the raw key is used as both the id and the display
            ' name, and the identity flag is False. For example, an unresolved key "x" gives id
            ' "x", name "x" and False.
            Dim definition = DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition(assignment.MaterialKey)
            result.Add(New DRAVOLIOSurfaceDesignerMaterialProfileAssignmentEntry(DRAVOLIOSurfaceSlotCatalog.DisplayName(assignment.Slot),
                                                                           CInt(assignment.Slot),
                                                                           If(definition Is Nothing, assignment.MaterialKey, definition.Id),
                                                                           If(definition Is Nothing, assignment.MaterialKey, definition.DisplayName),
                                                                           definition IsNot Nothing AndAlso definition.PreservesMaterialIdentity,
                                                                           assignment.FrameKey,
                                                                           assignment.FrameStrength.ToString(),
                                                                           assignment.SurfaceStrengthLevel))
        Next

        Return result.AsReadOnly()
    End Function

    ''' <summary>
    ''' Resolves styleId and appends an entry. An unresolved id adds nothing. If Features is
    ''' Nothing, all three usage flags come out False.
    ''' </summary>
    Private Shared Sub AddVisualStyle(result As List(Of DRAVOLIOSurfaceDesignerVisualStyleEntry), styleId As String)
        Dim style = DRAVOLIOSurfaceVisualStyleRegistry.Resolve(styleId)
        If style Is Nothing Then
            Return
        End If

        result.Add(New DRAVOLIOSurfaceDesignerVisualStyleEntry(style.Id,
                                                         style.SurfaceMaterialKey,
                                                         style.SurfaceFrameKey,
                                                         style.SurfaceChromeKey,
                                                         style.SurfaceRole.ToString(),
                                                         style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceMaterial,
                                                         style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceFrame,
                                                         style.Features IsNot Nothing AndAlso style.Features.UsesSurfaceChrome))
    End Sub
End Class
End Namespace
