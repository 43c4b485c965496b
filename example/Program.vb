' The example program: one form with the DTtts control (its level meter), a voice list, a text box,
' and buttons to speak, to save the speech as a WAV file and to play that file.
Module Program
    Sub Main()
        Application.Run(New ExampleForm)
    End Sub
End Module

Public Class ExampleForm
    Inherits Form

    Private ReadOnly tts As New DTtts
    Private ReadOnly voices As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly spokenText As New TextBox With {.Text = "こんにちは。今日はいい天気です。", .Width = 300}
    Private ReadOnly result As New Label With {.AutoSize = True}
    Private ReadOnly waveFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example.wav")

    Public Sub New()
        Text = "DTtts example"
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        Dim speakButton As New Button With {.Text = "Speak"}
        Dim saveButton As New Button With {.Text = "Save WAV"}
        Dim playButton As New Button With {.Text = "Play WAV"}
        panel.Controls.AddRange(New Control() {tts, voices, spokenText, speakButton, saveButton, playButton, result})
        Controls.Add(panel)

        tts.GetNameToComboBox(voices)
        AddHandler voices.SelectedIndexChanged, Sub() tts.VoiceName = CStr(voices.SelectedItem)
        AddHandler speakButton.Click, Sub() tts.Speak(spokenText.Text)
        AddHandler saveButton.Click, Sub() result.Text = "WaveFileMake: " & tts.WaveFileMake(waveFile, spokenText.Text)
        AddHandler playButton.Click, Sub() tts.WaveFilePlay(waveFile)
    End Sub
End Class
