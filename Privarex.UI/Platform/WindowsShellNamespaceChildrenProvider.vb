Option Strict On
Option Explicit On
Imports System.Threading
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem

Namespace Platform

    ''' <summary>
    ''' Loads folder children from the Windows Shell namespace.
    ''' This provider exists to answer one narrow question:
    ''' what visible items does Explorer consider children of a Shell path.
    ''' </summary>
    ''' <remarks>
    ''' This class does not render thumbnails or manage navigation state.
    ''' It only enumerates shell-visible child items for a resolved shell path.
    ''' </remarks>
    Friend NotInheritable Class WindowsShellNamespaceChildrenProvider
        Inherits Object

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Collects visible children of a Shell namespace path using the Shell COM surface.
        ''' Always runs on a dedicated STA thread because Shell COM requires a consistent apartment.
        ''' </summary>
        Friend Function GetChildren(ByVal shellPath As String) As List(Of FileSystemEntry)

            ' A null or blank path returns an empty list without starting a thread.
            If String.IsNullOrWhiteSpace(shellPath) Then Return New List(Of FileSystemEntry)()

            ' Blocks the calling thread until the worker finishes, and the result is never
            ' Nothing.
            Return RunOnSta(Function()
                                Return GetChildrenCore(shellPath)
                            End Function)

        End Function

        ''' <summary>
        ''' Enumerates child items using late-bound COM through Shell.Application.
        '''
        ''' This avoids taking a compile-time dependency on a Shell COM interop assembly
        ''' while still giving the icon pipeline a real shell-aware child enumerator.
        ''' </summary>
        ''' <param name="shellPath">
        ''' Shell path to enumerate. Typically a concrete filesystem path.
        ''' </param>
        Private Shared Function GetChildrenCore(ByVal shellPath As String) As List(Of FileSystemEntry)

            Dim lResults As New List(Of FileSystemEntry)()

            Try
                ' Returns Nothing when the ProgID is not registered. That gives an empty list, not
                ' an exception.
                Dim lShellType As Type = Type.GetTypeFromProgID("Shell.Application")

                If lShellType Is Nothing Then Return lResults

                Dim lShellInstance As Object = Activator.CreateInstance(lShellType)

                If lShellInstance Is Nothing Then Return lResults

                ' Namespace returns Nothing for a path the Shell cannot resolve.
                Dim lFolder As Object = lShellType.InvokeMember(
                "Namespace",
                Reflection.BindingFlags.InvokeMethod,
                Nothing,
                lShellInstance,
                New Object() {shellPath})

                If lFolder Is Nothing Then Return lResults

                Dim lItems As Object = lFolder.GetType().InvokeMember(
                "Items",
                Reflection.BindingFlags.InvokeMethod,
                Nothing,
                lFolder,
                Nothing)

                If lItems Is Nothing Then Return lResults

                Dim lItemsType As Type = lItems.GetType()

                Dim lCountValue As Object = lItemsType.InvokeMember(
                "Count",
                Reflection.BindingFlags.GetProperty,
                Nothing,
                lItems,
                Nothing)

                ' A missing Count counts as zero, so the loop below runs no times.
                Dim lCount As Integer = 0

                If lCountValue IsNot Nothing Then
                    lCount = Convert.ToInt32(lCountValue)
                End If

                For lIndex As Integer = 0 To lCount - 1

                    Dim lItem As Object = lItemsType.InvokeMember(
                    "Item",
                    Reflection.BindingFlags.InvokeMethod,
                    Nothing,
                    lItems,
                    New Object() {lIndex})

                    If lItem Is Nothing Then Continue For

                    Dim lItemType As Type = lItem.GetType()

                    Dim lName As String = GetComStringProperty(lItemType, lItem, "Name")
                    Dim lPath As String = GetComStringProperty(lItemType, lItem, "Path")
                    ' Each read returns an empty string or False on failure instead of throwing,
                    ' so one bad item does not end the enumeration.
                    Dim lIsFolder As Boolean = GetComBooleanProperty(lItemType, lItem, "IsFolder")

                    ' Items without a name are dropped. An item with a name but an empty path is
                    ' still kept.
                    If String.IsNullOrWhiteSpace(lName) Then Continue For

                    ' Non-folders become Unknown rather than a file type, so callers cannot tell
                    ' files from other Shell items here.
                    lResults.Add(New FileSystemEntry() With {
                    .Name = lName,
                    .FullPath = lPath,
                    .EntryType = If(lIsFolder, FileSystemEntryType.Folder, FileSystemEntryType.FileItem)})

                Next

            Catch ex As Exception
                ' A failure partway through returns the entries gathered before it, not an empty
                ' list.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "GetChildrenCore")
            End Try

            Return lResults

        End Function

        ''' <summary>
        ''' Reads a string-valued COM property through late binding.
        ''' </summary>
        Private Shared Function GetComStringProperty(ByVal instanceType As Type,
                                           ByVal instance As Object,
                                           ByVal propertyName As String) As String

            If instanceType Is Nothing OrElse instance Is Nothing Then Return String.Empty
            If String.IsNullOrWhiteSpace(propertyName) Then Return String.Empty

            Try
                Dim lValue As Object = instanceType.InvokeMember(
                propertyName,
                Reflection.BindingFlags.GetProperty,
                Nothing,
                instance,
                Nothing)

                If lValue Is Nothing Then Return String.Empty

                Return Convert.ToString(lValue)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "GetComStringProperty")
                Return String.Empty
            End Try

        End Function

        ''' <summary>
        ''' Reads a boolean-valued COM property through late binding.
        ''' </summary>
        Private Shared Function GetComBooleanProperty(ByVal instanceType As Type,
                                            ByVal instance As Object,
                                            ByVal propertyName As String) As Boolean

            If instanceType Is Nothing OrElse instance Is Nothing Then Return False
            If String.IsNullOrWhiteSpace(propertyName) Then Return False

            Try
                Dim lValue As Object = instanceType.InvokeMember(
                propertyName,
                Reflection.BindingFlags.GetProperty,
                Nothing,
                instance,
                Nothing)

                If lValue Is Nothing Then Return False

                ' A value that cannot convert throws here and is reported as False.
                Return Convert.ToBoolean(lValue)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "GetComBooleanProperty")
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Runs shell COM work on a dedicated STA thread.
        ''' </summary>
        Private Shared Function RunOnSta(ByVal work As Func(Of List(Of FileSystemEntry))) As List(Of FileSystemEntry)

            If work Is Nothing Then Return New List(Of FileSystemEntry)()

            Dim lResult As List(Of FileSystemEntry) = Nothing

            ' lResult is written on the worker and read only after Join, which orders the two
            ' accesses.
            Dim lThread As New Thread(Sub()
                                          Try
                                              lResult = work()
                                          Catch ex As Exception
                                              DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "RunOnSta")
                                              lResult = New List(Of FileSystemEntry)()
                                          End Try
                                      End Sub)

            ' A background thread does not keep the process alive at exit. Join below has no
            ' timeout, so the caller still waits for the Shell call to return.
            lThread.IsBackground = True
            ' This must be set before Start, because the apartment cannot change once the thread
            ' runs.
            lThread.SetApartmentState(ApartmentState.STA)
            lThread.Start()
            lThread.Join()

            ' Covers work that returns Nothing.
            Return If(lResult, New List(Of FileSystemEntry)())

        End Function

    End Class

End Namespace
