' Checks the localization and right-to-left layer in four probes. They confirm that UI layout
' direction and content text direction are resolved independently, and that the catalog preview
' bound covers the whole catalog. They confirm that arrow keys swap meaning in a mirrored layout
' while tab order does not, and that the root host still declares its two input-reset methods.
' Passes runs the probes with AndAlso and stops at the first failure. Each probe catches its own
' exceptions, reports them to the silencer under its own context and returns False.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Reflection
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Localization

Namespace Quality

Friend NotInheritable Class DRAVOLIOLocalizationRtlResidualReviewGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Return ProbeUiLayoutAndContentTextDirectionAreSeparate() AndAlso
               ProbeLocalizationCatalogPreviewIsBounded() AndAlso
               ProbeRtlKeyboardAccessibilitySemantics() AndAlso
               ProbeRuntimeRtlMutationRebasesInputState()
    End Function

    Private Shared Function ProbeUiLayoutAndContentTextDirectionAreSeparate() As Boolean
        Try
            ' Both pairings must hold: an English UI showing Arabic content, and an Arabic UI
            ' showing English content.
            Return ProbeEnglishUiWithArabicContentDirection() AndAlso
                   ProbeArabicUiWithEnglishContentDirection()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "DRAVOLIOLocalizationRtlResidualReviewGate.DirectionContract")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The en-US culture fixes the UI as left-to-right with a standard layout, while the content
    ''' direction must come from the text itself.
    ''' </summary>
    Private Shared Function ProbeEnglishUiWithArabicContentDirection() As Boolean
        Dim resolution As DRAVOLIOLocalizationDirectionContractResolution =
            DRAVOLIOLocalizationDirectionContract.Resolve("en-US", BuildArabicWelcomeText())

        Return resolution IsNot Nothing AndAlso
               resolution.UiLayoutFlow = DRAVOLIOLocalizationLayoutFlow.Standard AndAlso
               resolution.UiTextDirection = DRAVOLIOLocalizationTextDirection.LeftToRight AndAlso
               resolution.ContentTextDirection = DRAVOLIOLocalizationTextDirection.RightToLeft AndAlso
               resolution.SeparatesUiLayoutFromContentTextDirection
    End Function

    Private Shared Function ProbeArabicUiWithEnglishContentDirection() As Boolean
        ' The ar-SY culture mirrors the layout, but the Latin-script content must still resolve
        ' left-to-right.
        Dim resolution As DRAVOLIOLocalizationDirectionContractResolution =
            DRAVOLIOLocalizationDirectionContract.Resolve("ar-SY", "Privarex UI SDK launch readiness")

        Return resolution IsNot Nothing AndAlso
               resolution.UiLayoutFlow = DRAVOLIOLocalizationLayoutFlow.Mirrored AndAlso
               resolution.UiTextDirection = DRAVOLIOLocalizationTextDirection.RightToLeft AndAlso
               resolution.ContentTextDirection = DRAVOLIOLocalizationTextDirection.LeftToRight AndAlso
               resolution.SeparatesUiLayoutFromContentTextDirection
    End Function

    ''' <summary>
    ''' The text is built from code points in the Arabic block (U+0600 to U+06FF) so the source
    ''' stays ASCII. It ends with a Latin product name, so the content is mixed but begins with
    ''' Arabic letters.
    ''' </summary>
    Private Shared Function BuildArabicWelcomeText() As String
        Return ChrW(&H0645) & ChrW(&H0631) & ChrW(&H062D) & ChrW(&H0628) & ChrW(&H0627) & " " &
               ChrW(&H0628) & ChrW(&H0643) & ChrW(&H0645) & " " &
               ChrW(&H0641) & ChrW(&H064A) & " Privarex UI"
    End Function

    Private Shared Function ProbeLocalizationCatalogPreviewIsBounded() As Boolean
        Try
            Dim snapshot As DRAVOLIOLocalizationSnapshot = DRAVOLIOLocalization.CreateSnapshot()

            ' The preview limit must be exactly 256 and at least as large as both the culture
            ' count and the string count, so the whole catalog fits in a preview.
            Return snapshot IsNot Nothing AndAlso
                   snapshot.ReadyForProductLayer AndAlso
                   DRAVOLIOLocalizationRtlPage.BoundedPreviewLimitForTests = 256 AndAlso
                   DRAVOLIOLocalizationRtlPage.BoundedPreviewLimitForTests >= snapshot.CultureCount AndAlso
                   DRAVOLIOLocalizationRtlPage.BoundedPreviewLimitForTests >= snapshot.LocalizedStringCount
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "DRAVOLIOLocalizationRtlResidualReviewGate.BoundedPreview")
            Return False
        End Try
    End Function

    Private Shared Function ProbeRtlKeyboardAccessibilitySemantics() As Boolean
        Try
            ' The four calls cover both layout flows crossed with both arrow keys.
            Dim mirroredLeft As DRAVOLIOLocalizationKeyboardNavigationIntent =
                DRAVOLIOLocalizationDirectionContract.ResolveHorizontalNavigation(
                    DRAVOLIOLocalizationLayoutFlow.Mirrored,
                    Keys.Left)

            Dim mirroredRight As DRAVOLIOLocalizationKeyboardNavigationIntent =
                DRAVOLIOLocalizationDirectionContract.ResolveHorizontalNavigation(
                    DRAVOLIOLocalizationLayoutFlow.Mirrored,
                    Keys.Right)

            Dim standardLeft As DRAVOLIOLocalizationKeyboardNavigationIntent =
                DRAVOLIOLocalizationDirectionContract.ResolveHorizontalNavigation(
                    DRAVOLIOLocalizationLayoutFlow.Standard,
                    Keys.Left)

            Dim standardRight As DRAVOLIOLocalizationKeyboardNavigationIntent =
                DRAVOLIOLocalizationDirectionContract.ResolveHorizontalNavigation(
                    DRAVOLIOLocalizationLayoutFlow.Standard,
                    Keys.Right)

            ' In the mirrored flow Left means next and Right means previous, the reverse of the
            ' standard flow. Tab order stays logical, and only horizontal arrow navigation is
            ' mirrored.
            Return mirroredLeft = DRAVOLIOLocalizationKeyboardNavigationIntent.NextLogicalItem AndAlso
                   mirroredRight = DRAVOLIOLocalizationKeyboardNavigationIntent.PreviousLogicalItem AndAlso
                   standardLeft = DRAVOLIOLocalizationKeyboardNavigationIntent.PreviousLogicalItem AndAlso
                   standardRight = DRAVOLIOLocalizationKeyboardNavigationIntent.NextLogicalItem AndAlso
                   Not DRAVOLIOLocalizationDirectionContract.MirrorsTabOrder(DRAVOLIOLocalizationLayoutFlow.Mirrored) AndAlso
                   DRAVOLIOLocalizationDirectionContract.MirrorsHorizontalKeyboardNavigation(DRAVOLIOLocalizationLayoutFlow.Mirrored)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "DRAVOLIOLocalizationRtlResidualReviewGate.KeyboardAccessibility")
            Return False
        End Try
    End Function

    Private Shared Function ProbeRuntimeRtlMutationRebasesInputState() As Boolean
        Try
            ' The check uses reflection on non-public instance methods. If a name were overloaded,
            ' GetMethod would throw AmbiguousMatchException, and the Catch below would make the
            ' probe return False.
            Dim hostType As Type = GetType(DRAVOLIOSkiaRootHost)

            Dim releaseCaptureMethod As MethodInfo = hostType.GetMethod(
                "ReleaseInputCaptureForRuntimeEnvironmentMutation",
                BindingFlags.Instance Or BindingFlags.NonPublic)

            Dim rebaseHoverMethod As MethodInfo = hostType.GetMethod(
                "RebaseInputHoverForRuntimeEnvironmentMutation",
                BindingFlags.Instance Or BindingFlags.NonPublic)

            ' Only the existence of both methods and their void return type are checked; neither
            ' method is invoked.
            Return releaseCaptureMethod IsNot Nothing AndAlso
                   rebaseHoverMethod IsNot Nothing AndAlso
                   String.Equals(releaseCaptureMethod.ReturnType.FullName, "System.Void", StringComparison.Ordinal) AndAlso
                   String.Equals(rebaseHoverMethod.ReturnType.FullName, "System.Void", StringComparison.Ordinal)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "DRAVOLIOLocalizationRtlResidualReviewGate.RuntimeInputRebase")
            Return False
        End Try
    End Function

End Class

End Namespace
