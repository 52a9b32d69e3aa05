' Carries one pointer event's client position, mouse button, wheel delta and screen point from the
' router to participants; every field is set once in a constructor and exposed read-only.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Host

    Friend NotInheritable Class DRAVOLIOSkiaPointerInputArgs

        Friend Sub New(xPx As Integer, yPx As Integer)
            ' Position-only events get no button, zero wheel delta and Point.Empty, so a
            ' participant reading ScreenPoint sees (0, 0).
            Me.New(xPx, yPx, MouseButtons.None, 0, Point.Empty)
        End Sub

        Friend Sub New(xPx As Integer, yPx As Integer, button As MouseButtons, wheelDelta As Integer, screenPoint As Point)
            _XPx = xPx
            _YPx = yPx
            _Button = button
            _WheelDelta = wheelDelta
            _ScreenPoint = screenPoint
        End Sub

        ''' <summary>
        ''' Assigned only in the constructor; no member writes them afterwards.
        ''' </summary>
        Private _XPx As Integer
        Private _YPx As Integer
        Private _Button As MouseButtons
        Private _WheelDelta As Integer
        Private _ScreenPoint As Point

        Friend ReadOnly Property XPx As Integer
            Get
                Return _XPx
            End Get
        End Property

        Friend ReadOnly Property YPx As Integer
            Get
                Return _YPx
            End Get
        End Property

        ''' <summary>
        ''' Returns the same value as XPx with no conversion; ClientYPx mirrors YPx the same way.
        ''' </summary>
        Friend ReadOnly Property ClientXPx As Integer
            Get
                Return XPx
            End Get
        End Property

        Friend ReadOnly Property ClientYPx As Integer
            Get
                Return YPx
            End Get
        End Property

        Friend ReadOnly Property Button As MouseButtons
            Get
                Return _Button
            End Get
        End Property

        ''' <summary>
        ''' Zero for events built with the two-argument constructor.
        ''' </summary>
        Friend ReadOnly Property WheelDelta As Integer
            Get
                Return _WheelDelta
            End Get
        End Property

        Friend ReadOnly Property ScreenPoint As Point
            Get
                Return _ScreenPoint
            End Get
        End Property

    End Class

End Namespace
