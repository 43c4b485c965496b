' Stand-in for SAPI's SpeechLib: the enums that DTtts.vb and this stand-in use, with SAPI's values.
' Only the members used are declared; other values are reached through CType.

Public Enum SpeechAudioFormatType
    ''' <summary>
    ''' 4 + 4 x rate step + 2 for 16 bit + 1 for stereo (see SpAudioFormat).
    ''' </summary>
    SAFT22kHz16BitMono = 22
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
End Enum

Public Enum SpeechVoiceSpeakFlags
    SVSFlagsAsync = 1
    SVSFPurgeBeforeSpeak = 2
    SVSFIsFilename = 4
    SVSFIsXML = 8
    SVSFNLPSpeakPunc = 64
End Enum

Public Enum SpeechVoicePriority
    SVPNormal = 0
End Enum

Public Enum SpeechRunState
    SRSEDone = 1
    SRSEIsSpeaking = 2
End Enum

Public Enum SpeechVisemeFeature
    SVF_None = 0
End Enum

''' <summary>
''' Viseme ids 0 to 21.
''' </summary>
Public Enum SpeechVisemeType
    SVP_0 = 0
End Enum

Public Enum SpeechStreamFileMode
    SSFMOpenForRead = 0
    SSFMCreateForWrite = 3
End Enum

Public Enum SpeechStreamSeekPositionType
    SSSPTRelativeToStart = 0
    SSSPTRelativeToEnd = 2
End Enum
