Namespace dortaTor
Partial Public Class AudioStreamerClient

    ''' <summary>
    ''' Until m_Exit, streams the machine's playback audio (WASAPI loopback) to m_Client as
    ''' "Audio encoding rate channels bits length" messages with the samples as data.
    ''' </summary>
    Private Sub _Thread()
        Using capture As New NAudio.Wave.WasapiLoopbackCapture()
            Dim format As NAudio.Wave.WaveFormat = capture.WaveFormat
            Dim args() As String = New String() {format.Encoding.ToString(), CStr(format.SampleRate), CStr(format.Channels), CStr(format.BitsPerSample)}
            AddHandler capture.DataAvailable, Sub(sender As Object, e As NAudio.Wave.WaveInEventArgs)
                                                  If e.BytesRecorded > 0 And Not m_Exit Then
                                                      Dim samples(e.BytesRecorded - 1) As Byte
                                                      Array.Copy(e.Buffer, samples, e.BytesRecorded)
                                                      Try
                                                          m_Client.Send(New SimpleProtocolArgs("Audio", args, samples))
                                                      Catch ex As Exception
                                                          m_Exit = True
                                                      End Try
                                                  End If
                                              End Sub
            capture.StartRecording()
            Do Until m_Exit
                Threading.Thread.Sleep(10)
            Loop
            capture.StopRecording()
        End Using
    End Sub
End Class
End Namespace
