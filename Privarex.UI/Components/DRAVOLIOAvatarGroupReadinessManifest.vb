' Wraps a DRAVOLIOComponentReadinessManifest that describes the avatar group by name, type,
' description, anchor strings and three named fixtures. The constructor is private, so instances
' come only from CreateCurrent, which builds a new manifest on every call.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture

Namespace Components
    Friend NotInheritable Class DRAVOLIOAvatarGroupReadinessManifest
        ''' <summary>
        ''' Set once in the constructor and exposed read-only through Manifest.
        ''' </summary>
        Private ReadOnly _manifest As DRAVOLIOComponentReadinessManifest

        Private Sub New(manifest As DRAVOLIOComponentReadinessManifest)
            _manifest = manifest
        End Sub

        Public ReadOnly Property Manifest As DRAVOLIOComponentReadinessManifest
            Get
                Return _manifest
            End Get
        End Property

        ''' <summary>
        ''' The fixture names and texts are stored as given in the manifest. Nothing in this class
        ''' checks them against the control's behaviour.
        ''' </summary>
        Public Shared Function CreateCurrent() As DRAVOLIOAvatarGroupReadinessManifest
            Return New DRAVOLIOAvatarGroupReadinessManifest(
                New DRAVOLIOComponentReadinessManifest("DRAVOLIOAvatarGroup",
                                                  GetType(DRAVOLIOAvatarGroup),
                                                  description:="Feedback avatar cluster with focusable chips and a compact +N overflow chip so hidden avatars can still open their normal popup action.",
                                                  anchors:={
                                                      "path:Component/Feedback/Avatar/DRAVOLIOAvatarGroup.vb#DRAVOLIOAvatarGroup",
                                                      "path:Component/Feedback/DRAVOLIOFeedbackOverflowCatalog.vb#DRAVOLIOAvatarGroupOverflowCatalogFactory",
                                                      "Privarex.UI.Components.Feedback.DRAVOLIOFeedbackOverflowCatalogDescriptor:dravolio.core.form.avatargroup.overflow.details:s:g"
                                                  },
                                                  fixtures:={
                                                      New DRAVOLIOComponentReadinessFixture("softCapSingleAvatar",
                                                                                      "Keeps the avatar usable in a single-item host instead of collapsing into an unlabeled empty cluster."),
                                                      New DRAVOLIOComponentReadinessFixture("requestedCapVisibleWindow",
                                                                                      "Caps the visible avatars while widening the host to keep at least two avatars readable."),
                                                      New DRAVOLIOComponentReadinessFixture("hardCapOverflowRegistration",
                                                                                      "Clamps visible avatars to five, routes remaining items into +N, and keeps whole-group focus ring repaint invalidation.")
                                                  }))
        End Function
    End Class
End Namespace
