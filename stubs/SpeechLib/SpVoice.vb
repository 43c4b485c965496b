' Stand-in for SAPI's SpeechLib: SpVoice with a plain stand-in engine. No real voice is made: each
' spoken character becomes a tone, written to AudioOutputStream, and SAPI's events are raised as
' the stream renders, at once and in the caller's thread.
Imports System.Text.RegularExpressions

Public Interface ISpeechVoiceStatus
    ReadOnly Property CurrentStreamNumber As Integer
    ReadOnly Property LastStreamNumberQueued As Integer
    ReadOnly Property InputWordPosition As Integer
    ReadOnly Property InputWordLength As Integer
    ReadOnly Property InputSentencePosition As Integer
    ReadOnly Property InputSentenceLength As Integer
    ReadOnly Property LastBookmark As String
    ReadOnly Property LastHResult As Integer
    ReadOnly Property PhonemeId As Short
    ReadOnly Property VisemeId As Short
    ReadOnly Property RunningState As SpeechRunState
End Interface

Public Class SpVoice
    Public Event StartStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)
    Public Event EndStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object)
    Public Event VoiceChange(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal VoiceObjectToken As SpObjectToken)
    Public Event Bookmark(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Bookmark As String, ByVal BookmarkId As Integer)
    Public Event Word(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer)
    Public Event Sentence(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer)
    Public Event Phoneme(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Duration As Integer, ByVal NextPhoneId As Short, ByVal Feature As SpeechVisemeFeature, ByVal CurrentPhoneId As Short)
    Public Event Viseme(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Duration As Integer, ByVal NextVisemeId As SpeechVisemeType, ByVal Feature As SpeechVisemeFeature, ByVal CurrentVisemeId As SpeechVisemeType)
    Public Event AudioLevel(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal AudioLevel As Integer)
    ''' <summary>
    ''' Data of an engine's own; the stand-in engine sends none.
    ''' </summary>
    Public Event EnginePrivate(ByVal StreamNumber As Integer, ByVal StreamPosition As Integer, ByVal EngineData As Object)

    Public Property Voice As SpObjectToken
    ''' <summary>
    ''' -10 to 10: each character sounds 100 ms x 3^(-Rate/10).
    ''' </summary>
    Public Property Rate As Integer
    ''' <summary>
    ''' 0 to 100, the tone's percentage of full scale.
    ''' </summary>
    Public Property Volume As Integer = 100
    Public Property Priority As SpeechVoicePriority
    Public Property EventInterests As SpeechVoiceEvents
    Public Property AlertBoundary As SpeechVoiceEvents
    Public Property SynchronousSpeakTimeout As Integer
    Public Property AllowAudioOutputFormatChangesOnNextSet As Boolean

    Private output As ISpeechBaseStream = New SpMMAudioOut
    Private ReadOnly queue As New List(Of Rendering)
    Private current As Rendering
    Private paused As Boolean
    Private streams As Integer
    Private lastVoice As SpObjectToken
    Private ReadOnly state As New VoiceStatus
    Private ReadOnly done As New Threading.ManualResetEvent(True)

    ''' <summary>
    ''' The audio device stand-in takes the engine's own format when
    ''' AllowAudioOutputFormatChangesOnNextSet is set; a file or memory stream keeps its own.
    ''' </summary>
    Public Property AudioOutputStream As ISpeechBaseStream
        Get
            Return output
        End Get
        Set(ByVal Value As ISpeechBaseStream)
            If AllowAudioOutputFormatChangesOnNextSet AndAlso TypeOf Value Is SpMMAudioOut Then
                Value.Format.Type = SpeechAudioFormatType.SAFT22kHz16BitMono
            End If
            output = Value
        End Set
    End Property

    ''' <summary>
    ''' The voices in Voices.txt, in the program's folder, that have every Key=Value of the filter.
    ''' </summary>
    Public Function GetVoices(ByVal RequiredAttributes As String) As List(Of SpObjectToken)
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Voices.txt")
        If Not IO.File.Exists(file) Then Return New List(Of SpObjectToken)
        Return IO.File.ReadAllLines(file).Where(Function(line) line.Trim() <> "").
            Select(Function(line) New SpObjectToken(line)).Where(Function(token) token.Matches(RequiredAttributes)).ToList()
    End Function

    ''' <summary>
    ''' Queues the text (or, with SVSFIsFilename, the named file's text) and renders what is
    ''' pending; returns the stream's number.
    ''' </summary>
    Public Function Speak(ByVal Text As String, ByVal Flags As SpeechVoiceSpeakFlags) As Integer
        If (Flags And SpeechVoiceSpeakFlags.SVSFIsFilename) <> 0 Then Text = IO.File.ReadAllText(Text)
        Dim r = Begin(Flags)
        If Voice IsNot lastVoice Then r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEVoiceChange, .Token = Voice})
        lastVoice = Voice
        Dim ms = 100 * 3 ^ (-Rate / 10)
        Dim sound = Tone(output.Format, ms, Volume)
        Dim silence = Tone(output.Format, ms, 0)
        Dim level = Peak(sound, output.Format)

        ' The characters spoken, by their place in the text; with SVSFIsXML tags are taken out and
        ' bookmarks kept.
        Dim spoken As New List(Of Integer)
        Dim marks As New List(Of KeyValuePair(Of Integer, String))
        Dim from = 0
        If (Flags And SpeechVoiceSpeakFlags.SVSFIsXML) <> 0 Then
            For Each tag As Match In Regex.Matches(Text, "<[^>]*>")
                spoken.AddRange(Enumerable.Range(from, tag.Index - from))
                Dim bookmark = BookmarkTag.Match(tag.Value)
                If bookmark.Success Then marks.Add(New KeyValuePair(Of Integer, String)(tag.Index, bookmark.Groups(1).Value))
                from = tag.Index + tag.Length
            Next
        End If
        spoken.AddRange(Enumerable.Range(from, Text.Length - from))

        ' Sentences end at 。．！？.!?, a line break or the text's end; white space around them is
        ' left out.
        Dim sentences As New List(Of List(Of Integer))
        Dim part As New List(Of Integer)
        For Each p In spoken.Concat({Text.Length})
            Dim c = If(p < Text.Length, Text(p), ControlChars.Lf)
            Dim lineBreak = c = ControlChars.Cr OrElse c = ControlChars.Lf
            If Not lineBreak AndAlso (part.Count > 0 OrElse Not Char.IsWhiteSpace(c)) Then part.Add(p)
            If (lineBreak OrElse "。．！？.!?".IndexOf(c) >= 0) AndAlso part.Count > 0 Then
                Do While Char.IsWhiteSpace(Text(part.Last()))
                    part.RemoveAt(part.Count - 1)
                Loop
                sentences.Add(part)
                part = New List(Of Integer)
            End If
        Next

        Dim mark = 0
        Dim firstWord = True
        Dim addMarks = Sub(before As Integer, sentence As Integer)
                           Do While mark < marks.Count AndAlso marks(mark).Key < before
                               Dim name = marks(mark).Value
                               Dim id = 0
                               Integer.TryParse(name, id)
                               r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEBookmark, .Sentence = sentence, .Name = name, .Id = id})
                               mark += 1
                           Loop
                       End Sub
        For s = 0 To sentences.Count - 1
            Dim chars = sentences(s)
            r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVESentenceBoundary, .Sentence = s, .Position = chars(0), .Length = chars.Last() - chars(0) + 1})
            ' A word is a run of characters that are neither white space nor punctuation; with
            ' SVSFNLPSpeakPunc each punctuation mark is a word of its own.
            Dim words As New List(Of List(Of Integer)) From {New List(Of Integer)}
            For Each p In chars
                If Char.IsWhiteSpace(Text(p)) OrElse Char.IsPunctuation(Text(p)) Then
                    If (Flags And SpeechVoiceSpeakFlags.SVSFNLPSpeakPunc) <> 0 AndAlso Char.IsPunctuation(Text(p)) Then words.Add(New List(Of Integer) From {p})
                    words.Add(New List(Of Integer))
                Else
                    words.Last().Add(p)
                End If
            Next
            For Each w In words.Where(Function(run) run.Count > 0)
                If Not firstWord Then r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEAudioLevel, .Sentence = s, .Level = 0, .Audio = silence})
                firstWord = False
                addMarks(w(0), s)
                r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEWordBoundary, .Sentence = s, .Position = w(0), .Length = w.Last() - w(0) + 1})
                r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEAudioLevel, .Sentence = s, .Level = level})
                For i = 0 To w.Count - 1
                    addMarks(w(i), s)
                    Dim code = Convert.ToInt32(Text(w(i)))
                    Dim nextCode = If(i < w.Count - 1, Convert.ToInt32(Text(w(i + 1))), 0)
                    r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEPhoneme, .Sentence = s, .Duration = CInt(ms), .Id = code, .NextId = nextCode})
                    r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEViseme, .Sentence = s, .Duration = CInt(ms), .Id = code Mod 22, .NextId = nextCode Mod 22, .Audio = sound})
                Next
            Next
        Next
        r.Sentences = sentences.Count
        addMarks(Integer.MaxValue, r.Sentences)
        Return Enqueue(r)
    End Function

    ''' <summary>
    ''' Plays the stream's bytes from its position to its end, as samples in its format, with an
    ''' AudioLevel event for each 50 ms.
    ''' </summary>
    Public Function SpeakStream(ByVal Stream As ISpeechBaseStream, ByVal Flags As SpeechVoiceSpeakFlags) As Integer
        Dim r = Begin(Flags)
        Dim audio() As Byte = Nothing
        Do While Stream.Read(audio, (Stream.Format.SamplesPerSec \ 20) * Stream.Format.BlockAlign) > 0
            r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEAudioLevel, .Level = Peak(audio, Stream.Format), .Audio = audio})
        Loop
        Return Enqueue(r)
    End Function

    ''' <summary>
    ''' Rendering stops at the next word; what is left, and every later Speak, stays pending.
    ''' </summary>
    Public Sub Pause()
        paused = True
    End Sub

    ''' <summary>
    ''' From an event handler while a stream renders: skips the next NumItems sentences and
    ''' returns how many that is. Only sentences are skipped, whatever Type says.
    ''' </summary>
    Public Function Skip(ByVal Type As String, ByVal NumItems As Integer) As Integer
        If current Is Nothing OrElse current.Index = 0 Then Return 0
        current.SkipFrom = current.Steps(current.Index - 1).Sentence + 1
        current.SkipTo = Math.Min(current.SkipFrom + NumItems, current.Sentences)
        Return Math.Max(0, current.SkipTo - current.SkipFrom)
    End Function

    ''' <summary>
    ''' True when nothing is pending; else waits up to msTimeout (-1: no limit).
    ''' </summary>
    Public Function WaitUntilDone(ByVal msTimeout As Integer) As Boolean
        Return done.WaitOne(msTimeout)
    End Function

    ''' <summary>
    ''' The handle of an event that is signalled while nothing is pending.
    ''' </summary>
    Public ReadOnly Property SpeakCompleteEvent As Long
        Get
            Return done.SafeWaitHandle.DangerousGetHandle().ToInt64()
        End Get
    End Property

    Public ReadOnly Property Status As ISpeechVoiceStatus
        Get
            state.RunningState = If(queue.Count = 0, SpeechRunState.SRSEDone, SpeechRunState.SRSEIsSpeaking)
            Return state.Copy()
        End Get
    End Property

    Public Function IsUISupported(ByVal TypeOfUI As String) As Boolean
        Return TypeOfUI = "EngineProperties"
    End Function

    ''' <summary>
    ''' Stands in for the engine's dialog: shows ExtraData in a message box captioned Title.
    ''' </summary>
    Public Sub DisplayUI(ByVal hWndParent As Integer, ByVal Title As String, ByVal TypeOfUI As String, ByVal ExtraData As Object)
        Windows.Forms.MessageBox.Show(CStr(ExtraData), Title)
    End Sub

    Private Shared ReadOnly BookmarkTag As New Regex("^<\s*bookmark\s+mark\s*=\s*[""']([^""']*)[""']\s*/?\s*>$", RegexOptions.IgnoreCase)

    Private Function Begin(ByVal Flags As SpeechVoiceSpeakFlags) As Rendering
        If (Flags And SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak) <> 0 Then
            queue.Clear()
            If current IsNot Nothing Then current.Stopped = True
        End If
        streams += 1
        Dim r As New Rendering With {.Number = streams}
        r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEStartInputStream, .Sentence = -1})
        Return r
    End Function

    Private Function Enqueue(ByVal r As Rendering) As Integer
        r.Steps.Add(New RenderStep With {.Kind = SpeechVoiceEvents.SVEEndInputStream, .Sentence = r.Sentences})
        queue.Add(r)
        done.Reset()
        state.LastStreamNumberQueued = r.Number
        Render()
        Return r.Number
    End Function

    ''' <summary>
    ''' Renders the pending streams in order, unless paused; a Speak from an event handler only
    ''' queues, and the loop already running renders it.
    ''' </summary>
    Private Sub Render()
        If current IsNot Nothing Then Return
        Try
            Do While Not paused AndAlso queue.Count > 0
                current = queue(0)
                state.CurrentStreamNumber = current.Number
                If Not Play(current) Then Exit Do
                queue.Remove(current)
            Loop
        Finally
            current = Nothing
            If queue.Count = 0 Then done.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Renders the stream's steps from where it stands; False when a pause stops it at a word.
    ''' </summary>
    Private Function Play(ByVal r As Rendering) As Boolean
        Do While r.Index < r.Steps.Count AndAlso Not r.Stopped
            Dim st = r.Steps(r.Index)
            If paused AndAlso st.Kind = SpeechVoiceEvents.SVEWordBoundary Then Return False
            r.Index += 1
            If st.Sentence >= r.SkipFrom AndAlso st.Sentence < r.SkipTo Then Continue Do
            Raise(r.Number, r.Offset, st)
            If st.Audio IsNot Nothing Then
                output.Write(st.Audio)
                r.Offset += st.Audio.Length
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Keeps the step in the status and raises its event when EventInterests asks for it.
    ''' </summary>
    Private Sub Raise(ByVal number As Integer, ByVal position As Object, ByVal st As RenderStep)
        Dim wanted = (EventInterests And st.Kind) <> 0
        Select Case st.Kind
            Case SpeechVoiceEvents.SVEStartInputStream
                If wanted Then RaiseEvent StartStream(number, position)
            Case SpeechVoiceEvents.SVEEndInputStream
                If wanted Then RaiseEvent EndStream(number, position)
            Case SpeechVoiceEvents.SVEVoiceChange
                If wanted Then RaiseEvent VoiceChange(number, position, st.Token)
            Case SpeechVoiceEvents.SVEBookmark
                state.LastBookmark = st.Name
                If wanted Then RaiseEvent Bookmark(number, position, st.Name, st.Id)
            Case SpeechVoiceEvents.SVESentenceBoundary
                state.InputSentencePosition = st.Position
                state.InputSentenceLength = st.Length
                If wanted Then RaiseEvent Sentence(number, position, st.Position, st.Length)
            Case SpeechVoiceEvents.SVEWordBoundary
                state.InputWordPosition = st.Position
                state.InputWordLength = st.Length
                If wanted Then RaiseEvent Word(number, position, st.Position, st.Length)
            Case SpeechVoiceEvents.SVEPhoneme
                state.PhonemeId = PhoneId(st.Id)
                If wanted Then RaiseEvent Phoneme(number, position, st.Duration, PhoneId(st.NextId), SpeechVisemeFeature.SVF_None, PhoneId(st.Id))
            Case SpeechVoiceEvents.SVEViseme
                state.VisemeId = CShort(st.Id)
                If wanted Then RaiseEvent Viseme(number, position, st.Duration, CType(st.NextId, SpeechVisemeType), SpeechVisemeFeature.SVF_None, CType(st.Id, SpeechVisemeType))
            Case SpeechVoiceEvents.SVEAudioLevel
                If wanted Then RaiseEvent AudioLevel(number, position, st.Level)
        End Select
    End Sub

    ''' <summary>
    ''' A character's code as the 16 bits of a Short.
    ''' </summary>
    Private Shared Function PhoneId(ByVal code As Integer) As Short
        Return CShort(If(code > Short.MaxValue, code - 65536, code))
    End Function

    ''' <summary>
    ''' A 440 Hz tone of ms milliseconds at volume % of full scale, in the format's samples.
    ''' </summary>
    Private Shared Function Tone(ByVal format As SpAudioFormat, ByVal ms As Double, ByVal volume As Integer) As Byte()
        Dim samples = CInt(format.SamplesPerSec * ms / 1000)
        Dim audio(samples * format.BlockAlign - 1) As Byte
        For i = 0 To samples - 1
            Dim v = volume / 100 * Math.Sin(2 * Math.PI * 440 * i / format.SamplesPerSec)
            For c = 0 To format.Channels - 1
                Dim at = i * format.BlockAlign + c * format.BitsPerSample \ 8
                If format.BitsPerSample = 16 Then
                    BitConverter.GetBytes(CShort(v * 32767)).CopyTo(audio, at)
                Else
                    audio(at) = CByte(128 + v * 127)
                End If
            Next
        Next
        Return audio
    End Function

    ''' <summary>
    ''' The peak of the samples, 0 to 100.
    ''' </summary>
    Private Shared Function Peak(ByVal audio As Byte(), ByVal format As SpAudioFormat) As Integer
        Dim top = 0.0
        For at = 0 To audio.Length - format.BitsPerSample \ 8 Step format.BitsPerSample \ 8
            If format.BitsPerSample = 16 Then
                top = Math.Max(top, Math.Abs(BitConverter.ToInt16(audio, at) / 32767))
            Else
                top = Math.Max(top, Math.Abs((audio(at) - 128) / 127))
            End If
        Next
        Return Math.Min(100, CInt(top * 100))
    End Function

    ''' <summary>
    ''' One step of a stream as the engine renders it: an event (Kind), and the samples written
    ''' after it.
    ''' </summary>
    Private Class RenderStep
        Public Kind As SpeechVoiceEvents
        Public Sentence As Integer
        Public Position, Length, Id, NextId, Duration, Level As Integer
        Public Name As String
        Public Token As SpObjectToken
        Public Audio As Byte()
    End Class

    ''' <summary>
    ''' One Speak or SpeakStream call, pending until its steps are all rendered.
    ''' </summary>
    Private Class Rendering
        Public Number, Index, Offset, Sentences, SkipFrom, SkipTo As Integer
        Public Stopped As Boolean
        Public ReadOnly Steps As New List(Of RenderStep)
    End Class

    Private Class VoiceStatus
        Implements ISpeechVoiceStatus
        Public Property CurrentStreamNumber As Integer Implements ISpeechVoiceStatus.CurrentStreamNumber
        Public Property LastStreamNumberQueued As Integer Implements ISpeechVoiceStatus.LastStreamNumberQueued
        Public Property InputWordPosition As Integer Implements ISpeechVoiceStatus.InputWordPosition
        Public Property InputWordLength As Integer Implements ISpeechVoiceStatus.InputWordLength
        Public Property InputSentencePosition As Integer Implements ISpeechVoiceStatus.InputSentencePosition
        Public Property InputSentenceLength As Integer Implements ISpeechVoiceStatus.InputSentenceLength
        Public Property LastBookmark As String = "" Implements ISpeechVoiceStatus.LastBookmark
        Public Property LastHResult As Integer Implements ISpeechVoiceStatus.LastHResult
        Public Property PhonemeId As Short Implements ISpeechVoiceStatus.PhonemeId
        Public Property VisemeId As Short Implements ISpeechVoiceStatus.VisemeId
        Public Property RunningState As SpeechRunState Implements ISpeechVoiceStatus.RunningState

        Public Function Copy() As VoiceStatus
            Return CType(MemberwiseClone(), VoiceStatus)
        End Function
    End Class
End Class
