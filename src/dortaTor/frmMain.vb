Namespace dortaTor
Public Class frmMain
    Private m_Client As Net.Sockets.UDPClient = New Net.Sockets.UDPClient()
    Private m_EndPoint As Net.IPEndPoint = New Net.IPEndPoint(Net.IPAddress.Parse(My.Settings.DiscoveryAddress), 20555)
    Private m_Server As DesktopCapture.CaptureServer

    Private m_HostName() As Byte = New Byte() {}
    Private m_Process As Process

    Public Sub New()
        InitializeComponent()

        _SaveTurboJPEG()
    End Sub

    Private Sub _SaveTurboJPEG()
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then

            Dim dir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\calneRelCaptureServer"
            If Not IO.Directory.Exists(dir) Then
                IO.Directory.CreateDirectory(dir)
            End If

            Kernel32.SetDllDirectory(dir)

            Dim f As String = dir & "\turbojpeg.dll"
            If Not IO.File.Exists(f) Then
                IO.File.WriteAllBytes(f, My.Resources.turbojpeg)
            End If
        End If
    End Sub

    Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If Not m_Server Is Nothing Then
            m_Server.Dispose()
        End If

        If Not m_Process Is Nothing Then
            m_Process.Kill()
        End If

        Application.Exit()
        Environment.Exit(0)
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            m_Server = New DesktopCapture.CaptureServer()
            m_HostName = System.Text.Encoding.ASCII.GetBytes(Net.Dns.GetHostName())
            Me.Text = "calneRel Desktop Capture " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()


            If System.Environment.OSVersion.Platform <> PlatformID.Win32NT Then
                CG.PreventSleep()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Me.Close()
        End Try
    End Sub


    Private Sub timUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timUpdate.Tick
        m_Client.Send(m_HostName, m_HostName.Length, m_EndPoint)
    End Sub

    Private Sub timFPS_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timFPS.Tick
        Me.lblFPS.Text = DesktopCapture.CaptureServer.FPS & " FPS"
        DesktopCapture.CaptureServer.FPS = 0
    End Sub
End Class
End Namespace
