Option Strict On
Option Explicit On

Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text

Namespace Architecture

    ''' <summary>
    ''' Entry point that components, renderers and the bootstrap use to reach the architecture
    ''' registry: descriptor lookup, contract resolution (cached per type), render scopes, admission
    ''' and the startup validation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOArchitectureRuntime

        ''' <summary>
        ''' This one lock serialises both the lazy build of the descriptor index and the one-time
        ''' validation run.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object()
        ''' <summary>
        ''' Only contracts that resolved successfully are stored, so a type that fails is validated
        ''' again on every call and throws again.
        ''' </summary>
        Private Shared ReadOnly _contracts As New ConcurrentDictionary(Of Type, DRAVOLIOResolvedComponentContract)()
        ''' <summary>
        ''' The index is built once, on the first lookup, and never rebuilt, so later changes to the
        ''' registry do not reach GetDescriptor.
        ''' </summary>
        Private Shared _descriptors As Dictionary(Of Type, DRAVOLIOComponentDescriptor)
        ''' <summary>
        ''' This is set only after a validation run that found no Error issue.
        ''' </summary>
        Private Shared _validated As Boolean
        ''' <summary>
        ''' The default is False until ConfigureConstructionProbeStrictMode changes it.
        ''' </summary>
        Private Shared _failFastOnConstructionProbeFailure As Boolean

        Private Sub New()
        End Sub

        ''' <summary>
        ''' When True, a control whose construction probe fails throws from its constructor instead
        ''' of being built without a contract.
        ''' </summary>
        Friend Shared ReadOnly Property FailFastOnConstructionProbeFailure As Boolean
            Get
                Return _failFastOnConstructionProbeFailure
            End Get
        End Property

        Friend Shared Sub ConfigureConstructionProbeStrictMode(failFast As Boolean)
            ' The flag is a plain shared field, so the new value only affects controls constructed
            ' after this call.
            _failFastOnConstructionProbeFailure = failFast
        End Sub

        ''' <summary>
        ''' Nothing when the type has no registered descriptor. With duplicate registrations the
        ''' first one wins.
        ''' </summary>
        Friend Shared Function GetDescriptor(componentType As Type) As DRAVOLIOComponentDescriptor
            ' A Nothing type gives Nothing here rather than an exception, unlike
            ' ResolveContractOrThrow.
            If componentType Is Nothing Then Return Nothing

            Dim descriptor As DRAVOLIOComponentDescriptor = Nothing
            GetDescriptorIndex().TryGetValue(componentType, descriptor)
            Return descriptor
        End Function

        Friend Shared Function TryGetDescriptor(componentType As Type, ByRef descriptor As DRAVOLIOComponentDescriptor) As Boolean
            descriptor = GetDescriptor(componentType)
            Return descriptor IsNot Nothing
        End Function

        Private Shared Function GetDescriptorIndex() As Dictionary(Of Type, DRAVOLIOComponentDescriptor)
            ' Fast path: once the index is published it is read without taking the lock.
            Dim index As Dictionary(Of Type, DRAVOLIOComponentDescriptor) = _descriptors
            If index IsNot Nothing Then Return index

            SyncLock _gate
                ' This second check inside the lock stops a thread that waited from building the
                ' index again after another thread has built it.
                If _descriptors Is Nothing Then
                    Dim built As New Dictionary(Of Type, DRAVOLIOComponentDescriptor)()
                    For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                        If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Continue For
                        ' The ContainsKey check keeps the first registration and avoids
                        ' Dictionary.Add throwing on a duplicate; the validator reports duplicates
                        ' instead.
                        If Not built.ContainsKey(descriptor.ComponentType) Then
                            built.Add(descriptor.ComponentType, descriptor)
                        End If
                    Next
                    ' The index is published only after the loop, so a reader sees either Nothing
                    ' or the complete index.
                    _descriptors = built
                End If

                Return _descriptors
            End SyncLock
        End Function

        ''' <summary>
        ''' Resolves and validates the contract of a registered type. An unregistered type throws
        ''' with a message containing "not registered"; an invalid contract throws the guard's
        ''' message. Successful results are cached.
        ''' </summary>
        Friend Shared Function ResolveContractOrThrow(componentType As Type) As DRAVOLIOResolvedComponentContract
            If componentType Is Nothing Then Throw New ArgumentNullException(NameOf(componentType))

            Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
            ' A cache hit skips both the registration check and the guard.
            If _contracts.TryGetValue(componentType, resolved) Then Return resolved

            ' Registration is checked before the guard, so an unregistered type always gets the
            ' "not registered" message rather than a guard message.
            If GetDescriptor(componentType) Is Nothing Then
                Throw New InvalidOperationException(
                    "DRAVOLIO component type is not registered in the architecture catalog: " & componentType.FullName)
            End If

            ' If the guard throws, nothing is cached.
            resolved = DRAVOLIOArchitectureGuard.ValidateComponentType(componentType)
            ' If two threads race, both validate, but GetOrAdd returns the first stored instance
            ' to both, so there is one shared contract object per type.
            Return _contracts.GetOrAdd(componentType, resolved)
        End Function

        ''' <summary>
        ''' Never throws. On failure the contract is Nothing and validationMessage says why.
        ''' </summary>
        Friend Shared Function TryResolveContractForConstruction(componentType As Type,
                                                                 ByRef contract As DRAVOLIOResolvedComponentContract,
                                                                 ByRef validationMessage As String) As Boolean
            contract = Nothing
            validationMessage = Nothing

            Try
                contract = ResolveContractOrThrow(componentType)
                Return True
            Catch ex As Exception
                contract = Nothing
                ' Only the message is kept; the exception type and stack trace are dropped, so for
                ' an unregistered type the caller gets the "not registered" text.
                validationMessage = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks a control before it joins a live tree: its concrete type must be registered and
        ''' its contract must validate.
        ''' </summary>
        Friend Shared Sub AdmitComponentOrThrow(component As IMASArchitecturalComponent)
            If component Is Nothing Then Throw New ArgumentNullException(NameOf(component))
            ' The runtime type is checked, so a subclass of a registered control must be
            ' registered itself; the contract is discarded, but a successful check still caches
            ' it.
            ResolveContractOrThrow(component.GetType())
        End Sub

        ''' <summary>
        ''' Checks that the contract carries the renderer's layers, then returns its scope.
        ''' </summary>
        Friend Shared Function CreateRenderScope(rendererName As String,
                                                 contract As DRAVOLIOResolvedComponentContract,
                                                 ParamArray declaredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
            ' If the guard throws, no scope is created, so a scope never wraps a contract that
            ' lacks the renderer's layers.
            DRAVOLIORendererContractGuard.ValidateRendererContract(rendererName, contract, declaredLayers)
            ' The scope receives the layers exactly as passed; omitting them gives an empty
            ' ParamArray, not Nothing.
            Return New DRAVOLIOContractRenderScope(rendererName, contract, declaredLayers)
        End Function

        ''' <summary>
        ''' As CreateRenderScope, and the contract must belong to TComponent (or a base or derived type).
        ''' </summary>
        Friend Shared Function CreateRenderScopeForComponent(Of TComponent)(rendererName As String,
                                                                           contract As DRAVOLIOResolvedComponentContract,
                                                                           ParamArray declaredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
            ' TComponent is fixed at compile time; the overload below takes the type at run time
            ' instead.
            DRAVOLIORendererContractGuard.ValidateRendererContractForComponent(rendererName, contract, GetType(TComponent), declaredLayers)
            Return New DRAVOLIOContractRenderScope(rendererName, contract, declaredLayers)
        End Function

        ''' <summary>
        ''' As CreateRenderScopeForComponent(Of TComponent), for a component type known only at run time.
        ''' </summary>
        Friend Shared Function CreateRenderScopeForComponent(rendererName As String,
                                                             contract As DRAVOLIOResolvedComponentContract,
                                                             componentType As Type,
                                                             ParamArray declaredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
            DRAVOLIORendererContractGuard.ValidateRendererContractForComponent(rendererName, contract, componentType, declaredLayers)
            Return New DRAVOLIOContractRenderScope(rendererName, contract, declaredLayers)
        End Function

        ''' <summary>
        ''' Runs the architecture validator once. Any Error issue throws, listing every error; the
        ''' next call then validates again.
        ''' </summary>
        Friend Shared Sub EnsureValidated()
            ' Fast path with no lock after a successful run.
            If _validated Then Return

            SyncLock _gate
                ' The flag is checked again under the lock, so threads that were waiting do not
                ' validate a second time.
                If _validated Then Return

                ' The validator reads the whole registry again on each run.
                Dim validation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()

                ' A Nothing result counts as a pass, and warnings alone never throw.
                If validation IsNot Nothing AndAlso validation.HasErrors Then
                    Dim sb As New StringBuilder("DRAVOLIO architecture validation failed:")
                    For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                        ' Only Error issues go into the message, each on its own line after the
                        ' header.
                        If issue Is Nothing OrElse issue.Severity <> DRAVOLIOArchitectureValidationSeverity.Error Then Continue For
                        sb.AppendLine()
                        sb.Append(issue.ToString())
                    Next
                    ' Throwing leaves _validated False, which is why the next call validates
                    ' again.
                    Throw New InvalidOperationException(sb.ToString())
                End If

                _validated = True
            End SyncLock
        End Sub

        ''' <summary>
        ''' Writes the catalog and validation reports as JSON and Markdown into outputDirectory
        ''' (the local diagnostics folder when empty). Never throws; on failure errorMessage says why.
        ''' </summary>
        Friend Shared Function TryWriteDiagnosticsReport(ByRef jsonPath As String,
                                                         ByRef markdownPath As String,
                                                         outputDirectory As String,
                                                         ByRef errorMessage As String) As Boolean
            jsonPath = Nothing
            markdownPath = Nothing
            errorMessage = Nothing

            Try
                Dim directory As String = outputDirectory
                ' Nothing, an empty string and whitespace all fall back to the default folder.
                If String.IsNullOrWhiteSpace(directory) Then
                    directory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DRAVOLIO", "Diagnostics")
                End If
                System.IO.Directory.CreateDirectory(directory)

                Dim stamp As String = DateTime.UtcNow.ToString("yyyyMMdd-HHmmss", Globalization.CultureInfo.InvariantCulture)
                ' The "architecture-" prefix differs from the deep report's "architecture-deep-",
                ' so the two kinds of report do not overwrite each other.
                Dim mdFile As String = Path.Combine(directory, "architecture-" & stamp & ".md")
                Dim jsonFile As String = Path.Combine(directory, "architecture-" & stamp & ".json")

                ' The Markdown file is the catalog report followed by the validation report,
                ' separated by one newline.
                Dim markdown As String =
                    DRAVOLIOArchitectureCatalogReport.BuildReport() & Environment.NewLine &
                    DRAVOLIOArchitectureCatalogReport.BuildValidationReport()
                File.WriteAllText(mdFile, markdown, Encoding.UTF8)
                ' BuildJsonReport runs the validator on its own, and the Markdown file is already
                ' on disk if this write fails.
                File.WriteAllText(jsonFile, BuildJsonReport(), Encoding.UTF8)

                jsonPath = jsonFile
                markdownPath = mdFile
                Return True
            Catch ex As Exception
                ' On failure the paths stay Nothing and only the message is passed back.
                errorMessage = ex.Message
                Return False
            End Try
        End Function

        Private Shared Function BuildJsonReport() As String
            ' Validator.Validate is called directly rather than EnsureValidated, so errors become
            ' listed issues instead of an exception.
            Dim validation As DRAVOLIOArchitectureValidationResult = DRAVOLIOArchitectureValidator.Validate()
            Dim sb As New StringBuilder()
            ' The output has the shape {"components":[type names],"issues":[issue
            ' strings],"hasErrors":true|false}.
            sb.Append("{""components"":[")

            Dim first As Boolean = True
            For Each descriptor As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
                ' Null descriptors and descriptors without a type are left out of the list,
                ' although the validator reports them as issues.
                If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Continue For
                If Not first Then sb.Append(","c)
                first = False
                sb.Append(JsonString(descriptor.ComponentType.FullName))
            Next

            sb.Append("],""issues"":[")
            first = True
            ' A Nothing result gives an empty issues array and hasErrors false.
            If validation IsNot Nothing Then
                For Each issue As DRAVOLIOArchitectureValidationIssue In validation.Issues
                    If issue Is Nothing Then Continue For
                    If Not first Then sb.Append(","c)
                    first = False
                    sb.Append(JsonString(issue.ToString()))
                Next
            End If

            sb.Append("],""hasErrors"":")
            sb.Append(If(validation IsNot Nothing AndAlso validation.HasErrors, "true", "false"))
            sb.Append("}")
            Return sb.ToString()
        End Function

        Friend Shared Function JsonString(value As String) As String
            Dim sb As New StringBuilder("""")
            ' A Nothing value becomes an empty JSON string with its two quotes.
            For Each ch As Char In If(value, String.Empty)
                Select Case ch
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case ControlChars.Lf : sb.Append("\n")
                    Case ControlChars.Cr : sb.Append("\r")
                    Case ControlChars.Tab : sb.Append("\t")
                    Case Else
                        If AscW(ch) < 32 Then
                            sb.Append("\u").Append(AscW(ch).ToString("x4"))
                        Else
                            sb.Append(ch)
                        End If
                End Select
            Next
            ' The closing quote is added after the last character.
            Return sb.Append(""""c).ToString()
        End Function

    End Class

End Namespace
