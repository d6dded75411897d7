Namespace dortaTorLibrary
    ''' <summary>
    ''' The capture server as the Mac edition runs it: Start and Stop, the clients connected now and
    ''' the frames captured in the last second.
    ''' </summary>
    Public Class DesktopCaptureServer
        Private m_Server As dortaTor.DesktopCapture.CaptureServer
        Private m_Timer As Threading.Timer
        Private m_FPS As Integer

        Public Sub Start()
            m_Server = New dortaTor.DesktopCapture.CaptureServer()
            m_Timer = New Threading.Timer(AddressOf _CountFPS, Nothing, 1000, 1000)
        End Sub

        Private Sub _CountFPS(ByVal state As Object)
            m_FPS = dortaTor.DesktopCapture.CaptureServer.FPS
            dortaTor.DesktopCapture.CaptureServer.FPS = 0
        End Sub

        Public Sub [Stop]()
            If Not m_Timer Is Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
            If Not m_Server Is Nothing Then
                m_Server.Dispose()
                m_Server = Nothing
            End If
        End Sub

        Public ReadOnly Property Connections As Integer
            Get
                If m_Server Is Nothing Then Return 0
                Return m_Server.Connections
            End Get
        End Property

        Public ReadOnly Property FPS As Integer
            Get
                Return m_FPS
            End Get
        End Property
    End Class
End Namespace
