' The capture server's port is fixed at 20555: no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A client of the capture protocol on 127.0.0.1:20555, written from its wire format.
''' </summary>
Friend Class Client
    Implements IDisposable

    Private m_Tcp As New Net.Sockets.TcpClient("127.0.0.1", 20555)
    Private m_Stream As Net.Sockets.NetworkStream = m_Tcp.GetStream()

    Public Function Request(ByVal line As String, Optional ByVal data As Byte() = Nothing) As dortaTor.SimpleProtocolArgs
        If data Is Nothing Then data = New Byte() {}
        Dim header() As Byte = Text.Encoding.ASCII.GetBytes(line & " " & data.Length & vbCrLf)
        m_Stream.Write(header, 0, header.Length)
        m_Stream.Write(data, 0, data.Length)
        Return Read()
    End Function

    ''' <summary>
    ''' The next message, Nothing when the server has closed the connection.
    ''' </summary>
    Public Function Read() As dortaTor.SimpleProtocolArgs
        Dim line As New Text.StringBuilder()
        Do
            Dim b As Integer = m_Stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then Exit Do
            If b <> 13 Then line.Append(ChrW(b))
        Loop
        Dim reply As New dortaTor.SimpleProtocolArgs(line.ToString())
        Dim data(reply.DataLength - 1) As Byte
        Dim done As Integer = 0
        While done < data.Length
            done += m_Stream.Read(data, done, data.Length - done)
        End While
        reply.Data = data
        Return reply
    End Function

    Public Function Setup(ByVal window As Long, ByVal rectangle As Rectangle, ByVal showCursor As Boolean, ByVal compression As dortaTor.DesktopCapture.Compression) As dortaTor.SimpleProtocolArgs
        Dim s As New dortaTor.DesktopCapture.Setup() With {.Window = window, .Rectangle = rectangle, .ShowCursor = showCursor, .CompressionFormat = compression}
        Using ms As New IO.MemoryStream()
            Call New Xml.Serialization.XmlSerializer(GetType(dortaTor.DesktopCapture.Setup)).Serialize(ms, s)
            Return Request("Setup", ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Asks for frames until one fits (any frame when fits is Nothing), an error comes, or five
    ''' seconds pass; returns the last answer.
    ''' </summary>
    Public Function Capture(Optional ByVal fits As Func(Of Bitmap, Boolean) = Nothing) As dortaTor.SimpleProtocolArgs
        Dim deadline As DateTime = Now.AddSeconds(5)
        Do
            Dim r As dortaTor.SimpleProtocolArgs = Request("Capture")
            If r.Name = "Error" OrElse Now > deadline Then Return r
            If r.Name = "Capture" AndAlso (fits Is Nothing OrElse fits(Frame(r))) Then Return r
            Threading.Thread.Sleep(10)
        Loop
    End Function

    Public Shared Function Frame(ByVal r As dortaTor.SimpleProtocolArgs) As Bitmap
        Return New Bitmap(New IO.MemoryStream(r.Data))
    End Function

    Public Function Windows() As dortaTor.DesktopCapture.Window()
        Return CType(Request("Windows").GetObject(GetType(dortaTor.DesktopCapture.Window())), dortaTor.DesktopCapture.Window())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Tcp.Close()
    End Sub
End Class

''' <summary>
''' Windows on the X display (Xvfb), each on a thread of its own with its message loop.
''' </summary>
Friend Module Desktop
    Public Function Show(Of T As Form)(ByVal make As Func(Of T)) As T
        Dim form As T = Nothing
        Dim shown As New Threading.ManualResetEvent(False)
        Dim ui As New Threading.Thread(Sub()
                                           form = make()
                                           AddHandler form.Shown, Sub() shown.Set()
                                           Application.Run(form)
                                       End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        Assert.True(shown.WaitOne(10000))
        Threading.Thread.Sleep(300)
        Return form
    End Function

    Public Function Solid(ByVal title As String, ByVal bounds As Rectangle, ByVal color As Color) As Form
        Return Show(Function() New Form() With {.Text = title, .FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = bounds, .BackColor = color})
    End Function

    Public Sub Close(ByVal form As Form)
        form.Invoke(Sub() form.Close())
    End Sub

    Public Function Near(ByVal c As Color, ByVal expected As Color) As Boolean
        Return Math.Abs(CInt(c.R) - expected.R) < 40 AndAlso Math.Abs(CInt(c.G) - expected.G) < 40 AndAlso Math.Abs(CInt(c.B) - expected.B) < 40
    End Function
End Module
