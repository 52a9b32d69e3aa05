Namespace FloatRuntime

''' <summary>
''' A request joined with its registered descriptor: every requested value left unset is taken
''' from the descriptor's defaults. Shield may be replaced later by the float's session.
''' </summary>
Friend NotInheritable Class DRAVOLIOFloatResolvedRequest

    Friend ReadOnly Property Request As DRAVOLIOFloatRequest
    Friend ReadOnly Property Descriptor As DRAVOLIOFloatDescriptor
    Friend ReadOnly Property Slot As DRAVOLIOFloatSlot
    Friend ReadOnly Property Layer As DRAVOLIOFloatLayerLevel
    Friend ReadOnly Property Scope As DRAVOLIOFloatScope
    Friend ReadOnly Property Presentation As DRAVOLIOFloatPresentation
    Friend Property Shield As DRAVOLIOFloatShieldOptions

    Private Sub New(request As DRAVOLIOFloatRequest, descriptor As DRAVOLIOFloatDescriptor)
        Me.Request = request
        Me.Descriptor = descriptor
        Dim fallback As DRAVOLIOFloatDescriptor = If(descriptor, New DRAVOLIOFloatDescriptor())
        Slot = If(request.RequestedSlot, fallback.DefaultSlot)
        Layer = If(request.RequestedLayer, fallback.DefaultLayer)
        Scope = If(request.RequestedScope, fallback.DefaultScope)
        If request.RequestedPresentation IsNot Nothing Then
            Presentation = request.RequestedPresentation.Clone()
        ElseIf fallback.DefaultPresentation IsNot Nothing Then
            Presentation = fallback.DefaultPresentation.Clone()
        Else
            Presentation = New DRAVOLIOFloatPresentation()
        End If
        Shield = If(request.Shield, DRAVOLIOFloatShieldOptions.None).Clone()
    End Sub

    ''' <summary>
    ''' descriptor may be Nothing (an unregistered key); the policy engine then rejects the show.
    ''' </summary>
    Friend Shared Function Create(descriptor As DRAVOLIOFloatDescriptor, request As DRAVOLIOFloatRequest) As DRAVOLIOFloatResolvedRequest
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        Return New DRAVOLIOFloatResolvedRequest(request, descriptor)
    End Function

End Class

End Namespace
