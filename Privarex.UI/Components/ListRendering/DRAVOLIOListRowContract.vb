' Resolves this type's component contract once through the architecture runtime and holds it in a
' shared field; the private constructor prevents instances.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture

Namespace Components.ListRendering

Friend NotInheritable Class DRAVOLIOListRowContract
	Implements IMASArchitecturalComponent

	Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOListRowContract))

	Private Sub New()
	End Sub
End Class

End Namespace
