' Models one node of the explorer tree as a mutable object that holds its parent, an ordered child
' list, display and path text, and optional file metadata. Setting Kind or LocationKind also
' rewrites the dependent flags so that a folder can take children and a file cannot, so the order
' in which these setters run decides the final state. AddFolder, AddFile and AddChild keep the
' parent link and the child list in step, and they detach an item from its old parent before
' attaching it. Path readers try the normalized FullPath first, then ParsingPath, then fall back
' to an empty string.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic

Namespace Components

    ''' <summary>
    ''' Represents one logical entry inside the custom Privarex file explorer.
    ''' The item may represent a directory, a file, or a virtual shell location.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFileExplorerItem

        ''' <summary>
        ''' Children keeps insertion order. Within this class the list changes only in AddChild,
        ''' RemoveChild and ClearChildren, and each of them keeps the child's _parent in step.
        ''' </summary>
        Private ReadOnly _children As New List(Of DRAVOLIOFileExplorerItem)

        ''' <summary>
        ''' AddChild sets this back-reference, and removal clears it. Nothing marks a root, as
        ''' IsRoot reports.
        ''' </summary>
        Private _parent As DRAVOLIOFileExplorerItem = Nothing
        Private _displayName As String = String.Empty
        Private _fullPath As String = String.Empty
        Private _parsingPath As String = String.Empty
        ''' <summary>
        ''' These defaults describe a file. A parameterless instance starts as FileItem with an
        ''' Unknown location, children not allowed, and ChildrenLoaded False.
        ''' </summary>
        Private _kind As DRAVOLIOFileExplorerItemKind = DRAVOLIOFileExplorerItemKind.FileItem
        Private _locationKind As DRAVOLIOFileExplorerLocationKind = DRAVOLIOFileExplorerLocationKind.Unknown
        Private _tag As Object = Nothing
        Private _isVirtual As Boolean = False
        Private _canHaveChildren As Boolean = False
        ''' <summary>
        ''' False means a folder's children have not been fetched yet. File paths set it True
        ''' because a file has nothing to load.
        ''' </summary>
        Private _childrenLoaded As Boolean = False
        Public Property IconKind As Privarex.UI.Icons.DRAVOLIOIconObjectKind = Privarex.UI.Icons.DRAVOLIOIconObjectKind.Unknown
        ''' <summary>
        ''' Nothing means the size is unknown. The mapper fills it only for file entries.
        ''' </summary>
        Private _sizeBytes As Long? = Nothing
        Private _lastWriteTime As DateTime? = Nothing
        Private _extension As String = String.Empty

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The kind seeds the location and child flags. Folder gives LocationKind Folder with
        ''' children allowed but not yet loaded. Any other kind is treated as a file with nothing to
        ''' load. A Nothing name becomes an empty string.
        ''' </summary>
        Public Sub New(name As String, kind As DRAVOLIOFileExplorerItemKind)
            _displayName = If(name, String.Empty)
            _kind = kind

            If kind = DRAVOLIOFileExplorerItemKind.Folder Then
                _locationKind = DRAVOLIOFileExplorerLocationKind.Folder
                _canHaveChildren = True
                _childrenLoaded = False
            Else
                _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem
                _canHaveChildren = False
                _childrenLoaded = True
            End If
        End Sub

        ''' <summary>
        ''' Name and DisplayName read and write the same field, so setting either one changes both.
        ''' </summary>
        Public Property Name As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                _displayName = If(value, String.Empty)
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return _displayName
            End Get
            Set(value As String)
                _displayName = If(value, String.Empty)
            End Set
        End Property

        Public Property FullPath As String
            Get
                Return _fullPath
            End Get
            Set(value As String)
                ' The value is stored trimmed, with forward slashes turned into backslashes. For
                ' example, " C:/Data/a.txt " becomes "C:\Data\a.txt", and Nothing or blank input
                ' becomes an empty string.
                _fullPath = NormalizePath(value)
            End Set
        End Property

        Public Property ParsingPath As String
            Get
                Return _parsingPath
            End Get
            Set(value As String)
                ' The value is only trimmed. Unlike FullPath, slashes are kept exactly as given.
                _parsingPath = If(value, String.Empty).Trim()
            End Set
        End Property

        Public Property Kind As DRAVOLIOFileExplorerItemKind
            Get
                Return _kind
            End Get
            Set(value As DRAVOLIOFileExplorerItemKind)
                ' A folder keeps a more specific location such as DriveRoot, SpecialFolder or
                ' VirtualRoot; only Unknown or FileItem is upgraded to Folder. ChildrenLoaded is
                ' left untouched, so an unloaded folder stays unloaded. Any non-folder kind forces
                ' a FileItem location, no children, and loaded.
                _kind = value
                If _kind = DRAVOLIOFileExplorerItemKind.Folder Then
                    If _locationKind = DRAVOLIOFileExplorerLocationKind.Unknown _
                       OrElse _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem Then
                        _locationKind = DRAVOLIOFileExplorerLocationKind.Folder
                    End If

                    _canHaveChildren = True
                Else
                    _locationKind = DRAVOLIOFileExplorerLocationKind.FileItem
                    _canHaveChildren = False
                    _childrenLoaded = True
                End If
            End Set
        End Property

        Public Property LocationKind As DRAVOLIOFileExplorerLocationKind
            Get
                Return _locationKind
            End Get
            Set(value As DRAVOLIOFileExplorerLocationKind)
                ' Setting a location also fixes Kind, IsVirtual and CanHaveChildren. For example,
                ' DriveRoot yields a non-virtual folder that may have children. Folder locations
                ' leave ChildrenLoaded as it was. Unknown and any other value reach Case Else,
                ' which changes nothing beyond the stored location.
                _locationKind = value

                Select Case _locationKind
                    Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                        _isVirtual = True
                        _kind = DRAVOLIOFileExplorerItemKind.Folder
                        _canHaveChildren = True

                    Case DRAVOLIOFileExplorerLocationKind.DriveRoot,
                         DRAVOLIOFileExplorerLocationKind.SpecialFolder,
                         DRAVOLIOFileExplorerLocationKind.Folder
                        _isVirtual = False
                        _kind = DRAVOLIOFileExplorerItemKind.Folder
                        _canHaveChildren = True

                    Case DRAVOLIOFileExplorerLocationKind.FileItem
                        _isVirtual = False
                        _kind = DRAVOLIOFileExplorerItemKind.FileItem
                        _canHaveChildren = False
                        _childrenLoaded = True

                    Case Else
                        Return
                End Select
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                _tag = value
            End Set
        End Property

        ''' <summary>
        ''' LocationKind also sets this flag, and a later direct assignment here overrides that
        ''' value.
        ''' </summary>
        Public Property IsVirtual As Boolean
            Get
                Return _isVirtual
            End Get
            Set(value As Boolean)
                _isVirtual = value
            End Set
        End Property

        ''' <summary>
        ''' This flag can be written independently of Kind. AddChild checks IsFile rather than this
        ''' flag, so a folder with CanHaveChildren False still accepts children.
        ''' </summary>
        Public Property CanHaveChildren As Boolean
            Get
                Return _canHaveChildren
            End Get
            Set(value As Boolean)
                _canHaveChildren = value
            End Set
        End Property

        Public Property ChildrenLoaded As Boolean
            Get
                Return _childrenLoaded
            End Get
            Set(value As Boolean)
                _childrenLoaded = value
            End Set
        End Property

        Public Property SizeBytes As Long?
            Get
                Return _sizeBytes
            End Get
            Set(value As Long?)
                _sizeBytes = value
            End Set
        End Property

        Public Property LastWriteTime As DateTime?
            Get
                Return _lastWriteTime
            End Get
            Set(value As DateTime?)
                _lastWriteTime = value
            End Set
        End Property

        Public Property FileExtension As String
            Get
                Return _extension
            End Get
            Set(value As String)
                _extension = If(value, String.Empty).Trim()
            End Set
        End Property

        Public ReadOnly Property Parent As DRAVOLIOFileExplorerItem
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property Children As IReadOnlyList(Of DRAVOLIOFileExplorerItem)
            Get
                ' Returns the live list typed as read-only, so callers see additions and removals
                ' made afterwards.
                Return _children
            End Get
        End Property

        Public ReadOnly Property IsFolder As Boolean
            Get
                Return _kind = DRAVOLIOFileExplorerItemKind.Folder
            End Get
        End Property

        Public ReadOnly Property IsFile As Boolean
            Get
                Return _kind = DRAVOLIOFileExplorerItemKind.FileItem
            End Get
        End Property

        Public ReadOnly Property IsRoot As Boolean
            Get
                ' True for any detached item, including one that was just removed from its parent.
                Return _parent Is Nothing
            End Get
        End Property

        Public ReadOnly Property HasChildren As Boolean
            Get
                Return _children.Count > 0
            End Get
        End Property

        Public ReadOnly Property HasPhysicalPath As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(_fullPath)
            End Get
        End Property

        ''' <summary>
        ''' Returns FullPath when it is set, otherwise ParsingPath, otherwise an empty string. This
        ''' is the same result as BuildCanonicalPath.
        ''' </summary>
        Public ReadOnly Property EffectivePath As String
            Get
                If Not String.IsNullOrWhiteSpace(_fullPath) Then
                    Return _fullPath
                End If

                If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                    Return _parsingPath
                End If

                Return String.Empty
            End Get
        End Property

        Public Function AddFolder(name As String) As DRAVOLIOFileExplorerItem
            ' The initializer restates what the Folder constructor already set. If this node is a
            ' file, AddChild ignores the call, and the new item is returned without a parent.
            Dim item As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.Folder) With {
                .LocationKind = DRAVOLIOFileExplorerLocationKind.Folder,
                .CanHaveChildren = True,
                .ChildrenLoaded = False
            }

            AddChild(item)
            Return item
        End Function

        ''' <summary>
        ''' The new item is attached only when this node is not a file; otherwise it is returned
        ''' detached.
        ''' </summary>
        Public Function AddFile(name As String) As DRAVOLIOFileExplorerItem
            Dim item As New DRAVOLIOFileExplorerItem(name, DRAVOLIOFileExplorerItemKind.FileItem) With {
                .LocationKind = DRAVOLIOFileExplorerLocationKind.FileItem,
                .CanHaveChildren = False,
                .ChildrenLoaded = True
            }

            AddChild(item)
            Return item
        End Function

        ''' <summary>
        ''' Ignores Nothing, self-attachment and attaching to a file, all without error. An item
        ''' already under another parent is removed from it first, so it never sits in two child
        ''' lists. Re-adding a child to its current parent moves it to the end.
        ''' </summary>
        Public Sub AddChild(item As DRAVOLIOFileExplorerItem)
            If item Is Nothing Then
                Return
            End If

            If ReferenceEquals(item, Me) Then
                Return
            End If

            If Me.IsFile Then
                Return
            End If

            If item._parent IsNot Nothing Then
                item._parent.RemoveChild(item)
            End If

            item._parent = Me
            _children.Add(item)
        End Sub

        Public Function RemoveChild(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            ' List.Remove uses Equals, which this class does not override, so the match is by
            ' reference. _parent is cleared only when the item was actually in this list.
            Dim removed As Boolean = _children.Remove(item)
            If removed Then
                item._parent = Nothing
            End If

            Return removed
        End Function

        Public Sub ClearChildren()
            ' Each child is detached before the list is cleared, so none keeps a stale parent
            ' link.
            For Each child As DRAVOLIOFileExplorerItem In _children
                child._parent = Nothing
            Next

            _children.Clear()
        End Sub

        ''' <summary>
        ''' Uses the same fallback order as EffectivePath.
        ''' </summary>
        Public Function BuildCanonicalPath() As String
            If Not String.IsNullOrWhiteSpace(_fullPath) Then
                Return _fullPath
            End If

            If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                Return _parsingPath
            End If

            Return String.Empty
        End Function

        ''' <summary>
        ''' Provides the display text: the name first, then FullPath, then ParsingPath, and finally
        ''' the type name from Object.ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Not String.IsNullOrWhiteSpace(_displayName) Then
                Return _displayName
            End If

            If Not String.IsNullOrWhiteSpace(_fullPath) Then
                Return _fullPath
            End If

            If Not String.IsNullOrWhiteSpace(_parsingPath) Then
                Return _parsingPath
            End If

            Return MyBase.ToString()
        End Function

        Private Shared Function NormalizePath(value As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length <= 0 Then
                Return String.Empty
            End If

            Return text.Replace("/"c, "\"c)
        End Function

    End Class

End Namespace
