Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace PropertyGrid

    ''' <summary>
    ''' What a set of grid entries offers for editing, counted once at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPropertyGridSnapshot

        ''' <summary>
        ''' Counts are taken once here; a Nothing sequence leaves all counts zero and flags False,
        ''' so the snapshot is not ready.
        ''' </summary>
        Friend Sub New(properties As IEnumerable(Of DRAVOLIOPropertyGridPropertyState))
            If properties IsNot Nothing Then
                For Each entry As DRAVOLIOPropertyGridPropertyState In properties
                    If entry Is Nothing Then Continue For

                    ' Read-only entries count toward nothing, even when they are Boolean or Text.
                    If Not entry.IsEditable Then Continue For

                    ' Every editable entry counts, whatever its kind; only Boolean and Text set a
                    ' flag, so a lone editable Number entry still makes the snapshot ready.
                    EditablePropertyCount += 1
                    If entry.Kind = DRAVOLIOPropertyGridValueKind.BooleanValue Then HasBooleanEditing = True
                    If entry.Kind = DRAVOLIOPropertyGridValueKind.Text Then HasTextEditing = True
                Next
            End If
        End Sub

        Friend ReadOnly Property EditablePropertyCount As Integer
        Friend ReadOnly Property HasBooleanEditing As Boolean
        Friend ReadOnly Property HasTextEditing As Boolean

        ''' <summary>
        ''' At least one entry can be edited.
        ''' </summary>
        Friend ReadOnly Property ReadyForObjectPropertyEditing As Boolean
            Get
                Return EditablePropertyCount > 0
            End Get
        End Property

    End Class

End Namespace
