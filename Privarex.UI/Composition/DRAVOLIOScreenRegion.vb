' Describes one screen region: a role plus exactly one of a control or a layout node, with
' optional size policies, margin and key. Regions are made only through the FromControl and
' FromNode factories, because the constructor is private. ToLayoutItem turns a region into a dock
' item whose side and default sizes come from its role. Role values outside the declared enum are
' treated as Content both when stored and when resolved.
Option Explicit On
Option Strict On
Option Infer off

Imports System.ComponentModel
Imports Privarex.UI.Controls

Namespace Composition
    ''' <summary>
    ''' Instances are immutable: every property is read-only and is set once by the private
    ''' constructor.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOScreenRegion
        Friend ReadOnly Property Role As DRAVOLIOScreenRegionRole
        Friend ReadOnly Property Control As DRAVOLIOControlBase
        ''' <summary>
        ''' Holds Nothing when the region holds a control, and Control is Nothing when a node is
        ''' held; the constructor guarantees that exactly one of the two is set.
        ''' </summary>
        Friend ReadOnly Property Node As IMASLayoutNode
        ''' <summary>
        ''' Nothing means no explicit policy; ToLayoutItem substitutes the role default when
        ''' resolving, and nothing is written back here.
        ''' </summary>
        Friend ReadOnly Property WidthPolicy As DRAVOLIOSizePolicy
        Friend ReadOnly Property HeightPolicy As DRAVOLIOSizePolicy
        Friend ReadOnly Property Margin As DRAVOLIOLayoutThickness
        Friend ReadOnly Property Key As String

        ''' <summary>
        ''' Enforces the one-of rule and normalizes the role, so Role never holds an undeclared enum
        ''' value. Margin is stored as given, including Nothing; only the key is defaulted, to an
        ''' empty string.
        ''' </summary>
        Private Sub New(role As DRAVOLIOScreenRegionRole,
                        control As DRAVOLIOControlBase,
                        node As IMASLayoutNode,
                        widthPolicy As DRAVOLIOSizePolicy,
                        heightPolicy As DRAVOLIOSizePolicy,
                        margin As DRAVOLIOLayoutThickness,
                        key As String)
            If control Is Nothing AndAlso node Is Nothing Then
                Throw New ArgumentException("A screen region must contain either a control or a layout node.")
            End If

            If control IsNot Nothing AndAlso node IsNot Nothing Then
                Throw New ArgumentException("A screen region cannot contain both a control and a layout node.")
            End If

            Me._Role = NormalizeRole(role)
            Me._Control = control
            Me._Node = node
            Me._WidthPolicy = widthPolicy
            Me._HeightPolicy = heightPolicy
            Me._Margin = margin
            Me._Key = If(key, String.Empty)
        End Sub

        Friend Shared Function FromControl(role As DRAVOLIOScreenRegionRole,
                                           control As DRAVOLIOControlBase,
                                           Optional width As DRAVOLIOSizePolicy = Nothing,
                                           Optional height As DRAVOLIOSizePolicy = Nothing,
                                           Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                           Optional key As String = "") As DRAVOLIOScreenRegion
            ' Checked before the constructor so a missing control reports ArgumentNullException
            ' naming the parameter, instead of the constructor's more general ArgumentException.
            If control Is Nothing Then
                Throw New ArgumentNullException(NameOf(control))
            End If

            Return New DRAVOLIOScreenRegion(role, control, Nothing, width, height, margin, key)
        End Function

        Friend Shared Function FromNode(role As DRAVOLIOScreenRegionRole,
                                        node As IMASLayoutNode,
                                        Optional width As DRAVOLIOSizePolicy = Nothing,
                                        Optional height As DRAVOLIOSizePolicy = Nothing,
                                        Optional margin As DRAVOLIOLayoutThickness = Nothing,
                                        Optional key As String = "") As DRAVOLIOScreenRegion
            If node Is Nothing Then
                Throw New ArgumentNullException(NameOf(node))
            End If

            Return New DRAVOLIOScreenRegion(role, Nothing, node, width, height, margin, key)
        End Function

        ''' <summary>
        ''' Resolves the dock side and size policies from the role, then builds a Borrowed control
        ''' item or a node item. Example: a Navigation region without policies becomes a Left item
        ''' with Auto width and Auto height, and a Content region without policies becomes a Center
        ''' item with Fill(1) in both directions.
        ''' </summary>
        Friend Function ToLayoutItem() As DRAVOLIOLayoutItem
            Dim dock As DRAVOLIOLayoutDock = ResolveDock(Role)
            Dim width As DRAVOLIOSizePolicy = ResolveWidthPolicy(Role, WidthPolicy)
            Dim height As DRAVOLIOSizePolicy = ResolveHeightPolicy(Role, HeightPolicy)

            If Control IsNot Nothing Then
                Return DRAVOLIOComposition.DockItem(
                    Control,
                    dock,
                    width,
                    height,
                    Margin,
                    Key,
                    DRAVOLIOLayoutControlOwnership.Borrowed)
            End If

            Return DRAVOLIOComposition.DockNodeItem(
                Node,
                dock,
                width,
                height,
                Margin,
                Key)
        End Function

        Private Shared Function ResolveDock(role As DRAVOLIOScreenRegionRole) As DRAVOLIOLayoutDock
            ' Header and Command both dock Top; their relative placement then depends on the order
            ' in which their items reach the dock.
            Select Case NormalizeRole(role)
                Case DRAVOLIOScreenRegionRole.Header,
                        DRAVOLIOScreenRegionRole.Command
                    Return DRAVOLIOLayoutDock.Top
                Case DRAVOLIOScreenRegionRole.Footer
                    Return DRAVOLIOLayoutDock.Bottom
                Case DRAVOLIOScreenRegionRole.Navigation
                    Return DRAVOLIOLayoutDock.Left
                Case DRAVOLIOScreenRegionRole.Inspector
                    Return DRAVOLIOLayoutDock.Right
                Case Else
                    Return DRAVOLIOLayoutDock.Center
            End Select
        End Function

        Private Shared Function ResolveWidthPolicy(role As DRAVOLIOScreenRegionRole,
                                                   policy As DRAVOLIOSizePolicy) As DRAVOLIOSizePolicy
            ' An explicit policy wins for every role, Content included.
            If policy IsNot Nothing Then
                Return policy
            End If

            Select Case NormalizeRole(role)
                Case DRAVOLIOScreenRegionRole.Content
                    Return DRAVOLIOSizePolicy.Fill(1.0F)
                Case Else
                    Return DRAVOLIOSizePolicy.Auto()
            End Select
        End Function

        Private Shared Function ResolveHeightPolicy(role As DRAVOLIOScreenRegionRole,
                                                    policy As DRAVOLIOSizePolicy) As DRAVOLIOSizePolicy
            If policy IsNot Nothing Then
                Return policy
            End If

            Select Case NormalizeRole(role)
                Case DRAVOLIOScreenRegionRole.Content
                    Return DRAVOLIOSizePolicy.Fill(1.0F)
                Case Else
                    Return DRAVOLIOSizePolicy.Auto()
            End Select
        End Function

        Private Shared Function NormalizeRole(role As DRAVOLIOScreenRegionRole) As DRAVOLIOScreenRegionRole
            ' Enum.IsDefined rejects any value not declared in DRAVOLIOScreenRegionRole, and such
            ' values fall back to Content, which docks Center and fills.
            If System.Enum.IsDefined(GetType(DRAVOLIOScreenRegionRole), role) Then
                Return role
            End If

            Return DRAVOLIOScreenRegionRole.Content
        End Function
    End Class
End Namespace
