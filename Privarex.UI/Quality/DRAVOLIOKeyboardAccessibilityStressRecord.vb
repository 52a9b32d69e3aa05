Option Strict On
Option Explicit On

Namespace Quality

    ''' <summary>
    ''' Result record of the v2.17 keyboard and accessibility stress gate.
    ''' It captures the state, selection, keyboard, focus, failure, and accessibility
    ''' facts of one production control after repeated runtime operations.
    ''' </summary>
    ''' <remarks>Language: English.</remarks>
    Friend NotInheritable Class DRAVOLIOKeyboardAccessibilityStressRecord
        ''' <summary>Initializes the keyboard/accessibility stress record.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend Sub New(componentId As String,
                       displayName As String,
                       expectsKeyboardNavigation As Boolean,
                       hasKeyboardContract As Boolean,
                       hasFocusContract As Boolean,
                       hasAccessibleStateText As Boolean,
                       hasStateOrSelectionStressProof As Boolean,
                       stressItemCount As Integer,
                       stressOperationCount As Integer,
                       failureSummary As String)
            ' Nothing becomes an empty string and surrounding whitespace is trimmed. The string
            ' properties therefore never return Nothing, and an id made only of spaces ends up
            ' empty and fails IsStructurallyValid.
            _ComponentId = If(componentId, String.Empty).Trim()
            _DisplayName = If(displayName, String.Empty).Trim()
            _ExpectsKeyboardNavigation = expectsKeyboardNavigation
            _HasKeyboardContract = hasKeyboardContract
            _HasFocusContract = hasFocusContract
            _HasAccessibleStateText = hasAccessibleStateText
            _HasStateOrSelectionStressProof = hasStateOrSelectionStressProof
            ' Negative counts are clamped to 0. For example, -5 is stored as 0, so a negative
            ' operation count fails Passed in the same way as zero.
            _StressItemCount = Math.Max(0, stressItemCount)
            _StressOperationCount = Math.Max(0, stressOperationCount)
            _FailureSummary = If(failureSummary, String.Empty).Trim()
        End Sub

        Private ReadOnly _ComponentId As String
        Private ReadOnly _DisplayName As String
        Private ReadOnly _ExpectsKeyboardNavigation As Boolean
        Private ReadOnly _HasKeyboardContract As Boolean
        Private ReadOnly _HasFocusContract As Boolean
        Private ReadOnly _HasAccessibleStateText As Boolean
        Private ReadOnly _HasStateOrSelectionStressProof As Boolean
        Private ReadOnly _StressItemCount As Integer
        Private ReadOnly _StressOperationCount As Integer
        Private ReadOnly _FailureSummary As String

        ''' <summary>Gets the production control id.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property ComponentId As String
            Get
                Return _ComponentId
            End Get
        End Property

        ''' <summary>Gets the display name.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        ''' <summary>Gets whether the control is expected to expose keyboard navigation.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property ExpectsKeyboardNavigation As Boolean
            Get
                Return _ExpectsKeyboardNavigation
            End Get
        End Property

        ''' <summary>Gets whether the control owns a keyboard contract.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property HasKeyboardContract As Boolean
            Get
                Return _HasKeyboardContract
            End Get
        End Property

        ''' <summary>Gets whether the control owns a focus contract.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property HasFocusContract As Boolean
            Get
                Return _HasFocusContract
            End Get
        End Property

        ''' <summary>Gets whether accessible state text survived stress.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property HasAccessibleStateText As Boolean
            Get
                Return _HasAccessibleStateText
            End Get
        End Property

        ''' <summary>Gets whether state or selection remained valid during stress.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property HasStateOrSelectionStressProof As Boolean
            Get
                Return _HasStateOrSelectionStressProof
            End Get
        End Property

        ''' <summary>Gets the number of stress items or variants exercised.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property StressItemCount As Integer
            Get
                Return _StressItemCount
            End Get
        End Property

        ''' <summary>Gets the number of runtime state operations exercised.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property StressOperationCount As Integer
            Get
                Return _StressOperationCount
            End Get
        End Property

        ''' <summary>Gets the failure summary captured by the stress harness.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property FailureSummary As String
            Get
                Return _FailureSummary
            End Get
        End Property

        ''' <summary>Gets whether the record is structurally complete.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' Length is read directly because the constructor never stores Nothing in either
                ' field.
                Return ComponentId.Length > 0 AndAlso DisplayName.Length > 0
            End Get
        End Property

        ''' <summary>Gets whether the stress record passes the strict keyboard/accessibility policy.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property Passed As Boolean
            Get
                If Not IsStructurallyValid Then Return False
                ' The summary is trimmed in the constructor, so whitespace only counts as no
                ' failure. Any other text fails the record, even when every other fact passes.
                If FailureSummary.Length > 0 Then Return False
                If Not HasAccessibleStateText Then Return False
                If Not HasStateOrSelectionStressProof Then Return False
                ' Only the operation count must be positive. StressItemCount is not checked here,
                ' so a record with zero items and at least one operation can pass.
                If StressOperationCount <= 0 Then Return False
                ' Keyboard and focus contracts are required only when navigation is expected. A
                ' record with ExpectsKeyboardNavigation False and neither contract can still pass;
                ' with it True, lacking either contract fails.
                If ExpectsKeyboardNavigation AndAlso (Not HasKeyboardContract OrElse Not HasFocusContract) Then Return False
                Return True
            End Get
        End Property
    End Class

End Namespace
