' Loads the visible children of a folder-like entry through an IFileSystemProvider, passing the
' cancellation token when the provider supports it. Provider errors become an empty list, while
' cancellation propagates as OperationCanceledException. Hidden children are dropped unless
' showHidden is set.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Threading
Imports Privarex.UI.Diagnostics

Namespace FileSystem
Friend NotInheritable Class FileSystemEntryChildrenLoader
    Private ReadOnly _provider As IFileSystemProvider

    Friend Sub New()
        Me.New(New LocalFileSystemProvider())
    End Sub

    Friend Sub New(provider As IFileSystemProvider)
        _provider = If(provider, New LocalFileSystemProvider())
    End Sub

    Friend Function GetChildren(entry As FileSystemEntry,
                                Optional showHidden As Boolean = False) As List(Of FileSystemEntry)
        ' Convenience overload that cannot be cancelled.
        Return GetChildren(entry, showHidden, CancellationToken.None)
    End Function

    Friend Function GetChildren(entry As FileSystemEntry,
                                showHidden As Boolean,
                                cancellationToken As CancellationToken) As List(Of FileSystemEntry)

        Dim result As New List(Of FileSystemEntry)()

        ' Null entries, non-folder entries and entries without a path yield an empty list without
        ' touching the provider; the virtual nodes from FileSystemComputerRootBuilder fall into
        ' the last group.
        If entry Is Nothing Then
            Return result
        End If

        If Not entry.IsFolderLike Then
            Return result
        End If

        If String.IsNullOrWhiteSpace(entry.FullPath) Then
            Return result
        End If

        Dim children As List(Of FileSystemEntry)

        Try
            cancellationToken.ThrowIfCancellationRequested()

            ' Only providers that implement IFileSystemCancellableProvider receive the token;
            ' other providers run to completion, and cancellation is checked afterwards.
            Dim provider As IFileSystemCancellableProvider = TryCast(
                _provider,
                IFileSystemCancellableProvider
            )

            If provider IsNot Nothing Then
                children = provider.GetChildren(entry.FullPath, cancellationToken)
            Else
                children = _provider.GetChildren(entry.FullPath)
            End If

            cancellationToken.ThrowIfCancellationRequested()

        Catch ex As OperationCanceledException
            ' This handler comes first so that the general handler below cannot turn cancellation
            ' into an empty result.
            Throw
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                Nothing,
                NameOf(GetChildren)
            )
            Return result
        End Try

        ' A null list from the provider is treated as having no children.
        If children Is Nothing Then
            Return result
        End If

        For Each child As FileSystemEntry In children
            ' Cancellation is checked for each child so that long listings stop promptly.
            cancellationToken.ThrowIfCancellationRequested()

            If child Is Nothing Then Continue For

            If showHidden OrElse Not child.IsHidden Then
                result.Add(child)
            End If
        Next

        Return result
    End Function
End Class
End Namespace
