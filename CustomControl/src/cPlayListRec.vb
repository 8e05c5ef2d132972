' Declares an empty class with no fields or methods.
Namespace CustomControl
Public Class cPlayListRec

End Class
End Namespace
