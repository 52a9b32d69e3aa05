' Checks by reflection that the Application controls facade and the control base type keep the
' expected member visibility, then reports the result. VerifyCurrent runs a fixed list of Require
' checks against DRAVOLIOApplicationWindowControls and DRAVOLIOControlBase. Each failed check adds
' an Error finding keyed by check kind and member name, and if nothing failed, one Info finding
' records the closed state. A DRAVOLIOApplicationOwnershipClosureReport collects the findings,
' drops null entries, counts them by severity and reads as closed when it holds no Error. Findings
' are created only through the Info, Warning and Error factories.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Reflection
Imports Privarex.UI.Controls

Namespace Application
    ''' <summary>
    ''' Internal structural audit for Application ownership closure.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureAudit
        ''' <summary>
        ''' Private constructor, so the class cannot be created from outside; every member is
        ''' shared.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Each call reruns every check and returns a new report, with nothing cached between
        ''' calls. The checks are independent, so one failure does not stop the rest and a report
        ''' can hold several errors.
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOApplicationOwnershipClosureReport
            Dim findings As New List(Of DRAVOLIOApplicationOwnershipClosureFinding)()
            Dim appControlsType As Type = GetType(DRAVOLIOApplicationWindowControls)
            Dim controlType As Type = GetType(DRAVOLIOControlBase)

            RequireType(findings, appControlsType, "DRAVOLIOApplicationWindowControls", "The Application controls facade type must be available for ownership closure.")
            RequireType(findings, controlType, "DRAVOLIOControlBase", "The shared control base type must be available for geometry ownership closure.")

            ' Member checks run only for a type that is present; a missing type yields just its
            ' MissingType error.
            If appControlsType IsNot Nothing Then
                ' A public check passes if any overload with that name is public, so adding a
                ' non-public overload does not break it.
                RequirePublicInstanceMethod(findings, appControlsType, "Add", "Direct control admission remains a public Application facade route.")
                RequirePublicInstanceMethod(findings, appControlsType, "AddControl", "Typed direct control admission remains a public Application facade route.")
                RequirePublicInstanceMethod(findings, appControlsType, "Remove", "Direct removal must pass through the Application facade so retained layout can be released consistently.")
                RequirePublicInstanceMethod(findings, appControlsType, "Clear", "Direct clear must pass through the Application facade so retained layout can be released consistently.")
                RequirePublicInstanceMethod(findings, appControlsType, "PerformUpdate", "External direct mutation batching must stay centralized on the Application controls facade.")

                ' Non-public means any visibility except Public, so a Friend, Protected or Private
                ' method satisfies these checks.
                RequireNonPublicInstanceMethod(findings, appControlsType, "AdoptConsumerOwnedControlInternal", "Direct Add must convert retained-layout ownership through one internal adoption gate.")
                RequireNonPublicInstanceMethod(findings, appControlsType, "ReleaseRetainedLayoutForDirectMutationInternal", "Direct Remove/Clear/Place must release retained layout through one internal gate.")
                RequireNonPublicInstanceMethod(findings, appControlsType, "ClearRetainedLayoutSessionsInternal", "Retained layout sessions must have one internal cleanup gate.")
                RequireNonPublicInstanceMethod(findings, appControlsType, "ReconcileLayoutHostedControlsInternal", "Retained Application layout must reconcile hosted controls through one internal gate.")
                RequireNonPublicInstanceMethod(findings, appControlsType, "TryApplySizeLayoutPlanInternal", "Application layout recipes must apply DRAVOLIOLayout plans through the diagnostic owner gate.")
                ' Stricter than the checks above: only a Private ApplySizeLayoutPlanCore passes,
                ' and a Friend or Protected one fails.
                RequirePrivateInstanceMethod(findings, appControlsType, "ApplySizeLayoutPlanCore", "The raw DRAVOLIOLayout plan applier must remain private so no alternate caller can bypass diagnostics.")
                ' Fails if any public overload named Place exists; non-public overloads are
                ' allowed.
                RequireNoPublicInstanceMethod(findings, appControlsType, "Place", "Direct placement is an advanced internal Application facade route and must not become a public geometry bypass.")

                ' Fields must be private instance fields. Private fields declared on a base class
                ' are not returned by GetField, so each one has to be declared on
                ' DRAVOLIOApplicationWindowControls itself.
                RequirePrivateInstanceField(findings, appControlsType, "_layoutPageSession", "LayoutPage retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, appControlsType, "_layoutRegionsSession", "LayoutRegions retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, appControlsType, "_layoutApplicationSurfaceSession", "LayoutApplicationSurface retained session state must remain private to the Application controls facade.")
                RequirePrivateInstanceField(findings, appControlsType, "_layoutHostedControls", "Layout-hosted controls must be tracked in one private ownership set.")
                ' IsPrivate rejects Friend and Protected, so widening the visibility of any of
                ' these fields turns its check into an error.
                RequirePrivateInstanceField(findings, appControlsType, "_retainedLayoutBuildAdmissionDepth", "Retained layout build admission must be scoped by one private depth counter.")
            End If

            If controlType IsNot Nothing Then
                ' A property with no setter at all also gets the PublicSetter error, so this check
                ' needs BoundsLogical to have a setter that is not public.
                RequireNonPublicSetter(findings, controlType, "BoundsLogical", "Control geometry must not expose a public raw BoundsLogical setter.")
                ' Inherited Friend and Protected methods from base classes of DRAVOLIOControlBase
                ' are also found, because GetMethods with NonPublic returns them. Private methods
                ' of base classes are not found.
                RequireNonPublicInstanceMethod(findings, controlType, "SetLayoutPlacementInternal", "Framework layout placement must remain an internal mutation route.")
                RequireNonPublicInstanceMethod(findings, controlType, "SetLocalLayoutBoundsInternal", "Local/composite child placement must remain framework-internal instead of public API.")
                RequireNonPublicInstanceMethod(findings, controlType, "CreateLayoutSlotForBoundsInternal", "Fallback/direct bounds must still produce a DRAVOLIOLayoutSlot through the shared Size/Layout integration context.")
                RequireNonPublicInstanceMethod(findings, controlType, "GetLayoutContentBoundsLogicalInternal", "Composite controls must have an internal slot-owned content-bounds gateway.")
            End If

            ' The Info finding is added only when every check passed. A closed report from this
            ' method therefore holds exactly one finding, and an open one holds only errors.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Info(
                    "DRAVOLIOApplicationOwnership.Closed",
                    "Application ownership closure is structurally closed: public admission is centralized, raw layout application is private, retained sessions are private, and control geometry setters remain non-public."))
            End If

            Return New DRAVOLIOApplicationOwnershipClosureReport(findings)
        End Function

        ''' <summary>
        ''' Finding keys are built as a fixed prefix plus the checked name, for example
        ''' "DRAVOLIOApplicationOwnership.MissingType.DRAVOLIOControlBase".
        ''' </summary>
        Private Shared Sub RequireType(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), candidateType As Type, key As String, summary As String)
            If candidateType Is Nothing Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingType." & key, summary))
            End If
        End Sub

        Private Shared Sub RequirePublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, methodName As String, summary As String)
            ' HasMethod with (True, False) accepts public methods only.
            If Not HasMethod(ownerType, methodName, True, False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingPublicMethod." & methodName, summary))
            End If
        End Sub

        Private Shared Sub RequireNonPublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, methodName As String, summary As String)
            ' HasMethod with (False, False) accepts a method of any non-public visibility.
            If Not HasMethod(ownerType, methodName, False, False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingInternalMethod." & methodName, summary))
            End If
        End Sub

        Private Shared Sub RequirePrivateInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, methodName As String, summary As String)
            ' HasMethod with (False, True) accepts private methods only.
            If Not HasMethod(ownerType, methodName, False, True) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingPrivateMethod." & methodName, summary))
            End If
        End Sub

        Private Shared Sub RequireNoPublicInstanceMethod(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, methodName As String, summary As String)
            ' The inverse of RequirePublicInstanceMethod: the error is raised when a public method
            ' is found.
            If HasMethod(ownerType, methodName, True, False) Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.PublicGeometryBypass." & methodName, summary))
            End If
        End Sub

        Private Shared Sub RequirePrivateInstanceField(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, fieldName As String, summary As String)
            ' Precondition: ownerType must not be Nothing, because GetField is called on it
            ' directly; VerifyCurrent calls this only after its null check.
            Dim field As FieldInfo = ownerType.GetField(fieldName, BindingFlags.Instance Or BindingFlags.NonPublic)
            ' A public field is not returned by this NonPublic lookup, so it reports as missing,
            ' and a Friend or Protected field fails IsPrivate. Both cases give the same
            ' MissingPrivateField key.
            If field Is Nothing OrElse Not field.IsPrivate Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingPrivateField." & fieldName, summary))
            End If
        End Sub

        Private Shared Sub RequireNonPublicSetter(findings As IList(Of DRAVOLIOApplicationOwnershipClosureFinding), ownerType As Type, propertyName As String, summary As String)
            ' Public and NonPublic are both requested, so a property of any visibility is found;
            ' only the visibility of its setter is judged.
            Dim propertyInfo As PropertyInfo = ownerType.GetProperty(propertyName, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If propertyInfo Is Nothing Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.MissingProperty." & propertyName, summary))
                Return
            End If

            ' Passing True lets GetSetMethod return a non-public setter too, so the IsPublic test
            ' below sees the actual accessor.
            Dim setter As MethodInfo = propertyInfo.GetSetMethod(True)
            If setter Is Nothing OrElse setter.IsPublic Then
                findings.Add(DRAVOLIOApplicationOwnershipClosureFinding.Error("DRAVOLIOApplicationOwnership.PublicSetter." & propertyName, summary))
            End If
        End Sub

        ''' <summary>
        ''' Scans the instance methods and returns True on the first name match whose visibility
        ''' fits. requirePublic True wants a public method, False wants a non-public one, and
        ''' requirePrivate narrows non-public to private. Names are compared ordinally, so "add"
        ''' does not match "Add". A null type or a blank name returns False.
        ''' </summary>
        Private Shared Function HasMethod(ownerType As Type, methodName As String, requirePublic As Boolean, requirePrivate As Boolean) As Boolean
            If ownerType Is Nothing OrElse String.IsNullOrWhiteSpace(methodName) Then
                Return False
            End If

            For Each method As MethodInfo In ownerType.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                If method Is Nothing OrElse Not String.Equals(method.Name, methodName, StringComparison.Ordinal) Then
                    Continue For
                End If
                If requirePublic AndAlso Not method.IsPublic Then
                    Continue For
                End If
                If Not requirePublic AndAlso method.IsPublic Then
                    Continue For
                End If
                If requirePrivate AndAlso Not method.IsPrivate Then
                    Continue For
                End If
                Return True
            Next

            Return False
        End Function
    End Class

    ''' <summary>
    ''' Read-only result of one audit run.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureReport
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOApplicationOwnershipClosureFinding)

        ''' <summary>
        ''' Copies the findings into a new list and skips Nothing entries, so later changes to the
        ''' caller's collection do not reach the report. Passing Nothing for findings gives an empty
        ''' report.
        ''' </summary>
        Friend Sub New(findings As IEnumerable(Of DRAVOLIOApplicationOwnershipClosureFinding))
            Dim values As New List(Of DRAVOLIOApplicationOwnershipClosureFinding)()
            If findings IsNot Nothing Then
                For Each finding As DRAVOLIOApplicationOwnershipClosureFinding In findings
                    If finding IsNot Nothing Then
                        values.Add(finding)
                    End If
                Next
            End If

            _findings = New ReadOnlyCollection(Of DRAVOLIOApplicationOwnershipClosureFinding)(values)
        End Sub

        Friend ReadOnly Property Findings() As IReadOnlyList(Of DRAVOLIOApplicationOwnershipClosureFinding)
            Get
                Return _findings
            End Get
        End Property

        Friend ReadOnly Property FindingCount() As Integer
            Get
                Return Findings.Count
            End Get
        End Property

        Friend ReadOnly Property ErrorCount() As Integer
            Get
                Return CountBySeverity(DRAVOLIOApplicationOwnershipClosureFindingSeverity.Error)
            End Get
        End Property

        Friend ReadOnly Property WarningCount() As Integer
            Get
                Return CountBySeverity(DRAVOLIOApplicationOwnershipClosureFindingSeverity.Warning)
            End Get
        End Property

        ''' <summary>
        ''' Closed depends only on errors, so warnings and info findings do not block it; an empty
        ''' report also reads as closed.
        ''' </summary>
        Friend ReadOnly Property IsClosed() As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary() As String
            Get
                ' For the report from a VerifyCurrent run with no errors it reads "Application
                ' ownership closure: 0 error(s), 0 warning(s), 1 finding(s)."
                Return "Application ownership closure: " & ErrorCount.ToString(CultureInfo.InvariantCulture) &
                    " error(s), " & WarningCount.ToString(CultureInfo.InvariantCulture) &
                    " warning(s), " & FindingCount.ToString(CultureInfo.InvariantCulture) & " finding(s)."
            End Get
        End Property

        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            Dim values As New List(Of String)()
            ' A maxCount below 1 is raised to 1, so at least one line is returned whenever a
            ' finding exists. With three findings, maxCount 2 gives the first two and maxCount 0
            ' or -5 gives the first one, each in the finding's ToString format and in stored
            ' order.
            Dim safeMaxCount As Integer = Math.Max(1, maxCount)
            For Each finding As DRAVOLIOApplicationOwnershipClosureFinding In Findings
                If finding Is Nothing Then
                    Continue For
                End If
                values.Add(finding.ToString())
                If values.Count >= safeMaxCount Then
                    Exit For
                End If
            Next
            Return New ReadOnlyCollection(Of String)(values)
        End Function

        ''' <summary>
        ''' A Summary line followed by three fixed route descriptions; the route lines do not depend
        ''' on the findings.
        ''' </summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(New List(Of String)() From {
                Summary,
                "Application control admission route: DRAVOLIOApplicationWindowControls.Add/AddControl.",
                "Application layout placement route: DRAVOLIOApplicationWindowControls.TryApplySizeLayoutPlanInternal -> private ApplySizeLayoutPlanCore.",
                "Control geometry route: DRAVOLIOControlBase.SetLayoutPlacementInternal / SetLocalLayoutBoundsInternal remain non-public."
            })
        End Function

        ''' <summary>
        ''' Counts linearly over the findings on each call; ErrorCount and WarningCount keep no
        ''' cached value.
        ''' </summary>
        Private Function CountBySeverity(severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity) As Integer
            Dim count As Integer = 0
            For Each finding As DRAVOLIOApplicationOwnershipClosureFinding In Findings
                If finding IsNot Nothing AndAlso finding.Severity = severity Then
                    count += 1
                End If
            Next
            Return count
        End Function
    End Class

    ''' <summary>
    ''' Immutable finding whose key and summary are trimmed, with Nothing stored as an empty string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationOwnershipClosureFinding
        Private _Key As String
        Private _Severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity
        Private _Summary As String

        ''' <summary>
        ''' Private, so every finding goes through Info, Warning or Error, and each of these fixes
        ''' the severity.
        ''' </summary>
        Private Sub New(key As String, severity As DRAVOLIOApplicationOwnershipClosureFindingSeverity, summary As String)
            _Key = NormalizeText(key)
            _Severity = severity
            _Summary = NormalizeText(summary)
        End Sub

        Friend ReadOnly Property Key() As String
            Get
                Return _Key
            End Get
        End Property

        Friend ReadOnly Property Severity() As DRAVOLIOApplicationOwnershipClosureFindingSeverity
            Get
                Return _Severity
            End Get
        End Property

        Friend ReadOnly Property Summary() As String
            Get
                Return _Summary
            End Get
        End Property

        Friend Shared Function Info(key As String, summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(key, DRAVOLIOApplicationOwnershipClosureFindingSeverity.Info, summary)
        End Function

        Friend Shared Function Warning(key As String, summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(key, DRAVOLIOApplicationOwnershipClosureFindingSeverity.Warning, summary)
        End Function

        ''' <summary>
        ''' Bracketed because Error is a Visual Basic keyword.
        ''' </summary>
        Friend Shared Function [Error](key As String, summary As String) As DRAVOLIOApplicationOwnershipClosureFinding
            Return New DRAVOLIOApplicationOwnershipClosureFinding(key, DRAVOLIOApplicationOwnershipClosureFindingSeverity.Error, summary)
        End Function

        ''' <summary>
        ''' Produces "Severity | Key | Summary", for example "Error |
        ''' DRAVOLIOApplicationOwnership.MissingPublicMethod.Add | Direct control admission remains a
        ''' public Application facade route."
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Key & " | " & Summary
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class
End Namespace
