' Runs UI runtime startup at most once per process, at two levels. The core level only starts the
' ThemeManager core. The full level adds architecture validation, contract checks, disk logging
' setup, optional reports and icon registration. The full level reads Shared option flags from the
' second class when it runs, so Configure must be called before the first EnsureInitialized for
' the options to take effect. Both levels share one lock and can be cleared for tests.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons

Namespace Theming

Friend NotInheritable Class PrivarexUIRuntimeBootstrap

    Private Shared _coreInitialized As Boolean
    Private Shared _fullInitialized As Boolean
    ''' <summary>
    ''' One lock guards both flags. SyncLock is reentrant for the thread that holds it, so
    ''' EnsureInitialized can call EnsureCoreInitialized while already inside it.
    ''' </summary>
    Private Shared ReadOnly _gate As New Object()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Beklenen hafif kullanım. ThemeManager çekirdeğini başlatır;
    ''' tam startup gerektirmez.
    ''' </summary>
    Friend Shared Sub EnsureCoreInitialized()
        ' The flag is checked before and again inside the lock, so waiting threads do not start
        ' the core twice. It is set only after EnsureInitializedCore returns, so an exception
        ' leaves it False and the next call tries again.
        If _coreInitialized Then Return

        SyncLock _gate
            If _coreInitialized Then Return
            ThemeManager.EnsureInitializedCore()
            _coreInitialized = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tam startup: EnsureCore + Architecture + Diagnostics + İsteğe bağlı raporlar + Icons.
    ''' </summary>
    Friend Shared Sub EnsureInitialized()
        If _fullInitialized Then Return

        SyncLock _gate
            If _fullInitialized Then Return

            EnsureCoreInitialized()
            DRAVOLIOArchitectureRuntime.EnsureValidated()
            ' If a validation step throws, _fullInitialized stays False while the core flag
            ' remains True, so a later call repeats only the full steps.
            DRAVOLIOContractConsumptionGuard.ValidateOrThrow()
            DRAVOLIOExceptionSilencer.DiagnosticsDiskLoggingEnabled = PrivarexUIRuntimeBootstrapOptions.EnableDiagnosticsDiskLogging

            If PrivarexUIRuntimeBootstrapOptions.WriteArchitectureReportsOnStartup Then
                ' The path variables are local and are not used after the call.
                Dim jsonPath As String = Nothing
                Dim mdPath As String = Nothing
                DRAVOLIOArchitectureRuntime.TryWriteDiagnosticsReport(jsonPath, mdPath, Nothing, Nothing)
            End If

            If PrivarexUIRuntimeBootstrapOptions.WriteDeepArchitectureReportsOnStartup Then
                Dim jsonPath As String = Nothing
                Dim mdPath As String = Nothing
                DRAVOLIOArchitectureDeepDiagnostics.TryWriteReport(jsonPath, mdPath)
            End If

            If PrivarexUIRuntimeBootstrapOptions.RegisterDefaultIconCatalogOnStartup Then
                DRAVOLIOSvgProjectIconProvider.RegisterDefaultCatalog()
            End If

            _fullInitialized = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears both flags but leaves PrivarexUIRuntimeBootstrapOptions untouched; call
    ''' ResetToDefaults separately for a fully fresh start.
    ''' </summary>
    Friend Shared Sub ResetForTests()
        SyncLock _gate
            _coreInitialized = False
            _fullInitialized = False
        End SyncLock
    End Sub

End Class

Friend NotInheritable Class PrivarexUIRuntimeBootstrapOptions

    Friend Shared Property WriteArchitectureReportsOnStartup As Boolean = False
    Friend Shared Property WriteDeepArchitectureReportsOnStartup As Boolean = False
    Friend Shared Property RegisterDefaultIconCatalogOnStartup As Boolean = True
    ''' <summary>
    ''' Diagnostic log dosyasına yazma. Varsayılan kapalı; opt-in.
    ''' </summary>
    Friend Shared Property EnableDiagnosticsDiskLogging As Boolean = False

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sets all four options at once. The values are read only when EnsureInitialized next runs its
    ''' full path.
    ''' </summary>
    Friend Shared Sub Configure(
            ByVal writeArchitectureReports As Boolean,
            ByVal writeDeepArchitectureReports As Boolean,
            ByVal registerDefaultIconCatalog As Boolean,
            ByVal enableDiskLogging As Boolean)
        WriteArchitectureReportsOnStartup = writeArchitectureReports
        WriteDeepArchitectureReportsOnStartup = writeDeepArchitectureReports
        RegisterDefaultIconCatalogOnStartup = registerDefaultIconCatalog
        EnableDiagnosticsDiskLogging = enableDiskLogging
    End Sub

    ''' <summary>
    ''' These match the property initializers, so icon catalog registration is the only option left
    ''' on.
    ''' </summary>
    Friend Shared Sub ResetToDefaults()
        WriteArchitectureReportsOnStartup = False
        WriteDeepArchitectureReportsOnStartup = False
        RegisterDefaultIconCatalogOnStartup = True
        EnableDiagnosticsDiskLogging = False
    End Sub

End Class

End Namespace
