' Attaches the diagnostics dashboard page to an application window, either directly or through a
' layout page builder, and returns the page to the caller as an IDisposable. A failure while
' building the page is reported through the window's error dialog instead of propagating. A
' failure while showing that dialog goes to the exception silencer, so exceptions from Build do
' not escape either attach overload.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Application

Namespace DiagnosticsDashboard
    ''' <summary>
    ''' Official diagnostics/dashboard gateway for the foundation-only layer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboard

        Private Sub New()
        End Sub

        Public Shared Function AttachDashboard(window As Privarex.UI.Application.DRAVOLIOApplicationWindow) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

            ' The page is created before the Try and returned even when Build throws, so the
            ' caller gets a possibly partly built page and is still responsible for disposing it.
            Dim page As New DRAVOLIODiagnosticsDashboardPage()
            Try
                page.Build(window)
            Catch ex As Exception
                ShowAttachDashboardError(window, ex)
            End Try

            Return page
        End Function

        Public Shared Function AttachDashboard(window As Privarex.UI.Application.DRAVOLIOApplicationWindow,
                                              page As Privarex.UI.Application.DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim dashboardPage As New DRAVOLIODiagnosticsDashboardPage()
            Try
                dashboardPage.Build(window, page)
            Catch ex As Exception
                ShowAttachDashboardError(window, ex)
            End Try

            Return dashboardPage
        End Function

        Private Shared Sub ShowAttachDashboardError(window As Privarex.UI.Application.DRAVOLIOApplicationWindow,
                                                    ex As Exception)
            Try
                ' These checks cover a window that was disposed during the failed build or that
                ' has no services; in those cases the error is not shown anywhere.
                If window IsNot Nothing AndAlso
                   Not window.IsDisposed AndAlso
                   window.Services IsNot Nothing Then
                    window.Services.Dialogs.Error(
                        "The Privarex UI Diagnostics Dashboard could not be attached.",
                        "Privarex UI Diagnostics Dashboard",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        "DRAVOLIO.DiagnosticsDashboard.AttachDashboard.Error",
                        Nothing)
                End If
            Catch dialogEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(dialogEx, "DiagnosticsDashboard.AttachDashboard.DialogBoundary", "ShowAttachDashboardError")
            End Try
        End Sub

    End Class

End Namespace
