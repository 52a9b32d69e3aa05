Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic

Namespace Components
    ''' <summary>
    ''' One row of a DRAVOLIOListView: the first-column text plus the sub-item texts of the later
    ''' columns. Setters notify the owning view only when the stored value changes.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOListViewItem
        Private _text As String
        Private _subItems As IReadOnlyList(Of String) = New String() {}
        Private _enabled As Boolean = True
        Private _isGroupHeader As Boolean
        Private _isFolder As Boolean
        Private _ownerView As DRAVOLIOListView

        Public Sub New(text As String)
            _text = If(text, String.Empty)
        End Sub

        Public Shared Function Create(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text)
        End Function

        ''' <summary>
        ''' A group header is drawn as a section caption and can never be selected.
        ''' </summary>
        Public Shared Function CreateGroupHeader(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text) With {._isGroupHeader = True}
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                If _text = normalized Then Return

                _text = normalized
                _ownerView?.NotifyItemVisualChanged(Me)
            End Set
        End Property

        Public Property Tag As Object

        Public Property IsFolder As Boolean
            Get
                Return _isFolder
            End Get
            Set(value As Boolean)
                If _isFolder = value Then Return

                _isFolder = value
                _ownerView?.NotifyItemVisualChanged(Me)
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If _enabled = value Then Return

                _enabled = value
                _ownerView?.NotifyItemSelectableStateChanged(Me)
            End Set
        End Property

        Public Property IsGroupHeader As Boolean
            Get
                Return _isGroupHeader
            End Get
            Set(value As Boolean)
                If _isGroupHeader = value Then Return

                _isGroupHeader = value
                _ownerView?.NotifyItemSelectableStateChanged(Me)
            End Set
        End Property

        ''' <summary>
        ''' Enabled items that are not group headers.
        ''' </summary>
        Public ReadOnly Property IsSelectable As Boolean
            Get
                Return _enabled AndAlso Not _isGroupHeader
            End Get
        End Property

        ''' <summary>
        ''' Texts of the columns after the first; SubItems(0) belongs to column 1.
        ''' </summary>
        Public ReadOnly Property SubItems As IReadOnlyList(Of String)
            Get
                Return _subItems
            End Get
        End Property

        ''' <summary>
        ''' Replaces every sub-item; Nothing entries become empty strings.
        ''' </summary>
        Public Sub SetSubItems(values As IEnumerable(Of String))
            Dim copy As New List(Of String)()
            If values IsNot Nothing Then
                For Each value As String In values
                    copy.Add(If(value, String.Empty))
                Next
            End If

            _subItems = copy.AsReadOnly()
            _ownerView?.NotifyItemVisualChanged(Me)
        End Sub

        Public Function WithSubItems(ParamArray values() As String) As DRAVOLIOListViewItem
            SetSubItems(values)
            Return Me
        End Function

        ''' <summary>
        ''' Column 0 is Text, column n is SubItems(n - 1); any other index gives an empty string.
        ''' </summary>
        Public Function GetCellText(columnIndex As Integer) As String
            If columnIndex = 0 Then Return _text
            If columnIndex < 0 OrElse columnIndex > _subItems.Count Then Return String.Empty
            Return _subItems(columnIndex - 1)
        End Function

        ''' <summary>
        ''' Passing Nothing detaches the item, and later changes then notify nobody.
        ''' </summary>
        Friend Sub AttachOwner(owner As DRAVOLIOListView)
            _ownerView = owner
        End Sub

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class
End Namespace
