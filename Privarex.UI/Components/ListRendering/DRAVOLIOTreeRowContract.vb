' Resolves this type's component contract once through the architecture runtime into a shared
' field; the private constructor keeps outside code from creating instances.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture


Namespace Components.ListRendering

Friend NotInheritable Class DRAVOLIOTreeRowContract
	Implements IMASArchitecturalComponent

	Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTreeRowContract))

	Private Sub New()
	End Sub
End Class

End Namespace
