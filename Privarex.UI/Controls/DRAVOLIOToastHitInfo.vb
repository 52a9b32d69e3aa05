Namespace Controls

    ''' <summary>
    ''' Which toast and which part of it a point falls on.
    ''' </summary>
    Friend Structure DRAVOLIOToastHitInfo

        ''' <summary>
        ''' The no-hit value that HitAt starts from and that a finished or cancelled press resets
        ''' to.
        ''' </summary>
        Friend Shared ReadOnly Property Empty As New DRAVOLIOToastHitInfo(0, DRAVOLIOToastHitPart.None)

        Friend ReadOnly Property ToastId As Integer
        Friend ReadOnly Property Part As DRAVOLIOToastHitPart

        Friend Sub New(toastId As Integer, part As DRAVOLIOToastHitPart)
            Me.ToastId = toastId
            Me.Part = part
        End Sub

        ''' <summary>
        ''' Tests only Part, so any hit whose part is None counts as empty whatever its ToastId; the
        ''' 0 id in Empty carries no meaning of its own.
        ''' </summary>
        Friend ReadOnly Property IsEmpty As Boolean
            Get
                Return Part = DRAVOLIOToastHitPart.None
            End Get
        End Property

    End Structure

End Namespace
