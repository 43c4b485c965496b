' Tests of the DTtts control, run through the SpeechLib stand-in (stubs/SpeechLib) and its Voices.txt.
Public Class DTttsTests
    <Fact>
    Public Sub SpeakRaisesWordEventsAtTheirPositions()
        Dim tts As New DTtts With {.Event_WordBoundary = True}
        Dim words As New List(Of String)
        AddHandler tts.Word, Sub(sender, e) words.Add(e.CharacterPosition & "+" & e.Length)
        tts.Speak("one two  three")
        Assert.Equal({"0+3", "4+3", "9+5"}, words)
    End Sub
End Class
