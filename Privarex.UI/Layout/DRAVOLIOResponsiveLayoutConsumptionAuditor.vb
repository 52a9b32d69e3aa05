Option Explicit On
Option Strict On

Imports System.Reflection

Namespace Layout

    ''' <summary>
    ''' Finds the component layout plans of this library (classes named ...LayoutPlan outside the
    ''' Layout namespace) and records, by reflection, whether each reads a
    ''' DRAVOLIOResponsiveLayoutProfile and declares its own DRAVOLIOResponsiveLayoutThresholds
    ''' (which is what sends tiny bounds to Collapsed).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutConsumptionAuditor

        ''' <summary>
        ''' Matched ordinally and case-sensitively against the end of each type's simple name, and
        ''' stripped from that name to get the component name.
        ''' </summary>
        Private Const PlanSuffix As String = "LayoutPlan"
        ''' <summary>
        ''' DeclaredOnly limits the scan to members the plan type itself declares, so members
        ''' inherited from a base class do not count. Public and non-public, instance and shared
        ''' members are all included.
        ''' </summary>
        Private Const MemberFlags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Locked: reads the profile and has thresholds. ProofOnly: reads the profile with the
        ''' default thresholds. NeedsWork: a plan that never reads the profile. Rows are ordered by
        ''' component name.
        ''' </summary>
        Friend Shared Function AuditConsumption() As DRAVOLIOResponsiveLayoutConsumptionReport
            Dim items As New List(Of DRAVOLIOResponsiveLayoutConsumptionItem)()
            ' Only the assembly that contains this auditor is scanned. GetLoadableTypes keeps the
            ' audit running when some of its types fail to load.
            For Each planType As Type In GetLoadableTypes(GetType(DRAVOLIOResponsiveLayoutConsumptionAuditor).Assembly)
                ' The test uses Name, not FullName, so a nested class is judged by its own name. A
                ' generic class's Name ends in a backtick arity and does not match the suffix.
                If planType Is Nothing OrElse Not planType.IsClass OrElse Not planType.Name.EndsWith(PlanSuffix, StringComparison.Ordinal) Then Continue For
                ' A type named exactly LayoutPlan would give an empty component name, so it is
                ' skipped.
                If planType.Name.Length = PlanSuffix.Length Then Continue For
                ' The layout engine's own plan type lives here and is not a component consumer.
                If String.Equals(planType.Namespace, GetType(DRAVOLIOLayoutPlan).Namespace, StringComparison.Ordinal) Then Continue For

                ' Each check accepts any field, property or method parameter whose type is
                ' assignable to the target, so a member typed as a derived profile also counts.
                Dim usesProfile As Boolean = HasMemberOfType(planType, GetType(DRAVOLIOResponsiveLayoutProfile))
                Dim hasThresholds As Boolean = HasMemberOfType(planType, GetType(DRAVOLIOResponsiveLayoutThresholds))
                Dim status As DRAVOLIOResponsiveLayoutConsumptionStatus
                ' Thresholds without the profile still give NeedsWork, because hasThresholds
                ' matters only once usesProfile is True.
                If usesProfile AndAlso hasThresholds Then
                    status = DRAVOLIOResponsiveLayoutConsumptionStatus.Locked
                ElseIf usesProfile Then
                    status = DRAVOLIOResponsiveLayoutConsumptionStatus.ProofOnly
                Else
                    status = DRAVOLIOResponsiveLayoutConsumptionStatus.NeedsWork
                End If

                ' For example, a type named CardLayoutPlan gives the component name Card.
                Dim componentName As String = planType.Name.Substring(0, planType.Name.Length - PlanSuffix.Length).TrimEnd("."c)
                ' HasLayoutPlan is always True here, and ProtectsTinyBounds is True only for
                ' Locked rows. Evidence records the full type name and the two checks, e.g.
                ' Profile=yes; Thresholds=default for a ProofOnly row.
                items.Add(New DRAVOLIOResponsiveLayoutConsumptionItem(componentName,
                                                                      ResolveKind(componentName),
                                                                      status,
                                                                      True,
                                                                      usesProfile,
                                                                      usesProfile AndAlso hasThresholds,
                                                                      "Plan=" & planType.FullName & "; Profile=" & If(usesProfile, "yes", "no") & "; Thresholds=" & If(hasThresholds, "own", "default")))
            Next
            ' An ordinal comparison orders the rows independently of culture; uppercase letters
            ' sort before lowercase ones.
            items.Sort(Function(a, b) String.CompareOrdinal(a.ComponentName, b.ComponentName))
            Return New DRAVOLIOResponsiveLayoutConsumptionReport(items)
        End Function

        Private Shared Function HasMemberOfType(owner As Type, memberType As Type) As Boolean
            ' Returns on the first match, checking fields, then properties, then method
            ' parameters. Return types and locals inside method bodies are not examined, so use
            ' found only there is reported as no use.
            For Each field As FieldInfo In owner.GetFields(MemberFlags)
                If memberType.IsAssignableFrom(field.FieldType) Then Return True
            Next
            For Each [property] As PropertyInfo In owner.GetProperties(MemberFlags)
                If memberType.IsAssignableFrom([property].PropertyType) Then Return True
            Next
            For Each method As MethodInfo In owner.GetMethods(MemberFlags)
                If method.GetParameters().Any(Function(parameter) memberType.IsAssignableFrom(parameter.ParameterType)) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The consumer family, from words in the component name; anything else is Surface.
        ''' </summary>
        Private Shared Function ResolveKind(componentName As String) As DRAVOLIOResponsiveLayoutConsumerKind
            ' Upper-casing makes the word tests case-insensitive. The checks run in order and the
            ' first hit wins, so DropdownButton gives Menu because DROPDOWN is tested before
            ' BUTTON, and DateGrid gives LargeData because GRID comes before DATE.
            Dim name As String = componentName.ToUpperInvariant()
            If ContainsAny(name, "MENU", "DROPDOWN", "COMMANDPALETTE") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Menu
            If ContainsAny(name, "BUTTON") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Button
            If ContainsAny(name, "GRID", "TABLE", "PIVOT", "KANBAN", "TIMELINE", "AGENDA") Then Return DRAVOLIOResponsiveLayoutConsumerKind.LargeData
            If ContainsAny(name, "DATE", "CALENDAR", "TIME", "FORM", "FILTER") Then Return DRAVOLIOResponsiveLayoutConsumerKind.DateAndForm
            ' TAB is a plain substring test and would also match TABLE, but such names already
            ' returned LargeData on the line testing GRID and TABLE.
            If ContainsAny(name, "NAVIGATION", "BREADCRUMB", "RAIL", "PAGINATION", "TAB", "STEPPER") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Navigation
            If ContainsAny(name, "INPUT", "TEXT", "TAG", "SEARCH") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Input
            If ContainsAny(name, "IMAGE", "MEDIA", "CAROUSEL", "AVATAR", "CHART") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Media
            If ContainsAny(name, "TOAST", "BANNER", "PROGRESS", "VALIDATION", "NOTIFICATION", "EMPTYSTATE") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Feedback
            If ContainsAny(name, "LIST", "TREE", "TILE") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Composite
            If ContainsAny(name, "SELECT", "PICKER", "COMBO", "SLIDER", "RATING", "TOGGLE", "CHECK", "RADIO", "SEGMENT", "COLOR") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Selector
            If ContainsAny(name, "CARD", "PANEL", "SPLIT", "LAYOUT", "DASHBOARD", "ACCORDION", "DETAIL") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Container
            If ContainsAny(name, "EDITOR") Then Return DRAVOLIOResponsiveLayoutConsumerKind.Editor
            Return DRAVOLIOResponsiveLayoutConsumerKind.Surface
        End Function

        Private Shared Function ContainsAny(value As String, ParamArray parts As String()) As Boolean
            For Each part As String In parts
                ' String.Contains is an ordinal, case-sensitive test, which is why ResolveKind
                ' upper-cases the name first.
                If value.Contains(part) Then Return True
            Next
            Return False
        End Function

        Private Shared Function GetLoadableTypes(assembly As Assembly) As IEnumerable(Of Type)
            Try
                ' When some types fail to load, ReflectionTypeLoadException.Types holds Nothing
                ' for them; those entries are filtered out here, and the caller's loop also skips
                ' Nothing.
                Return assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                Return ex.Types.Where(Function(type) type IsNot Nothing)
            End Try
        End Function

    End Class

End Namespace
