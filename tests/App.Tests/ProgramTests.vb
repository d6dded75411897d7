Imports System.Runtime.InteropServices
Imports dortaTor

''' <summary>
''' The desktop capture program: frmMain in this process, and App.exe started as a user starts it.
''' Both point the discovery address at 127.0.0.1 first.
''' </summary>
Public Class ProgramTests

    Private Shared Function Title() As String
        Return "calneRel Desktop Capture " & GetType(frmMain).Assembly.GetName().Version.ToString()
    End Function

    <Fact>
    Public Sub The_window_announces_the_host_and_counts_frames_each_second()
        Dim t As Type = GetType(frmMain).Assembly.GetType("My.MySettings")
        Dim settings As Configuration.ApplicationSettingsBase = CType(t.GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        settings("DiscoveryAddress") = "127.0.0.1"
        Assert.Equal("127.0.0.1", settings("DiscoveryAddress"))

        Using udp As New Net.Sockets.UdpClient(New Net.IPEndPoint(Net.IPAddress.Loopback, 20555))
            udp.Client.ReceiveTimeout = 2000
            Dim form As frmMain = Show(Function() New frmMain())
            Try
                Assert.Equal(Title(), form.Text)
                Dim from As New Net.IPEndPoint(Net.IPAddress.Any, 0)
                Assert.Equal(Net.Dns.GetHostName(), Text.Encoding.ASCII.GetString(udp.Receive(from)))
                Dim watch As Stopwatch = Stopwatch.StartNew()
                Dim count As Integer = 0
                While watch.ElapsedMilliseconds < 1000
                    udp.Receive(from)
                    count += 1
                End While
                Assert.InRange(count, 3, 6)

                Using c As New Client()
                    c.Setup(0, New Rectangle(0, 0, 64, 64), False, DesktopCapture.Compression.LowJPEG)
                    c.Capture()
                    Threading.Thread.Sleep(2200)
                    Dim label As String = CStr(form.Invoke(Function() form.Controls("lblFPS").Text))
                    Assert.Matches("^[1-9][0-9]* FPS$", label)
                End Using
            Finally
                ' Closing would end this process (frmMain_FormClosed calls Environment.Exit).
                CType(GetType(frmMain).GetField("m_Server", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), IDisposable).Dispose()
                form.Invoke(Sub()
                                form.Hide()
                                form.Dispose()
                            End Sub)
            End Try
        End Using
    End Sub

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XInternAtom(ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XSendEvent(ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByVal e As IntPtr) As Integer
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XCloseDisplay(ByVal display As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' What a window manager's close button sends: a WM_PROTOCOLS client message of
    ''' WM_DELETE_WINDOW (XClientMessageEvent as laid out on 64-bit X).
    ''' </summary>
    Private Shared Sub _CloseWindow(ByVal window As Long)
        Dim display As IntPtr = XOpenDisplay(IntPtr.Zero)
        Dim e As IntPtr = Marshal.AllocHGlobal(192)
        For i As Integer = 0 To 191 Step 8
            Marshal.WriteInt64(e, i, 0)
        Next
        Marshal.WriteInt32(e, 0, 33) ' ClientMessage
        Marshal.WriteInt64(e, 32, window)
        Marshal.WriteIntPtr(e, 40, XInternAtom(display, "WM_PROTOCOLS", False))
        Marshal.WriteInt32(e, 48, 32)
        Marshal.WriteIntPtr(e, 56, XInternAtom(display, "WM_DELETE_WINDOW", False))
        XSendEvent(display, New IntPtr(window), False, IntPtr.Zero, e)
        XCloseDisplay(display)
        Marshal.FreeHGlobal(e)
    End Sub

    <Fact>
    Public Sub Closing_the_window_ends_the_program_and_frees_the_port()
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.exe")
        IO.File.WriteAllText(exe & ".config", IO.File.ReadAllText(exe & ".config").Replace("255.255.255.255", "127.0.0.1"))
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Dim handle As Long = 0
            Dim deadline As DateTime = Now.AddSeconds(20)
            While handle = 0 And Now < deadline
                Threading.Thread.Sleep(250)
                Try
                    Using c As New Client()
                        handle = c.Windows().Where(Function(w) w.Title = Title()).Select(Function(w) w.Handle).FirstOrDefault()
                    End Using
                Catch ex As Net.Sockets.SocketException
                End Try
            End While
            Assert.NotEqual(0L, handle)

            _CloseWindow(handle)
            Assert.True(p.WaitForExit(10000))
            Assert.Equal(0, p.ExitCode)
        End Using
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Any, 20555)
        listener.Start()
        listener.Stop()
    End Sub
End Class
