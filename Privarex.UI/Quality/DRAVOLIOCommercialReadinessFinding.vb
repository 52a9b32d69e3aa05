' Holds one readiness finding: a component id and an evidence key paired with a severity and a
' message. All text is trimmed and never Nothing, and the report reads IsError and IsWarning to
' build its tallies.
Option Strict On
Option Explicit On

Imports System

Namespace Quality

   ''' <summary>
   ''' Hallazgo puntual sobre el estado comercial de un componente o evidencia.
   ''' </summary>
   Friend NotInheritable Class DRAVOLIOCommercialReadinessFinding
      ''' <summary>
      ''' All three text arguments pass through Normalize, so a finding never exposes Nothing; for
      ''' example, a message of "  missing proof " is stored as "missing proof".
      ''' </summary>
      Friend Sub New(subsystem As String, checkName As String, severity As DRAVOLIOCommercialReadinessFindingSeverity, message As String)
         Me.ComponentId = Normalize(subsystem)
         Me.EvidenceKey = Normalize(checkName)
         Me.Severity = severity
         Me.Message = Normalize(message)
      End Sub

      Friend ReadOnly Property ComponentId As String
      Friend ReadOnly Property EvidenceKey As String
      Friend ReadOnly Property Severity As DRAVOLIOCommercialReadinessFindingSeverity
      Friend ReadOnly Property Message As String
      ''' <summary>
      ''' IsError and IsWarning each compare against a single severity, so at most one of them is
      ''' True. A severity other than Error or Warning leaves both False, and neither report tally
      ''' counts it.
      ''' </summary>
      Friend ReadOnly Property IsError As Boolean
         Get
            Return Me.Severity = DRAVOLIOCommercialReadinessFindingSeverity.Error
         End Get
      End Property

      Friend ReadOnly Property IsWarning As Boolean
         Get
            Return Me.Severity = DRAVOLIOCommercialReadinessFindingSeverity.Warning
         End Get
      End Property

      Private Shared Function Normalize(value As String) As String
         If value Is Nothing Then
            Return String.Empty
         End If

         Return value.Trim()
      End Function
   End Class
End Namespace
