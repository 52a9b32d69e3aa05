' Accumulates layout diagnostics in insertion order. It offers shortcuts that build errors and
' warnings, an error check, and an array snapshot of what has been collected.
Imports System.ComponentModel

Namespace Composition
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOLayoutDiagnosticBag

    Private ReadOnly _items As New List(Of DRAVOLIOLayoutDiagnostic)

    Friend ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Friend ReadOnly Property HasErrors As Boolean
        Get
            ' A single Error makes this True; warnings alone leave it False, and an empty bag
            ' gives False.
            Return _items.Any(Function(d)
                                  Return d IsNot Nothing AndAlso
                                      d.Severity = DRAVOLIOLayoutDiagnosticSeverity.Error
                              End Function)
        End Get
    End Property

    Friend Sub Add(diagnostic As DRAVOLIOLayoutDiagnostic)

        ' Nothing is ignored, so Count reflects only real diagnostics.
        If diagnostic Is Nothing Then
            Return
        End If

        _items.Add(diagnostic)

    End Sub

    Friend Sub AddError(code As String,
                        message As String,
                        Optional detail As String = "")

        Add(DRAVOLIOLayoutDiagnostic.Error(code, message, detail))

    End Sub

    Friend Sub AddWarning(code As String,
                          message As String,
                          Optional detail As String = "")

        Add(DRAVOLIOLayoutDiagnostic.Warning(code, message, detail))

    End Sub

    Friend Function ToArray() As DRAVOLIOLayoutDiagnostic()
        ' Returns a new array, so later Add calls do not change arrays handed out earlier.
        Return _items.ToArray()
    End Function

End Class
End Namespace
