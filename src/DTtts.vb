' Wraps a SAPI SpVoice in a Windows Forms user control that speaks text, writes and plays wave
' files, re-raises the voice's events as .NET events and draws the current audio level as a meter.
' The constructor lists the installed voices that match a fixed vendor filter into parallel arrays
' of tokens, names and genders. Every speaking method selects the token at varVoiceNameIndex. Many
' properties only store a setting, and Speak and WaveFilePlay turn the stored settings into SAPI
' event-interest and speak flags just before each call, so changes apply from the next call. The
' AudioLevel handler saves the level and invalidates the control, and the Paint handler then draws
' it as a filled bar.
Option Strict Off
Option Explicit On 
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SpeechLib

''' <summary>
''' Text to Speech component for .NET framework
''' </summary>
<ToolboxBitmap(GetType(DTtts), "DTtts.bmp")> _
Partial Public Class DTtts
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Each event below is paired with an EventArgs class whose public fields are filled, one by
    ''' one, by the matching Voice_ handler further down. StreamNumber identifies the Speak or
    ''' SpeakStream call that produced the event, and StreamPosition is passed through as the
    ''' untyped object that SAPI supplies.
    ''' </summary>
    Public Event StartStream(ByVal sender As Object, ByVal e As StartStreamEventArgs)
    Public Class StartStreamEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
    End Class
    Public Event EndStream(ByVal sender As Object, ByVal e As EndStreamEventArgs)
    Public Class EndStreamEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
    End Class
    Public Event VoiceChange(ByVal sender As Object, ByVal e As VoiceChangeEventArgs)
    Public Class VoiceChangeEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        ''' <summary>
        ''' Filled from the "name" attribute of the voice token that SAPI passes to
        ''' Voice_VoiceChange.
        ''' </summary>
        Public VoiceObjectName As String
    End Class
    Public Event Bookmark(ByVal sender As Object, ByVal e As BookmarkEventArgs)
    Public Class BookmarkEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public Bookmark As String
        Public BookmarkId As Long
    End Class
    Public Event Word(ByVal sender As Object, ByVal e As WordEventArgs)
    Public Class WordEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public CharacterPosition As Long
        Public Length As Long
    End Class
    ''' <summary>
    ''' Unlike the other events, this one is also gated inside its handler: it is raised only while
    ''' Event_AudioLevel is True, even when the meter has asked SAPI for audio-level notifications.
    ''' </summary>
    Public Event AudioLevel(ByVal sender As Object, ByVal e As AudioLevelEventArgs)
    Public Class AudioLevelEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public AudioLevel As Long
    End Class
    Public Event Phoneme(ByVal sender As Object, ByVal e As PhonemeEventArgs)
    Public Class PhonemeEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public Duration As Long
        Public NextPhoneId As Integer
        ''' <summary>
        ''' Typed with the nested SpeechVisemeFeature enum rather than SpeechLib's. The handler
        ''' assigns the SpeechLib value here, and Option Strict Off allows that enum-to-enum
        ''' conversion.
        ''' </summary>
        Public Feature As SpeechVisemeFeature
        Public CurrentPhoneId As Integer
    End Class
    Public Event EnginePrivate(ByVal sender As Object, ByVal e As EnginePrivateEventArgs)
    Public Class EnginePrivateEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public EngineData As Object
    End Class
    Public Event Viseme(ByVal sender As Object, ByVal e As VisemeEventArgs)
    Public Class VisemeEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public Duration As Long
        Public NextVisemeId As SpeechVisemeType
        Public Feature As SpeechVisemeFeature
        Public CurrentVisemeId As SpeechVisemeType
    End Class
    Public Event Sentence(ByVal sender As Object, ByVal e As SentenceEventArgs)
    Public Class SentenceEventArgs
        Inherits EventArgs
        Public StreamNumber As Long
        Public StreamPosition As Object
        Public CharacterPosition As Long
        Public Length As Long
    End Class

    ''' <summary>
    ''' The single voice used by Speak, WaveFilePlay, the pause, skip and wait methods and the
    ''' status properties. WithEvents routes its SAPI events to the Voice_ handlers below.
    ''' WaveFileMake deliberately uses its own local voice instead.
    ''' </summary>
    Dim WithEvents Voice As New SpVoice
    ''' <summary>
    ''' Parallel to DtVoicesName and DtVoicesGender: index i in all three arrays refers to the same
    ''' installed voice. All three are sized and filled only by the constructor.
    ''' </summary>
    Private pToken() As ISpObjectToken         ' Declare an Object as ISpObjectToken
    Private DtVoicesName() As String
    Private DtVoicesGender() As String
    ''' <summary>
    ''' Number of voices found by the constructor. Every loop over the voice arrays is bounded by
    ''' it, so with no voices those loops do nothing.
    ''' </summary>
    Private varVoiceCnt As Integer
    ''' <summary>
    ''' Initial voice name. ShouldSerializeVoiceName compares against the same literal, so the two
    ''' must be changed together.
    ''' </summary>
    Private varVoiceName As String = "たかし"  ' Voice Name Init
    ''' <summary>
    ''' Starts at the first voice and is kept when no listed voice matches varVoiceName; set to 0 when
    ''' no voice is found.
    ''' </summary>
    Private varVoiceNameIndex As Integer = 0
    ''' <summary>
    ''' Rate on the control's own 0-10 scale. It is converted to SAPI's -10..10 range each time it
    ''' is pushed to the voice.
    ''' </summary>
    Private varRate As Integer = 6
    ''' <summary>
    ''' Volume on a 0-10 scale, multiplied by 10 for SAPI's 0-100 range.
    ''' </summary>
    Private varVolume As Integer = 7
    ''' <summary>
    ''' Used both by the StreamFormat setter on the live output stream and by WaveFileMake for the
    ''' file it writes.
    ''' </summary>
    Private varFormat As SpeechAudioFormatType = SpeechAudioFormatType.SAFT16kHz16BitMono
    Private varPriority As SpeechVoicePriority = SpeechVoicePriority.SVPNormal
    ''' <summary>
    ''' Milliseconds, copied into SynchronousSpeakTimeout on every Speak call.
    ''' </summary>
    Private varTimeOut As Integer = 10000
    ''' <summary>
    ''' Becomes the 0x1 bit of makeSpeakFlag, so by default Speak returns before the text has been
    ''' spoken.
    ''' </summary>
    Private varAsync As Boolean = True
    Private varPurge As Boolean = False
    Private varIsFilename As Boolean = False
    Private varIsXML As Boolean = False
    Private varIsNotXML As Boolean = False
    Private varPersistXML As Boolean = False
    Private varNLPSpeakPunc As Boolean = False
    ''' <summary>
    ''' Applied to the voice on each Speak and WaveFilePlay call. It decides where SAPI may pause or
    ''' insert alert-priority speech.
    ''' </summary>
    Private varAlertflg As SpeechVoiceEvents = SpeechVoiceEvents.SVEWordBoundary
    Private varAllowAudioOutputFormatChangesOnNextSet As Boolean = False
    Private varSVEStartInputStream As Boolean = False
    Private varSVEEndInputStream As Boolean = False
    Private varSVEVoiceChange As Boolean = False
    Private varSVEBookmark As Boolean = False
    Private varSVEWordBoundary As Boolean = False
    Private varSVEPhoneme As Boolean = False
    Private varSVESentenceBoundary As Boolean = False
    Private varSVEViseme As Boolean = False
    Private varSVEAudioLevel As Boolean = False
    Private varSVEAllEvents As Boolean = False
    ''' <summary>
    ''' Last level delivered by SAPI's AudioLevel event, expected in 0-100. The Paint handler reads
    ''' it and SpeakReset zeroes it.
    ''' </summary>
    Private varAudioLevel As Integer = 0
    ''' <summary>
    ''' When True, makeEventFlag requests audio-level events even if Event_AudioLevel is False,
    ''' because the meter is fed only by that event.
    ''' </summary>
    Private varMeterDisplay As Boolean = True
    Private varColVol As Color = Color.Blue
    Private varColBack As Color = Color.White
    Private varMeterStyle As METERSTYLE = METERSTYLE.Horizontal
    Private varMeterGradientBrush As Boolean = True


    ''' <summary>
    ''' Builds the voice list once. It counts the matching tokens, sizes the three arrays to that
    ''' count, fills them in a second pass over the same query, and then points varVoiceNameIndex at
    ''' the voice named varVoiceName. Any exception is swallowed, which leaves whatever was filled
    ''' so far.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'この呼び出しは、Windows フォーム デザイナで必要です。
        InitializeComponent()
        '
        '初期化を追加
        Dim Token As ISpeechObjectToken
        Dim spVendorStr As String
        Dim cx As Integer
        Dim Ex As Exception
        Try
            spVendorStr = ""
            ' スピーチが対応している、デフォルトの声を取得する。
            spVendorStr = "Vendor=FenvaTra Development Co, Ltd."

            ' 音声の数を数える。音声が一つも入っていない場合、エラーメッセージを表示する。
            varVoiceCnt = 0
            ' SAPI's token collection is only counted here, because the arrays cannot be sized
            ' until the number of matches is known.
            For Each Token In Voice.GetVoices(spVendorStr)
                varVoiceCnt += 1
            Next
            ' With no matching voice the user is told and the arrays stay unallocated. varVoiceCnt
            ' stays 0, so VoiceName and the combo-box helpers find nothing to loop over.
            If varVoiceCnt = 0 Then
                MsgBox("ドキュメントトーカ日本語音声合成エンジンがインストールされておりません。")
                varVoiceNameIndex = 0
                Return
            End If
            '
            ReDim DtVoicesName(0 To varVoiceCnt - 1)
            ReDim DtVoicesGender(0 To varVoiceCnt - 1)
            ReDim pToken(0 To varVoiceCnt - 1)
            ' Reused as the fill index for the second pass. When the loop ends it equals the count
            ' again, provided the query returned the same tokens both times.
            varVoiceCnt = 0
            '
            For Each Token In Voice.GetVoices(spVendorStr)
                ' Get the token from the loop and assign it to pToken
                pToken(varVoiceCnt) = Token
                '  ドキュメントトーカバージョン
                DtVoicesName(varVoiceCnt) = pToken(varVoiceCnt).GetAttribute("name")
                ' The gender attribute is later compared with the exact strings "Male" and
                ' "Female" in GetNameToComboBox.
                DtVoicesGender(varVoiceCnt) = pToken(varVoiceCnt).GetAttribute("Gender")
                varVoiceCnt = varVoiceCnt + 1
            Next Token
            '  声の名前がvarVoiceNameと一致していれば、現在の名前番号varVoiceNameIndexにする。
            For cx = 0 To varVoiceCnt - 1
                ' The loop does not stop at the first match, so if two voices share a name the
                ' later index wins. If nothing matches, the index keeps its initial value of 0.
                If (varVoiceName = DtVoicesName(cx)) Then
                    varVoiceNameIndex = cx
                End If
            Next

        Catch Ex

        End Try

    End Sub

    ''' <summary>
    ''' The converter offers the installed names in the designer's property grid, but any string can
    ''' be typed in. The getter returns the stored name, which may name no installed voice.
    ''' </summary>
    <DescriptionAttribute("声種を指定します。"), TypeConverter(GetType(VoiceNameConverter))> _
    Public Property VoiceName() As String                         ' 声の名前
        Get
            VoiceName = varVoiceName                    ' 現在設定されている声の名前をVoiceに返す
        End Get
        Set(ByVal Value As String)                    ' 指定された声の名前をVoiceNameに設定する
            Dim cx As Integer
            ' The name is stored even when it matches no voice. In that case varVoiceNameIndex
            ' keeps pointing at the previous voice, so Speak keeps using it.
            varVoiceName = Value
            For cx = 0 To varVoiceCnt - 1                ' 声の数だけ以下のステートメントを繰り返す。
                If (Value = DtVoicesName(cx)) Then
                    varVoiceNameIndex = cx
                End If
            Next cx
        End Set
    End Property
    ''' <summary>
    ''' Designer serialization hook: the property is written to the form's code only when it differs
    ''' from the initial name.
    ''' </summary>
    Function ShouldSerializeVoiceName() As Boolean
        ShouldSerializeVoiceName = Not varVoiceName.Equals("たかし")
    End Function

    ''' <summary>
    ''' The getter returns the stored value. The setter also reformats the voice's current output
    ''' stream, and WaveFileMake reads the same field for new files.
    ''' </summary>
    <DescriptionAttribute("音声フォーマットを指定します。")> _
    Property StreamFormat() As SpeechAudioFormatType
        Get
            StreamFormat = varFormat
        End Get
        Set(ByVal Value As SpeechAudioFormatType)
            Dim NtAudio As SpeechLib.ISpeechBaseStream
            ' The value is stored before the stream is touched, so WaveFileMake sees the new
            ' format even if reformatting the live stream throws.
            varFormat = Value
            ' Get the current audio output stream for the voice.
            NtAudio = Voice.AudioOutputStream
            ' Set the format of this stream as appropriately.
            NtAudio.Format.Type = varFormat
            ' Set this into the voice object
            Voice.AudioOutputStream = NtAudio
        End Set
    End Property
    Function ShouldSerializeStreamFormat() As Boolean
        ShouldSerializeStreamFormat = Not varFormat.Equals(SpeechAudioFormatType.SAFT16kHz16BitMono)
    End Function

    ''' <summary>
    ''' Control scale 0-10, applied to the voice at once and again on every Speak and WaveFileMake
    ''' call.
    ''' </summary>
    <DefaultValue(6), DescriptionAttribute("喋る速さを 0-10 で指定します。")> _
    Property Speed() As Integer                  'Voice Speaking Rate
        Get
            Speed = varRate    ' Return the SpVoice Rate 
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range input is clamped, not rejected. Example: setting 6 gives SAPI rate
            ' (6-5)*2 = 2, setting 15 is stored as 10 and gives SAPI rate 10, and setting -3 is
            ' stored as 0 and gives SAPI rate -10.
            varRate = Value
            ' Check for the upper bounds
            If varRate > 10 Then varRate = 10
            ' Check for the lower bounds
            If varRate < 0 Then varRate = 0
            ' Set this into the voice object
            Voice.Rate = (varRate - 5) * 2
        End Set
    End Property

    ''' <summary>
    ''' Control scale 0-10, applied to the voice immediately and again on every Speak and
    ''' WaveFileMake call.
    ''' </summary>
    <DescriptionAttribute("喋る音量を 0-10 で指定します。"), DefaultValue(7)> _
    Property Volume() As Integer                 'Voice Volume Level
        Get
            Volume = varVolume ' Return the SpVoice Volume
        End Get
        Set(ByVal Value As Integer)
            ' Clamped like Speed, then scaled by 10. Example: the default 7 becomes SAPI volume
            ' 70, and 12 is stored as 10, giving 100.
            varVolume = Value
            ' Check for the upper bounds
            If varVolume > 10 Then varVolume = 10
            ' Check for the lower bounds
            If varVolume < 0 Then varVolume = 0
            ' Set this into the voice object
            Voice.Volume = varVolume * 10
        End Set
    End Property

    ''' <summary>
    ''' Pushed straight to the shared voice; the speaking methods do not re-apply it.
    ''' </summary>
    <DescriptionAttribute("プライオリティを指定します。")> _
    Property Priority() As SpeechVoicePriority   ' 喋りのプライオリティを指定します
        Get
            Priority = varPriority
        End Get
        Set(ByVal Value As SpeechVoicePriority)
            varPriority = Value
            Voice.Priority = Value
        End Set
    End Property
    Function ShouldSerializePriority() As Boolean
        ShouldSerializePriority = Not varPriority.Equals(SpeechVoicePriority.SVPNormal)
    End Function

    ''' <summary>
    ''' Only takes effect at the next Speak call, where it becomes SynchronousSpeakTimeout. It
    ''' affects only synchronous speaking, that is, when SVSF_Async is False.
    ''' </summary>
    <DefaultValue(10000), DescriptionAttribute("同期出力時のタイムアウト時間(ms)を指定します。")> _
    Property SyncSpeakTimeOut() As Integer   ' 同期出力のときの待ち時間(ms)
        Get
            SyncSpeakTimeOut = varTimeOut
        End Get
        Set(ByVal Value As Integer)
            varTimeOut = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored only; Speak and WaveFilePlay copy it to the voice before speaking.
    ''' </summary>
    <DescriptionAttribute("specifies how a speaking voice pauses for alerts")> _
    Property AlertBoundary() As SpeechVoiceEvents
        Get
            AlertBoundary = varAlertflg
        End Get
        Set(ByVal Value As SpeechVoiceEvents)
            varAlertflg = Value
        End Set
    End Property
    Function ShouldSerializeAlertBoundary() As Boolean
        ShouldSerializeAlertBoundary = Not varAlertflg.Equals(SpeechVoiceEvents.SVEWordBoundary)
    End Function
    ''' <summary>
    ''' Pushed straight to the shared voice, where it affects the next assignment of an audio
    ''' output.
    ''' </summary>
    <DefaultValue(False), DescriptionAttribute("specifies whether SAPI will adjust the format of a voice object's new audio output device automatically.")> _
    Public Property AllowAudioOutputFormatChangesOnNextSet() As Boolean
        Get
            AllowAudioOutputFormatChangesOnNextSet = varAllowAudioOutputFormatChangesOnNextSet
        End Get
        Set(ByVal Value As Boolean)
            varAllowAudioOutputFormatChangesOnNextSet = Value
            Voice.AllowAudioOutputFormatChangesOnNextSet = Value
        End Set
    End Property


    ''' <summary>
    ''' Besides switching the drawing data, this feeds makeEventFlag, so turning it off also stops
    ''' SAPI's audio-level events unless Event_AudioLevel is set.
    ''' </summary>
    <DescriptionAttribute("Audio Levelをレベルメータに表示する。"), DefaultValue(True)> _
    Property Meter_Display() As Boolean
        Get
            Meter_Display = varMeterDisplay
        End Get
        Set(ByVal Value As Boolean)
            varMeterDisplay = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored only. The Paint handler reads it on the next repaint and chooses between a
    ''' left-to-right bar and a bottom-up bar.
    ''' </summary>
    <DescriptionAttribute("レベルメータを横方向に配置するか縦方向に配置するか")> _
    Property Meter_Style() As METERSTYLE
        Get
            Meter_Style = varMeterStyle
        End Get
        Set(ByVal Value As METERSTYLE)
            varMeterStyle = Value
        End Set
    End Property
    Function ShouldSerializeMeter_Style() As Boolean
        ShouldSerializeMeter_Style = Not varMeterStyle.Equals(METERSTYLE.Horizontal)
    End Function


    ''' <summary>
    ''' When True, the filled part of the bar is a gradient from the volume color to the background
    ''' color instead of a solid fill.
    ''' </summary>
    <DescriptionAttribute("レベルメータのレベル値表示をグラデーション表示にする。"), DefaultValue(True)> _
    Property Meter_Gradient() As Boolean
        Get
            Meter_Gradient = varMeterGradientBrush
        End Get
        Set(ByVal Value As Boolean)
            varMeterGradientBrush = Value
        End Set
    End Property

    <DescriptionAttribute("レベルメータの音量の色")> _
    Property Meter_ColorVolume() As Color
        Get
            Meter_ColorVolume = varColVol
        End Get
        Set(ByVal Value As Color)
            varColVol = Value
        End Set
    End Property
    ''' <summary>
    ''' Serialization and reset hooks for the designer: the color is written only when it differs
    ''' from blue, and Reset restores blue.
    ''' </summary>
    Function ShouldSerializeMeter_ColorVolume() As Boolean
        ShouldSerializeMeter_ColorVolume = Not varColVol.Equals(Color.Blue)
    End Function
    Sub ResetMeter_ColorVolume()
        varColVol = Color.Blue
    End Sub

    <DescriptionAttribute("レベルメータのバックの色")> _
    Property Meter_ColorBack() As Color
        Get
            Meter_ColorBack = varColBack
        End Get
        Set(ByVal Value As Color)
            varColBack = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pair of hooks as for the volume color, with white as the default.
    ''' </summary>
    Function ShouldSerializeMeter_ColorBack() As Boolean
        ShouldSerializeMeter_ColorBack = Not varColBack.Equals(Color.White)
    End Function
    Sub ResetMeter_ColorBack()
        varColBack = Color.White
    End Sub


    ''' <summary>
    ''' Despite the description text, True means asynchronous: the 0x1 bit makes Speak return
    ''' immediately.
    ''' </summary>
    <DefaultValue(True), DescriptionAttribute("同期でしゃべる")> _
    Property SVSF_Async() As Boolean   ' 非同期出力のときはTrue
        Get
            SVSF_Async = varAsync
        End Get
        Set(ByVal Value As Boolean)
            varAsync = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds the 0x2 bit to every Speak call, so each call first discards speech still queued from
    ''' earlier calls.
    ''' </summary>
    <DescriptionAttribute("Purges all pending speak requests prior to this speak call"), DefaultValue(False)> _
    Property SVSF_PurgeBeforeSpeak() As Boolean          ' バッファーをクリアーする
        Get
            SVSF_PurgeBeforeSpeak = varPurge
        End Get
        Set(ByVal Value As Boolean)
            varPurge = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds the 0x4 bit, which makes SAPI read the file named by the string rather than speak the
    ''' string itself. This also applies to WaveFileMake.
    ''' </summary>
    <DefaultValue(False), DescriptionAttribute("The string passed to the Speak method is a file name rather than text. As a result, the string itself is not spoken but rather the file the path that points to is spoken. ")> _
    Property SVSF_IsFilename() As Boolean          ' Trueであれば出力データはFileNameとみなす
        Get
            SVSF_IsFilename = varIsFilename
        End Get
        Set(ByVal Value As Boolean)
            varIsFilename = Value
        End Set
    End Property

    ''' <summary>
    ''' SVSF_IsXML and SVSF_IsNotXML map to separate bits (0x8 and 0x10) and are passed to SAPI as
    ''' set. This class does not make them exclusive.
    ''' </summary>
    <DescriptionAttribute("The input text will be parsed for XML markup. "), DefaultValue(False)> _
    Property SVSF_IsXML() As Boolean     ' Trueであれば出力データをXMLとみなす
        Get
            SVSF_IsXML = varIsXML
        End Get
        Set(ByVal Value As Boolean)
            varIsXML = Value
        End Set
    End Property
    <DefaultValue(False), DescriptionAttribute("The input text will not be parsed for XML markup. ")> _
    Property SVSF_IsNotXML() As Boolean   ' Trueであれば出力データをXMLとみなさない
        Get
            SVSF_IsNotXML = varIsNotXML
        End Get
        Set(ByVal Value As Boolean)
            varIsNotXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds the 0x20 bit, so XML state changes made in one Speak call carry into the following
    ''' calls.
    ''' </summary>
    <DefaultValue(False), DescriptionAttribute("Global state changes in the XML markup will persist across speak calls.")> _
    Property SVSF_PersistXML() As Boolean   ' Trueであれば XML の状態変更を次の出力に持ち越す
        Get
            SVSF_PersistXML = varPersistXML
        End Get
        Set(ByVal Value As Boolean)
            varPersistXML = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds the 0x40 bit, asking the engine to speak punctuation as words.
    ''' </summary>
    <DescriptionAttribute("Punctuation characters should be expanded into words (e.g.[This is it.] would become [This is it period]."), DefaultValue(False)> _
    Property SVSF_NLPSpeakPunc() As Boolean      ' Trueであれば句読点を読み上げる
        Get
            SVSF_NLPSpeakPunc = varNLPSpeakPunc
        End Get
        Set(ByVal Value As Boolean)
            varNLPSpeakPunc = Value
        End Set
    End Property

