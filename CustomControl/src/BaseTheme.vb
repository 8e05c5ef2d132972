' Enumerations shared by the controls and the theme painters: check state, paint state, text
' alignment and image placement.
Namespace CustomControl
    Public Enum CheckBoxState
        None
        Unchecked
        Checked
        Indeterminate
    End Enum
End Namespace

Namespace CustomControl.Theme
    ''' <summary>
    ''' Themes pick the face colour from this value, and only MouseDown can add the yellow outline
    ''' of a pressed button.
    ''' </summary>
    Public Enum States
        Normal
        Focused
        MouseOver
        MouseDown
        Disabled
    End Enum

    Public Enum TextAlignment
        Centre
        Left
        Right
    End Enum

    Public Enum ImagePosition
        FullButton
        LeftOfText
        RightOfText
        CentreNoSizing
        TopOfText
    End Enum

End Namespace
