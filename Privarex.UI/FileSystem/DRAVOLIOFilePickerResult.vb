' Carries the outcome of a file picker: whether it was accepted, a primary path and an ordered
' list of paths. Every path goes through NormalizePath, which trims and turns blank text into an
' empty string. Every list goes through NormalizePaths, which drops blanks and removes
' case-insensitive duplicates. FromPath and FromPaths fall back to Cancelled whenever nothing
' usable is left after this.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Linq

Namespace FileSystem
Public NotInheritable Class DRAVOLIOFilePickerResult
    Private ReadOnly _selectedPaths As IReadOnlyList(Of String)

    Public ReadOnly Property Accepted As Boolean

    Public ReadOnly Property SelectedPath As String

    Public ReadOnly Property SelectedPaths As IReadOnlyList(Of String)
        Get
            Return _selectedPaths
        End Get
    End Property

    Friend Sub New()
        ' Gives the same state as Cancelled: not accepted, an empty path and an empty list.
        Me.New(False, String.Empty, New String() {})
    End Sub

    Friend Sub New(accepted As Boolean,
                   selectedPath As String,
                   selectedPaths As IEnumerable(Of String))

        Me.Accepted = accepted
        ' Inputs are normalized here as well, so results built with the friend constructors have
        ' the same shape as those from the factories.
        Me.SelectedPath = NormalizePath(selectedPath)
        _selectedPaths = NormalizePaths(selectedPaths)
    End Sub

    Public ReadOnly Property HasSelection As Boolean
        Get
            ' True when at least one entry is non-blank. NormalizePaths already drops blanks, so
            ' this is true exactly when the list is non-empty.
            Return _selectedPaths IsNot Nothing AndAlso
                   _selectedPaths.Any(Function(x) Not String.IsNullOrWhiteSpace(x))
        End Get
    End Property

    Public Shared Function Cancelled() As DRAVOLIOFilePickerResult
        Return New DRAVOLIOFilePickerResult(False, String.Empty, New String() {})
    End Function

    Public Shared Function FromPath(path As String) As DRAVOLIOFilePickerResult
        Dim safePath As String = NormalizePath(path)

        If String.IsNullOrWhiteSpace(safePath) Then
            Return Cancelled()
        End If

        Return New DRAVOLIOFilePickerResult(True, safePath, New String() {safePath})
    End Function

    Public Shared Function FromPaths(paths As IEnumerable(Of String)) As DRAVOLIOFilePickerResult
        Dim safePaths As IReadOnlyList(Of String) = NormalizePaths(paths)

        If safePaths.Count = 0 Then
            Return Cancelled()
        End If

        ' The first distinct path becomes SelectedPath; for example {" a ", "A", "b"} yields
        ' SelectedPath "a" and SelectedPaths {"a", "b"}.
        Return New DRAVOLIOFilePickerResult(True, safePaths(0), safePaths)
    End Function

    Private Shared Function NormalizePaths(paths As IEnumerable(Of String)) As IReadOnlyList(Of String)
        If paths Is Nothing Then
            Return New String() {}
        End If

        Dim result As New List(Of String)()
        Dim comparer As StringComparer = StringComparer.OrdinalIgnoreCase
        Dim seen As New HashSet(Of String)(comparer)

        For Each item As String In paths
            Dim safeItem As String = NormalizePath(item)
            If String.IsNullOrWhiteSpace(safeItem) Then Continue For

            ' HashSet.Add returns False on a repeat, so the first spelling wins and the input
            ' order is kept.
            If seen.Add(safeItem) Then
                result.Add(safeItem)
            End If
        Next

        Return result.ToArray()
    End Function

    Private Shared Function NormalizePath(path As String) As String
        If String.IsNullOrWhiteSpace(path) Then Return String.Empty
        Return path.Trim()
    End Function
End Class
End Namespace
