Namespace CustomControl.Theme
End Namespace
