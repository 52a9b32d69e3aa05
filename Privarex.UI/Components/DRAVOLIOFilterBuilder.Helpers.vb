' Supplies the builder's readiness manifest, which is the one returned by
' DRAVOLIOFilterBuilderReadinessManifest.CreateDefault; no instance state is read.
Option Strict On

Imports Privarex.UI.Layout

Namespace Components
Partial Public NotInheritable Class DRAVOLIOFilterBuilder

    Friend Function CreateFilterBuilderReadinessManifest() As DRAVOLIOFilterBuilderReadinessManifest
        Return DRAVOLIOFilterBuilderReadinessManifest.CreateDefault()
    End Function

End Class
End Namespace
