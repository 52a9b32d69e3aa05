' Tracks which culture and text direction the UI currently runs under, and notifies listeners when
' that changes. The coordinator keeps one shared immutable snapshot guarded by SyncRoot, plus a
' source marker saying whether the snapshot follows the thread's culture or an explicitly chosen
' catalog culture. Thread snapshots read CurrentUICulture and CurrentCulture and map them onto the
' culture catalog. Explicit snapshots go through the catalog's runtime resolver. Each new snapshot
' derives its revision numbers from the previous one, and RuntimeChanged is raised outside the
' lock when the snapshot or its source changes.
Imports System.Globalization

Namespace Localization
    ''' <summary>
    ''' Immutable record of one culture state. Strings are stored trimmed and never as Nothing, and
    ''' both revisions are clamped to zero or more.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeEnvironmentSnapshot

        Private ReadOnly _CultureName As String
        Private ReadOnly _CultureKey As String
        Private ReadOnly _IsRightToLeft As Boolean
        Private ReadOnly _LocalizationRevision As Integer
        Private ReadOnly _RtlRevision As Integer
        Private ReadOnly _Source As String

        Friend Sub New(ByVal cultureName As String,
                       ByVal cultureKey As String,
                       ByVal isRightToLeft As Boolean,
                       ByVal localizationRevision As Integer,
                       ByVal rtlRevision As Integer,
                       ByVal source As String)
            _CultureName = Normalize(cultureName)
            _CultureKey = Normalize(cultureKey)
            _IsRightToLeft = isRightToLeft
            _LocalizationRevision = Math.Max(0, localizationRevision)
            _RtlRevision = Math.Max(0, rtlRevision)
            _Source = Normalize(source)
        End Sub

        Friend ReadOnly Property CultureName As String
            Get
                Return _CultureName
            End Get
        End Property

        Friend ReadOnly Property CultureKey As String
            Get
                Return _CultureKey
            End Get
        End Property

        Friend ReadOnly Property IsRightToLeft As Boolean
            Get
                Return _IsRightToLeft
            End Get
        End Property

        Friend ReadOnly Property LocalizationRevision As Integer
            Get
                Return _LocalizationRevision
            End Get
        End Property

        Friend ReadOnly Property RtlRevision As Integer
            Get
                Return _RtlRevision
            End Get
        End Property

        Friend ReadOnly Property Source As String
            Get
                Return _Source
            End Get
        End Property

        ''' <summary>
        ''' Compares everything except Source, with names compared ordinally ignoring case. Two
        ''' snapshots that differ only in origin therefore count as the same, so callers that care
        ''' about the source compare _source separately.
        ''' </summary>
        Friend Function SameAs(ByVal other As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot) As Boolean
            If other Is Nothing Then
                Return False
            End If

            Return IsRightToLeft = other.IsRightToLeft AndAlso
                   LocalizationRevision = other.LocalizationRevision AndAlso
                   RtlRevision = other.RtlRevision AndAlso
                   String.Equals(CultureName, other.CultureName, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(CultureKey, other.CultureKey, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function Normalize(ByVal value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

    ''' <summary>
    ''' Carries the new snapshot as passed and a trimmed reason.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs
        Inherits EventArgs

        Private ReadOnly _Snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
        Private ReadOnly _Reason As String

        Friend Sub New(ByVal snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                       ByVal reason As String)
            _Snapshot = snapshot
            _Reason = If(reason, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Get
                Return _Snapshot
            End Get
        End Property

        Friend ReadOnly Property Reason As String
            Get
                Return _Reason
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeEnvironmentCoordinator

        ''' <summary>
        ''' Source marker values. _source holds one of them and decides whether thread
        ''' synchronization may replace the snapshot.
        ''' </summary>
        Private Const ThreadSource As String = "ThreadCulture"
        Private Const ExplicitSource As String = "ExplicitRuntimeCulture"
        Private Shared ReadOnly SyncRoot As New Object()
        ''' <summary>
        ''' Nothing until the first request or set. It is read and replaced only under SyncRoot.
        ''' </summary>
        Private Shared _snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
        Private Shared _source As String = ThreadSource

        ''' <summary>
        ''' Shared event, so subscribers are held by the type itself and an instance handler keeps
        ''' its object reachable until it is removed.
        ''' </summary>
        Friend Shared Event RuntimeChanged As EventHandler(Of DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds a thread-culture snapshot on the first call. Later calls return the stored
        ''' snapshot without re-reading the thread culture and never raise RuntimeChanged.
        ''' </summary>
        Friend Shared Function GetCurrentSnapshot() As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            SyncLock SyncRoot
                If _snapshot Is Nothing Then
                    _snapshot = CreateThreadCultureSnapshot(_snapshot, ThreadSource)
                    _source = ThreadSource
                End If

                Return _snapshot
            End SyncLock
        End Function

        ''' <summary>
        ''' Refreshes from the thread culture only while the source is the thread; after
        ''' SetRuntimeCulture the explicit snapshot is returned untouched. Raising needs a previous
        ''' snapshot that differs and raiseNotification set to True, so the very first
        ''' synchronization never raises.
        ''' </summary>
        Friend Shared Function SynchronizeWithCurrentThreadCulture(ByVal reason As String,
                                                                   ByVal raiseNotification As Boolean) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Dim snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = Nothing
            Dim changed As Boolean = False

            SyncLock SyncRoot
                If Not String.Equals(_source, ThreadSource, StringComparison.Ordinal) Then
                    ' The right-hand snapshot is built only when nothing is stored yet, and it is
                    ' not stored.
                    Return If(_snapshot, CreateThreadCultureSnapshot(Nothing, _source))
                End If

                snapshot = CreateThreadCultureSnapshot(_snapshot, ThreadSource)
                changed = _snapshot IsNot Nothing AndAlso
                          Not _snapshot.SameAs(snapshot)
                _snapshot = snapshot
                _source = ThreadSource
            End SyncLock

            ' Raised after SyncRoot is released, so handlers never run while the lock is held.
            If changed Then
                If raiseNotification Then
                    RaiseRuntimeChanged(snapshot, reason)
                End If
            End If

            Return snapshot
        End Function

        ''' <summary>
        ''' Switches back to following the thread culture. Raises when there was no snapshot, when
        ''' the snapshot differs, or when the source was explicit, even if the culture values are
        ''' identical, so listeners learn of the source switch.
        ''' </summary>
        Friend Shared Function UseCurrentThreadCulture(ByVal reason As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Dim snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = Nothing
            Dim changed As Boolean = False

            SyncLock SyncRoot
                snapshot = CreateThreadCultureSnapshot(_snapshot, ThreadSource)
                changed = _snapshot Is Nothing OrElse
                          Not _snapshot.SameAs(snapshot) OrElse
                          Not String.Equals(_source, ThreadSource, StringComparison.Ordinal)
                _snapshot = snapshot
                _source = ThreadSource
            End SyncLock

            If changed Then
                RaiseRuntimeChanged(snapshot, reason)
            End If

            Return snapshot
        End Function

        ''' <summary>
        ''' Pins the runtime to a catalog culture, where unsupported names become en-US and may be
        ''' recorded as diagnostics. Raises when the snapshot differs or the previous source was the
        ''' thread, so setting "ar-SY" twice raises only once.
        ''' </summary>
        Friend Shared Function SetRuntimeCulture(ByVal cultureName As String,
                                                 ByVal reason As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Dim snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot = Nothing
            Dim changed As Boolean = False

            SyncLock SyncRoot
                snapshot = CreateProductCultureSnapshot(cultureName, _snapshot, ExplicitSource)
                changed = _snapshot Is Nothing OrElse
                          Not _snapshot.SameAs(snapshot) OrElse
                          Not String.Equals(_source, ExplicitSource, StringComparison.Ordinal)
                _snapshot = snapshot
                _source = ExplicitSource
            End SyncLock

            If changed Then
                RaiseRuntimeChanged(snapshot, reason)
            End If

            Return snapshot
        End Function

        Private Shared Sub RaiseRuntimeChanged(ByVal snapshot As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                                               ByVal reason As String)
            Try
                ' The sender is Nothing because the event is Shared. A handler exception goes to
                ' the exception silencer as DiagnosticOnly instead of reaching the caller, and
                ' handlers later in the invocation list are not called.
                RaiseEvent RuntimeChanged(Nothing, New DRAVOLIOLocalizationRuntimeEnvironmentChangedEventArgs(snapshot, NormalizeReason(reason)))
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "LocalizationRuntimeEnvironment.Raise",
                    Privarex.UI.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the key from both raw thread names but the product culture from catalog matches
        ''' only. A thread with an en-US UI culture and de-DE formatting gets product culture en-US
        ''' and key "en-US|de-DE".
        ''' </summary>
        Private Shared Function CreateThreadCultureSnapshot(ByVal previous As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                                                            ByVal source As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Dim uiCulture As CultureInfo = SafeCurrentUICulture()
            Dim formatCulture As CultureInfo = SafeCurrentCulture(uiCulture)
            Dim productCultureName As String = ResolveProductCultureName(uiCulture, formatCulture)
            Dim cultureKey As String = BuildCultureKey(uiCulture, formatCulture)
            Dim entry As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalizationCultureCatalog.ResolveCulture(productCultureName)
            ' True if the catalog entry is right-to-left or either thread culture is by .NET data.
            ' A he-IL thread culture, which is not in the catalog, yields product culture en-US
            ' yet IsRightToLeft True.
            Dim isRightToLeft As Boolean = (entry IsNot Nothing AndAlso entry.IsRightToLeft) OrElse
                                           ResolveCultureRightToLeft(uiCulture) OrElse
                                           ResolveCultureRightToLeft(formatCulture)

            Return CreateSnapshot(productCultureName,
                                  cultureKey,
                                  isRightToLeft,
                                  previous,
                                  source)
        End Function

        ''' <summary>
        ''' Uses the same name for both halves of the key, so "de-DE" gives "de-DE|de-DE", and the
        ''' RTL flag comes only from the catalog entry.
        ''' </summary>
        Private Shared Function CreateProductCultureSnapshot(ByVal cultureName As String,
                                                             ByVal previous As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                                                             ByVal source As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            ' With ExplicitSource, the diagnostic source becomes
            ' "ExplicitRuntimeCulture.ExplicitRuntimeCulture".
            Dim entry As DRAVOLIOLocalizationCultureEntry = DRAVOLIOLocalizationCultureCatalog.ResolveCultureForRuntime(cultureName, source & ".ExplicitRuntimeCulture")
            Dim productCultureName As String = If(entry Is Nothing, "en-US", entry.CultureName)
            Dim cultureKey As String = productCultureName & "|" & productCultureName
            Dim isRightToLeft As Boolean = entry IsNot Nothing AndAlso entry.IsRightToLeft

            Return CreateSnapshot(productCultureName,
                                  cultureKey,
                                  isRightToLeft,
                                  previous,
                                  source)
        End Function

        ''' <summary>
        ''' Fills blanks with en-US defaults and derives both revision counters from the previous
        ''' snapshot. Each counter is carried over while its input stays the same and is advanced
        ''' through NextRevision when it changes, so listeners can compare revisions instead of
        ''' names.
        ''' </summary>
        Private Shared Function CreateSnapshot(ByVal cultureName As String,
                                               ByVal cultureKey As String,
                                               ByVal isRightToLeft As Boolean,
                                               ByVal previous As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot,
                                               ByVal source As String) As DRAVOLIOLocalizationRuntimeEnvironmentSnapshot
            Dim safeCultureName As String = If(cultureName, String.Empty).Trim()
            If safeCultureName.Length = 0 Then
                safeCultureName = "en-US"
            End If

            Dim safeCultureKey As String = If(cultureKey, String.Empty).Trim()
            If safeCultureKey.Length = 0 Then
                safeCultureKey = safeCultureName & "|" & safeCultureName
            End If

            ' On the first snapshot, the revision is seeded from a hash of the key and then
            ' advanced once. Later it advances only when the key changes, ignoring case.
            Dim localizationRevision As Integer =
                If(previous Is Nothing, StableRevision(safeCultureKey), previous.LocalizationRevision)
            If previous Is Nothing OrElse
               Not String.Equals(previous.CultureKey, safeCultureKey, StringComparison.OrdinalIgnoreCase) Then
                localizationRevision = NextRevision(localizationRevision, StableRevision(safeCultureKey))
            End If

            ' Keyed on the direction flag. A first LTR snapshot gets NextRevision(0, 0) = 33 and a
            ' first RTL snapshot gets NextRevision(1, 1) = 67. Switching from LTR at 33 to RTL
            ' gives (34 * 33) Xor 1 = 1123.
            Dim rtlRevision As Integer = If(previous Is Nothing,
                                            If(isRightToLeft, 1, 0),
                                            previous.RtlRevision)
            If previous Is Nothing OrElse previous.IsRightToLeft <> isRightToLeft Then
                rtlRevision = NextRevision(rtlRevision, If(isRightToLeft, 1, 0))
            End If

            Return New DRAVOLIOLocalizationRuntimeEnvironmentSnapshot(safeCultureName,
                                                                 safeCultureKey,
                                                                 isRightToLeft,
                                                                 localizationRevision,
                                                                 rtlRevision,
                                                                 source)
        End Function

        ''' <summary>
        ''' Prefers the UI culture, then the formatting culture, each needing an exact catalog
        ''' match; a UI culture of fr-FR with de-DE formatting yields de-DE. When neither matches,
        ''' both names go to the runtime resolver for possible diagnostics (the second only if it
        ''' differs), and en-US is returned.
        ''' </summary>
        Private Shared Function ResolveProductCultureName(ByVal uiCulture As CultureInfo,
                                                          ByVal formatCulture As CultureInfo) As String
            Dim uiName As String = If(uiCulture Is Nothing, String.Empty, If(uiCulture.Name, String.Empty))
            Dim formatName As String = If(formatCulture Is Nothing, String.Empty, If(formatCulture.Name, String.Empty))

            Dim uiEntry As DRAVOLIOLocalizationCultureEntry = Nothing
            If DRAVOLIOLocalizationCultureCatalog.TryGetSupportedCulture(uiName, uiEntry) Then
                Return uiEntry.CultureName
            End If

            Dim formatEntry As DRAVOLIOLocalizationCultureEntry = Nothing
            If DRAVOLIOLocalizationCultureCatalog.TryGetSupportedCulture(formatName, formatEntry) Then
                Return formatEntry.CultureName
            End If

            RecordUnsupportedThreadCultureIfRtl(uiName, "ThreadCulture.CurrentUICulture")
            If Not String.Equals(uiName, formatName, StringComparison.OrdinalIgnoreCase) Then
                RecordUnsupportedThreadCultureIfRtl(formatName, "ThreadCulture.CurrentCulture")
            End If

            Return "en-US"
        End Function

        Private Shared Sub RecordUnsupportedThreadCultureIfRtl(ByVal cultureName As String,
                                                               ByVal source As String)
            ' Called only for its diagnostic side effect, and the returned entry is discarded. It
            ' also records names that CultureInfo cannot resolve, not only right-to-left ones.
            DRAVOLIOLocalizationCultureCatalog.ResolveCultureForRuntime(cultureName, source)
        End Sub

        ''' <summary>
        ''' Joins the two names with a bar. An empty name, as the invariant culture has, is replaced
        ''' by the other, and two empty names give "en-US|en-US".
        ''' </summary>
        Private Shared Function BuildCultureKey(ByVal uiCulture As CultureInfo,
                                                ByVal formatCulture As CultureInfo) As String
            Dim uiName As String = If(uiCulture Is Nothing, String.Empty, If(uiCulture.Name, String.Empty))
            Dim formatName As String = If(formatCulture Is Nothing, String.Empty, If(formatCulture.Name, String.Empty))
            If uiName.Length = 0 AndAlso formatName.Length = 0 Then
                Return "en-US|en-US"
            End If

            If uiName.Length = 0 Then
                uiName = formatName
            End If

            If formatName.Length = 0 Then
                formatName = uiName
            End If

            Return uiName & "|" & formatName
        End Function

        ''' <summary>
        ''' Falls back to en-US only for InvalidOperationException, which goes to the diagnostic
        ''' silencer. Other exceptions propagate.
        ''' </summary>
        Private Shared Function SafeCurrentUICulture() As CultureInfo
            Try
                If CultureInfo.CurrentUICulture IsNot Nothing Then
                    Return CultureInfo.CurrentUICulture
                End If
            Catch ex As InvalidOperationException
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "LocalizationRuntimeEnvironment.CurrentUICulture")
            End Try

            Return CultureInfo.GetCultureInfo("en-US")
        End Function

        ''' <summary>
        ''' Falls back to the UI culture already chosen, so both halves of the key then agree.
        ''' </summary>
        Private Shared Function SafeCurrentCulture(ByVal fallback As CultureInfo) As CultureInfo
            Try
                If CultureInfo.CurrentCulture IsNot Nothing Then
                    Return CultureInfo.CurrentCulture
                End If
            Catch ex As InvalidOperationException
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "LocalizationRuntimeEnvironment.CurrentCulture")
            End Try

            Return If(fallback, CultureInfo.GetCultureInfo("en-US"))
        End Function

        Private Shared Function ResolveCultureRightToLeft(ByVal culture As CultureInfo) As Boolean
            Return culture IsNot Nothing AndAlso
                   culture.TextInfo IsNot Nothing AndAlso
                   culture.TextInfo.IsRightToLeft
        End Function

        ''' <summary>
        ''' Computes ((previous + 1) * 33) Xor salt in Long, so the multiply cannot overflow. The
        ''' result is reduced modulo 2147483647 and raised to 1 when it is not positive, so it fits
        ''' an Integer and is at least 1. Negative inputs count as 0.
        ''' </summary>
        Private Shared Function NextRevision(ByVal previousRevision As Integer,
                                             ByVal salt As Integer) As Integer
            Dim accumulator As Long = Math.Max(0, previousRevision)
            Dim current As Long = Math.Max(0, salt)
            Dim value As Long = ((accumulator + 1L) * 33L) Xor current
            value = value Mod 2147483647L
            If value <= 0L Then
                value += 1L
            End If

            Return CInt(value)
        End Function

        ''' <summary>
        ''' Deterministic across runs, so equal keys always seed equal revisions. It starts at 17,
        ''' then for each UTF-16 char multiplies by 31, Xors the char code and reduces modulo
        ''' 2147483647. For "a": (17 * 31) Xor 97 = 527 Xor 97 = 622.
        ''' </summary>
        Private Shared Function StableRevision(ByVal value As String) As Integer
            Dim safeValue As String = If(value, String.Empty)
            Dim hash As Long = 17L
            For index As Integer = 0 To safeValue.Length - 1
                hash = ((hash * 31L) Xor AscW(safeValue(index))) Mod 2147483647L
                If hash < 0L Then
                    hash += 2147483647L
                End If
            Next

            Return CInt(hash)
        End Function

        ''' <summary>
        ''' A missing or blank reason becomes a fixed mutation label, so event arguments always
        ''' carry a non-empty reason.
        ''' </summary>
        Private Shared Function NormalizeReason(ByVal reason As String) As String
            Dim safeReason As String = If(reason, String.Empty).Trim()
            If safeReason.Length = 0 Then
                safeReason = "LocalizationRuntimeEnvironment.Mutation"
            End If

            Return safeReason
        End Function
    End Class
End Namespace
