Namespace Controls
Partial Friend NotInheritable Class ControlsLayer

End Class
End Namespace
