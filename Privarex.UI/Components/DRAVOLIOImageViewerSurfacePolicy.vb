' Maps the image viewer's surface regions to material keys and strength levels. It reads a named
' slot profile from the surface material registry, and falls back to fixed keys and clamped levels
' when the profile, the slot or the key is missing. Every lookup first passes the region through
' NormalizeRegion, turns it into a slot with ToSurfaceSlot, and takes the first matching
' assignment from ResolveAssignment. CreateComposition chains one UseAuthoredMaterial call for
' each of Root, Toolbar, Viewport, Footer and Overlay; Floating has a slot and a fallback key but
' is not part of the composition. Material keys can come from any profile id, while the surface
' and frame strength queries always read the default profile.
Namespace Components
Friend NotInheritable Class DRAVOLIOImageViewerSurfacePolicy
    ''' <summary>
    ''' Profile id used by the parameterless CreateComposition, by ResolveRootMaterialKey and by the
    ''' surface and frame strength lookups.
    ''' </summary>
    Friend Const DefaultProfileId As String = "surface.material-profile.media-surface"

    Private Sub New()
    End Sub

    Friend Shared Function CreateComposition() As Rendering.DRAVOLIOComponentSurfaceMaterialComposition
        Return CreateComposition(DefaultProfileId)
    End Function

    ''' <summary>
    ''' Each region's fallback key is computed before the profile is consulted. An unknown or empty
    ''' profileId therefore still yields a full composition built only from
    ''' ResolveFallbackMaterialKey values, for example frosted-glass for Viewport.
    ''' </summary>
    Friend Shared Function CreateComposition(profileId As String) As Rendering.DRAVOLIOComponentSurfaceMaterialComposition
        Return Rendering.DRAVOLIOComponentSurfaceMaterialComposition.Create() _
            .UseAuthoredMaterial(Rendering.DRAVOLIOComponentSurfaceRegion.Root, ResolveMaterialKey(profileId, Rendering.DRAVOLIOComponentSurfaceRegion.Root, ResolveFallbackMaterialKey(Rendering.DRAVOLIOComponentSurfaceRegion.Root))) _
            .UseAuthoredMaterial(Rendering.DRAVOLIOComponentSurfaceRegion.Toolbar, ResolveMaterialKey(profileId, Rendering.DRAVOLIOComponentSurfaceRegion.Toolbar, ResolveFallbackMaterialKey(Rendering.DRAVOLIOComponentSurfaceRegion.Toolbar))) _
            .UseAuthoredMaterial(Rendering.DRAVOLIOComponentSurfaceRegion.Viewport, ResolveMaterialKey(profileId, Rendering.DRAVOLIOComponentSurfaceRegion.Viewport, ResolveFallbackMaterialKey(Rendering.DRAVOLIOComponentSurfaceRegion.Viewport))) _
            .UseAuthoredMaterial(Rendering.DRAVOLIOComponentSurfaceRegion.Footer, ResolveMaterialKey(profileId, Rendering.DRAVOLIOComponentSurfaceRegion.Footer, ResolveFallbackMaterialKey(Rendering.DRAVOLIOComponentSurfaceRegion.Footer))) _
            .UseAuthoredMaterial(Rendering.DRAVOLIOComponentSurfaceRegion.Overlay, ResolveMaterialKey(profileId, Rendering.DRAVOLIOComponentSurfaceRegion.Overlay, ResolveFallbackMaterialKey(Rendering.DRAVOLIOComponentSurfaceRegion.Overlay)))
    End Function

    ''' <summary>
    ''' Same as ResolveMaterialKey for Root under the default profile; the explicit fallback equals
    ''' what ResolveFallbackMaterialKey returns for Root.
    ''' </summary>
    Friend Shared Function ResolveRootMaterialKey() As String
        Return ResolveMaterialKey(DefaultProfileId, Rendering.DRAVOLIOComponentSurfaceRegion.Root, "surface.material.platform-default")
    End Function

    ''' <summary>
    ''' Region values the enum does not declare are normalized to Root first, so they get the
    ''' platform-default key just as Root does; Overlay and Floating share one key.
    ''' </summary>
    Friend Shared Function ResolveFallbackMaterialKey(region As Rendering.DRAVOLIOComponentSurfaceRegion) As String
        Select Case NormalizeRegion(region)
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Toolbar
                Return "surface.material.media-command-rail"
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Viewport
                Return "surface.material.frosted-glass"
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Footer
                Return "surface.material.media-footer-chrome"
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Overlay, Rendering.DRAVOLIOComponentSurfaceRegion.Floating
                Return "surface.material.media-toolbar-glass"
            Case Else
                Return "surface.material.platform-default"
        End Select
    End Function

    ''' <summary>
    ''' A value found in the profile is returned as stored; only the caller's fallback is clamped to
    ''' 1–6, so a fallback of 0 gives 1 and 9 gives 6.
    ''' </summary>
    Friend Shared Function ResolveSurfaceStrengthLevel(region As Rendering.DRAVOLIOComponentSurfaceRegion, fallbackLevel As Integer) As Integer
        Dim assignment As Rendering.DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(DefaultProfileId, NormalizeRegion(region))
        If assignment IsNot Nothing Then
            Return assignment.SurfaceStrengthLevel
        End If

        Return ClampStrength(fallbackLevel)
    End Function

    ''' <summary>
    ''' Without an assignment, a fallback that the enum does not declare is replaced by Level3.
    ''' </summary>
    Friend Shared Function ResolveFrameStrength(region As Rendering.DRAVOLIOComponentSurfaceRegion, fallbackStrength As Rendering.DRAVOLIOSurfaceFrameStrength) As Rendering.DRAVOLIOSurfaceFrameStrength
        Dim assignment As Rendering.DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(DefaultProfileId, NormalizeRegion(region))
        If assignment IsNot Nothing Then
            Return assignment.FrameStrength
        End If

        Return If(System.Enum.IsDefined(GetType(Rendering.DRAVOLIOSurfaceFrameStrength), fallbackStrength),
                  fallbackStrength,
                  Rendering.DRAVOLIOSurfaceFrameStrength.Level3)
    End Function

    ''' <summary>
    ''' The region is not read; the result depends only on the fallback, clamped to 1–6.
    ''' </summary>
    Friend Shared Function ResolveBorderStrengthLevel(region As Rendering.DRAVOLIOComponentSurfaceRegion, fallbackLevel As Integer) As Integer
        Return ClampStrength(fallbackLevel)
    End Function

    ''' <summary>
    ''' An assignment whose key is Nothing, empty or whitespace counts as missing. The fallback is
    ''' then trimmed, and if it ends up empty (including Nothing) the platform-default key is used
    ''' instead.
    ''' </summary>
    Private Shared Function ResolveMaterialKey(profileId As String, region As Rendering.DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String) As String
        Dim assignment As Rendering.DRAVOLIOSurfaceMaterialSlotAssignment = ResolveAssignment(profileId, NormalizeRegion(region))
        If assignment IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(assignment.MaterialKey) Then
            Return assignment.MaterialKey
        End If

        Dim normalizedFallback As String = If(fallbackMaterialKey, String.Empty).Trim()
        Return If(normalizedFallback.Length = 0, "surface.material.platform-default", normalizedFallback)
    End Function

    ''' <summary>
    ''' Resolves the profile through the registry on every call and scans its assignments in order.
    ''' The first non-Nothing assignment on the target slot wins, so later duplicates for that slot
    ''' are ignored. Returns Nothing when the profile id is unknown or no slot matches.
    ''' </summary>
    Private Shared Function ResolveAssignment(profileId As String, region As Rendering.DRAVOLIOComponentSurfaceRegion) As Rendering.DRAVOLIOSurfaceMaterialSlotAssignment
        Dim profile As Rendering.DRAVOLIOSurfaceMaterialSlotProfile = Rendering.DRAVOLIOSurfaceMaterialSlotProfileRegistry.Resolve(profileId)
        If profile Is Nothing Then
            Return Nothing
        End If

        Dim targetSlot As Rendering.DRAVOLIOSurfaceSlot = ToSurfaceSlot(region)
        For Each assignment As Rendering.DRAVOLIOSurfaceMaterialSlotAssignment In profile.Assignments()
            If assignment IsNot Nothing AndAlso assignment.Slot = targetSlot Then
                Return assignment
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Each declared region maps to the slot of the same name; Root, and anything normalized to
    ''' Root, maps to the Root slot.
    ''' </summary>
    Private Shared Function ToSurfaceSlot(region As Rendering.DRAVOLIOComponentSurfaceRegion) As Rendering.DRAVOLIOSurfaceSlot
        Select Case NormalizeRegion(region)
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Toolbar
                Return Rendering.DRAVOLIOSurfaceSlot.Toolbar
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Viewport
                Return Rendering.DRAVOLIOSurfaceSlot.Viewport
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Footer
                Return Rendering.DRAVOLIOSurfaceSlot.Footer
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Overlay
                Return Rendering.DRAVOLIOSurfaceSlot.Overlay
            Case Rendering.DRAVOLIOComponentSurfaceRegion.Floating
                Return Rendering.DRAVOLIOSurfaceSlot.Floating
            Case Else
                Return Rendering.DRAVOLIOSurfaceSlot.Root
        End Select
    End Function

    ''' <summary>
    ''' Enum.IsDefined catches integers cast into the enum; any such value is treated as Root.
    ''' </summary>
    Private Shared Function NormalizeRegion(value As Rendering.DRAVOLIOComponentSurfaceRegion) As Rendering.DRAVOLIOComponentSurfaceRegion
        Return If(System.Enum.IsDefined(GetType(Rendering.DRAVOLIOComponentSurfaceRegion), value),
                  value,
                  Rendering.DRAVOLIOComponentSurfaceRegion.Root)
    End Function

    ''' <summary>
    ''' Shared 1–6 range for strength levels on the fallback paths.
    ''' </summary>
    Private Shared Function ClampStrength(value As Integer) As Integer
        If value < 1 Then
            Return 1
        End If
        If value > 6 Then
            Return 6
        End If
        Return value
    End Function
End Class
End Namespace
