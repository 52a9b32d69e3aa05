Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text

Namespace Architecture
    ''' <summary>
    ''' Writes the deep architecture report: every registered component with its surface family
    ''' and the theme sections it could not consume, as JSON and Markdown.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureDeepDiagnostics

        ''' <summary>
        ''' The private constructor means the class cannot be instantiated; it only holds the shared
        ''' report writer.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Writes both files into the local diagnostics folder. Never throws; on failure both
        ''' paths are Nothing and the result is False.
        ''' </summary>
        Friend Shared Function TryWriteReport(ByRef jsonPath As String, ByRef markdownPath As String) As Boolean
            ' Both out-parameters are cleared first, so the caller sees Nothing in them unless
            ' both files were written.
            jsonPath = Nothing
            markdownPath = Nothing

            Try
                ' The folder sits under the user's local application data, and CreateDirectory
                ' also creates any missing parent folders and does nothing if the folder already
                ' exists.
                Dim directory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOLIO", "Diagnostics")
                System.IO.Directory.CreateDirectory(directory)

                ' The invariant culture keeps the UTC stamp digits stable, and both files share
                ' one stamp so they can be paired; a second report in the same second overwrites
                ' this pair.
                Dim stamp As String = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss", Globalization.CultureInfo.InvariantCulture)
                Dim mdFile As String = Path.Combine(directory, "architecture-deep-" & stamp & ".md")
                Dim jsonFile As String = Path.Combine(directory, "architecture-deep-" & stamp & ".json")

                Dim md As New StringBuilder()
                Dim json As New StringBuilder()
                md.AppendLine("# DRAVOLIO deep architecture report")
                md.AppendLine()
                ' The JSON is built by hand as one object holding a components array, which is
                ' closed after the loop.
                json.Append("{""components"":[")

                Dim first As Boolean = True
                For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                    ' Here null descriptors and descriptors without a type are skipped silently,
                    ' while the validator reports them as errors.
                    If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Continue For

                    Dim findings As New StringBuilder()
                    ' Only the findings text is used and the Boolean result is ignored: an empty
                    ' builder is read as OK, and an exception from the guard ends in the Catch.
                    DRAVOLIOContractConsumptionGuard.TryValidateDescriptor(descriptor, findings)

                    Dim typeName As String = descriptor.ComponentType.FullName
                    Dim family As String = descriptor.SurfaceFamily.ToString()
                    md.AppendLine("## " & typeName)
                    md.AppendLine("- Surface family: " & family)
                    If findings.Length = 0 Then
                        md.AppendLine("- Theme consumption: OK")
                    Else
                        md.Append(findings.ToString())
                    End If
                    md.AppendLine()

                    ' The first flag puts a comma before every element except the first, so three
                    ' components give {…},{…},{…}.
                    If Not first Then json.Append(","c)
                    first = False
                    json.Append("{""type"":").Append(DRAVOLIOArchitectureRuntime.JsonString(typeName))
                    json.Append(",""surfaceFamily"":").Append(DRAVOLIOArchitectureRuntime.JsonString(family))
                    ' Trim drops the leading and trailing line breaks from the Markdown findings,
                    ' and a component with no findings gets an empty JSON string.
                    json.Append(",""findings"":").Append(DRAVOLIOArchitectureRuntime.JsonString(findings.ToString().Trim()))
                    json.Append("}"c)
                Next

                json.Append("]}")
                ' The Markdown file is written before the JSON file, so if the second write fails
                ' the .md file stays on disk even though the paths stay Nothing.
                File.WriteAllText(mdFile, md.ToString(), Encoding.UTF8)
                File.WriteAllText(jsonFile, json.ToString(), Encoding.UTF8)

                jsonPath = jsonFile
                markdownPath = mdFile
                Return True
            Catch ex As Exception
                jsonPath = Nothing
                markdownPath = Nothing
                ' Every exception, including one thrown by the registry or the guard, ends here,
                ' and no error message is passed back to the caller.
                Return False
            End Try
        End Function

    End Class
End Namespace
