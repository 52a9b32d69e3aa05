' Cross-checks the large-data windowing catalog against the gate classes actually compiled into an
' assembly and produces a coverage report of error findings. Evaluate finds candidate gate types
' by reflection and checks that each has a static, parameterless Passes method returning Boolean.
' It then compares the gates' "TypeName.Passes" proof names in both directions with the proof
' names of catalog bindings marked as domain-specific windowing surfaces. Discovery and each
' comparison step append to one shared findings list, which goes into the report along with the
' name sets. EvaluateCurrentCatalog runs the same check on the live catalog and this class's own
' assembly.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Reflection

Namespace Virtualization

    ''' <summary>
    ''' Binds compiled domain-specific windowing gates to the code-owned large-data catalog.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLargeDataWindowingCatalogCoverageGate

        ''' <summary>
        ''' Minimum number of discovered gate types; finding fewer adds a discovery-failure finding
        ''' even when every discovered gate is cataloged, so a short or empty discovery result is
        ''' itself reported as an error.
        ''' </summary>
        Friend Const RequiredCompiledDomainWindowingGateCount As Integer = 5

        ''' <summary>
        ''' Each code constant is the code attached to one kind of finding raised below.
        ''' </summary>
        Friend Const UncatalogedCompiledWindowingGateCode As String = "DRAVOLIOLargeDataWindowing.UncatalogedCompiledWindowingGate"

        Friend Const CatalogRouteWithoutCompiledGateCode As String = "DRAVOLIOLargeDataWindowing.CatalogRouteWithoutCompiledGate"

        Friend Const MissingPassesMethodCode As String = "DRAVOLIOLargeDataWindowing.MissingPassesMethod"

        ''' <summary>
        ''' Shared by three cases: a null assembly, a reflection failure other than a partial type
        ''' load, and a gate count below the required minimum.
        ''' </summary>
        Friend Const ReflectionDiscoveryFailedCode As String = "DRAVOLIOLargeDataWindowing.ReflectionDiscoveryFailed"

        ''' <summary>
        ''' Private constructor; the class only holds shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function EvaluateCurrentCatalog() As DRAVOLIOLargeDataWindowingCatalogCoverageReport
            Return Evaluate(DRAVOLIOLargeDataWindowingCatalog.GetCurrentWindowedSurfaces(), GetType(DRAVOLIOLargeDataWindowingCatalogCoverageGate).Assembly)
        End Function

        ''' <summary>
        ''' A null bindings sequence is treated as empty and null entries are dropped, and a null
        ''' assembly yields no gates plus findings instead of an exception. Findings are appended in
        ''' a fixed order: discovery failures, missing Passes methods, low count, uncataloged gates,
        ''' then catalog routes without gates.
        ''' </summary>
        Friend Shared Function Evaluate(bindings As IEnumerable(Of DRAVOLIOLargeDataWindowingBinding), assembly As Assembly) As DRAVOLIOLargeDataWindowingCatalogCoverageReport
            Dim findingList As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            Dim inputBindings = If(bindings, Enumerable.Empty(Of DRAVOLIOLargeDataWindowingBinding)())
            Dim bindingInputList = inputBindings.Where(Function(binding) binding IsNot Nothing).ToArray()
            Dim compiledGateTypes = DiscoverCompiledDomainWindowingGateTypes(assembly, findingList)
            Dim compiledDomainGateNames = New List(Of String)()
            ' Ordinal set, so a catalog route matches a gate only if its ProofName is exactly the
            ' gate's type name followed by ".Passes", case included.
            Dim compiledGateProofNames = New HashSet(Of String)(StringComparer.Ordinal)

            For Each gateType In compiledGateTypes
                compiledDomainGateNames.Add(gateType.Name)
                compiledGateProofNames.Add(gateType.Name & ".Passes")

                ' A gate without the method is still listed and still takes part in catalog
                ' matching; this finding is reported in addition.
                If Not HasOfficialPassesMethod(gateType) Then
                    findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingPassesMethodCode,
                        "Compiled domain-specific windowing gate lacks Friend Shared Passes() As Boolean: " & gateType.Name,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            If compiledGateTypes.Count < RequiredCompiledDomainWindowingGateCount Then
                findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ReflectionDiscoveryFailedCode,
                    "Compiled domain-specific windowing gate discovery found only " &
                    compiledGateTypes.Count.ToString(CultureInfo.InvariantCulture) &
                    " gate(s).",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' Only domain-specific surfaces count and other bindings are ignored; the set
            ' collapses duplicate proof names, so a route listed twice gives at most one finding.
            Dim catalogProofNames As New HashSet(Of String)(StringComparer.Ordinal)

            For Each binding In bindingInputList
                If binding.IsDomainSpecificWindowingSurface Then
                    catalogProofNames.Add(binding.ProofName)
                End If
            Next

            Dim compiledGatesNotCataloged As New List(Of String)()

            ' Forward direction: every compiled gate needs a catalog proof name of exactly
            ' Name.Passes, e.g. a type FooWindowingGate needs FooWindowingGate.Passes.
            For Each gateType In compiledGateTypes
                Dim proofName As String = gateType.Name & ".Passes"
                If Not catalogProofNames.Contains(proofName) Then
                    compiledGatesNotCataloged.Add(gateType.Name)
                    findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        UncatalogedCompiledWindowingGateCode,
                        "Compiled domain-specific windowing gate is not cataloged in DRAVOLIOLargeDataWindowingCatalog: " &
                        gateType.Name,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            Dim cataloggedRoutesWithoutCompiledGates As New List(Of String)()

            ' Reverse direction: any cataloged proof route that no discovered gate produces is
            ' reported; these findings follow hash-set order, not sorted order.
            For Each proofName In catalogProofNames
                If Not compiledGateProofNames.Contains(proofName) Then
                    cataloggedRoutesWithoutCompiledGates.Add(proofName)
                    findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        CatalogRouteWithoutCompiledGateCode,
                        "Catalog domain-specific proof route does not resolve to a compiled WindowingGate: " &
                        proofName,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            Return New DRAVOLIOLargeDataWindowingCatalogCoverageReport(
                compiledDomainGateNames,
                catalogProofNames,
                compiledGatesNotCataloged,
                cataloggedRoutesWithoutCompiledGates,
                findingList)
        End Function

        ''' <summary>
        ''' Returns matching gate types sorted by name; on failure it appends to the caller's list
        ''' and returns an empty list, so the count check in Evaluate still runs.
        ''' </summary>
        Private Shared Function DiscoverCompiledDomainWindowingGateTypes(
            assembly As Assembly,
            findingList As List(Of DRAVOLIOVirtualizationReadinessFinding)
        ) As List(Of Type)
            Dim gateTypes As New List(Of Type)()

            If assembly Is Nothing Then
                findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ReflectionDiscoveryFailedCode,
                    "Compiled domain-specific windowing gate discovery received no assembly.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return gateTypes
            End If

            Dim discoveredTypes() As Type = Array.Empty(Of Type)()

            Try
                discoveredTypes = assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                discoveredTypes = ex.Types.Where(Function(candidate) candidate IsNot Nothing).ToArray()
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOLargeDataWindowingCatalogCoverageGate.ReflectionTypeLoad",
                    "DiscoverCompiledDomainWindowingGateTypes")
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIOLargeDataWindowingCatalogCoverageGate.Reflection",
                    "DiscoverCompiledDomainWindowingGateTypes")
                ' Any other failure is recorded with the exception type name and message, and
                ' discovery returns no gates.
                findingList.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    ReflectionDiscoveryFailedCode,
                    ex.GetType().Name & ": " & ex.Message,
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return gateTypes
            End Try

            For Each candidate In discoveredTypes
                If candidate Is Nothing Then
                    Continue For
                End If

                If Not candidate.IsClass Then
                    Continue For
                End If

                ' Only classes whose namespace is exactly the components namespace qualify;
                ' sub-namespaces do not match because the comparison is whole-string and ordinal.
                If Not String.Equals(candidate.Namespace, "Privarex.UI.Components", StringComparison.Ordinal) Then
                    Continue For
                End If

                ' The name suffix comparison is case-sensitive.
                If Not candidate.Name.EndsWith("WindowingGate", StringComparison.Ordinal) Then
                    Continue For
                End If

                gateTypes.Add(candidate)
            Next

            ' Sorting by ordinal name makes the report's gate list and the order of per-gate
            ' findings independent of the order GetTypes returns.
            gateTypes.Sort(Function(left, right) StringComparer.Ordinal.Compare(left.Name, right.Name))
            Return gateTypes
        End Function

        ''' <summary>
        ''' Looks only for a static method named Passes, of any visibility, because the flags omit
        ''' Instance; it must return Boolean and take no parameters.
        ''' </summary>
        Private Shared Function HasOfficialPassesMethod(gateType As Type) As Boolean
            Dim method = gateType.GetMethod(
                "Passes",
                BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)

            Return method IsNot Nothing AndAlso
                   method.ReturnType Is GetType(Boolean) AndAlso
                   method.GetParameters().Length = 0
        End Function

    End Class

End Namespace
