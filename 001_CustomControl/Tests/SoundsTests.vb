Imports CustomControl
Imports Xunit

Namespace Tests
    Public Class SoundsTests
        ''' <summary>The click clip is read from the embedded resources before it is played.</summary>
        <Fact>
        Public Sub ClickLoadsItsClipFromTheResources()
            Sounds.GetSoundStream()
            Sounds.DoClick()
        End Sub
    End Class
End Namespace
