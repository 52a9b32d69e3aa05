' Immutable record of one audit result, made of a severity, a code, an element name and a message.
' It can be created only through the Info, Warning and Error factories. Each text value is
' trimmed, and Nothing becomes an empty string, when the record is built, so the text properties
' never return Nothing and ToString always gives four pipe-separated fields.
Option Explicit On
Option Strict On
Option Infer Off

Namespace Layout

    ''' <summary>
    ''' One traceable finding from the Size/Layout-era Shape Form element closure audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureFinding
        ''' <summary>
        ''' These fields are written only by the constructor. No member changes them afterward, so a
        ''' finding keeps its values for life.
        ''' </summary>
        Private _Severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity
        Private _Code As String
        Private _ElementName As String
        Private _Message As String

        ''' <summary>
        ''' The constructor is private so that severity is always set by one of the named factories.
        ''' </summary>
        Private Sub New(severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity, code As String, elementName As String, message As String)
            _Severity = severity
            _Code = NormalizeText(code)
            _ElementName = NormalizeText(elementName)
            _Message = NormalizeText(message)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutElementClosureFindingSeverity
            Get
                Return _Severity
            End Get
        End Property

        Friend ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Friend ReadOnly Property ElementName As String
            Get
                Return _ElementName
            End Get
        End Property

        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property

        Friend Shared Function Info(code As String, elementName As String, message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Info, code, elementName, message)
        End Function

        Friend Shared Function Warning(code As String, elementName As String, message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Warning, code, elementName, message)
        End Function

        Friend Shared Function [Error](code As String, elementName As String, message As String) As DRAVOLIOSizeLayoutElementClosureFinding
            Return New DRAVOLIOSizeLayoutElementClosureFinding(DRAVOLIOSizeLayoutElementClosureFindingSeverity.Error, code, elementName, message)
        End Function

        ''' <summary>
        ''' Severity.ToString gives the enum member name. For example, Warning("X1", " Btn ",
        ''' Nothing) gives "Warning | X1 | Btn | ".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() + " | " + Code + " | " + ElementName + " | " + Message
        End Function

        ''' <summary>
        ''' Turns Nothing into an empty string and strips surrounding whitespace.
        ''' </summary>
        Private Shared Function NormalizeText(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function
    End Class

End Namespace
