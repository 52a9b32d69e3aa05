' Records UI modules and the pages, settings sections, themes, tools and commands they contribute,
' then turns them into a snapshot for inspection. A module must be registered before anything can
' be contributed under its id. Each contribution is checked against the module table, validated
' and stored under its key; a repeat key throws and is counted. Register methods return the same
' registry so calls can be chained. CreateSnapshot sorts the contributions and attaches each
' module's share to its descriptor, keeping modules in first-registration order.
Imports Privarex.UI.CommandActions

Namespace Modules
    Friend NotInheritable Class DRAVOLIOModuleRegistry
        ''' <summary>
        ''' Passed to every snapshot as its source name.
        ''' </summary>
        Friend Const OfficialSystemName As String = "Privarex UI Plugin / Module System Foundation"

        ''' <summary>
        ''' Descriptors keyed by ModuleId with case-insensitive comparison. Registering the same id
        ''' again replaces the stored descriptor.
        ''' </summary>
        Private ReadOnly _modules As Dictionary(Of String, DRAVOLIOModuleDescriptor)
        ''' <summary>
        ''' Keeps ids in first-registration order, because the dictionary does not define an
        ''' enumeration order that CreateSnapshot could rely on.
        ''' </summary>
        Private ReadOnly _moduleOrder As List(Of String)
        ''' <summary>
        ''' Contributions keyed by their Key, compared without case, so keys that differ only in
        ''' case collide.
        ''' </summary>
        Private ReadOnly _contributions As Dictionary(Of String, DRAVOLIOModuleContribution)
        ''' <summary>
        ''' Counts rejected repeat registrations. A rejected repeat never enters the dictionary, so
        ''' only this counter lets a later snapshot report it.
        ''' </summary>
        Private _duplicateContributionCount As Integer

        ''' <summary>
        ''' Private, so instances come only from Create.
        ''' </summary>
        Private Sub New()
            _modules = New Dictionary(Of String, DRAVOLIOModuleDescriptor)(StringComparer.OrdinalIgnoreCase)
            _moduleOrder = New List(Of String)()
            _contributions = New Dictionary(Of String, DRAVOLIOModuleContribution)(StringComparer.OrdinalIgnoreCase)
        End Sub

        Friend Shared Function Create() As DRAVOLIOModuleRegistry
            Return New DRAVOLIOModuleRegistry()
        End Function

        Friend ReadOnly Property ModuleCount As Integer
            Get
                Return _modules.Count
            End Get
        End Property

        Friend ReadOnly Property ContributionCount As Integer
            Get
                Return _contributions.Count
            End Get
        End Property

        ''' <summary>
        ''' Builds a descriptor with no contributions, validates it and stores it, throwing
        ''' ArgumentException if it is invalid. Re-registering an id replaces the descriptor but
        ''' keeps its position in the order and keeps the contributions already keyed to it, since
        ''' those are matched by module id at snapshot time.
        ''' </summary>
        Friend Function RegisterModule(moduleId As String,
                                        displayName As String,
                                        ownerSystem As String,
                                        Optional version As String = "") As DRAVOLIOModuleRegistry
            Dim descriptor As New DRAVOLIOModuleDescriptor(moduleId, displayName, ownerSystem, version, Nothing)
            RequireValidModule(descriptor)
            RememberModule(descriptor)
            Return Me
        End Function

        ''' <summary>
        ''' Page, settings, theme and tool registration each fix the kind and owner system and let
        ''' only the route vary. For example, RegisterTheme("core", "dark", "Dark") records owner
        ''' "ThemeSystem" and route "ThemeSystem.ReadyThemes".
        ''' </summary>
        Friend Function RegisterPage(moduleId As String,
                                     pageId As String,
                                     displayName As String,
                                     Optional routeName As String = "DRAVOLIOApplicationWindow.Pages") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Page,
                                        pageId,
                                        displayName,
                                        "ApplicationSystem/PresentationSystem",
                                        routeName)
        End Function

        Friend Function RegisterSettingsSection(moduleId As String,
                                                sectionId As String,
                                                displayName As String,
                                                Optional routeName As String = "DRAVOLIOApplicationSettingsPage") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.SettingsSection,
                                        sectionId,
                                        displayName,
                                        "ApplicationSystem.Settings",
                                        routeName)
        End Function

        Friend Function RegisterTheme(moduleId As String,
                                      themeId As String,
                                      displayName As String,
                                      Optional routeName As String = "ThemeSystem.ReadyThemes") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Theme,
                                        themeId,
                                        displayName,
                                        "ThemeSystem",
                                        routeName)
        End Function

        Friend Function RegisterTool(moduleId As String,
                                     toolId As String,
                                     displayName As String,
                                     Optional routeName As String = "DRAVOLIOCommandRegistry.Tool") As DRAVOLIOModuleRegistry
            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Tool,
                                        toolId,
                                        displayName,
                                        "CommandActionSystem",
                                        routeName)
        End Function

        ''' <summary>
        ''' The command is registered in commandRegistry first, with its Execute and CanExecute
        ''' wrapped in delegates, and only then recorded as a contribution. If the contribution step
        ''' then throws for an unknown module or a repeat key, the command is already in
        ''' commandRegistry.
        ''' </summary>
        Friend Function RegisterCommand(moduleId As String,
                                        command As DRAVOLIOCommandDefinition,
                                        commandRegistry As DRAVOLIOCommandRegistry,
                                        Optional sourceName As String = "ModuleSystem") As DRAVOLIOModuleRegistry
            If command Is Nothing Then Throw New ArgumentNullException(NameOf(command))
            If commandRegistry Is Nothing Then Throw New ArgumentNullException(NameOf(commandRegistry))

            commandRegistry.Register(command.CommandId,
                                     command.Text,
                                     Sub(context) command.Execute(context),
                                     Function(context) command.CanExecute(context),
                                     command.Shortcut,
                                     command.Category,
                                     command.Description)

            ' Example: sourceName " Tools " gives "DRAVOLIOCommandRegistry:Tools", and a blank
            ' sourceName gives plain "DRAVOLIOCommandRegistry".
            Dim routeName = "DRAVOLIOCommandRegistry"
            If Not String.IsNullOrWhiteSpace(sourceName) Then
                routeName &= ":" & sourceName.Trim()
            End If

            Return RegisterContribution(moduleId,
                                        DRAVOLIOModuleContributionKind.Command,
                                        command.CommandId,
                                        command.Text,
                                        "CommandActionSystem",
                                        routeName)
        End Function

        ''' <summary>
        ''' Checks run in a fixed order: an unknown module gives InvalidOperationException, then
        ''' missing fields give ArgumentException, then an existing key is counted and gives
        ''' InvalidOperationException. Only the last case changes the duplicate counter.
        ''' </summary>
        Friend Function RegisterContribution(moduleId As String,
                                             kind As DRAVOLIOModuleContributionKind,
                                             contributionId As String,
                                             displayName As String,
                                             ownerSystem As String,
                                             routeName As String) As DRAVOLIOModuleRegistry
            ' Normalized before lookup, so the contribution is stored with the same module id form
            ' that the table check used.
            Dim normalizedModuleId = DRAVOLIOModuleContribution.NormalizeId(moduleId)
            If Not _modules.ContainsKey(normalizedModuleId) Then
                Throw New InvalidOperationException("Module is not registered: " & normalizedModuleId)
            End If

            Dim contribution As New DRAVOLIOModuleContribution(normalizedModuleId,
                                                          kind,
                                                          contributionId,
                                                          displayName,
                                                          ownerSystem,
                                                          routeName)
            If Not contribution.IsValid Then
                Throw New ArgumentException("A valid module contribution requires module id, contribution id, display name, owner system, and route name.", NameOf(contributionId))
            End If

            Dim key = contribution.Key
            If _contributions.ContainsKey(key) Then
                _duplicateContributionCount += 1
                Throw New InvalidOperationException("Module contribution is already registered: " & key)
            End If

            _contributions.Add(key, contribution)
            Return Me
        End Function

        Friend Function HasModule(moduleId As String) As Boolean
            Return _modules.ContainsKey(DRAVOLIOModuleContribution.NormalizeId(moduleId))
        End Function

        ''' <summary>
        ''' Joins the normalized module id, the kind name and the normalized contribution id with
        ''' "|". The lookup succeeds only when that string equals a stored Key, ignoring case.
        ''' </summary>
        Friend Function HasContribution(moduleId As String,
                                        kind As DRAVOLIOModuleContributionKind,
                                        contributionId As String) As Boolean
            Dim key = DRAVOLIOModuleContribution.NormalizeId(moduleId) & "|" &
                      kind.ToString() & "|" &
                      DRAVOLIOModuleContribution.NormalizeId(contributionId)
            Return _contributions.ContainsKey(key)
        End Function

        ''' <summary>
        ''' Contributions are sorted by module id ignoring case, then by the kind's enum value, then
        ''' by contribution id, so the output does not depend on registration order. Each module
        ''' gets a descriptor from WithContributions holding only its own contributions. The
        ''' duplicate counter is passed on so the snapshot also reflects earlier rejected repeats.
        ''' </summary>
        Friend Function CreateSnapshot() As DRAVOLIOModuleRegistrySnapshot
            Dim contributions = _contributions.Values.OrderBy(Function(contribution) contribution.ModuleId,
                                                             StringComparer.OrdinalIgnoreCase).
                ThenBy(Function(contribution) contribution.Kind).
                ThenBy(Function(contribution) contribution.ContributionId,
                       StringComparer.OrdinalIgnoreCase).
                ToArray()

            Dim modules = _moduleOrder.
                Where(Function(id) _modules.ContainsKey(id)).
                Select(Function(id) _modules(id).WithContributions(
                    contributions.Where(Function(contribution) _
                        String.Equals(contribution.ModuleId, id, StringComparison.OrdinalIgnoreCase)).ToArray())).
                ToArray()

            Return New DRAVOLIOModuleRegistrySnapshot(modules,
                                                 contributions,
                                                 OfficialSystemName,
                                                 _duplicateContributionCount)
        End Function

        ''' <summary>
        ''' An id is added to the order only the first time it is seen, so replacing a descriptor
        ''' keeps its original position.
        ''' </summary>
        Private Sub RememberModule(descriptor As DRAVOLIOModuleDescriptor)
            If Not _modules.ContainsKey(descriptor.ModuleId) Then
                _moduleOrder.Add(descriptor.ModuleId)
            End If
            _modules(descriptor.ModuleId) = descriptor
        End Sub

        ''' <summary>
        ''' Throws ArgumentException for Nothing or for any descriptor whose IsValid is False.
        ''' </summary>
        Private Shared Sub RequireValidModule(descriptor As DRAVOLIOModuleDescriptor)
            If descriptor Is Nothing OrElse Not descriptor.IsValid Then
                Throw New ArgumentException("A valid module requires module id, display name, and owner system.")
            End If
        End Sub
    End Class
End Namespace
