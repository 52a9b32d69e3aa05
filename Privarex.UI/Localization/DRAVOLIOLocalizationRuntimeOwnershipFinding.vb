' Defines a three-level severity and an immutable finding that carries a severity, code, subject
' and message for localization ownership checks. Findings are created only through the Info,
' Warning and Error factories. Each factory routes to one private constructor, which trims the
' text fields and turns Nothing into empty strings. ToString joins all four parts into one line
' for logs or reports.
Imports Privarex.UI.Localization

#Region "DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity"

Namespace Localization

    ''' <summary>
    ''' Classifies localization ownership findings.
    ''' </summary>
    Friend Enum DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity

        ''' <summary>
        ''' Informational finding that does not block launch.
        ''' </summary>
        Info = 0

        ''' <summary>
        ''' Review finding that should remain visible before launch.
        ''' </summary>
        Warning = 1

        ''' <summary>
        ''' Blocking finding that prevents launch readiness.
        ''' </summary>
        [Error] = 2

    End Enum

End Namespace

#End Region

#Region "DRAVOLIOLocalizationRuntimeOwnershipFinding"

Namespace Localization

    ''' <summary>
    ''' Represents a localization ownership finding.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLocalizationRuntimeOwnershipFinding

        #Region "Constructors"

        ''' <summary>
        ''' Private, so every finding comes from a factory and therefore always has one of the three
        ''' defined severities and normalized text.
        ''' </summary>
        Private Sub New(ByVal severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity, ByVal code As String, ByVal subject As String, ByVal message As String)
            _Severity = severity
            _Code = NormalizeText(code)
            _Subject = NormalizeText(subject)
            _Message = NormalizeText(message)
        End Sub

        #End Region

        #Region "Properties"

        Friend ReadOnly Property Severity() As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity
            Get
                Return _Severity
            End Get
        End Property

        Friend ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Friend ReadOnly Property Subject() As String
            Get
                Return _Subject
            End Get
        End Property

        Friend ReadOnly Property Message() As String
            Get
                Return _Message
            End Get
        End Property

        Private ReadOnly _Code As String

        Private ReadOnly _Message As String

        Private ReadOnly _Severity As DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity

        Private ReadOnly _Subject As String

        #End Region

        #Region "Methods"

        ''' <summary>
        ''' Info, Warning and Error differ only in the severity they pass. The argument order for
        ''' all three is code, subject, message.
        ''' </summary>
        Friend Shared Function Info(ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding

            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Info, code, subject, message)
        End Function

        Friend Shared Function Warning(ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding

            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Warning, code, subject, message)
        End Function

        Friend Shared Function [Error](ByVal code As String, ByVal subject As String, ByVal message As String) As DRAVOLIOLocalizationRuntimeOwnershipFinding

            Return New DRAVOLIOLocalizationRuntimeOwnershipFinding(DRAVOLIOLocalizationRuntimeOwnershipFindingSeverity.Error, code, subject, message)
        End Function

        ''' <summary>
        ''' Applied to all three text fields, so Code, Subject and Message are never Nothing.
        ''' </summary>
        Private Shared Function NormalizeText(ByVal value As String) As String

            Return (If(value, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Joins the parts with " | " in severity, code, subject, message order, for example Error
        ''' | LOC-1 | MainForm | Missing owner. Empty fields still keep their separators, so the
        ''' output always has four parts.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return Severity.ToString() & " | " & Code & " | " & Subject & " | " & Message
        End Function

        #End Region

    End Class

End Namespace

#End Region
