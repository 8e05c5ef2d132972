' Lets a type expose a read-only background image to its callers.
Namespace CustomControl
    Public Interface IControlBackground
        ReadOnly Property BackgroundImage As Image
    End Interface
End Namespace
