Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace dortaTor
    ''' <summary>
    ''' The Windows half of IScreenCapture: each GetCompressed grabs the screen now. JPEG goes
    ''' through turbojpeg.dll, which frmMain saves and points SetDllDirectory at.
    ''' </summary>
    Public Class ScreenCapture
        Implements IScreenCapture

        Private Structure RECT
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        <DllImport("user32.dll")>
        Private Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
        End Function

        Private Const TJPF_BGRX As Integer = 3
        Private Const TJSAMP_420 As Integer = 2

        <DllImport("turbojpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function tjInitCompress() As IntPtr
        End Function

        <DllImport("turbojpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function tjCompress2(ByVal handle As IntPtr, ByVal srcBuf As IntPtr, ByVal width As Integer, ByVal pitch As Integer, ByVal height As Integer, ByVal pixelFormat As Integer, ByRef jpegBuf As IntPtr, ByRef jpegSize As UInteger, ByVal jpegSubsamp As Integer, ByVal jpegQual As Integer, ByVal flags As Integer) As Integer
        End Function

        <DllImport("turbojpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Sub tjFree(ByVal buffer As IntPtr)
        End Sub

        <DllImport("turbojpeg.dll", CallingConvention:=CallingConvention.Cdecl)>
        Private Shared Function tjDestroy(ByVal handle As IntPtr) As Integer
        End Function

        Private m_Window As Long
        Private m_Rectangle As Rectangle
        Private m_ShowCursor As Boolean
        Private m_Compression As DesktopCapture.Compression
        Private m_Compressor As IntPtr

        Public Sub New(ByVal window As Long, ByVal rectangle As Rectangle, ByVal showCursor As Boolean, ByVal compression As DesktopCapture.Compression)
            m_Window = window
            m_Rectangle = rectangle
            m_ShowCursor = showCursor
            m_Compression = compression
        End Sub

        ''' <summary>
        ''' The tracked window's current bounds, or the setup rectangle when window is 0 or gone.
        ''' </summary>
        Private Function _GetBounds() As Rectangle
            If m_Window <> 0 Then
                Dim r As RECT
                If GetWindowRect(New IntPtr(m_Window), r) AndAlso r.Right > r.Left AndAlso r.Bottom > r.Top Then
                    Return Rectangle.FromLTRB(r.Left, r.Top, r.Right, r.Bottom)
                End If
            End If
            Return m_Rectangle
        End Function

        Private Function _Quality() As Integer
            Select Case m_Compression
                Case DesktopCapture.Compression.HighJPEG
                    Return 90
                Case DesktopCapture.Compression.MediumJPEG
                    Return 50
                Case Else
                    Return 30
            End Select
        End Function

        Private Function _EncodeJPEG(ByVal bmp As Bitmap) As Byte()
            If m_Compressor = IntPtr.Zero Then
                m_Compressor = tjInitCompress()
            End If
            Dim bits As BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppRgb)
            Try
                Dim jpeg As IntPtr = IntPtr.Zero
                Dim size As UInteger = 0
                If tjCompress2(m_Compressor, bits.Scan0, bmp.Width, bits.Stride, bmp.Height, TJPF_BGRX, jpeg, size, TJSAMP_420, _Quality(), 0) <> 0 Then
                    Throw New Exception("JPEG Compression Failed")
                End If
                Dim result(CInt(size) - 1) As Byte
                Marshal.Copy(jpeg, result, 0, CInt(size))
                tjFree(jpeg)
                Return result
            Finally
                bmp.UnlockBits(bits)
            End Try
        End Function

        Public Function GetCompressed() As DesktopCapture.CaptureResult Implements IScreenCapture.GetCompressed
            Dim bounds As Rectangle = _GetBounds()
            Using bmp As New Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppRgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
                    If m_ShowCursor Then
                        Dim p As Point = Cursor.Position
                        Cursors.Default.Draw(g, New Rectangle(p.X - bounds.X, p.Y - bounds.Y, Cursors.Default.Size.Width, Cursors.Default.Size.Height))
                    End If
                End Using

                Dim result As New DesktopCapture.CaptureResult()
                result.Rectangle = bounds
                If m_Compression = DesktopCapture.Compression.PNG Then
                    Using ms As New IO.MemoryStream()
                        bmp.Save(ms, ImageFormat.Png)
                        result.Buffer = ms.ToArray()
                    End Using
                Else
                    result.Buffer = _EncodeJPEG(bmp)
                End If
                DesktopCapture.CaptureServer.FPS += 1
                Return result
            End Using
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If m_Compressor <> IntPtr.Zero Then
                    tjDestroy(m_Compressor)
                    m_Compressor = IntPtr.Zero
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
