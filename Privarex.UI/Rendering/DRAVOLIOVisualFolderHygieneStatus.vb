Namespace Rendering
    ''' <summary>
    ''' Hygiene status for visual-owner folders during the surface migration.
    ''' It blocks nested "Elements/Components" surface folders.
    ''' </summary>
    Friend Enum DRAVOLIOVisualFolderHygieneStatus
        ''' <summary>
        ''' Unknown is member zero, the value an unassigned status holds; Clean has to be set
        ''' explicitly.
        ''' </summary>
        Unknown
        Clean
        BlockedByComponentChromeNesting
        BlockedByMissingMaterialRoute
        BlockedByLegacyVisualOwner
    End Enum
End Namespace