#Region "状況プロパティー"
    ' Status Properties
    <Browsable(False)> ReadOnly Property STS_CurrentStreamNumber() As Integer
        Get
            ' Each status property reads a fresh Voice.Status snapshot, so two properties read one
            ' after the other may describe different moments of an ongoing speech. All are hidden
            ' from the property grid because they are runtime-only.
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_CurrentStreamNumber = svs.CurrentStreamNumber
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_InputSentenceLength() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_InputSentenceLength = svs.InputSentenceLength
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_InputSentencePosition() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_InputSentencePosition = svs.InputSentencePosition
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_InputWordLength() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_InputWordLength = svs.InputWordLength
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_InputWordPosition() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_InputWordPosition = svs.InputWordPosition
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_LastBookmark() As String
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_LastBookmark = svs.LastBookmark
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_LastHResult() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_LastHResult = svs.LastHResult
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_LastStreamNumberQueued() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_LastStreamNumberQueued = svs.LastStreamNumberQueued
        End Get
    End Property

    ''' <summary>
    ''' Returns the PhonemeId field of the status snapshot, typed as Short.
    ''' </summary>
    <Browsable(False)> ReadOnly Property STS_LPhonemeId() As Short
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_LPhonemeId = svs.PhonemeId
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_RunningState() As SpeechRunState
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_RunningState = svs.RunningState
        End Get
    End Property
    <Browsable(False)> ReadOnly Property STS_VisemeId() As Integer
        Get
            Dim svs As ISpeechVoiceStatus
            svs = Voice.Status
            STS_VisemeId = svs.VisemeId
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The Event_ properties only store a flag. makeEventFlag turns the flags into EventInterests
    ''' at the next Speak or WaveFilePlay, so toggling one during speech has no effect until then.
    ''' </summary>
    <DefaultValue(False), DescriptionAttribute("喋り始めたとき発生します。")> _
    Property Event_StartInputStream() As Boolean  ' Trueなら喋り始めのイベント発生
        Get
            Event_StartInputStream = varSVEStartInputStream
        End Get
        Set(ByVal Value As Boolean)
            varSVEStartInputStream = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("喋り終わるとき発生します。")> _
    Property Event_EndInputStream() As Boolean  ' Trueなら喋り終わりのイベント発生
        Get
            Event_EndInputStream = varSVEEndInputStream
        End Get
        Set(ByVal Value As Boolean)
            varSVEEndInputStream = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("話者が変更になるとき発生します。")> _
    Property Event_VoiceChange() As Boolean     ' Trueなら話者の変わり目のイベント発生
        Get
            Event_VoiceChange = varSVEVoiceChange
        End Get
        Set(ByVal Value As Boolean)
            varSVEVoiceChange = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("ブックマークを検出したとき発生します。")> _
    Property Event_Bookmark() As Boolean        ' Trueならブックマークイベント発生
        Get
            Event_Bookmark = varSVEBookmark
        End Get
        Set(ByVal Value As Boolean)
            varSVEBookmark = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("ワード単位で発生します。")> _
    Property Event_WordBoundary() As Boolean    ' Trueなら単語のイベント発生
        Get
            Event_WordBoundary = varSVEWordBoundary
        End Get
        Set(ByVal Value As Boolean)
            varSVEWordBoundary = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("表音文字を喋るとき発生します。")> _
    Property Event_Phoneme() As Boolean  ' Trueなら発音イベント発生
        Get
            Event_Phoneme = varSVEPhoneme
        End Get
        Set(ByVal Value As Boolean)
            varSVEPhoneme = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("センテンス単位で発生します。")> _
    Property Event_SentenceBoundary() As Boolean  ' Trueなら文章のイベント発生
        Get
            Event_SentenceBoundary = varSVESentenceBoundary
        End Get
        Set(ByVal Value As Boolean)
            varSVESentenceBoundary = Value
        End Set
    End Property

    <DefaultValue(False), DescriptionAttribute("visemeバウンダリーを検出したとき発生します。")> _
    Property Event_Viseme() As Boolean  ' Trueならビゼメムのイベント発生
        Get
            Event_Viseme = varSVEViseme
        End Get
        Set(ByVal Value As Boolean)
            varSVEViseme = Value
        End Set
    End Property

    ''' <summary>
    ''' Shares bit 0x200 with Meter_Display. Voice_AudioLevel checks this flag again before raising
    ''' the .NET event.
    ''' </summary>
    <DefaultValue(False), DescriptionAttribute("音量レベルが変化したとき発生します。")> _
   Property Event_AudioLevel() As Boolean  ' Trueならオーデオレベルのイベント発生
        Get
            Event_AudioLevel = varSVEAudioLevel
        End Get
        Set(ByVal Value As Boolean)
            varSVEAudioLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Combines the Event_ flags into a SAPI EventInterests mask whose bits equal the nested
    ''' SpeechVoiceEvents values. Example: Event_WordBoundary and Event_Bookmark on with the meter
    ''' shown gives 0x20 Or 0x10 Or 0x200 = 0x230.
    ''' </summary>
    Private Function makeEventFlag() As Integer           '  イベントフラグを作る

        Dim Evalue As Integer = 0
        If varSVEStartInputStream = True Then Evalue = Evalue Or &H2
        If varSVEEndInputStream = True Then Evalue = Evalue Or &H4
        If varSVEVoiceChange = True Then Evalue = Evalue Or &H8
        If varSVEBookmark = True Then Evalue = Evalue Or &H10
        If varSVEWordBoundary = True Then Evalue = Evalue Or &H20
        If varSVEPhoneme = True Then Evalue = Evalue Or &H40
        If varSVESentenceBoundary = True Then Evalue = Evalue Or &H80
        If varSVEViseme = True Then Evalue = Evalue Or &H100
        If varSVEAudioLevel = True Then Evalue = Evalue Or &H200
        ' The meter needs audio-level events too, so this sets the same bit as Event_AudioLevel.
        ' OR-ing it twice is harmless.
        If varMeterDisplay = True Then Evalue = Evalue Or &H200

        makeEventFlag = Evalue

    End Function

    ''' <summary>
    ''' Combines the SVSF_ flags into SAPI speak flags: 0x1 async, 0x2 purge before speak, 0x4 file
    ''' name, 0x8 XML, 0x10 not XML, 0x20 persist XML, 0x40 speak punctuation. Example: the defaults
    ''' give 0x1, and async plus purge gives 0x3.
    ''' </summary>
    Private Function makeSpeakFlag() As Integer           '  フラグを作る

        Dim Evalue As Integer = 0
        If varAsync = True Then Evalue = Evalue Or &H1
        If varPurge = True Then Evalue = Evalue Or &H2
        If varIsFilename = True Then Evalue = Evalue Or &H4
        If varIsXML = True Then Evalue = Evalue Or &H8
        If varIsNotXML = True Then Evalue = Evalue Or &H10
        If varPersistXML = True Then Evalue = Evalue Or &H20
        If varNLPSpeakPunc = True Then Evalue = Evalue Or &H40

        makeSpeakFlag = Evalue

    End Function

    ' 喋る
    Public Sub Speak(ByVal spData As String)
        '
        '   作り替え
        Try
            ' Re-applies the selected voice and every stored setting before each call, so property
            ' changes made since the last call take effect here. With no installed voices the
            ' token lookup throws, and the empty Catch turns the call into a no-op.
            Voice.Voice = pToken(varVoiceNameIndex)     '  Voice object set '
            ' イベント番号を設定
            Voice.EventInterests = makeEventFlag()
            ' イベント設定
            Voice.AlertBoundary = varAlertflg
            '   待ち時間設定
            Voice.SynchronousSpeakTimeout = varTimeOut
            'スピードの設定
            Voice.Rate = (varRate - 5) * 2
            'ボリュームの設定
            Voice.Volume = varVolume * 10
            '　スピーク
            Voice.Speak(spData, makeSpeakFlag())
        Catch ex As Exception

        End Try

    End Sub

    ' ここから関数追加
    ' Wave File 生成
    Public Function WaveFileMake(ByVal szWaveFile As String, ByVal Spdata As String) As Integer
        ' -1 asks WaitUntilDone to wait without a time limit.
        Return WaveFileMake(szWaveFile, Spdata, -1)
    End Function
    ''' <summary>
    ''' Writes the speech to a wave file in the StreamFormat format. It returns 0 on success, -1
    ''' when the file cannot be created and -2 when speaking fails.
    ''' </summary>
    Function WaveFileMake(ByVal szWaveFile As String, ByVal Spdata As String, ByVal msTimeOut As Integer) As Integer
        Dim SpFs As SpFileStream                  ' File Stream
        Dim sAudio As SpAudioFormat
        ' A local voice shadows the shared field, so the shared voice's output and events are left
        ' untouched while the file is written. This voice has no event wiring, EventInterests or
        ' AlertBoundary set.
        Dim Voice As New SpVoice                          ' Voice 生成
        SpFs = New SpFileStream                   ' File Stream
        sAudio = New SpAudioFormat
        ' DoEvents lets the wait cursor appear before the call starts blocking.
        Cursor = Cursors.WaitCursor                       ' カーソル設定
        Application.DoEvents()
        Try
            ' Wave 出力設定
            sAudio.Type = varFormat            ' フォーマット
            SpFs.Format = sAudio               ' 出力形式の変更
            ' Open happens before the stream is attached to the voice, so a bad path is reported
            ' as -1 before any speech is queued.
            SpFs.Open(szWaveFile, SpeechLib.SpeechStreamFileMode.SSFMCreateForWrite, False)
            Voice.AudioOutputStream = SpFs    ' AudioOutputStreamをfake Streamにする
        Catch ex As Exception                 ' ファイル作成失敗の場合エラーメッセージを表示する。
            Cursor = Cursors.Default
            Return (-1)
        End Try
        Try
            Voice.Voice = pToken(varVoiceNameIndex)            ' Voice object set '
            ' Set the basic voice properties
            Voice.Rate = (varRate - 5) * 2            ' Set the Rate for +-10
            Voice.Volume = varVolume * 10
            ' The stored speak flags are used here, so with SVSF_Async True this call returns at
            ' once. The following wait is therefore what keeps the file from being closed before
            ' synthesis ends.
            Voice.Speak(Spdata, makeSpeakFlag())
            ' Wait until its done
            Voice.WaitUntilDone(msTimeOut)
            ' If the timeout expires first, the file is closed with only part of the speech in it
            ' and the method still returns 0.
            SpFs.Close()
        Catch ex As Exception
            SpFs.Close()
            Cursor = Cursors.Default
            ' The file has been opened by this point, so it is closed here as well.
            Return (-2)    ' 生成失敗は-2
        End Try
        Cursor = Cursors.Default
        Return (0)
    End Function

    '  Wave File　を　Voice に Speakさせる
    Public Sub WaveFilePlay(ByVal szWaveFile As String)
        ' A timeout of 0 makes the two-argument overload return right after queuing, without
        ' waiting.
        WaveFilePlay(szWaveFile, 0)
    End Sub
    ''' <summary>
    ''' Plays a wave file through the shared voice, so the event and meter handlers fire during
    ''' playback. The file's header size is worked out, the whole file is loaded into a SAPI memory
    ''' stream, and that stream is positioned at the start of the audio data.
    ''' </summary>
    Public Sub WaveFilePlay(ByVal szWaveFile As String, ByVal msTimeOut As Integer)
        Dim Pos As Integer
        Dim sfs As New SpFileStream
        Dim sms As New SpMemoryStream
        Try
            sfs.Open(szWaveFile, SpeechLib.SpeechStreamFileMode.SSFMOpenForRead, False)
            ' The memory stream takes the file's format so SAPI interprets the raw bytes the same
            ' way.
            sms.Format = sfs.Format
            ' ヘッダの大きさを得る
            Pos = sfs.Seek(0, SpeechLib.SpeechStreamSeekPositionType.SSSPTRelativeToEnd)
            sfs.Close()
            Dim fs As New IO.FileStream(szWaveFile, IO.FileMode.Open, IO.FileAccess.Read)
            Dim data(fs.Length - 1) As Byte
            fs.Read(data, 0, data.Length)
            ' The end position reported by the SAPI stream counts only audio data, so subtracting
            ' it from the raw file length leaves the header size. Example: a 44,100-byte file
            ' holding 44,056 data bytes gives Pos = 44.
            Pos = fs.Length - Pos
            fs.Close()
            sms.SetData(data)
            ' Skipping the header keeps its bytes from being played as sound.
            sms.Seek(Pos, SpeechLib.SpeechStreamSeekPositionType.SSSPTRelativeToStart)
        Catch ex As Exception
            sfs = Nothing
            sms = Nothing
            Return
        End Try
        Try
            Voice.EventInterests = makeEventFlag()
            ' イベント設定
            Voice.AlertBoundary = varAlertflg
            Voice.SpeakStream(sms, makeSpeakFlag())
            ' Playback continues asynchronously after this early return; it depends on the
            ' SVSF_Async setting whether it was queued or already finished.
            If msTimeOut = 0 Then Return
            Voice.WaitUntilDone(msTimeOut)
            sfs = Nothing
            sms = Nothing
        Catch ex As Exception
            sfs = Nothing
            sms = Nothing
        End Try
    End Sub

    Public Sub SpeakReset()   ' スピークをすべて解除する。

        Try
            ' Speaking an empty string with the purge flag set discards everything queued on the
            ' shared voice, and the async flag keeps the call from blocking.
            Voice.Speak("", SpeechLib.SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechLib.SpeechVoiceSpeakFlags.SVSFPurgeBeforeSpeak)
        Catch ex As Exception

        End Try
        ' The meter is cleared by hand, because purging does not raise a final audio-level event
        ' that would reset it.
        varAudioLevel = 0
        Me.Invalidate()

    End Sub

    Public Sub SpeakPause()  ' スピーク一時停止

        ' SAPI pauses at the next alert boundary, which Speak sets from AlertBoundary.
        Voice.Pause()

    End Sub

    Public Sub SpeakSkip(ByVal n As Integer)              ' スキップする
        ' Skip some sentences
        Voice.Skip("Sentence", n)

    End Sub
    Public Function WaitUntilDone() As Boolean
        ' -1 waits without a time limit. The result is True once speech has finished and False if
        ' the wait timed out.
        Return Voice.WaitUntilDone(-1)
    End Function

    Public Function WaitUntilDone(ByVal msTimeOut As Integer) As Boolean
        Return Voice.WaitUntilDone(msTimeOut)
    End Function
    Public Function GetCompleteEventHandle() As Long
        ' Returns SAPI's native speak-complete event handle as a number, for callers that wait on
        ' it outside .NET.
        Return (Voice.SpeakCompleteEvent)
    End Function

    Public Sub DisplayUI()
        ' An empty word means the engine's dialog opens without a word filled in.
        DisplayUI("")
    End Sub
    ' 
    Public Sub DisplayUI(ByVal Tango As String)

        Dim Engine As String = "EngineProperties"
        Dim R As Integer
        Dim V As Integer
        Dim Paramater As String
        Dim Hd As Integer
        Try
            ' The engine dialog is opened only if the installed engine reports support for this UI
            ' type; otherwise nothing happens.
            If Voice.IsUISupported(Engine) Then
                R = Voice.Rate
                V = Voice.Volume
                ' Words longer than 32 characters are cut to their first 32 before being passed.
                If Tango.Length > 32 Then                      ' 32文字以上なら切り出す
                    Tango = Tango.Substring(0, 32)
                End If
                ' The parameter carries the voice's current SAPI rate and volume. Example: rate 2,
                ' volume 70 and word "abc" give "$$$CSD$$$:2,70,0:abc".
                Paramater = "$$$CSD$$$:" + R.ToString + "," + V.ToString + ",0:" + Tango
                ' The current foreground window is used as the dialog's parent window.
                Hd = GetForegroundWindow()
                Voice.DisplayUI(Hd, "辞書登録", Engine, Paramater)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Lists every voice in constructor order, so a combo index equals a voice index and can be
    ''' passed back through VoiceName.
    ''' </summary>
    Public Sub GetNameToComboBoxA(ByVal combo As ComboBox)
        Dim I As Integer
        combo.Items.Clear()
        For I = 0 To varVoiceCnt - 1              ' Number of voices '
            combo.Items.Add(DtVoicesName(I))
        Next
        combo.SelectedIndex = varVoiceNameIndex
    End Sub
    Public Sub GetNameToComboBox(ByVal combo As ComboBox)
        GetNameToComboBox(combo, ENUMGENDER.Both)
    End Sub


    ''' <summary>
    ''' Lists only voices of the requested gender. The selection is mapped from the voice's index in
    ''' the full list to its position in the filtered list.
    ''' </summary>
    Public Sub GetNameToComboBox(ByVal combo As ComboBox, ByVal Gender As ENUMGENDER)
        Dim I As Integer
        Dim Cnt As Integer = 0
        Dim idx As Integer = 0
        ' Number of voices '
        combo.Items.Clear()
        Try
            For I = 0 To varVoiceCnt - 1
                If Gender = ENUMGENDER.Both Then   ' Both
                    combo.Items.Add(DtVoicesName(I))
                    ' Example: genders Male, Female, Male with current voice 2 and filter Male
                    ' give items at positions 0 and 1, so idx = 1.
                    If I = varVoiceNameIndex Then idx = Cnt
                    Cnt += 1
                End If
                If Gender = ENUMGENDER.Male AndAlso (DtVoicesGender(I) = "Male") Then   ' Male
                    combo.Items.Add(DtVoicesName(I))
                    If I = varVoiceNameIndex Then idx = Cnt
                    Cnt += 1
                End If
                If Gender = ENUMGENDER.Female AndAlso (DtVoicesGender(I) = "Female") Then   ' Female
                    combo.Items.Add(DtVoicesName(I))
                    If I = varVoiceNameIndex Then idx = Cnt
                    Cnt += 1
                End If
            Next
            ' If the current voice was filtered out, idx stays 0 and the first listed voice is
            ' selected. Any exception from the combo box is swallowed.
            combo.SelectedIndex = idx
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Meter handling comes first and does not depend on Event_AudioLevel, so the bar moves even
    ''' when no .NET event is raised.
    ''' </summary>
    Private Sub Voice_AudioLevel(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal AudioLevel As Integer) Handles Voice.AudioLevel

        Dim e As New AudioLevelEventArgs
        If varMeterDisplay = True Then         ' Show Meter
            varAudioLevel = AudioLevel
            Me.Invalidate()
        End If
        ' The event-args object is created before this check, but nothing is raised unless the
        ' caller asked for audio-level events.
        If varSVEAudioLevel = False Then Return
        e.AudioLevel = AudioLevel
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        RaiseEvent AudioLevel(Me, e)

    End Sub

    Private Sub Voice_Bookmark(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Bookmark As String, ByVal BookmarkId As Integer) Handles Voice.Bookmark

        ' This and the other handlers below raise their events unconditionally. Which of them fire
        ' at all is decided by the EventInterests mask set at Speak or WaveFilePlay time.
        Dim e As New BookmarkEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.Bookmark = Bookmark
        e.BookmarkId = BookmarkId
        RaiseEvent Bookmark(Me, e)

    End Sub

    Private Sub Voice_EndStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles Voice.EndStream

        Dim e As New EndStreamEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        RaiseEvent EndStream(Me, e)

    End Sub

    Private Sub Voice_EnginePrivate(ByVal StreamNumber As Integer, ByVal StreamPosition As Integer, ByVal EngineData As Object) Handles Voice.EnginePrivate

        Dim e As New EnginePrivateEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.EngineData = EngineData
        RaiseEvent EnginePrivate(Me, e)

    End Sub

    Private Sub Voice_Phoneme(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Duration As Integer, ByVal NextPhoneId As Short, ByVal Feature As SpeechLib.SpeechVisemeFeature, ByVal CurrentPhoneId As Short) Handles Voice.Phoneme

        Dim e As New PhonemeEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.Duration = Duration
        e.NextPhoneId = NextPhoneId
        e.Feature = Feature
        e.CurrentPhoneId = CurrentPhoneId
        RaiseEvent Phoneme(Me, e)

    End Sub

    Private Sub Voice_Sentence(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer) Handles Voice.Sentence

        Dim e As New SentenceEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.CharacterPosition = CharacterPosition
        e.Length = Length
        RaiseEvent Sentence(Me, e)

    End Sub

    Private Sub Voice_StartStream(ByVal StreamNumber As Integer, ByVal StreamPosition As Object) Handles Voice.StartStream

        Dim e As New StartStreamEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        RaiseEvent StartStream(Me, e)

    End Sub

    Private Sub Voice_Viseme(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal Duration As Integer, ByVal NextVisemeId As SpeechLib.SpeechVisemeType, ByVal Feature As SpeechLib.SpeechVisemeFeature, ByVal CurrentVisemeId As SpeechLib.SpeechVisemeType) Handles Voice.Viseme

        Dim e As New VisemeEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.Duration = Duration
        e.NextVisemeId = NextVisemeId
        e.Feature = Feature
        e.CurrentVisemeId = CurrentVisemeId
        RaiseEvent Viseme(Me, e)

    End Sub

    Private Sub Voice_VoiceChange(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal VoiceObjectToken As SpeechLib.SpObjectToken) Handles Voice.VoiceChange

        Dim e As New VoiceChangeEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        ' The token's "name" attribute is the same string the constructor stores in DtVoicesName.
        e.VoiceObjectName = VoiceObjectToken.GetAttribute("name")
        RaiseEvent VoiceChange(Me, e)

    End Sub

    Private Sub Voice_Word(ByVal StreamNumber As Integer, ByVal StreamPosition As Object, ByVal CharacterPosition As Integer, ByVal Length As Integer) Handles Voice.Word

        Dim e As New WordEventArgs
        e.StreamNumber = StreamNumber
        e.StreamPosition = StreamPosition
        e.CharacterPosition = CharacterPosition
        e.Length = Length
        RaiseEvent Word(Me, e)
    End Sub

    ''' <summary>
    ''' Draws a one-pixel black frame with the level bar inside it. The bar is sized by
    ''' varAudioLevel as a percentage of the inner length, filled with the volume color, and the
    ''' rest is filled with the background color.
    ''' </summary>
    Private Sub DTSapiC_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim g As Graphics = Me.CreateGraphics
        Dim _width As Integer
        Dim _height As Integer
        Dim Y As Integer
        Dim X As Integer
        Dim t As New SolidBrush(Color.White)
        _width = Me.Width - 2
        _height = Me.Height - 2
        t.Color = varColVol
        If varMeterStyle = METERSTYLE.Horizontal Then

            ' Example: a 102-pixel-wide control gives _width 100; at level 50, X = 98*50/100 + 1 =
            ' 50. At level 0, X is still 1, so a one-pixel strip of the volume color remains.
            X = CType(((_width - 2) * varAudioLevel / 100.0) + 1, Integer)
            If varMeterGradientBrush = False Then
                ' Solid mode: volume color from the left edge for X pixels, then the background
                ' color from X to the right edge.
                g.FillRectangle(t, 1, 1, X, _height - 1)
                t.Color = varColBack
                g.FillRectangle(t, (X), 1, (_width - X - 1), _height - 1)
            Else
                Dim rect As New Rectangle(1, 1, X, _height - 1)
                Dim c1 As Color = varColBack
                Dim c2 As Color = t.Color
                ' The gradient runs from the volume color at the left to the background color at
                ' the right of the filled part only. The rest is filled solid with the background
                ' color.
                Dim br As New Drawing2D.LinearGradientBrush(rect, c2, c1, Drawing2D.LinearGradientMode.Horizontal)
                g.FillRectangle(br, rect)
                br.Dispose()
                t.Color = c1
                g.FillRectangle(t, (X), 1, (_width - X - 1), _height - 1)
            End If
        Else
            ' Vertical bars grow upward: Y is the filled height, measured from the bottom edge.
            ' Example: _height 100 at level 25 gives Y = 98*25/100 + 1 = 25.5, which rounds to 26.
            Y = CType(((_height - 2) * varAudioLevel / 100.0) + 1, Integer)
            If varMeterGradientBrush = False Then
                g.FillRectangle(t, 1, (_height - Y), (_width - 1), Y)
                t.Color = varColBack
                g.FillRectangle(t, 1, 1, (_width - 1), (_height - Y - 1))
            Else
                Dim rect As New Rectangle(1, (_height - Y), (_width - 1), Y)
                Dim c1 As Color = varColBack
                Dim c2 As Color = t.Color
                ' The colors are reversed relative to the horizontal case, so the background color
                ' is at the top and the volume color at the bottom.
                Dim br As New Drawing2D.LinearGradientBrush(rect, c1, c2, Drawing2D.LinearGradientMode.Vertical)
                g.FillRectangle(br, rect)
                br.Dispose()
                t.Color = c1
                g.FillRectangle(t, 1, 1, (_width - 1), (_height - Y - 1))
            End If
        End If
        ' The frame is drawn last so the fills cannot cover it.
        g.DrawRectangle(Pens.Black, 0, 0, _width, _height)
        t.Dispose()
        g.Dispose()

    End Sub

#Region "親クラスでのプロパティーを隠す"
    ''' <summary>
    ''' The overrides in this region only forward to the base class. Browsable(False) hides these
    ''' inherited properties from the designer's property grid.
    ''' </summary>
    <Browsable(False)> _
      Overrides Property AllowDrop() As Boolean
        Get
            AllowDrop = MyBase.AllowDrop
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AllowDrop = Value
        End Set
    End Property

    <Browsable(False)> _
    Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            BackgroundImage = MyBase.BackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            MyBase.BackgroundImage = Value
        End Set
    End Property
    <Browsable(False)> _
     Overrides Property BackColor() As System.Drawing.Color
        Get
            BackColor = MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
        End Set
    End Property
    <Browsable(False)> _
    Overrides Property AutoScroll() As Boolean
        Get
            AutoScroll = MyBase.AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoScroll = Value
        End Set
    End Property
    <Browsable(False)> _
      Overrides Property BindingContext() As System.Windows.Forms.BindingContext
        Get
            BindingContext = MyBase.BindingContext
        End Get
        Set(ByVal Value As System.Windows.Forms.BindingContext)
            MyBase.BindingContext = Value
        End Set
    End Property

    <Browsable(False)> _
 Overrides Property ContextMenu() As System.Windows.Forms.ContextMenu
        Get
            ContextMenu = MyBase.ContextMenu
        End Get
        Set(ByVal Value As System.Windows.Forms.ContextMenu)
            MyBase.ContextMenu = Value
        End Set
    End Property

    <Browsable(False)> _
    Overrides Property ForeColor() As System.Drawing.Color
        Get
            ForeColor = MyBase.ForeColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.ForeColor = Value
        End Set
    End Property

    <Browsable(False)> _
 Overrides Property RightToLeft() As System.Windows.Forms.RightToLeft
        Get
            RightToLeft = MyBase.RightToLeft
        End Get
        Set(ByVal Value As System.Windows.Forms.RightToLeft)
            MyBase.RightToLeft = Value
        End Set
    End Property
    <Browsable(False)> _
    Public Overrides Property Font() As System.Drawing.Font
        Get
            Font = MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
        End Set
    End Property

    <Browsable(False)> _
    Protected Overrides ReadOnly Property DefaultImeMode() As System.Windows.Forms.ImeMode
        Get
            Return MyBase.DefaultImeMode
        End Get
    End Property
    <Browsable(False)> _
       Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Return MyBase.CreateParams
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Filter for GetNameToComboBox. Both lists every voice; Male and Female match the token's
    ''' gender attribute exactly.
    ''' </summary>
    Enum ENUMGENDER
        Both
        Male
        Female
    End Enum
    ''' <summary>
    ''' Chosen by Meter_Style, it selects the horizontal or vertical branch of the Paint handler.
    ''' </summary>
    Enum METERSTYLE
        Horizontal
        Vertical
    End Enum

    '  for ソースコードナビゲータ

    Public Enum SpeechAudioFormatType
        ''' <summary>
        ''' The nested enums from here on shadow the SpeechLib types of the same names inside this
        ''' class, with matching numeric values. Option Strict Off lets them be assigned to SAPI
        ''' properties directly.
        ''' </summary>
        SAFT8kHz8BitMono = 4
        SAFT8kHz8BitStereo = 5
        SAFT8kHz16BitMono = 6
        SAFT8kHz16BitStereo = 7
        SAFT11kHz8BitMono = 8
        SAFT11kHz8BitStereo = 9
        SAFT11kHz16BitMono = 10
        SAFT11kHz16BitStereo = 11
        SAFT12kHz8BitMono = 12
        SAFT12kHz8BitStereo = 13
        SAFT12kHz16BitMono = 14
        SAFT12kHz16BitStereo = 15
        SAFT16kHz8BitMono = 16
        SAFT16kHz8BitStereo = 17
        SAFT16kHz16BitMono = 18
        SAFT16kHz16BitStereo = 19
        SAFT22kHz8BitMono = 20
        SAFT22kHz8BitStereo = 21
        SAFT22kHz16BitMono = 22
        SAFT22kHz16BitStereo = 23
        SAFT24kHz8BitMono = 24
        SAFT24kHz8BitStereo = 25
        SAFT24kHz16BitMono = 26
        SAFT24kHz16BitStereo = 27
        SAFT32kHz8BitMono = 28
        SAFT32kHz8BitStereo = 29
        SAFT32kHz16BitMono = 30
        SAFT32kHz16BitStereo = 31
        SAFT44kHz8BitMono = 32
        SAFT44kHz8BitStereo = 33
        SAFT44kHz16BitMono = 34
        SAFT44kHz16BitStereo = 35
        SAFT48kHz8BitMono = 36
        SAFT48kHz8BitStereo = 37
        SAFT48kHz16BitMono = 38
        SAFT48kHz16BitStereo = 39
    End Enum

    ''' <summary>
    ''' Typed result of STS_RunningState.
    ''' </summary>
    Public Enum SpeechRunState
        SRSEDone = 1
        SRSEIsSpeaking = 2
    End Enum

    Public Enum SpeechVisemeFeature
        SVF_None = 0
        SVF_Stressed = 1
        SVF_Emphasis = 2
    End Enum

    Public Enum SpeechVisemeType
        SVP_0 = 0
        SVP_1 = 1
        SVP_2 = 2
        SVP_3 = 3
        SVP_4 = 4
        SVP_5 = 5
        SVP_6 = 6
        SVP_7 = 7
        SVP_8 = 8
        SVP_9 = 9
        SVP_10 = 10
        SVP_11 = 11
        SVP_12 = 12
        SVP_13 = 13
        SVP_14 = 14
        SVP_15 = 15
        SVP_16 = 16
        SVP_17 = 17
        SVP_18 = 18
        SVP_19 = 19
        SVP_20 = 20
        SVP_21 = 21
    End Enum

    Public Enum SpeechVoiceEvents
        SVEStartInputStream = 2
        SVEEndInputStream = 4
        SVEVoiceChange = 8
        SVEBookmark = 16
        SVEWordBoundary = 32
        SVEPhoneme = 64
        SVESentenceBoundary = 128
        SVEViseme = 256
        SVEAudioLevel = 512
        SVEPrivate = 32768
        ''' <summary>
        ''' Equals the OR of every flag above: 2+4+8+16+32+64+128+256+512 = 1022, plus 32768 gives
        ''' 33790.
        ''' </summary>
        SVEAllEvents = 33790
    End Enum

    Public Enum SpeechVoicePriority
        SVPNormal = 0
        SVPAlert = 1
        SVPOver = 2
    End Enum


    ''' <summary>
    ''' Win32 call that supplies the parent window handle for DisplayUI.
    ''' </summary>
    <DllImport("user32.dll")> _
    Private Shared Function GetForegroundWindow() As Integer
    End Function
    ''' <summary>
    '''  呼ばれたい短いテキスト
    ''' </summary>
    Public Class VoiceNameConverter
        Inherits StringConverter
        ''' <summary>
        ''' Turns on the dropdown of voice names for VoiceName in the property grid.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function
        '標準値のコレクションを返すにはこのメソッドをオーバーライドする
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' A throwaway control is built only to run the constructor's voice enumeration, and it
            ' is disposed once the names are copied into the collection.
            Dim _t As New DTtts()
            GetStandardValues = New StandardValuesCollection(_t.DtVoicesName)
            _t.Dispose()
        End Function
        '標準値のリストのみを許可する
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            ' False keeps the dropdown non-exclusive, so names not in the list can still be typed
            ' in.
            Return False
        End Function
    End Class

End Class
