' Public result of a render verification run; Passed is zero, so an unset outcome reads Passed.
Imports System.ComponentModel

Namespace Verification
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIORenderVerificationOutcome
        Passed
        BaselineSeeded
        Failed
        Invalid
    End Enum
End Namespace
