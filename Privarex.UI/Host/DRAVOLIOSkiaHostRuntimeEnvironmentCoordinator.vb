Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Localization
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.Theming

Namespace Host

    ''' <summary>
    ''' Watches what the host's layout depends on besides its own controls: theme and DPI,
    ''' right-to-left and font of the form and surface, size profile, culture. When the stamp of
    ''' those facts changes, the host is asked for a size-layout refresh with the change's reason.
    ''' Localization changes arrive on any thread, so they go through the UI-thread post when one is
    ''' given; a post that is refused drops the observation instead of running it inline.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator
        Implements IDisposable

        ''' <summary>
        ''' One reason string serves both the inline path and the posted path, so a refresh looks
        ''' the same whichever thread it came from.
        ''' </summary>
        Private Const LocalizationReason As String = "RuntimeEnvironment.LocalizationRuntime"

        Private ReadOnly _form As Form
        Private ReadOnly _control As Control
        Private ReadOnly _themeHost As ThemeHost
        Private ReadOnly _requestRefresh As Action(Of String)
        Private ReadOnly _postToUiThread As Func(Of Action, Boolean)
        ''' <summary>
        ''' Guards _lastStamp and the _disposed transition. When no UI-thread post is given,
        ''' ObserveCurrent can run on whatever thread raised the localization event.
        ''' </summary>
        Private ReadOnly _gate As New Object()
        ''' <summary>
        ''' Seeded in the constructor, so the first event asks for a refresh only if something has
        ''' actually changed since construction.
        ''' </summary>
        Private _lastStamp As DRAVOLIORuntimeEnvironmentStamp
        Private _disposed As Boolean

        Friend Sub New(form As Form,
                       control As Control,
                       themeHost As ThemeHost,
                       requestRefresh As Action(Of String),
                       postToUiThread As Func(Of Action, Boolean))
            If themeHost Is Nothing Then Throw New ArgumentNullException(NameOf(themeHost))
            _form = form
            _control = control
            _themeHost = themeHost
            ' A missing refresh callback becomes a no-op that accepts the reason, so
            ' ObserveCurrent can invoke it unconditionally.
            _requestRefresh = If(requestRefresh, Sub(reason As String) Return)
            _postToUiThread = postToUiThread
            ' The baseline stamp is taken before any handler is attached.
            _lastStamp = BuildCurrentStamp(_themeHost, _form, _control)

            ' Form and control are both optional. Their right-to-left and font events share one
            ' handler per kind, so a change on either produces the same reason.
            AddHandler _themeHost.SnapshotChanged, AddressOf OnThemeSnapshotChanged
            If _form IsNot Nothing Then
                AddHandler _form.RightToLeftChanged, AddressOf OnRightToLeftChanged
                AddHandler _form.FontChanged, AddressOf OnFontChanged
            End If
            If _control IsNot Nothing Then
                AddHandler _control.RightToLeftChanged, AddressOf OnRightToLeftChanged
                AddHandler _control.FontChanged, AddressOf OnFontChanged
            End If
            ' These two events are shared, so they keep this instance reachable until Dispose
            ' removes the handlers.
            AddHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf OnSizeProfileChanged
            AddHandler DRAVOLIOLocalization.RuntimeEnvironmentChanged, AddressOf OnLocalizationChanged
        End Sub

        ''' <summary>
        ''' Re-reads the thread culture and every other fact; asks for a refresh, with the given
        ''' reason, only when the stamp differs from the last one seen.
        ''' </summary>
        Friend Sub ObserveCurrent(reason As String)
            If _disposed Then Return
            ' The thread culture is synchronized first, so the localization snapshot that
            ' BuildCurrentStamp reads reflects it.
            DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.SynchronizeWithCurrentThreadCulture(If(reason, String.Empty), True)
            ' The stamp is built outside the lock. Only the compare-and-replace is done under
            ' _gate.
            Dim stamp = BuildCurrentStamp(_themeHost, _form, _control)
            SyncLock _gate
                ' _disposed is read again under the same lock that Dispose sets it under. An equal
                ' stamp ends the call with no refresh, so repeated events that change nothing,
                ' such as a font set to an identical font, are absorbed here.
                If _disposed OrElse stamp.SameAs(_lastStamp) Then Return
                _lastStamp = stamp
            End SyncLock
            Try
                ' The refresh callback runs outside the lock and gets an empty string in place of
                ' a null reason. Any exception it throws is swallowed as a diagnostic.
                _requestRefresh.Invoke(If(reason, String.Empty))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.RequestRefresh")
            End Try
        End Sub

        ''' <summary>
        ''' Gives tests the same stamp the coordinator compares, without building a coordinator.
        ''' </summary>
        Friend Shared Function BuildCurrentStampForTests(themeHost As ThemeHost, form As Form, control As Control) As DRAVOLIORuntimeEnvironmentStamp
            Return BuildCurrentStamp(themeHost, form, control)
        End Function

        ''' <summary>
        ''' A missing localization snapshot yields an empty culture key and zero revisions. The RTL
        ''' flag is set if the form, the control or the culture is right-to-left. DPI is stored as a
        ''' rounded percentage: 1.25 becomes 125 and 1.333 becomes 133, so scale drifts smaller than
        ''' half a percent do not change the stamp. The size-profile kind is stored offset by one.
        ''' The form's font takes precedence over the control's. The RTL mask is 1 for neither, 2
        ''' for form only, 3 for control only and 4 for both, which records where right-to-left
        ''' comes from, while the Boolean only says whether any source has it.
        ''' </summary>
        Private Shared Function BuildCurrentStamp(themeHost As ThemeHost, form As Form, control As Control) As DRAVOLIORuntimeEnvironmentStamp
            Dim localization = DRAVOLIOLocalizationRuntimeEnvironmentCoordinator.GetCurrentSnapshot()
            Dim formRtl = form IsNot Nothing AndAlso form.RightToLeft = RightToLeft.Yes
            Dim controlRtl = control IsNot Nothing AndAlso control.RightToLeft = RightToLeft.Yes
            ' A null themeHost can only arrive through the test hook, since the constructor
            ' rejects it. It counts as scale 1 and theme stamp 0.
            Dim dpi As Single = If(themeHost Is Nothing, 1.0F, themeHost.Dpi)
            Return New DRAVOLIORuntimeEnvironmentStamp(
                If(localization Is Nothing, String.Empty, localization.CultureKey),
                formRtl OrElse controlRtl OrElse (localization IsNot Nothing AndAlso localization.IsRightToLeft),
                If(themeHost Is Nothing, 0, themeHost.ThemeStamp),
                CInt(Math.Round(dpi * 100.0F)),
                CInt(DRAVOLIORuntimeSizeProfileService.CurrentKind) + 1,
                FontRevisionOf(If(form IsNot Nothing, form.Font, If(control Is Nothing, Nothing, control.Font))),
                1 + If(formRtl, 1, 0) + If(controlRtl, 2, 0),
                If(localization Is Nothing, 0, localization.LocalizationRevision),
                If(localization Is Nothing, 0, localization.RtlRevision))
        End Function

        ''' <summary>
        ''' A positive number that changes with the font's family, size and style.
        ''' </summary>
        Private Shared Function FontRevisionOf(font As Font) As Integer
            ' Zero means "no font", which keeps it apart from every value computed below.
            If font Is Nothing Then Return 0
            Try
                ' A 9-point bold font gives a key of the form "name|9|1". Invariant formatting
                ' keeps the size text independent of the current culture, and that culture is
                ' itself part of the stamp.
                Dim key = font.Name & "|" & font.SizeInPoints.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & CInt(font.Style).ToString(Globalization.CultureInfo.InvariantCulture)
                ' Masking clears the sign bit and Or 1 forces a non-zero odd value, so any
                ' readable font maps to a positive number distinct from the 0 used for no font.
                Return (StringComparer.Ordinal.GetHashCode(key) And &H7FFFFFFF) Or 1
            Catch ex As ArgumentException
                ' A font disposed by its owner no longer answers; it counts as no font.
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Each event handler passes its own reason, so the host can tell which fact triggered the
        ''' refresh.
        ''' </summary>
        Private Sub OnThemeSnapshotChanged(sender As Object, e As EventArgs)
            ObserveCurrent("RuntimeEnvironment.ThemeSnapshot")
        End Sub

        Private Sub OnRightToLeftChanged(sender As Object, e As EventArgs)
            ObserveCurrent("RuntimeEnvironment.RightToLeft")
        End Sub

        Private Sub OnFontChanged(sender As Object, e As EventArgs)
            ObserveCurrent("RuntimeEnvironment.Font")
        End Sub

        Private Sub OnSizeProfileChanged(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            ObserveCurrent("RuntimeEnvironment.SizeProfile")
        End Sub

        Private Sub OnLocalizationChanged(sender As Object, e As DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs)
            If _disposed Then Return
            ' With no post function, the observation runs inline on the raising thread, and _gate
            ' serializes the stamp update.
            If _postToUiThread Is Nothing Then
                ObserveCurrent(LocalizationReason)
                Return
            End If
            Try
                ' The closure runs ObserveCurrent later, and that method checks _disposed again,
                ' so a post that runs after Dispose does nothing. Exceptions thrown by the post
                ' itself are swallowed.
                _postToUiThread.Invoke(Sub() ObserveCurrent(LocalizationReason))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOSkiaHostRuntimeEnvironmentCoordinator.PostLocalization")
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag is set under the same lock ObserveCurrent reads it under, so an observation
            ' in flight cannot store a stamp or request a refresh afterwards. A second call
            ' returns here.
            SyncLock _gate
                If _disposed Then Return
                _disposed = True
            End SyncLock
            ' Removes every subscription the constructor added, including the shared events that
            ' would otherwise keep this instance reachable.
            RemoveHandler DRAVOLIOLocalization.RuntimeEnvironmentChanged, AddressOf OnLocalizationChanged
            RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf OnSizeProfileChanged
            RemoveHandler _themeHost.SnapshotChanged, AddressOf OnThemeSnapshotChanged
            If _form IsNot Nothing Then
                RemoveHandler _form.RightToLeftChanged, AddressOf OnRightToLeftChanged
                RemoveHandler _form.FontChanged, AddressOf OnFontChanged
            End If
            If _control IsNot Nothing Then
                RemoveHandler _control.RightToLeftChanged, AddressOf OnRightToLeftChanged
                RemoveHandler _control.FontChanged, AddressOf OnFontChanged
            End If
        End Sub

    End Class

End Namespace
