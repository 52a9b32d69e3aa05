Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq

Namespace Certification

    ''' <summary>One dead-path finding: a key, a severity and a message.</summary>
    Friend NotInheritable Class DRAVOLIODeadPathClosureFinding

        Friend Sub New(key As String, severity As DRAVOLIODeadPathClosureFindingSeverity, summary As String)
            ' Key and summary are trimmed and nulls become empty, so ToString never prints
            ' "Nothing" and keys compare without stray spaces.
            Me.Key = If(key, String.Empty).Trim()
            Me.Severity = severity
            Me.Summary = If(summary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Key As String
        Friend ReadOnly Property Severity As DRAVOLIODeadPathClosureFindingSeverity
        Friend ReadOnly Property Summary As String

        Public Overrides Function ToString() As String
            ' Formats as "[Severity] key: summary", for example "[Error] root-output: Generated
            ' output lies at the project root: app.dll".
            Return "[" & Severity.ToString() & "] " & Key & ": " & Summary
        End Function

    End Class

    ''' <summary>
    ''' The outcome of one dead-path audit. Only Error findings block closure.
    ''' </summary>
    Friend Class DRAVOLIODeadPathClosureReport

        Private ReadOnly _summaryLabel As String

        ''' <summary>
        ''' The label only prefixes Summary; a subclass passes its own, as the Output product route
        ''' report does with "Output product route".
        ''' </summary>
        Friend Sub New(findings As IEnumerable(Of DRAVOLIODeadPathClosureFinding), Optional summaryLabel As String = "Dead path closure")
            _summaryLabel = summaryLabel
            ' A null sequence becomes an empty list and null findings are dropped, so every count
            ' and detail method can dereference each finding. ToList takes a snapshot, so later
            ' changes to the caller's sequence do not reach the report.
            Me.Findings = New ReadOnlyCollection(Of DRAVOLIODeadPathClosureFinding)(
                If(findings, Enumerable.Empty(Of DRAVOLIODeadPathClosureFinding)()).Where(Function(f) f IsNot Nothing).ToList())
        End Sub

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIODeadPathClosureFinding)

        ''' <summary>
        ''' Counts are recomputed from Findings on each access; Info findings count in neither
        ''' ErrorCount nor WarningCount.
        ''' </summary>
        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return Findings.Where(Function(f) f.Severity = DRAVOLIODeadPathClosureFindingSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return Findings.Where(Function(f) f.Severity = DRAVOLIODeadPathClosureFindingSeverity.Warning).Count()
            End Get
        End Property

        ''' <summary>
        ''' Warnings and Info findings never block; a single Error finding leaves the report open.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                ' With 2 errors, 1 warning and 1 Info finding this gives "Dead path closure: 2
                ' error(s), 1 warning(s), 4 finding(s)." The total includes Info findings, so it
                ' can exceed errors plus warnings.
                Return _summaryLabel & ": " & ErrorCount.ToString(CultureInfo.InvariantCulture) &
                    " error(s), " & WarningCount.ToString(CultureInfo.InvariantCulture) &
                    " warning(s), " & Findings.Count.ToString(CultureInfo.InvariantCulture) & " finding(s)."
            End Get
        End Property

        ''' <summary>At most maxCount lines (at least one when findings exist).</summary>
        Friend Function CreateFindingDetails(maxCount As Integer) As IReadOnlyList(Of String)
            ' Math.Max makes a maxCount of 0 or below still return the first finding, but an empty
            ' report still returns an empty list. Findings keep their original order.
            Return Findings.Take(Math.Max(1, maxCount)).Select(Function(f) f.ToString()).ToList().AsReadOnly()
        End Function

        ''' <summary>The summary line followed by every warning and error line.</summary>
        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim lines As New List(Of String) From {Summary}
            ' Info lines, such as the audit's scope line, are left out, so the detail list shows
            ' only the summary and the findings that need attention, in their original order.
            lines.AddRange(Findings.Where(Function(f) f.Severity <> DRAVOLIODeadPathClosureFindingSeverity.Info).Select(Function(f) f.ToString()))
            Return lines.AsReadOnly()
        End Function

    End Class

    ''' <summary>
    ''' Audits a project root for dead and parallel paths: items the project files declare but that
    ''' do not exist, items declared twice, and build output (assemblies, symbols) lying at the
    ''' root instead of under bin/obj.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODeadPathClosureAudit

        Private Shared ReadOnly ItemKinds As String() = {"Compile", "None", "Content", "EmbeddedResource"}
        Private Shared ReadOnly OutputExtensions As String() = {".dll", ".exe", ".pdb"}

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A blank or nonexistent root returns a report holding only one Error finding, with no
        ''' scope line, and does not throw.
        ''' </summary>
        Friend Shared Function Evaluate(projectRoot As String) As DRAVOLIODeadPathClosureReport
            If String.IsNullOrWhiteSpace(projectRoot) OrElse Not Directory.Exists(projectRoot) Then
                Return New DRAVOLIODeadPathClosureReport({New DRAVOLIODeadPathClosureFinding("project-root", DRAVOLIODeadPathClosureFindingSeverity.Error, "Project root does not exist: " & projectRoot)})
            End If

            Dim findings As New List(Of DRAVOLIODeadPathClosureFinding)()
            ' Only files directly in the root are searched. "*.*proj" matches any project
            ' extension (vbproj, csproj and so on), and .props files are audited the same way.
            Dim projectFiles = Directory.GetFiles(projectRoot, "*.*proj").
                Concat(Directory.GetFiles(projectRoot, "*.props")).ToList()

            ' Project files are audited before the root scan, so their findings come first in the
            ' report.
            For Each projectFile In projectFiles
                AuditProjectFile(projectRoot, projectFile, findings)
            Next

            ' Only the root itself is scanned, not subfolders, so assemblies and symbols under bin
            ' or obj are never reported. The extension is lower-cased, so "App.DLL" is caught too.
            For Each file In Directory.GetFiles(projectRoot)
                If OutputExtensions.Contains(Path.GetExtension(file).ToLowerInvariant()) Then
                    findings.Add(New DRAVOLIODeadPathClosureFinding("root-output", DRAVOLIODeadPathClosureFindingSeverity.Error,
                                                                   "Generated output lies at the project root: " & Path.GetFileName(file)))
                End If
            Next

            ' The scope line is always added last and is Info, so it shows in Findings and the
            ' total count but never in the error or warning counts or in CreateSummaryDetails.
            findings.Add(New DRAVOLIODeadPathClosureFinding("scope", DRAVOLIODeadPathClosureFindingSeverity.Info,
                                                           projectFiles.Count.ToString(CultureInfo.InvariantCulture) & " project file(s) audited under " & projectRoot))
            Return New DRAVOLIODeadPathClosureReport(findings)
        End Function

        Private Shared Sub AuditProjectFile(projectRoot As String, projectFile As String, findings As List(Of DRAVOLIODeadPathClosureFinding))
            Dim document As XDocument
            Try
                ' Any failure to load or parse becomes an Error finding keyed by the file name,
                ' and that file's items are skipped instead of aborting the whole audit.
                document = XDocument.Load(projectFile)
            Catch ex As Exception
                findings.Add(New DRAVOLIODeadPathClosureFinding(Path.GetFileName(projectFile), DRAVOLIODeadPathClosureFindingSeverity.Error, "Project file cannot be read: " & ex.Message))
                Return
            End Try

            ' The set is per project file and case-insensitive, so the same path declared in a
            ' .vbproj and in a .props file is not flagged, while "Foo.vb" and "foo.VB" in one file
            ' are.
            Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Matching on LocalName ignores the MSBuild XML namespace and finds item elements at
            ' any depth.
            For Each item In document.Descendants().Where(Function(e) ItemKinds.Contains(e.Name.LocalName))
                ' A missing Include attribute gives Nothing, so elements that carry only Remove or
                ' Update are skipped by the next line.
                Dim include As String = CStr(item.Attribute("Include"))
                ' Wildcards and $, % or @ references cannot be resolved to one file here, so such
                ' includes are skipped rather than reported missing.
                If String.IsNullOrWhiteSpace(include) OrElse include.IndexOfAny({"*"c, "?"c, "$"c, "%"c, "@"c}) >= 0 Then Continue For

                ' The key joins the item kind and the path, so "Compile:A.vb" and "None:A.vb" are
                ' separate declarations and neither counts as a duplicate.
                Dim key As String = item.Name.LocalName & ":" & include.Trim()
                ' A duplicate still goes on to the disk check, so a path that is both duplicated
                ' and absent gives a duplicate finding plus one missing finding per occurrence.
                If Not seen.Add(key) Then
                    findings.Add(New DRAVOLIODeadPathClosureFinding(include, DRAVOLIODeadPathClosureFindingSeverity.Error,
                                                                   "Declared twice as " & item.Name.LocalName & " in " & Path.GetFileName(projectFile) & "."))
                End If

                ' Backslashes are turned into the platform separator before combining, so
                ' Windows-style includes resolve on any OS. Paths resolve against the root, which
                ' is also where every audited project file lies.
                Dim fullPath As String = Path.Combine(projectRoot, include.Trim().Replace("\"c, Path.DirectorySeparatorChar))
                If Not File.Exists(fullPath) Then
                    findings.Add(New DRAVOLIODeadPathClosureFinding(include, DRAVOLIODeadPathClosureFindingSeverity.Error,
                                                                   "Declared in " & Path.GetFileName(projectFile) & " but missing on disk."))
                End If
            Next
        End Sub

    End Class

End Namespace
