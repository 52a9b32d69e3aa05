Option Strict Off
Option Explicit On
Option Infer Off

Imports Privarex.UI.Application
Imports Privarex.UI.Diagnostics

Namespace Certification

    ''' <summary>
    ''' Certification gateway. Applications can request certification or
    ''' quality-oriented manifests from this type without opening quality runners
    ''' as public API.
    ''' </summary>
    Friend NotInheritable Class PrivarexUICertification

        ''' <summary>
        ''' Private constructor, so this type is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the formal PrivarexUI certification manifest. The manifest is
        ''' documentation/evidence truth only and performs no runtime, layout, render,
        ''' visual, theme, verification, certification, or demo operation.
        ''' </summary>
        Friend Shared Function CreateManifest() As PrivarexUICertificationManifest
            Return PrivarexUICertificationManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Creates a full Enterprise Quality + Certification report with an internal
        ''' runtime gateway. Application code does not receive DRAVOLIOQualityOrchestrator
        ''' as public API.
        ''' </summary>
        Friend Shared Function CreateQualityReport() As DRAVOLIOQualityReport
            ' Every call runs the orchestrator again and returns a fresh report. Nothing is cached
            ' between calls.
            Return DRAVOLIOQualityOrchestrator.Run()
        End Function

        ''' <summary>
        ''' Attaches an explicit Certification Center explorer page to an existing
        ''' DRAVOLIOApplicationWindow. The Center owns its page surface and diagnostic
        ''' inspector inside the application layout.
        ''' </summary>
        Public Shared Function AttachCenter(window As DRAVOLIOApplicationWindow) As IDisposable
            ' A null window throws before any page is created, so nothing needs disposing in that
            ' case.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            Dim page As New PrivarexUICertificationCenterPage()
            Try
                ' A failure while building is shown to the user as a dialog and not rethrown.
                page.Build(window)
            Catch ex As Exception
                ShowAttachCenterError(window, ex)
            End Try
            ' The page is returned even when Build failed, possibly only partly built, so the
            ' caller must still dispose it.
            Return page
        End Function

        Public Shared Function AttachCenter(window As DRAVOLIOApplicationWindow, page As DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim centerPage As New PrivarexUICertificationCenterPage()
            Try
                ' Same contract as the single-argument overload: build failures are shown as a
                ' dialog, and the page is returned either way.
                centerPage.Build(window, page)
            Catch ex As Exception
                ShowAttachCenterError(window, ex)
            End Try
            Return centerPage
        End Function

        ''' <summary>
        ''' Runs inside a Catch block, so it must never throw itself.
        ''' </summary>
        Private Shared Sub ShowAttachCenterError(window As DRAVOLIOApplicationWindow, ex As Exception)
            Try
                ' Skips the dialog when the window is gone or has no services. A null exception
                ' leaves the detail text empty.
                If window IsNot Nothing AndAlso Not window.IsDisposed AndAlso window.Services IsNot Nothing Then _
                    window.Services.Dialogs.Error("The Privarex UI Certification Center could not be attached.", "Privarex UI Certification Center", If(ex Is Nothing, "", ex.Message), "DRAVOLIO.Certification.AttachCenter.Error", Nothing)
            Catch ex2 As Exception
                ' A failure of the dialog itself is swallowed, so the original attach error path
                ' still returns normally.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex2, "Certification.AttachCenter.DialogBoundary")
            End Try
        End Sub

    End Class

End Namespace
