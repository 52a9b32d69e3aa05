' Publicly attaches the Localization / RTL development page to an application window and returns
' the page as an IDisposable that controls its lifetime. Both overloads check their arguments on
' the calling thread, then share one helper that runs the page build on the window's UI thread and
' carries any result or exception back to the caller. If the build fails, the partial page is
' disposed, an error dialog is shown when possible, and a wrapping InvalidOperationException is
' thrown. If the window is disposed while the page is being attached, the page is disposed and no
' lifetime is returned.
Imports Privarex.UI.Diagnostics

Namespace Localization

    ''' <summary>
    ''' Public Privarex UI gateway for creating the official Localization / RTL development page.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLocalizationRtl

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates and attaches the official Localization / RTL development page to the selected application window.
        ''' </summary>
        Public Shared Function AttachPage(window As Application.DRAVOLIOApplicationWindow) As IDisposable
            ' A null window fails here on the caller's thread, before anything is dispatched.
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            ' Passing no page builder with False selects the single-argument Build, which attaches
            ' the page without an external builder.
            Return AttachPageThroughUiDispatcher(window, Nothing, False)
        End Function

        ''' <summary>
        ''' Creates and attaches the official Localization / RTL development page to the selected application window
        ''' using an existing page builder that owns navigation attachment.
        ''' </summary>
        Public Shared Function AttachPage(window As Application.DRAVOLIOApplicationWindow, page As Application.DRAVOLIOApplicationLayoutPageBuilder) As IDisposable
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            ' Passing True makes the build use the caller's page builder, which owns the
            ' navigation attachment.
            Return AttachPageThroughUiDispatcher(window, page, True)
        End Function

        Private Shared Function AttachPageThroughUiDispatcher(
            window As Application.DRAVOLIOApplicationWindow,
            page As Application.DRAVOLIOApplicationLayoutPageBuilder,
            hasExternalPage As Boolean) As IDisposable
            ' The helper repeats the window checks because it is the common path for both
            ' overloads.
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            ' A window that is already disposed is rejected before any UI dispatch is attempted.
            If window.IsDisposed Then
                Throw New ObjectDisposedException("DRAVOLIOApplicationWindow")
            End If

            ' The delegate writes these locals and they are read only after the dispatcher call
            ' returns. dispatcherExecuted separates a dispatch that reported success from one that
            ' actually ran the delegate.
            Dim attachedPage As IDisposable = Nothing
            Dim attachFailure As Exception = Nothing
            Dim dispatcherExecuted As Boolean = False
            Dim dispatched As Boolean = window.InvokeOnUiThreadForInternalGateway(
                Sub()
                    dispatcherExecuted = True

                    ' The window can be disposed between the check on the calling thread and this
                    ' delegate running, so the check is repeated on the UI thread.
                    If window.IsDisposed Then
                        attachFailure = New ObjectDisposedException("DRAVOLIOApplicationWindow")
                        Return
                    End If

                    ' The exception is stored instead of thrown on the UI thread, so it comes out
                    ' of AttachPage on the calling thread.
                    Try
                        attachedPage = AttachPageOnUiThread(window, page, hasExternalPage)
                    Catch ex As Exception
                        attachFailure = ex
                    End Try
                End Sub,
                "DRAVOLIOLocalizationRtl.AttachPage.Dispatcher")

            ' If the dispatch was refused, or reported success without running the delegate, the
            ' dispatcher failure exception is thrown and no page exists to clean up.
            If Not dispatched OrElse Not dispatcherExecuted Then
                Throw CreateAttachPageDispatcherFailureException()
            End If

            If attachFailure IsNot Nothing Then
                Throw attachFailure
            End If

            ' If the window was disposed after a successful build, the new page is disposed first,
            ' so the caller never receives a page tied to a dead window.
            If window.IsDisposed Then
                DisposeAttachedPageAfterLateWindowDispose(attachedPage)
                Throw New ObjectDisposedException("DRAVOLIOApplicationWindow")
            End If

            Return attachedPage
        End Function

        Private Shared Function AttachPageOnUiThread(window As Application.DRAVOLIOApplicationWindow, page As Application.DRAVOLIOApplicationLayoutPageBuilder, hasExternalPage As Boolean) As IDisposable
            ' The page is created before the Try block so that a Build failure can still dispose
            ' whatever it partly attached.
            Dim localizationPage As New DRAVOLIOLocalizationRtlPage()

            Try
                If hasExternalPage Then
                    localizationPage.Build(window, page)
                Else
                    localizationPage.Build(window)
                End If
            Catch ex As Exception
                ' The order is rollback, then the dialog, then the wrapped exception with the
                ' original as its inner exception, so the page is already gone when the user or
                ' the caller sees the error.
                RollBackFailedAttach(localizationPage)
                ShowAttachPageError(window, ex)
                Throw CreateAttachPageFailureException(ex)
            End Try

            Return localizationPage
        End Function

        ''' <summary>
        ''' Errors from Dispose are silenced here so that the following ObjectDisposedException
        ''' still reaches the caller.
        ''' </summary>
        Private Shared Sub DisposeAttachedPageAfterLateWindowDispose(attachedPage As IDisposable)
            If attachedPage Is Nothing Then
                Return
            End If

            Try
                attachedPage.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "LocalizationRtl.AttachPage.LateWindowDispose", "DisposeAttachedPageAfterLateWindowDispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Gateway\DRAVOLIOLocalizationRtl.vb", 111)
            End Try
        End Sub

        ''' <summary>
        ''' Dispose failures during rollback are silenced so that the build exception, not the
        ''' cleanup error, is the one that propagates.
        ''' </summary>
        Private Shared Sub RollBackFailedAttach(localizationPage As DRAVOLIOLocalizationRtlPage)
            If localizationPage IsNot Nothing Then
                Try
                    DirectCast(localizationPage, IDisposable).Dispose()
                Catch ex As Exception
                    ' Boundary dispose cleanup during attach rollback. Diagnostic-only fallback.
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "LocalizationRtl.AttachPage.Rollback", "RollBackFailedAttach", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Gateway\DRAVOLIOLocalizationRtl.vb", 123)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' The message states that the partial attach was rolled back, and the inner exception
        ''' keeps the original cause.
        ''' </summary>
        Private Shared Function CreateAttachPageFailureException(ex As Exception) As InvalidOperationException
            Return New InvalidOperationException(
                "DRAVOLIOLocalizationRtl.AttachPage failed while building the official Localization / RTL page. The partial attach was rolled back and no successful page lifetime was returned.",
                ex)
        End Function

        Private Shared Function CreateAttachPageDispatcherFailureException() As InvalidOperationException
            Return New InvalidOperationException(
                "DRAVOLIOLocalizationRtl.AttachPage requires an active DRAVOLIOApplicationWindow UI dispatcher. No Localization / RTL page lifetime was returned.")
        End Function

        ''' <summary>
        ''' The dialog is shown only for a live window that has services, and a null exception gives
        ''' empty detail text. A failure while showing the dialog is silenced, so the caller still
        ''' receives the attach exception.
        ''' </summary>
        Private Shared Sub ShowAttachPageError(window As Application.DRAVOLIOApplicationWindow, ex As Exception)
            Try
                If window IsNot Nothing AndAlso Not window.IsDisposed AndAlso window.Services IsNot Nothing Then
                    window.Services.Dialogs.Error(
                        "The Privarex UI Localization / RTL page could not be attached.",
                        "Privarex UI Localization / RTL",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        "DRAVOLIO.LocalizationRtl.AttachPage.Error",
                        Nothing)
                End If
            Catch ex2 As Exception
                ' Boundary: error reporting must not lose the original attach failure.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex2, "LocalizationRtl.AttachPage.DialogBoundary", "ShowAttachPageError", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Gateway\DRAVOLIOLocalizationRtl.vb", 150)
            End Try
        End Sub

    End Class

End Namespace
