' Resolves this type's component contract once through the architecture runtime and keeps it
' shared; the private constructor prevents any instance.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture

Namespace Components

Friend NotInheritable Class DRAVOLIOTileItemContract
	Implements IMASArchitecturalComponent

	Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTileItemContract))

	Private Sub New()
	End Sub
End Class

End Namespace
