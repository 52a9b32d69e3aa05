' DRAVOLIOApplicationSurfaceMaterial.vb
' Application-level facade helpers for switchable default surfaces.
Option Explicit On
Option Strict On

Imports Privarex.UI.Controls
Imports Privarex.UI.Components
Imports Privarex.UI.Rendering

Namespace Application
    ''' <summary>
    ''' Static-only gateway (the private constructor blocks instances). It builds the material list
    ''' for settings screens, passes key normalization and auto detection to the rendering layer,
    ''' and creates per-window scopes.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialGateway
        ''' <summary>
        ''' A single shared instance is placed first in every array GetSelectableMaterials returns,
        ''' so the "auto" entry always precedes the registered materials.
        ''' </summary>
        Private Shared ReadOnly _autoOption As New DRAVOLIOApplicationSurfaceMaterialOption("auto", "Auto / current default")

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Auto plus all public material choices that can be switched at runtime.
        ''' </summary>
        ''' <returns>Options for application settings UI.</returns>
        Public Shared Function GetSelectableMaterials() As DRAVOLIOApplicationSurfaceMaterialOption()
            Dim definitions As DRAVOLIOSurfaceMaterialDefinition() = DRAVOLIOSurfaceMaterialRegistry.RegisteredPublicDefinitions()
            Dim result As New List(Of DRAVOLIOApplicationSurfaceMaterialOption) From {_autoOption}

            ' Sorts by display name, ignoring case. A null definition compares as an empty name
            ' and so sorts ahead of named entries. For example, "glass" and "Acrylic" come out as
            ' Acrylic, glass.
            Array.Sort(definitions, Function(left As DRAVOLIOSurfaceMaterialDefinition, right As DRAVOLIOSurfaceMaterialDefinition)
                                        Dim leftName As String = If(left Is Nothing, String.Empty, left.DisplayName)
                                        Dim rightName As String = If(right Is Nothing, String.Empty, right.DisplayName)
                                        Return StringComparer.OrdinalIgnoreCase.Compare(leftName, rightName)
                                    End Function)

            For Each definition As DRAVOLIOSurfaceMaterialDefinition In definitions
                ' Null entries are dropped here. The platform-default id is matched ignoring case,
                ' so it is left out whatever its casing, and the leading auto option stays the
                ' first choice.
                If definition Is Nothing OrElse
                    String.Equals(definition.Id, "surface.material.platform-default", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                result.Add(New DRAVOLIOApplicationSurfaceMaterialOption(definition.Id, definition.DisplayName))
            Next

            ' When no definition survives the filter, the array holds only the auto option.
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Canonicalizes material keys from UI, settings, or package names.
        ''' </summary>
        ''' <returns>Canonical material key.</returns>
        Public Shared Function NormalizeMaterialKey(materialKey As String) As String
            ' Apply sends every incoming key through this before storing or pushing it, so the
            ' scope's state and each surface receive the same canonical form.
            Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        End Function

        ''' <summary>
        ''' Reports whether the selected key participates in the runtime Auto / current default path.
        ''' </summary>
        ''' <returns>True when the key is an auto/default switchable selection.</returns>
        Public Shared Function IsAutoMaterialKey(materialKey As String) As Boolean
            Return DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(materialKey)
        End Function

        ''' <summary>
        ''' Friend access limits clearing the shared runtime switch state to this assembly.
        ''' </summary>
        Friend Shared Sub ResetRuntimeSwitch()
            DRAVOLIOSurfaceMaterialRuntimeSwitch.Reset()
        End Sub

        ''' <summary>
        ''' Creates an explicit surface-material scope for live root, windows, dialogs, tooltips and toasts.
        ''' </summary>
        ''' <returns>Application surface-material scope.</returns>
        Public Shared Function CreateScope(window As DRAVOLIOApplicationWindow) As DRAVOLIOApplicationSurfaceMaterialScope
            ' Each call returns a new scope with its own empty registration lists. Two scopes for
            ' the same window share neither registrations nor CurrentMaterialKey.
            Return New DRAVOLIOApplicationSurfaceMaterialScope(window)
        End Function

    End Class

    ''' <summary>
    ''' Holds one window and the optional controls registered to it, all through weak references, so
    ''' the scope does not keep them alive. Apply pushes one normalized key to all of them.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialScope
        Private ReadOnly _window As WeakReference(Of DRAVOLIOApplicationWindow)
        ''' <summary>
        ''' There is one list per control type. Dead entries are pruned lazily by AddUnique and
        ''' ResolveLive, not when a control goes away.
        ''' </summary>
        Private ReadOnly _topBars As New List(Of WeakReference(Of DRAVOLIOTopBarComponent))
        Private ReadOnly _toolbars As New List(Of WeakReference(Of DRAVOLIOToolbar))
        Private ReadOnly _groupBoxes As New List(Of WeakReference(Of DRAVOLIOGroupBox))
        Private ReadOnly _progressBars As New List(Of WeakReference(Of DRAVOLIOProgressBar))
        Private ReadOnly _operationProgressBoxes As New List(Of WeakReference(Of DRAVOLIOOperationProgressBox))
        Private ReadOnly _cards As New List(Of WeakReference(Of DRAVOLIOCard))
        ''' <summary>
        ''' Starts as "auto" and changes only in Apply, always to a normalized key.
        ''' CreateToastOptions reads it.
        ''' </summary>
        Private _currentMaterialKey As String = "auto"

        Friend Sub New(window As DRAVOLIOApplicationWindow)
            ' The window is held weakly, so the scope can outlive it. A later Apply then throws
            ' ObjectDisposedException from ResolveWindowOrThrow.
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            _window = New WeakReference(Of DRAVOLIOApplicationWindow)(window)
        End Sub

        Public ReadOnly Property CurrentMaterialKey As String
            Get
                Return _currentMaterialKey
            End Get
        End Property

        ''' <summary>
        ''' Each Register method returns Me so calls can be chained. A null argument is ignored, and
        ''' registering the same instance twice keeps a single entry.
        ''' </summary>
        Public Function RegisterTopBar(topBar As DRAVOLIOTopBarComponent) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_topBars, topBar)
            Return Me
        End Function

        Public Function RegisterToolbar(toolbar As DRAVOLIOToolbar) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_toolbars, toolbar)
            Return Me
        End Function

        Public Function RegisterGroupBox(groupBox As DRAVOLIOGroupBox) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_groupBoxes, groupBox)
            Return Me
        End Function

        Public Function RegisterProgressBar(progressBar As DRAVOLIOProgressBar) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_progressBars, progressBar)
            Return Me
        End Function

        Public Function RegisterOperationProgressBox(progressBox As DRAVOLIOOperationProgressBox) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_operationProgressBoxes, progressBox)
            Return Me
        End Function

        Public Function RegisterCard(card As DRAVOLIOCard) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_cards, card)
            Return Me
        End Function

        ''' <summary>
        ''' Applies the material to the window, root host, theme host, tooltips and registered scoped surfaces.
        ''' </summary>
        ''' <returns>Same scope for fluent code.</returns>
        Public Function Apply(materialKey As String) As DRAVOLIOApplicationSurfaceMaterialScope
            ' The key is normalized and the window resolved before any state changes. If the
            ' window is gone, the exception leaves _currentMaterialKey as it was.
            Dim normalizedMaterialKey = DRAVOLIOApplicationSurfaceMaterialGateway.NormalizeMaterialKey(materialKey)
            Dim window = ResolveWindowOrThrow()

            _currentMaterialKey = normalizedMaterialKey
            ' The window and then its tooltip service each get the key through both the
            ' SurfaceMaterial property and WithSurfaceMaterial. This happens before any registered
            ' control is updated.
            window.SurfaceMaterial = normalizedMaterialKey
            window.WithSurfaceMaterial(normalizedMaterialKey)
            window.Services.Tooltips.SurfaceMaterial = normalizedMaterialKey
            window.Services.Tooltips.WithSurfaceMaterial(normalizedMaterialKey)

            For Each item In ResolveLive(_topBars)
                item.WithSurfaceMaterial(normalizedMaterialKey)
            Next

            For Each item In ResolveLive(_toolbars)
                item.WithSurfaceMaterial(normalizedMaterialKey)
            Next

            For Each item In ResolveLive(_groupBoxes)
                item.WithSurfaceMaterial(normalizedMaterialKey)
            Next

            ' Progress bars and operation progress boxes receive the key through
            ' WithContainerSurfaceMaterial rather than WithSurfaceMaterial.
            For Each item In ResolveLive(_progressBars)
                item.WithContainerSurfaceMaterial(normalizedMaterialKey)
            Next

            For Each item In ResolveLive(_operationProgressBoxes)
                item.WithContainerSurfaceMaterial(normalizedMaterialKey)
            Next

            For Each item In ResolveLive(_cards)
                item.WithSurfaceMaterial(normalizedMaterialKey)
            Next

            ' A single Refresh runs after every live surface has received the new key.
            window.Refresh()
            Return Me
        End Function

        ''' <summary>
        ''' Creates toast options normalized to the current application surface material.
        ''' </summary>
        ''' <returns>Toast options for the window's scoped tooltip host.</returns>
        Public Function CreateToastOptions(message As String,
                                           Optional title As String = Nothing) As DRAVOLIOToastOptions
            ' Toasts are built as Info options carrying the key the last Apply stored, or "auto"
            ' if Apply has not run yet.
            Return DRAVOLIOToastOptions.Info(message, title). _
                WithSurfaceMaterial(_currentMaterialKey)
        End Function

        ''' <summary>
        ''' Returns the window while it is still reachable. Otherwise it throws
        ''' ObjectDisposedException, so no caller proceeds against a collected window.
        ''' </summary>
        Private Function ResolveWindowOrThrow() As DRAVOLIOApplicationWindow
            Dim window As DRAVOLIOApplicationWindow = Nothing
            If _window IsNot Nothing AndAlso
                _window.TryGetTarget(window) AndAlso
                window IsNot Nothing Then
                Return window
            End If

            Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationSurfaceMaterialScope), "The owning DRAVOLIOApplicationWindow is no longer alive.")
        End Function

        Private Shared Sub AddUnique(Of T As Class)(items As List(Of WeakReference(Of T)), item As T)
            If items Is Nothing OrElse item Is Nothing Then
                Return
            End If

            ' Walks backward so RemoveAt does not shift indexes not yet visited. It stops at the
            ' first reference-equal match, so dead entries below that point stay. For example,
            ' adding B to [A, dead, B] returns at index 2 and leaves the dead entry in place.
            For index = items.Count - 1 To 0 Step -1
                Dim existing As T = Nothing
                If items(index) Is Nothing OrElse
                    Not items(index).TryGetTarget(existing) OrElse
                    existing Is Nothing Then
                    items.RemoveAt(index)
                ElseIf ReferenceEquals(existing, item) Then
                    Return
                End If
            Next

            items.Add(New WeakReference(Of T)(item))
        End Sub

        Private Shared Function ResolveLive(Of T As Class)(items As List(Of WeakReference(Of T))) As IReadOnlyList(Of T)
            Dim result As New List(Of T)()

            If items Is Nothing Then
                Return result.AsReadOnly()
            End If

            ' Uses the same backward pruning walk, collecting live targets last-to-first. For
            ' example, [A, dead, B] collects [B, A], and the list shrinks to [A, B].
            For index = items.Count - 1 To 0 Step -1
                Dim item As T = Nothing
                If items(index) Is Nothing OrElse
                    Not items(index).TryGetTarget(item) OrElse
                    item Is Nothing Then
                    items.RemoveAt(index)
                Else
                    result.Add(item)
                End If
            Next

            ' Reversing restores registration order, so Apply updates controls in the order they
            ' were registered.
            result.Reverse()
            Return result.AsReadOnly()
        End Function

    End Class
End Namespace
