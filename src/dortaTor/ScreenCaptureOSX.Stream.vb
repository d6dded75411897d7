Namespace dortaTor
    Partial Public Class ScreenCaptureOSX

        ''' <summary>
        ''' kIOSurfaceLockReadOnly.
        ''' </summary>
        Private Const SurfaceLockReadOnly As UInt32 = 1
        ''' <summary>
        ''' 32-bit BGRA: kCGBitmapByteOrder32Little Or kCGImageAlphaPremultipliedFirst.
        ''' </summary>
        Private Const BitmapInfoBGRA As UInt32 = &H2002

        Public Sub New(ByVal window As Long, ByVal rectangle As Rectangle, ByVal showCursor As Boolean, ByVal compression As DesktopCapture.Compression)
            m_Window = window
            m_CaptureRectangleF = rectangle
            m_ShowCursor = showCursor
            m_Compression = compression
            m_ReadQueue = New Queue()
            If m_Window <> 0 Then
                _UpdateWindow()
            End If
            _CreateDisplayStreamThread()
        End Sub

        ''' <summary>
        ''' The DisplayStreamCallback: encodes each complete frame into m_ReadQueue; Stopped ends
        ''' the loop in _DisplayStreamThread.
        ''' </summary>
        Private Sub _FrameArrived(ByRef block As OSXHelpers.BlockLiteral, status As CG.CGDisplayStreamFrameStatus, displayTime As ULong, frameSurface As IntPtr, updateRef As IntPtr)
            If status = CG.CGDisplayStreamFrameStatus.kCGDisplayStreamFrameStatusStopped Then
                m_Stopped = True
            ElseIf status = CG.CGDisplayStreamFrameStatus.kCGDisplayStreamFrameStatusFrameComplete And frameSurface <> IntPtr.Zero Then
                CG.IOSurfaceLock(frameSurface, SurfaceLockReadOnly, IntPtr.Zero)
                Try
                    Dim width As Integer = CG.IOSurfaceGetWidth(frameSurface)
                    Dim height As Integer = CG.IOSurfaceGetHeight(frameSurface)
                    Dim bytesPerRow As Integer = CG.IOSurfaceGetBytesPerRow(frameSurface)
                    Dim provider As IntPtr = CG.CGDataProviderCreateWithData(IntPtr.Zero, CG.IOSurfaceGetBaseAddress(frameSurface), New IntPtr(bytesPerRow * height), IntPtr.Zero)
                    Dim img As IntPtr = CG.CGImageCreate(width, height, 8, 32, bytesPerRow, m_ColorSpace, BitmapInfoBGRA, provider, Nothing, False, CG.CGColorRenderingIntent.Default)
                    Dim bytes() As Byte = _Encode(img)
                    CG.CGImageRelease(img)
                    CG.CGDataProviderRelease(provider)

                    If bytes IsNot Nothing Then
                        Dim result As New DesktopCapture.CaptureResult()
                        result.Rectangle = New Rectangle(m_CaptureRectangleF.X, m_CaptureRectangleF.Y, width, height)
                        result.Buffer = bytes
                        SyncLock Me
                            m_ReadQueue.Enqueue(result)
                        End SyncLock
                        DesktopCapture.CaptureServer.FPS += 1
                    End If
                Finally
                    CG.IOSurfaceUnlock(frameSurface, SurfaceLockReadOnly, IntPtr.Zero)
                End Try
            End If
        End Sub
    End Class
End Namespace
