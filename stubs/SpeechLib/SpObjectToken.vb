' Stand-in for SAPI's SpeechLib: a voice token, one line of Voices.txt, the stand-in's registry of
' installed voices.

''' <summary>
''' A voice as GetVoices lists it.
''' </summary>
Public Interface ISpeechObjectToken
End Interface

Public Interface ISpObjectToken
    Function GetAttribute(ByVal AttributeName As String) As String
End Interface

Public Class SpObjectToken
    Implements ISpeechObjectToken, ISpObjectToken

    Private ReadOnly attributes As Dictionary(Of String, String)

    ''' <summary>
    ''' line: the voice's attributes as Key=Value;Key=Value.
    ''' </summary>
    Friend Sub New(ByVal line As String)
        attributes = Parse(line)
    End Sub

    ''' <summary>
    ''' The attribute's value, its name compared without case; "" when absent.
    ''' </summary>
    Public Function GetAttribute(ByVal AttributeName As String) As String Implements ISpObjectToken.GetAttribute
        Dim value As String = Nothing
        attributes.TryGetValue(AttributeName, value)
        Return If(value, "")
    End Function

    ''' <summary>
    ''' True when the voice has every Key=Value of the filter; "" matches every voice.
    ''' </summary>
    Friend Function Matches(ByVal filter As String) As Boolean
        Return Parse(filter).All(Function(pair) GetAttribute(pair.Key) = pair.Value)
    End Function

    Private Shared Function Parse(ByVal text As String) As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each pair In text.Split(";"c)
            Dim at = pair.IndexOf("="c)
            If at > 0 Then found(pair.Substring(0, at).Trim()) = pair.Substring(at + 1).Trim()
        Next
        Return found
    End Function
End Class
