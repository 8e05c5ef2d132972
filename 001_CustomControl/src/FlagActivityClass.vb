Namespace CustomControl
End Namespace
