' Mutable shadow parameter value. SigmaPxDip and OffsetYPxDip store nothing of their own: they
' read and write SigmaDip and OffsetYDip, so a change through either name shows through both.
Namespace Rendering
    Friend Structure DRAVOLIOShadowSpec
        Friend SigmaDip As Single
        Friend Alpha As Byte
        Friend OffsetYDip As Single
        Friend PadMinPx As Integer
        Friend PadSigmaMul As Single

        Friend Property SigmaPxDip As Single
            Get
                Return SigmaDip
            End Get
            Set(value As Single)
                SigmaDip = value
            End Set
        End Property

        Friend Property OffsetYPxDip As Single
            Get
                Return OffsetYDip
            End Get
            Set(value As Single)
                OffsetYDip = value
            End Set
        End Property
    End Structure
End Namespace
