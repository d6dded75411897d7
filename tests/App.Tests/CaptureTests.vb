Imports dortaTor
Imports dortaTor.DesktopCapture

''' <summary>
''' The macOS path (ScreenInfoOSX, ScreenCaptureOSX) on the frameworks' stand-in, under Xvfb.
''' </summary>
Public Class CaptureTests

    <Fact>
    Public Sub Displays_are_the_X_screen()
        Using server As New CaptureServer(), c As New Client()
            Dim r As SimpleProtocolArgs = c.Request("Displays")
            Assert.Equal("Displays", r.Name)
            Assert.Equal(New Rectangle() {Screen.PrimaryScreen.Bounds}, r.GetObject(GetType(Rectangle())))
        End Using
    End Sub

    <Fact>
    Public Sub Windows_are_the_desktop_then_the_named_windows_without_system_ui()
        Dim shown As Form = Solid("Listed Window", New Rectangle(10, 10, 50, 50), Color.Green)
        Dim dock As Form = Solid("Dock", New Rectangle(70, 10, 50, 50), Color.Green)
        Using server As New CaptureServer(), c As New Client()
            Dim windows() As Window = c.Windows()
            Assert.Equal("Desktop", windows(0).Title)
            Assert.Equal(0, windows(0).Handle)
            Assert.NotEqual(0, windows.Single(Function(w) w.Title = "Listed Window").Handle)
            Assert.DoesNotContain(windows, Function(w) w.Title = "Dock")
        End Using
        Close(shown)
        Close(dock)
    End Sub

    <Fact>
    Public Sub Rectangle_frames_decode_to_the_screen_and_a_new_setup_replaces_the_capture()
        Dim red As Form = Solid("Red", New Rectangle(100, 100, 200, 150), Color.Red)
        Using server As New CaptureServer(), c As New Client()
            ' An empty rectangle never gives a frame.
            c.Setup(0, Rectangle.Empty, False, Compression.PNG)
            Threading.Thread.Sleep(200)
            Assert.Equal("Not Ready", String.Join(" ", c.Request("Capture").Arguments))
            Assert.Equal("Setup Successful", String.Join(" ", c.Setup(0, New Rectangle(140, 140, 64, 48), False, Compression.PNG).Arguments))
            Dim png As SimpleProtocolArgs = c.Capture()
            Assert.Equal(New String() {"64", "48"}, png.Arguments)
            Assert.Equal(&H89, png.Data(0))
            Assert.Equal(Color.Red.ToArgb(), Client.Frame(png).GetPixel(32, 24).ToArgb())

            c.Setup(0, New Rectangle(150, 150, 32, 16), False, Compression.HighJPEG)
            Dim jpeg As SimpleProtocolArgs = c.Capture()
            Assert.Equal(New String() {"32", "16"}, jpeg.Arguments)
            Assert.Equal(&HFF, jpeg.Data(0))
            Assert.True(Near(Client.Frame(jpeg).GetPixel(16, 8), Color.Red))
        End Using
        Close(red)
    End Sub

    <Fact>
    Public Sub Lower_jpeg_quality_gives_smaller_frames()
        Dim text As Form = Solid("Text", New Rectangle(0, 0, 300, 200), Color.White)
        text.Invoke(Sub() text.Controls.Add(New Label() With {.Text = String.Join(" ", Enumerable.Repeat("quality", 60)), .Dock = DockStyle.Fill}))
        Threading.Thread.Sleep(300)
        Using server As New CaptureServer(), c As New Client()
            Dim sizes As New List(Of Integer)
            For Each q As Compression In New Compression() {Compression.HighJPEG, Compression.MediumJPEG, Compression.LowJPEG}
                c.Setup(0, New Rectangle(0, 0, 300, 200), False, q)
                sizes.Add(c.Capture().Data.Length)
            Next
            Assert.True(sizes(0) > sizes(1) And sizes(1) > sizes(2), String.Join(" ", sizes))
        End Using
        Close(text)
    End Sub

    <Fact>
    Public Sub The_cursor_is_drawn_only_when_asked()
        Dim red As Form = Solid("Cursor", New Rectangle(250, 250, 100, 100), Color.Red)
        red.Invoke(Sub() Cursor.Position = New Point(300, 300))
        Using server As New CaptureServer(), c As New Client()
            Dim allRed As Func(Of Bitmap, Boolean) = Function(b) Enumerable.Range(0, 16 * 16).All(Function(i) b.GetPixel(i Mod 16, i \ 16).ToArgb() = Color.Red.ToArgb())
            c.Setup(0, New Rectangle(296, 296, 16, 16), False, Compression.PNG)
            Assert.True(allRed(Client.Frame(c.Capture())))
            c.Setup(0, New Rectangle(296, 296, 16, 16), True, Compression.PNG)
            Assert.False(allRed(Client.Frame(c.Capture())))
        End Using
        Close(red)
    End Sub

    <Fact>
    Public Sub A_window_capture_follows_the_window_and_keeps_its_bounds_while_it_is_gone()
        Dim blue As Form = Solid("Tracked Window", New Rectangle(50, 60, 160, 120), Color.Blue)
        Using server As New CaptureServer(), c As New Client()
            Dim handle As Long = c.Windows().Single(Function(w) w.Title = "Tracked Window").Handle
            c.Setup(handle, Rectangle.Empty, False, Compression.PNG)
            Dim first As SimpleProtocolArgs = c.Capture()
            Assert.Equal(New String() {"160", "120"}, first.Arguments)
            Assert.Equal(Color.Blue.ToArgb(), Client.Frame(first).GetPixel(80, 60).ToArgb())

            blue.Invoke(Sub() blue.Bounds = New Rectangle(300, 200, 200, 100))
            Assert.Equal(New String() {"200", "100"}, c.Capture(Function(b) b.Width = 200 And b.Height = 100).Arguments)

            blue.Invoke(Sub() blue.Hide())
            Dim gone As SimpleProtocolArgs = c.Capture(Function(b) b.GetPixel(100, 50).ToArgb() <> Color.Blue.ToArgb())
            Assert.Equal(New String() {"200", "100"}, gone.Arguments)
            Assert.NotEqual(Color.Blue.ToArgb(), Client.Frame(gone).GetPixel(100, 50).ToArgb())
        End Using
        Close(blue)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub Stop_ends_the_capture(ByVal afterAFrame As Boolean)
        Using server As New CaptureServer(), c As New Client()
            c.Setup(0, New Rectangle(0, 0, 32, 32), False, Compression.LowJPEG)
            ' Without a frame first, Stop comes before the capture thread has made its stream.
            If afterAFrame Then Assert.Equal("Capture", c.Capture().Name)
            Assert.Equal("Ok", c.Request("Stop").Name)
            Threading.Thread.Sleep(300)
            CaptureServer.FPS = 0
            Threading.Thread.Sleep(500)
            Assert.Equal(0, CaptureServer.FPS)
            Assert.Equal("Capture Has Not Been Setup", c.Request("Capture").Exception.Message)
        End Using
    End Sub
End Class
