Namespace Application
    ''' <summary>
    ''' Internal runtime posture shared by composition flags and
    ''' <see cref="DravolioApplication.Configure(System.Action{Privarex.UI.Application.DRAVOLIOApplicationBuilder})" />.
    ''' Each boolean represents one explicit, auditable policy switch; this is not a feature-flag
    ''' scripting system and callers should prefer fluent builder methods over direct bag mutation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationRuntimeOptions
        ''' <summary>Writes architecture audit reports during Application.Start.</summary>
        Friend Property WriteArchitectureReportsOnStartup As Boolean = False

        ''' <summary>Includes deep audit checks when startup architecture reports are generated.</summary>
        Friend Property WriteDeepArchitectureReportsOnStartup As Boolean = False

        ''' <summary>Registers the default DRAVOLIOIcons catalog during Application.Start when no custom provider exists.</summary>
        Friend Property RegisterDefaultIconCatalogOnStartup As Boolean = True

        ''' <summary>Allows opt-in Application-owned JSON diagnostic notice projection.</summary>
        Friend Property EnableDiagnosticsDiskLogging As Boolean = False

        ''' <summary>Throws after an Application-level boundary fault has been retained.</summary>
        Friend Property ThrowOnSwallowedException As Boolean = False

        ''' <summary>Throws when lifecycle-breaking cleanup faults are recorded.</summary>
        Friend Property ThrowOnLifecycleBreakingException As Boolean = False

        ''' <summary>Allows repeated-boundary diagnostics to be traced in tests or debug sessions.</summary>
        Friend Property TraceRepeatedBoundaryExceptions As Boolean = False

        ''' <summary>Test-only switch retained for runtime options compatibility. No manager singleton is used.</summary>
        Friend Property FailFastOnContractlessControlConstruction As Boolean = False

        ''' <summary>Creates an independent copy used when Configure starts from an initialized Application.</summary>
        Friend Function Clone() As DRAVOLIOApplicationRuntimeOptions
            ' Every property must be copied here. A property left out of this list falls back to
            ' its declared default whenever Configure starts from an initialized Application,
            ' which silently loses that setting. Note that RegisterDefaultIconCatalogOnStartup
            ' defaults to True while every other switch defaults to False. The copy is
            ' independent, so changing it never alters the source options.
            Return New DRAVOLIOApplicationRuntimeOptions With {
                .WriteArchitectureReportsOnStartup = WriteArchitectureReportsOnStartup,
                .WriteDeepArchitectureReportsOnStartup = WriteDeepArchitectureReportsOnStartup,
                .RegisterDefaultIconCatalogOnStartup = RegisterDefaultIconCatalogOnStartup,
                .EnableDiagnosticsDiskLogging = EnableDiagnosticsDiskLogging,
                .ThrowOnSwallowedException = ThrowOnSwallowedException,
                .ThrowOnLifecycleBreakingException = ThrowOnLifecycleBreakingException,
                .TraceRepeatedBoundaryExceptions = TraceRepeatedBoundaryExceptions,
                .FailFastOnContractlessControlConstruction = FailFastOnContractlessControlConstruction
            }
        End Function
    End Class
End Namespace
