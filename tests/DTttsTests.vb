' Tests of the DTtts control, run through the SpeechLib stand-in (stubs/SpeechLib) and the voices
' of its Voices.txt.
Public Class DTttsTests
    ''' <summary>
    ''' Records the control's events as text, in the order raised.
    ''' </summary>
    Private Shared Function Record(ByVal tts As DTtts) As List(Of String)
        ' Each handler appends one line of text per event, so a test can compare a whole run, in
        ' the order raised, with one array; events whose flag is off add nothing.
        Dim log As New List(Of String)
        AddHandler tts.StartStream, Sub(s, e) log.Add("StartStream " & e.StreamNumber)
        AddHandler tts.EndStream, Sub(s, e) log.Add("EndStream " & e.StreamNumber)
        AddHandler tts.VoiceChange, Sub(s, e) log.Add("VoiceChange " & e.VoiceObjectName)
        AddHandler tts.Bookmark, Sub(s, e) log.Add("Bookmark " & e.Bookmark & " " & e.BookmarkId)
        AddHandler tts.Sentence, Sub(s, e) log.Add("Sentence " & e.CharacterPosition & "+" & e.Length)
        AddHandler tts.Word, Sub(s, e) log.Add("Word " & e.CharacterPosition & "+" & e.Length)
        AddHandler tts.Phoneme, Sub(s, e) log.Add("Phoneme " & e.CurrentPhoneId & ">" & e.NextPhoneId)
        AddHandler tts.Viseme, Sub(s, e) log.Add("Viseme " & e.CurrentVisemeId & ">" & e.NextVisemeId)
        AddHandler tts.AudioLevel, Sub(s, e) log.Add("AudioLevel " & e.AudioLevel)
        Return log
    End Function

    ''' <summary>
    ''' The combo's items as strings, so they can be compared with an array of voice names.
    ''' </summary>
    Private Shared Function Items(ByVal combo As ComboBox) As String()
        Return combo.Items.Cast(Of String)().ToArray()
    End Function

    <Fact>
    Public Sub StartListsTheVendorsVoicesAndSelectsTakashi()
        Dim tts As New DTtts With {.Event_VoiceChange = True}
        Dim combo As New ComboBox
        tts.GetNameToComboBoxA(combo)
        Assert.Equal({"けんじ", "たかし", "さくら"}, Items(combo))
        Assert.Equal(1, combo.SelectedIndex)
        Dim log = Record(tts)
        tts.Speak("a")
        ' The first Speak raises VoiceChange because SpVoice has had no earlier voice to compare
        ' with.
        Assert.Equal({"VoiceChange たかし"}, log)

        ' With no voice of that name installed, the first voice is used.
        Dim voicesFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voices.txt")
        Dim voices = IO.File.ReadAllText(voicesFile)
        ' Renames the default voice in Voices.txt only while the new control is constructed, and
        ' the Finally restores the file, so later tests see the full list. The control settles its
        ' voice during that window, which is why index 0 is still selected after the restored list
        ' is loaded.
        IO.File.WriteAllText(voicesFile, voices.Replace("たかし", "ひろし"))
        Try
            tts = New DTtts With {.Event_VoiceChange = True}
        Finally
            IO.File.WriteAllText(voicesFile, voices)
        End Try
        tts.GetNameToComboBoxA(combo)
        Assert.Equal(0, combo.SelectedIndex)
        log = Record(tts)
        tts.Speak("a")
        Assert.Equal({"VoiceChange けんじ"}, log)
    End Sub

    <Fact>
    Public Sub VoiceNameChoosesTheVoiceAndKeepsTheVoiceForAnUnknownName()
        Dim tts As New DTtts With {.Event_VoiceChange = True}
        Dim log = Record(tts)
        tts.VoiceName = "さくら"
        tts.Speak("a")
        ' An unknown name is kept as the property's text, but the voice stays さくら, so the Speak of
        ' "b" raises no VoiceChange.
        tts.VoiceName = "nobody"
        tts.Speak("b")
        Assert.Equal("nobody", tts.VoiceName)
        tts.VoiceName = "けんじ"
        tts.Speak("c")
        Assert.Equal({"VoiceChange さくら", "VoiceChange けんじ"}, log)
        ' The VoiceName property's type converter offers the same names as the combo box, in the
        ' same order.
        Dim names = TypeDescriptor.GetProperties(tts)("VoiceName").Converter.GetStandardValues()
        Assert.Equal({"けんじ", "たかし", "さくら"}, names.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub GetNameToComboBoxFiltersByGenderAndSelectsTheCurrentVoice()
        Dim tts As New DTtts
        Dim combo As New ComboBox
        ' Male keeps two of the three voices; the current voice, たかし, is still selected at index
        ' 1.
        tts.GetNameToComboBox(combo, DTtts.ENUMGENDER.Male)
        Assert.Equal({"けんじ", "たかし"}, Items(combo))
        Assert.Equal(1, combo.SelectedIndex)
        tts.GetNameToComboBox(combo, DTtts.ENUMGENDER.Female)
        Assert.Equal({"さくら"}, Items(combo))
        Assert.Equal(0, combo.SelectedIndex)
        tts.VoiceName = "さくら"
        tts.GetNameToComboBox(combo)
        Assert.Equal({"けんじ", "たかし", "さくら"}, Items(combo))
        Assert.Equal(2, combo.SelectedIndex)
    End Sub

    ' Also checks that an event whose flag is off is not raised (AudioLevel included, though the
    ' meter asks the voice for it).
    <Fact>
    Public Sub SpeakRaisesWordEventsAtTheirPositions()
        Dim tts As New DTtts With {.Event_WordBoundary = True}
        Dim log = Record(tts)
        tts.Speak("one two  three")
        ' The double space yields an empty run that is dropped, so the third word starts at 9.
        Assert.Equal({"Word 0+3", "Word 4+3", "Word 9+5"}, log)
    End Sub

    <Fact>
    Public Sub SpeedAndVolumeAreClampedToZeroToTen()
        ' Speed 20 and Volume 15 are clamped to 10 before they reach the voice.
        Dim tts As New DTtts With {.Event_Phoneme = True, .Event_AudioLevel = True, .Speed = 20, .Volume = 15}
        Dim heard As New List(Of Long)
        AddHandler tts.Phoneme, Sub(s, e) heard.Add(e.Duration)
        AddHandler tts.AudioLevel, Sub(s, e) heard.Add(e.AudioLevel)
        tts.Speak("a")
        tts.Speed = -5
        tts.Volume = -3
        tts.Speak("a")
        ' Only Phoneme and AudioLevel are recorded, and AudioLevel comes first in each Speak.
        ' Speed 10 gives 100 x 3^(-1), about 33 ms, and Speed 0 gives 300 ms, the SpVoice values
        ' at Rate 10 and -10. Volume 10 gives peak level 100, and Volume 0 gives level 0.
        Assert.Equal({100L, 33L, 0L, 300L}, heard)
    End Sub

    <Fact>
    Public Sub SpeakFlagsReachTheVoice()
        Dim tts As New DTtts With {.Event_WordBoundary = True, .Event_Bookmark = True}
        Dim log = Record(tts)
        Dim textFile = IO.Path.GetTempFileName()
        IO.File.WriteAllText(textFile, "from file")
        tts.SVSF_IsFilename = True
        tts.Speak(textFile)
        tts.SVSF_IsFilename = False
        tts.SVSF_IsXML = True
        tts.Speak("<bookmark mark=""end""/>x")
        Assert.Equal("end", tts.STS_LastBookmark)
        tts.SVSF_IsXML = False
        tts.SVSF_NLPSpeakPunc = True
        tts.Speak("a, b")
        ' The file's text gives words at 0 and 5. The 22-character bookmark tag puts x at 22;
        ' "end" does not parse as a number, so its id is 0. With SVSFNLPSpeakPunc the comma at 1
        ' is a word of its own.
        Assert.Equal({"Word 0+4", "Word 5+4", "Bookmark end 0", "Word 22+1", "Word 0+1", "Word 1+1", "Word 3+1"}, log)
    End Sub

    <Fact>
    Public Sub EventFlagsRaiseEachEventWithItsPositionsIdsAndNames()
        Dim tts As New DTtts With {.Event_StartInputStream = True, .Event_EndInputStream = True, .Event_VoiceChange = True,
            .Event_Bookmark = True, .Event_WordBoundary = True, .Event_Phoneme = True, .Event_SentenceBoundary = True,
            .Event_Viseme = True, .Event_AudioLevel = True, .SVSF_IsXML = True}
        Dim log = Record(tts)
        tts.Speak("ab <bookmark mark=""7""/>c.")
        ' The 20-character tag starts at 3, so c is at 23 and the sentence runs from 0 to the
        ' period at 24, length 25. Phoneme ids are character codes, and Viseme ids are those codes
        ' Mod 22. Before the second word, the silence step (level 0) comes ahead of the bookmark.
        Assert.Equal({"StartStream 1", "VoiceChange たかし", "Sentence 0+25", "Word 0+2", "AudioLevel 70",
            "Phoneme 97>98", "Viseme 9>10", "Phoneme 98>0", "Viseme 10>0", "AudioLevel 0", "Bookmark 7 7",
            "Word 23+1", "AudioLevel 70", "Phoneme 99>0", "Viseme 11>0", "EndStream 1"}, log)
    End Sub

    ' Also checks that SpeakReset returns the meter to zero.
    <Fact>
    Public Sub MeterShowsTheAudioLevelAsABar()
        For Each style In {DTtts.METERSTYLE.Horizontal, DTtts.METERSTYLE.Vertical}
            Using form As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
                Dim tts As New DTtts With {.Meter_Style = style, .Meter_Gradient = False, .Meter_ColorVolume = Color.Red,
                    .Meter_ColorBack = Color.Lime, .Size = New Size(100, 100), .Volume = 5}
                form.Controls.Add(tts)
                form.Show()
                ' Level 50 fills half the bar: a point a quarter in is lit, one three quarters in is not.
                Dim lit = If(style = DTtts.METERSTYLE.Horizontal, New Point(25, 50), New Point(50, 75))
                Dim unlit = If(style = DTtts.METERSTYLE.Horizontal, New Point(75, 50), New Point(50, 25))
                tts.Speak("a")
                Assert.Equal({Color.Red.ToArgb(), Color.Lime.ToArgb()}, ScreenColors(tts, lit, unlit))
                tts.SpeakReset()
                Assert.Equal({Color.Lime.ToArgb(), Color.Lime.ToArgb()}, ScreenColors(tts, lit, unlit))
            End Using
        Next
    End Sub

    ''' <summary>
    ''' The colours shown on the screen at points of the control, once it has painted.
    ''' </summary>
    Private Shared Function ScreenColors(ByVal control As Control, ByVal ParamArray points() As Point) As Integer()
        ' Pumps messages for about 200 ms so the shown form has painted before the screen is
        ' copied.
        For i = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
        Using shot As New Bitmap(control.Width, control.Height)
            Using g = Graphics.FromImage(shot)
                ' The screen is read, not the control's own drawing, so the form must be shown and
                ' not covered.
                g.CopyFromScreen(control.PointToScreen(Point.Empty), Point.Empty, shot.Size)
            End Using
            Return points.Select(Function(p) shot.GetPixel(p.X, p.Y).ToArgb()).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub SpeakSkipResetAndPauseControlTheSpeechFromItsEvents()
        Dim skipper As New DTtts With {.Event_SentenceBoundary = True, .Event_WordBoundary = True}
        Dim skipped = Record(skipper)
        ' Skip starts after the sentence being rendered, so SpeakSkip(1) during sentence 0 drops
        ' only "b." at 3.
        AddHandler skipper.Sentence, Sub(s, e) If e.CharacterPosition = 0 Then skipper.SpeakSkip(1)
        skipper.Speak("a. b. c.")
        Assert.Equal({"Sentence 0+2", "Word 0+1", "Sentence 6+2", "Word 6+1"}, skipped)

        Dim resetter As New DTtts With {.Event_WordBoundary = True}
        Dim reset = Record(resetter)
        ' Resetting during the second word stops the rest of the stream, so the word at 4 never
        ' arrives and nothing stays pending.
        AddHandler resetter.Word, Sub(s, e) If e.CharacterPosition = 2 Then resetter.SpeakReset()
        resetter.Speak("a b c")
        Assert.Equal({"Word 0+1", "Word 2+1"}, reset)
        Assert.True(resetter.WaitUntilDone())

        Dim pauser As New DTtts With {.Event_WordBoundary = True}
        Dim paused = Record(pauser)
        ' Wraps the voice's completion handle without taking ownership (False), so this event only
        ' observes it. SpVoice creates the event signalled, so it is set before any Speak.
        Dim complete As New Threading.ManualResetEvent(False) With {
            .SafeWaitHandle = New Microsoft.Win32.SafeHandles.SafeWaitHandle(New IntPtr(pauser.GetCompleteEventHandle()), False)}
        Assert.True(complete.WaitOne(0))
        ' Pause takes effect at the next word boundary; "b" and the whole of the queued "c" stay
        ' pending.
        AddHandler pauser.Word, Sub(s, e) pauser.SpeakPause()
        pauser.Speak("a b")
        pauser.Speak("c")
        Assert.Equal({"Word 0+1"}, paused)
        Assert.False(pauser.WaitUntilDone(0))
        Assert.False(complete.WaitOne(0))
        ' RunningState is SRSEIsSpeaking whenever the queue is not empty, even while paused.
        Assert.Equal(DTtts.SpeechRunState.SRSEIsSpeaking, pauser.STS_RunningState)
    End Sub

    <Fact>
    Public Sub StatusPropertiesDescribeTheLastSpeech()
        Dim tts As New DTtts
        tts.Speak("x")
        tts.Speak("ab. cd e")
        ' The second Speak is stream 2. Its last sentence skips the space at 3 and is "cd e" at 4,
        ' length 4. The last word is "e" at 7, so the phoneme id is its code and the viseme id is
        ' that code Mod 22.
        Assert.Equal({2, 2, 4, 4, 7, 1, AscW("e"c), AscW("e"c) Mod 22, 0},
            {tts.STS_CurrentStreamNumber, tts.STS_LastStreamNumberQueued, tts.STS_InputSentencePosition,
             tts.STS_InputSentenceLength, tts.STS_InputWordPosition, tts.STS_InputWordLength, CInt(tts.STS_LPhonemeId),
             tts.STS_VisemeId, tts.STS_LastHResult})
        Assert.Equal(DTtts.SpeechRunState.SRSEDone, tts.STS_RunningState)
    End Sub

    <Fact>
    Public Sub WaveFileMakeWritesTheSpeechInStreamFormat()
        Dim tts As New DTtts With {.StreamFormat = DTtts.SpeechAudioFormatType.SAFT8kHz8BitMono}
        Dim waveFile = IO.Path.GetTempFileName()
        ' Success returns 0.
        Assert.Equal(0, tts.WaveFileMake(waveFile, "ab c"))
        ' SpFileStream.Close writes the 44-byte header: channels at 22, sample rate at 24, bits
        ' per sample at 34 and the data size at 40. The last pair checks that the data size is the
        ' file length minus that header.
        Dim wave = IO.File.ReadAllBytes(waveFile)
        ' Speed 6 gives each character, and the silence between words, 80 ms: 642 samples at 8 kHz.
        Assert.Equal({1, 8000, 8, 4 * 642, wave.Length - 44},
            {BitConverter.ToInt16(wave, 22), BitConverter.ToInt32(wave, 24), BitConverter.ToInt16(wave, 34),
             BitConverter.ToInt32(wave, 40), BitConverter.ToInt32(wave, 40)})
    End Sub

    <Fact>
    Public Sub WaveFileMakeReturnsMinusOneWhenTheFileCantBeMadeAndMinusTwoWhenSpeakingFails()
        Dim tts As New DTtts
        ' The folder does not exist, so the file cannot be created and the result is -1.
        Assert.Equal(-1, tts.WaveFileMake("/no/such/folder/speech.wav", "a"))
        tts.SVSF_IsFilename = True
        ' With SVSF_IsFilename, a missing text file makes SpVoice.Speak throw when it reads the
        ' text, which gives -2.
        Assert.Equal(-2, tts.WaveFileMake(IO.Path.GetTempFileName(), "/no/such/text.txt"))
    End Sub

    <Fact>
    Public Sub WaveFilePlaySpeaksTheSamplesWithoutTheHeader()
        Dim tts As New DTtts With {.Event_StartInputStream = True, .Event_EndInputStream = True, .Event_AudioLevel = True}
        Dim waveFile = IO.Path.GetTempFileName()
        tts.WaveFileMake(waveFile, "ab")
        Dim log = Record(tts)
        tts.WaveFilePlay("/no/such/speech.wav")
        ' The missing file raises no events and uses no stream number, so the real file plays as
        ' stream 1. SpeakStream reads 1600-byte chunks of 50 ms, and 5136 bytes need four reads.
        tts.WaveFilePlay(waveFile)
        ' Two characters of 80 ms at 16 kHz, 16 bit: 5136 bytes, four AudioLevel events of 50 ms.
        Assert.Equal({"StartStream 1", "AudioLevel 70", "AudioLevel 70", "AudioLevel 70", "AudioLevel 70", "EndStream 1"}, log)
    End Sub

    <Fact>
    Public Sub StreamFormatSetsTheVoicesOutputUnlessFormatChangesAreAllowed()
        Dim tts As New DTtts With {.Event_WordBoundary = True, .StreamFormat = DTtts.SpeechAudioFormatType.SAFT8kHz8BitMono}
        Dim positions As New List(Of Integer)
        ' StreamPosition is the count of bytes written to the output before the event's step.
        AddHandler tts.Word, Sub(s, e) positions.Add(CInt(e.StreamPosition))
        tts.Speak("a b")
        tts.AllowAudioOutputFormatChangesOnNextSet = True
        ' The second set happens with format changes allowed, so SpVoice's AudioOutputStream
        ' setter gives the device output SAFT22kHz16BitMono instead.
        tts.StreamFormat = DTtts.SpeechAudioFormatType.SAFT8kHz8BitMono
        tts.Speak("a b")
        ' The second word follows a character and a silence: 2 x 642 bytes at 8 kHz, 8 bit; with format
        ' changes allowed the device keeps the engine's 22 kHz, 16 bit: 2 x 1770 samples of 2 bytes.
        Assert.Equal({0, 1284, 0, 7080}, positions)
    End Sub

    <Fact>
    Public Sub DesignerWritesChangedPropertiesOnlyAndHidesInheritedOnes()
        Dim tts As New DTtts
        Dim properties = TypeDescriptor.GetProperties(tts)
        ' ShouldSerializeValue is true only for properties that differ from their defaults; the
        ' lambda is evaluated again at each call.
        Dim changed = Function() {"VoiceName", "Speed", "StreamFormat", "Meter_ColorVolume"}.Where(Function(name) properties(name).ShouldSerializeValue(tts))
        Assert.Empty(changed())
        tts.VoiceName = "けんじ"
        tts.Speed = 8
        tts.StreamFormat = DTtts.SpeechAudioFormatType.SAFT8kHz8BitMono
        tts.Meter_ColorVolume = Color.Red
        Assert.Equal({"VoiceName", "Speed", "StreamFormat", "Meter_ColorVolume"}, changed())
        ' ResetValue restores the default colour, Color.Blue.
        properties("Meter_ColorVolume").ResetValue(tts)
        Assert.Equal(Color.Blue, tts.Meter_ColorVolume)
        Assert.Equal("喋る速さを 0-10 で指定します。", properties("Speed").Description)

        ' Only browsable properties are listed, so inherited ones such as AllowDrop and BackColor
        ' are missing while the meter's own appear.
        Dim shown = TypeDescriptor.GetProperties(tts, {BrowsableAttribute.Yes})
        Assert.Null(shown("AllowDrop"))
        Assert.Null(shown("BackColor"))
        Assert.NotNull(shown("Meter_ColorBack"))

        ' The control's ToolboxBitmapAttribute must supply a 16 by 16 image.
        Dim bitmap = CType(TypeDescriptor.GetAttributes(tts)(GetType(ToolboxBitmapAttribute)), ToolboxBitmapAttribute)
        Assert.Equal(New Size(16, 16), bitmap.GetImage(tts).Size)
    End Sub
End Class
