Imports dortaTor
Imports dortaTor.DesktopCapture

Public Class ProtocolTests

    <Fact>
    Public Sub Version_answers_with_VersionInfo()
        Using server As New CaptureServer(), c As New Client()
            Dim r As SimpleProtocolArgs = c.Request("Version")
            Assert.Equal("Version", r.Name)
            Dim v As VersionInfo = CType(r.GetObject(GetType(VersionInfo)), VersionInfo)
            Assert.Equal(GetType(CaptureServer).Assembly.GetName().Version.ToString(), v.Version)
            Assert.Equal(Environment.OSVersion.Platform.ToString(), v.OSPlatform)
        End Using
    End Sub

    <Fact>
    Public Sub Audio_is_not_supported_off_Windows()
        Using server As New CaptureServer(), c As New Client()
            For Each command As String In New String() {"AudioSupport", "BeginAudio", "EndAudio"}
                Dim r As SimpleProtocolArgs = c.Request(command)
                Assert.Equal("Error", r.Name)
                Assert.Equal("Audio Not Supported", r.Exception.Message)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Capture_before_setup_is_an_error_and_stop_succeeds()
        Using server As New CaptureServer(), c As New Client()
            Assert.Equal("Capture Has Not Been Setup", c.Request("Capture").Exception.Message)
            Dim r As SimpleProtocolArgs = c.Request("Stop")
            Assert.Equal("Ok", r.Name)
            Assert.Equal(New String() {"Stopped", "Successfully"}, r.Arguments)
        End Using
    End Sub

    <Fact>
    Public Sub Unknown_command_and_bad_setup_are_errors_and_the_connection_goes_on()
        Using server As New CaptureServer(), c As New Client()
            Assert.Equal("Invalid Command", c.Request("Foo").Exception.Message)
            Dim r As SimpleProtocolArgs = c.Request("Setup", Text.Encoding.ASCII.GetBytes("no xml"))
            Assert.Equal("Error", r.Name)
            Assert.Contains("XML", r.Exception.Message)
            Assert.Equal("Version", c.Request("Version").Name)
        End Using
    End Sub

    <Fact>
    Public Sub Exit_closes_only_that_connection()
        Using server As New CaptureServer(), a As New Client(), b As New Client()
            Assert.Equal("Version", a.Request("Version").Name)
            Assert.Equal(2, server.Connections)
            Assert.Null(a.Request("Exit"))
            Assert.Equal("Version", b.Request("Version").Name)
            Assert.Equal(1, server.Connections)
        End Using
    End Sub

    <Fact>
    Public Sub Disposing_the_server_closes_its_clients_and_frees_the_port()
        Dim c As Client
        Using server As New CaptureServer()
            c = New Client()
            Assert.Equal("Version", c.Request("Version").Name)
        End Using
        Assert.Null(c.Read())
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Any, 20555)
        listener.Start()
        listener.Stop()
    End Sub

    <Fact>
    Public Sub Header_line_parsing()
        Dim frame As New SimpleProtocolArgs("Frame a b 2048")
        Assert.Equal("Frame", frame.Name)
        Assert.Equal(New String() {"a", "b"}, frame.Arguments)
        Assert.Equal(2048, frame.DataLength)
        Assert.Null(New SimpleProtocolArgs("Ok 5").Arguments)
        Assert.Null(New SimpleProtocolArgs("Ok 5").Exception)
        Assert.Equal("Capture Has Not Been Setup", New SimpleProtocolArgs("Error Capture Has Not Been Setup 0").Exception.Message)
        Assert.Equal("Error", New SimpleProtocolArgs("Error").Exception.Message)
    End Sub
End Class
