Namespace Rendering

    ''' <summary>
    ''' The registered material slot profiles: which material, frame and strengths each surface slot
    ''' of a component takes. Ids are matched trimmed and ignoring case.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotProfileRegistry

        ''' <summary>
        ''' Five fixed profiles, built once when the class is first used. Each profile lists only
        ''' the slots it sets: the two media profiles use Viewport and no Content, platform default
        ''' has no Overlay, and warm paper uses Header instead of Toolbar. In every assignment the
        ''' level equals the frame strength number. All material keys here are registered in the
        ''' material registry. If a level reaches a material context as its strength, the resolver
        ''' scales glow alpha by 0.84 at level 4, 0.76 at level 3 and 0.68 at level 2.
        ''' </summary>
        Private Shared ReadOnly _profiles As DRAVOLIOSurfaceMaterialSlotProfile() = {
            New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.media-surface",
                "Media surface",
                "Default media viewer map: neutral root, command rail toolbar, frosted viewport, chrome footer and glass overlay.",
                {
                    Assign(DRAVOLIOSurfaceSlot.Root, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level4, 4),
                    Assign(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.media-command-rail", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Viewport, "surface.material.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Footer, "surface.material.media-footer-chrome", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Overlay, "surface.material.media-toolbar-glass", DRAVOLIOSurfaceFrameStrength.Level3, 3)
                }),
            New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.graphite-chrome",
                "Graphite chrome",
                "Dark media map: graphite root and media shell viewport with the media rails.",
                {
                    Assign(DRAVOLIOSurfaceSlot.Root, "surface.material.graphite-chrome", DRAVOLIOSurfaceFrameStrength.Level4, 4),
                    Assign(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.media-command-rail", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Viewport, "surface.material.media-shell", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Footer, "surface.material.media-footer-chrome", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Overlay, "surface.material.media-toolbar-glass", DRAVOLIOSurfaceFrameStrength.Level3, 3)
                }),
            New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.platform-default",
                "Platform default",
                "Theme-bound surfaces everywhere, with the flat menu bar material on the toolbar.",
                {
                    Assign(DRAVOLIOSurfaceSlot.Root, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.menu-bar-flat", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Content, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Footer, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level2, 2)
                }),
            New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.crystal-ice",
                "Crystal ice",
                "Cool ice shell with frosted rails and a theme-bound content area.",
                {
                    Assign(DRAVOLIOSurfaceSlot.Root, "surface.material.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level4, 4),
                    Assign(DRAVOLIOSurfaceSlot.Toolbar, "surface.material.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Content, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Footer, "surface.material.frosted-glass", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Overlay, "surface.material.crystal-ice", DRAVOLIOSurfaceFrameStrength.Level3, 3)
                }),
            New DRAVOLIOSurfaceMaterialSlotProfile(
                "surface.material-profile.warm-paper",
                "Warm paper",
                "Warm paper shell and content that keep their own colours, with a flat header.",
                {
                    Assign(DRAVOLIOSurfaceSlot.Root, "surface.material.warm-paper.native", DRAVOLIOSurfaceFrameStrength.Level3, 3),
                    Assign(DRAVOLIOSurfaceSlot.Header, "surface.material.menu-bar-flat", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Content, "surface.material.warm-paper.native", DRAVOLIOSurfaceFrameStrength.Level2, 2),
                    Assign(DRAVOLIOSurfaceSlot.Footer, "surface.material.platform-default", DRAVOLIOSurfaceFrameStrength.Level2, 2)
                })
        }

        ''' <summary>
        ''' Only shared members are used, so no instance is ever created.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Nothing when no profile has the id.</summary>
        Friend Shared Function Resolve(profileId As String) As DRAVOLIOSurfaceMaterialSlotProfile
            ' Nothing is treated like a blank id. Trimming lets an id with surrounding spaces and
            ' any casing, such as " Surface.Material-Profile.Crystal-Ice ", still match.
            Dim id As String = If(profileId, String.Empty).Trim()
            ' A blank id returns early, so it can never match a profile.
            If id.Length = 0 Then Return Nothing
            ' A linear scan over five entries. The ids are all distinct, so at most one profile
            ' matches, and the result is Nothing when none does.
            Return _profiles.FirstOrDefault(Function(p) String.Equals(p.Id, id, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new array on every call, in registration order.</summary>
        Friend Shared Function RegisteredProfiles() As DRAVOLIOSurfaceMaterialSlotProfile()
            ' The clone is shallow: callers get a new array they may reorder or overwrite without
            ' touching the registry, but the profile objects themselves are shared. Those objects
            ' are read-only, and Assignments already returns a copy of its own array.
            Return CType(_profiles.Clone(), DRAVOLIOSurfaceMaterialSlotProfile())
        End Function

        ''' <summary>
        ''' Every slot gets the platform default frame key, so profiles differ only in material,
        ''' frame strength and level. The assignment constructor trims the material key and clamps
        ''' the level to 1..6, but levels 2 to 4 pass through unchanged.
        ''' </summary>
        Private Shared Function Assign(slot As DRAVOLIOSurfaceSlot, materialKey As String, frameStrength As DRAVOLIOSurfaceFrameStrength, level As Integer) As DRAVOLIOSurfaceMaterialSlotAssignment
            Return New DRAVOLIOSurfaceMaterialSlotAssignment(slot, materialKey, DRAVOLIOSurfaceChromeIds.PlatformDefault, frameStrength, level)
        End Function

    End Class

End Namespace
