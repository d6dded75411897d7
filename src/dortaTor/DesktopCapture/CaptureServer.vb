Namespace dortaTor.DesktopCapture

    Public Class CaptureServer
        Implements IDisposable

        Private WithEvents m_Protocol As SimpleProtocol
        Private m_Capture As IScreenCapture
        Private m_AudioClients() As AudioStreamerClient = New AudioStreamerClient() {}
        ''' <summary>
        ''' Guards m_AudioClients, whose array is replaced on each change.
        ''' </summary>
        Private m_AudioLock As New LockObject()
        ''' <summary>
        ''' Guards m_Capture from its check to its use, against a Setup or Stop of another client.
        ''' </summary>
        Private m_CaptureLock As New LockObject()
        Private m_Info As IScreenInfo
        Private Shared m_FPS As Integer

        Public Shared Property FPS As Integer
            Get
                Return m_FPS
            End Get
            Set(ByVal value As Integer)
                m_FPS = value
            End Set
        End Property

        ''' <summary>
        ''' The number of protocol clients connected now.
        ''' </summary>
        Public ReadOnly Property Connections As Integer
            Get
                Return m_Protocol.Connections
            End Get
        End Property

        Public Sub New()
            m_Protocol = New SimpleProtocol(20555)

            If _IsWin() Then
                m_Info = New ScreenInfo()
            Else
                m_Info = New ScreenInfoOSX()
            End If
        End Sub

        Private Function _IsWin() As Boolean
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Function

        Private Function _GetAudioClient(ByVal s As SimpleProtocol) As AudioStreamerClient

            For Each c As AudioStreamerClient In m_AudioClients
                If ReferenceEquals(c.Client, s) Then
                    Return c
                End If
            Next
            Return Nothing
        End Function

        Private Sub _AddAudioClient(ByVal s As SimpleProtocol)
            SyncLock m_AudioLock
                Dim clients As New List(Of AudioStreamerClient)()

                Dim c As AudioStreamerClient

                For Each c In m_AudioClients
                    clients.Add(c)
                Next

                clients.Add(New AudioStreamerClient(s))

                m_AudioClients = clients.ToArray()
            End SyncLock
        End Sub

        Private Sub _RemoveAudioClient(ByVal s As SimpleProtocol)

            SyncLock m_AudioLock
                Dim clients As New List(Of AudioStreamerClient)()

                Dim c As AudioStreamerClient
                For Each c In m_AudioClients
                    If (ReferenceEquals(c.Client, s)) Then
                        c.Dispose()
                    Else
                        clients.Add(c)
                    End If
                Next

                m_AudioClients = clients.ToArray()
            End SyncLock
        End Sub

        Private Sub m_Protocol_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Protocol.Closed
            Dim s As SimpleProtocol = CType(sender, SimpleProtocol)
            If Not s Is Nothing Then
                _RemoveAudioClient(s)
            End If
        End Sub

        Private Sub m_Protocol_ResponseReceived(ByVal sender As Object, ByVal e As SimpleProtocolArgs) Handles m_Protocol.ResponseReceived

            Try

                Dim s As SimpleProtocol = CType(sender, SimpleProtocol)
                e.Response = True
                e.Success = False
                Select Case e.Name
                    Case "Setup"

                        Dim f As Setup = CType(e.GetObject(GetType(Setup)), Setup)

                        SyncLock m_CaptureLock
                            Dim old As IScreenCapture = m_Capture
                            If (_IsWin()) Then
                                m_Capture = New ScreenCapture(f.Window, f.Rectangle, f.ShowCursor, CType(f.CompressionFormat, Compression))
                            Else
                                m_Capture = New ScreenCaptureOSX(f.Window, f.Rectangle, f.ShowCursor, CType(f.CompressionFormat, Compression))
                            End If

                            If Not old Is Nothing Then
                                old.Dispose()
                            End If
                        End SyncLock

                        e.Success = True
                        e.Message = "Setup Successful"

                    Case "Capture"

                        SyncLock m_CaptureLock
                            If Not m_Capture Is Nothing Then

                                SyncLock m_Capture

                                    Dim r As CaptureResult = m_Capture.GetCompressed()
                                    If Not r Is Nothing Then
                                        e.Response = False
                                        Dim args() As String = New String() {CStr(r.Rectangle.Width), CStr(r.Rectangle.Height)}
                                        Dim a As New SimpleProtocolArgs("Capture", args, r.Buffer)
                                        s.Send(a)
                                    Else
                                        e.Success = True
                                        e.Message = "Not Ready"
                                    End If
                                End SyncLock
                            Else
                                e.Message = "Capture Has Not Been Setup"
                            End If
                        End SyncLock

                    Case "Windows"

                        e.Response = False
                        s.Send("Windows", Nothing, m_Info.GetWindows())

                    Case "Displays"

                        e.Response = False
                        s.Send("Displays", Nothing, m_Info.GetDisplays())

                    Case "AudioSupport"

                        e.Success = False
                        If _IsWin() Then


                            If (Environment.OSVersion.Version > New Version(6, 1, 0)) Then
                                e.Success = True
                                e.Message = "Audio Supported"
                            Else
                                e.Message = "Audio Not Supported"
                            End If
                        Else
                            e.Message = "Audio Not Supported"
                        End If

                    Case "BeginAudio"

                        If _IsWin() Then
                            Dim ac As AudioStreamerClient = _GetAudioClient(s)
                            If (ac Is Nothing) Then
                                _AddAudioClient(s)
                            End If
                            e.Success = True
                            e.Message = "Audio Started"
                        Else
                            e.Message = "Audio Not Supported"
                        End If

                    Case "EndAudio"
                        If _IsWin() Then
                            _RemoveAudioClient(s)
                            e.Success = True
                            e.Message = "Audio Ended"
                        Else
                            e.Message = "Audio Not Supported"
                        End If

                    Case "Stop"
                        SyncLock m_CaptureLock
                            If Not m_Capture Is Nothing Then
                                m_Capture.Dispose()
                                m_Capture = Nothing
                            End If
                        End SyncLock

                        e.Success = True
                        e.Message = "Stopped Successfully"

                    Case "Exit"

                        e.Response = False
                        s.Shutdown()

                    Case "Version"

                        Dim v As New VersionInfo()
                        v.Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                        v.OSVersion = System.Environment.OSVersion.Version.ToString()
                        v.OSPlatform = System.Environment.OSVersion.Platform.ToString()
                        e.Response = False
                        s.Send("Version", Nothing, v)

                    Case Else

                        e.Message = "Invalid Command"

                End Select

            Catch ex As Exception

                e.Response = True
                e.Success = False
                e.Message = ex.Message.Replace(vbCrLf, " ")

            End Try
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' dispose managed state (managed objects).
                    If Not m_Protocol Is Nothing Then
                        m_Protocol.Dispose()
                    End If

                    If Not m_Capture Is Nothing Then
                        m_Capture.Dispose()
                    End If

                    For Each c As AudioStreamerClient In m_AudioClients
                        c.Dispose()
                    Next
                End If

            End If
            Me.disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
