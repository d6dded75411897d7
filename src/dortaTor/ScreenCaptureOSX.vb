Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace dortaTor
    Partial Public Class ScreenCaptureOSX
        Implements IScreenCapture

        ''' <summary>
        ''' Capture area in global display coordinates. When a window is tracked it is replaced by
        ''' that window's bounds.
        ''' </summary>
        Private m_CaptureRectangleF As RectangleF
        Private m_Compression As DesktopCapture.Compression

        Private m_ShowCursor As Boolean
        ''' <summary>
        ''' Window ID compared against CGWindow.ID.
        ''' </summary>
        Private m_Window As Int64

        ''' <summary>
        ''' Signature the native block invokes. The block itself arrives as the first argument.
        ''' </summary>
        Private Delegate Sub DisplayStreamCallback(ByRef block As OSXHelpers.BlockLiteral, status As CG.CGDisplayStreamFrameStatus, displayTime As ULong, frameSurface As IntPtr, updateRef As IntPtr)

        Private m_ColorSpace As IntPtr
        Private m_CompressionDictionary As IntPtr
        Private m_FormatString As IntPtr
        Private m_ReadQueue As Queue
        ''' <summary>
        ''' Held in a field so the delegate stays reachable while native code can still call it
        ''' through m_Block.
        ''' </summary>
        Private m_Callback As DisplayStreamCallback
        ''' <summary>
        ''' Kept alive for as long as the display stream may invoke it.
        ''' </summary>
        Private m_Block As OSXHelpers.BlockLiteral
        Private m_DisplayStream As IntPtr
        Private m_DisplayRunLoop As IntPtr
        Private m_DisplayRunLoopMode As IntPtr
        Private m_Thread As Threading.Thread
        ''' <summary>
        ''' The loop in _DisplayStreamThread runs until this becomes True or the capture is disposed.
        ''' </summary>
        Private m_Stopped As Boolean

        ''' <summary>
        ''' Returns True only when the tracked window's bounds differ from the current capture
        ''' rectangle. If the window is missing or has a zero or negative size, the rectangle keeps
        ''' its last value.
        ''' </summary>
        Private Function _UpdateWindow() As Boolean
            'returns true if a new window was selected
            If m_Window <> 0 Then 'if 0 then use whole screen
                For Each wnd As CG.CGWindow In CG.GetWindowList(CG.CGWindowSelectors.Number Or CG.CGWindowSelectors.Bounds)
                    If wnd.ID = m_Window Then
                        ' Leaving here keeps the previous rectangle rather than capturing an empty
                        ' area.
                        If wnd.Bounds.Width <= 0 Or wnd.Bounds.Height <= 0 Then Exit For 'ignore invalid rectangles
                        If wnd.Bounds <> m_CaptureRectangleF Then
                            m_CaptureRectangleF = wnd.Bounds
                            Return True
                        End If
                        Exit For
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing on any failure, so callers must allow for a missing frame. CFData and
        ''' the destination are released on every path that created them.
        ''' </summary>
        Private Function _Encode(img As IntPtr) As Byte()
            Dim data As IntPtr = CG.CFDataCreateMutable(IntPtr.Zero, 0)
            Dim encodedBytes As Byte() = Nothing
            If data <> IntPtr.Zero Then
                If m_FormatString <> IntPtr.Zero Then
                    Const numImagesToEncode As Integer = 1 'just do one
                    Dim destIDP As IntPtr = CG.CGImageDestinationCreateWithData(data, m_FormatString, New IntPtr(numImagesToEncode), IntPtr.Zero)
                    If destIDP <> IntPtr.Zero Then
                        ' For PNG m_CompressionDictionary is Zero, so no encoding properties are
                        ' passed.
                        CG.CGImageDestinationAddImage(destIDP, img, m_CompressionDictionary)
                        If CG.CGImageDestinationFinalize(destIDP) Then
                            Dim dataBytes As UInt32 = CG.CFDataGetLength(data)
                            If dataBytes > 0 Then
                                ' Upper bound is length - 1, e.g. 2048 bytes gives indices 0 to
                                ' 2047. The check above prevents an upper bound of -1.
                                Dim dataArr(dataBytes - 1) As Byte
                                Dim dataBytePtr As IntPtr = CG.CFDataGetMutableBytePtr(data)
                                If dataBytePtr <> IntPtr.Zero Then
                                    ' Must copy before CFRelease(data), because the byte pointer
                                    ' belongs to the CFData buffer.
                                    Marshal.Copy(dataBytePtr, dataArr, 0, dataBytes)
                                    encodedBytes = dataArr
                                End If
                            End If
                        End If
                        CG.CFRelease(destIDP)
                    End If
                End If
                CG.CFRelease(data)
            End If
            Return encodedBytes
        End Function

        ''' <summary>
        ''' Returns a dictionary the caller must release, or Zero. The source rect is made
        ''' display-local: capture at (2000,100) on a display at (1920,0) gives (80,100). The CFType
        ''' callbacks make the keys match the framework's own by their text, and retain keys and values.
        ''' </summary>
        Private Function _CreateDisplayStreamDictionary(display As UInt32) As IntPtr
            Dim dictRef As IntPtr = CG.CFDictionaryCreateMutable(IntPtr.Zero, 0, OSXHelpers.Dlfcn.CoreFoundationData("kCFTypeDictionaryKeyCallBacks"), OSXHelpers.Dlfcn.CoreFoundationData("kCFTypeDictionaryValueCallBacks"))

            If dictRef <> IntPtr.Zero Then

                Dim dispBounds As RectangleF = CG.Bounds(display)

                Dim srcRect As RectangleF = New RectangleF(m_CaptureRectangleF.X - dispBounds.X, m_CaptureRectangleF.Y - dispBounds.Y, m_CaptureRectangleF.Width, m_CaptureRectangleF.Height)

                Dim rectDict As IntPtr = CG.CGRectCreateDictionaryRepresentation(srcRect)

                If rectDict <> IntPtr.Zero Then
                    Dim sourceRectKey As IntPtr
                    Dim keyName As String = "kCGDisplayStreamSourceRect"
                    sourceRectKey = CG.CFStringCreateWithCharacters(IntPtr.Zero, keyName, keyName.Length)
                    If sourceRectKey <> IntPtr.Zero Then
                        CG.CFDictionarySetValue(dictRef, sourceRectKey, rectDict)
                        CG.CFRelease(sourceRectKey)
                    End If
                    CG.CFRelease(rectDict)
                End If

                ' The cursor is only ever set explicitly to off. When m_ShowCursor is True no key
                ' is added.
                If m_ShowCursor = False Then
                    Dim showCursorKey As IntPtr
                    Dim keyName As String = "kCGDisplayStreamShowCursor"
                    showCursorKey = CG.CFStringCreateWithCharacters(IntPtr.Zero, keyName, keyName.Length)
                    If showCursorKey <> IntPtr.Zero Then
                        CG.CFDictionarySetValue(dictRef, showCursorKey, OSXHelpers.Dlfcn.CFBooleanFalse())
                        CG.CFRelease(showCursorKey)
                    End If
                End If
            End If
            Return dictRef
        End Function

        ''' <summary>
        ''' Any compression other than PNG is encoded as JPEG. Quality comes from the parameter, and
        ''' _CreateDisplayStream passes m_Compression.
        ''' </summary>
        Private Sub _CreateCompressionDictionary(compressionFormat As DesktopCapture.Compression)
            If m_Compression <> DesktopCapture.Compression.PNG Then
                Dim jpegFormat As String = "public.jpeg"
                m_FormatString = CG.CFStringCreateWithCharacters(IntPtr.Zero, jpegFormat, jpegFormat.Length)
                ' The bundle is only used to look up the dictionary callback data symbols by name.
                Dim bundleID As String = "com.apple.Carbon"
                Dim Carbon As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, bundleID, bundleID.Length)
                If Carbon <> IntPtr.Zero Then
                    Dim bundle As IntPtr = CG.CFBundleGetBundleWithIdentifier(Carbon)
                    If bundle <> IntPtr.Zero Then

                        Dim keyName As String = "kCFCopyStringDictionaryKeyCallBacks"
                        Dim valueName As String = "kCFTypeDictionaryValueCallBacks"
                        Dim keyCallBacksName As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, keyName, keyName.Length)
                        Dim valueCallBacksName As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, valueName, valueName.Length)
                        If keyCallBacksName <> IntPtr.Zero And valueCallBacksName <> IntPtr.Zero Then
                            ' Returns the addresses of the exported callback structures, which are
                            ' used directly as the dictionary callbacks.
                            Dim keyCallBacks As IntPtr = CG.CFBundleGetDataPointerForName(bundle, keyCallBacksName)
                            Dim valueCallBacks As IntPtr = CG.CFBundleGetDataPointerForName(bundle, valueCallBacksName)
                            If keyCallBacks <> IntPtr.Zero And valueCallBacks <> IntPtr.Zero Then
                                m_CompressionDictionary = CG.CFDictionaryCreateMutable(IntPtr.Zero, 0, keyCallBacks, valueCallBacks)
                                If m_CompressionDictionary <> IntPtr.Zero Then
                                    Dim cgNumber As IntPtr
                                    ' One-element array because Marshal.Copy copies from an array.
                                    Dim compressionFactorFloats(0) As Single
                                    Dim unmanagedCompression As IntPtr

                                    'set compression factor
                                    Select Case compressionFormat
                                        ' Lossy quality runs from 0 to 1, higher meaning better
                                        ' quality. Compression values not listed here leave the
                                        ' factor at 0.
                                        Case DesktopCapture.Compression.HighJPEG
                                            compressionFactorFloats(0) = 0.9
                                        Case DesktopCapture.Compression.MediumJPEG
                                            compressionFactorFloats(0) = 0.5
                                        Case DesktopCapture.Compression.LowJPEG
                                            compressionFactorFloats(0) = 0.3
                                    End Select

                                    'Allocate
                                    unmanagedCompression = Marshal.AllocHGlobal(4) 'float is four bytes
                                    'Make unmanagedCompression a float
                                    Marshal.Copy(compressionFactorFloats, 0, unmanagedCompression, compressionFactorFloats.Length)

                                    'Pass managedIntPtr to the unmanaged version of CFNumberCreate from the Core Foundation framework
                                    cgNumber = CG.CFNumberCreate(IntPtr.Zero, CG.CFNumberType.kCFNumberFloatType, unmanagedCompression)
                                    ' The number holds a copy of the value.
                                    Marshal.FreeHGlobal(unmanagedCompression)

                                    If cgNumber <> IntPtr.Zero Then
                                        Dim kCGImageDestinationLossyCompressionQuality As IntPtr
                                        Dim qualityKeyName As String = "kCGImageDestinationLossyCompressionQuality"
                                        kCGImageDestinationLossyCompressionQuality = CG.CFStringCreateWithCharacters(IntPtr.Zero, qualityKeyName, qualityKeyName.Length)

                                        If kCGImageDestinationLossyCompressionQuality <> IntPtr.Zero Then
                                            CG.CFDictionarySetValue(m_CompressionDictionary, kCGImageDestinationLossyCompressionQuality, cgNumber)
                                            CG.CFRelease(kCGImageDestinationLossyCompressionQuality)
                                        End If
                                        ' The dictionary's callbacks copy the key and retain the number.
                                        CG.CFRelease(cgNumber)
                                    End If
                                End If

                            End If
                            ' Only the name strings are released. The looked-up pointers belong to
                            ' the bundle.
                            CG.CFRelease(keyCallBacksName)
                            CG.CFRelease(valueCallBacksName)
                        End If
                    End If
                    CG.CFRelease(Carbon)
                End If
            Else
                ' PNG takes no properties, so m_CompressionDictionary stays Zero.
                Dim pngFormat = "public.png"
                m_FormatString = CG.CFStringCreateWithCharacters(IntPtr.Zero, pngFormat, pngFormat.Length)
            End If
        End Sub

        ''' <summary>
        ''' Picks the first of up to eight displays intersecting the capture rectangle. A window
        ''' spanning two displays is captured from the first one listed. It falls back to the main
        ''' display on error or when no display matches.
        ''' </summary>
        Private Function _GetDisplayID() As UInt32
            Dim displays(7) As UInt32
            Dim displayCount As UInt32 = 0
            Dim ret As Int32 = CG.CGGetDisplaysWithRect(m_CaptureRectangleF, CUInt(displays.Length), displays, displayCount)
            If ret = 0 Then
                If displayCount > 0 Then
                    Return displays(0)
                Else
                    Return CG.MainDisplayID()
                End If
            Else
                Return CG.MainDisplayID()
            End If
        End Function

        ''' <summary>
        ''' Must run on the capture thread. The source is added to that thread's current run loop,
        ''' which that same thread then runs and later removes it from.
        ''' </summary>
        Private Sub _CreateDisplayStream()

            m_ColorSpace = CG.CGColorSpaceCreateDeviceRGB()
            If m_ColorSpace = IntPtr.Zero Then
                Throw New Exception("Error Creating Color Space")
            End If

            _CreateCompressionDictionary(m_Compression)

            ' Stored in the field first so the delegate outlives this method.
            m_Callback = AddressOf _FrameArrived

            m_Block = New OSXHelpers.BlockLiteral()
            m_Block.SetupBlock(m_Callback)

            Dim formatString As String = "ARGB"
            Dim formatBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(formatString)

            ' On a little-endian machine the bytes A,R,G,B become 0x42475241, the four-character
            ' code 'BGRA'.
            Dim format As Int32 = BitConverter.ToInt32(formatBytes, 0)

            Dim width As Int32
            Dim height As Int32

            ' Reset here because a restart creates the stream again on a new thread.
            m_Stopped = False

            ' Single to Int32 rounds, e.g. 800.4 becomes 800. The output size matches the capture
            ' size, so frames are not scaled.
            width = m_CaptureRectangleF.Width
            height = m_CaptureRectangleF.Height

            Dim display As UInt32 = _GetDisplayID()
            Dim screenProperties As IntPtr = _CreateDisplayStreamDictionary(display)
            m_DisplayStream = CG.CGDisplayStreamCreate(display, width, height, format, screenProperties, m_Block)

            ' Only needed while the stream is created.
            If screenProperties <> IntPtr.Zero Then
                CG.CFRelease(screenProperties)
            End If

            If m_DisplayStream <> IntPtr.Zero Then
                Dim runLoop As IntPtr = CG.CFRunLoopGetCurrent()
                If runLoop <> IntPtr.Zero Then
                    m_DisplayRunLoop = CG.CGDisplayStreamGetRunLoopSource(m_DisplayStream)
                    If m_DisplayRunLoop <> IntPtr.Zero Then
                        Dim modeString As String = "kCFRunLoopDefaultMode"
                        ' Kept for CFRunLoopRunInMode and for removing the source, and released in
                        ' _DestroyDisplayStream.
                        m_DisplayRunLoopMode = CG.CFStringCreateWithCharacters(IntPtr.Zero, modeString, modeString.Length)
                        If m_DisplayRunLoopMode <> IntPtr.Zero Then
                            CG.CFRunLoopAddSource(runLoop, m_DisplayRunLoop, m_DisplayRunLoopMode)
                            CG.CGDisplayStreamStart(m_DisplayStream)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Halts frame delivery but keeps every object. Throws if stopping fails. Does not set
        ''' m_Stopped itself.
        ''' </summary>
        Private Sub _StopDisplayStream()
            If m_DisplayStream <> IntPtr.Zero Then
                If CG.CGDisplayStreamStop(m_DisplayStream) <> 0 Then
                    Throw New Exception("Could not stop Display Stream")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Must run on the thread that added the source, since CFRunLoopGetCurrent names the
        ''' calling thread's loop. The stream is released only when stopping succeeds.
        ''' </summary>
        Private Sub _DestroyDisplayStream()
            If m_DisplayStream <> IntPtr.Zero Then
                If CG.CGDisplayStreamStop(m_DisplayStream) = 0 Then
                    If m_DisplayRunLoop <> IntPtr.Zero Then
                        Dim runLoop As IntPtr = CG.CFRunLoopGetCurrent()
                        If runLoop <> IntPtr.Zero Then
                            CG.CFRunLoopRemoveSource(runLoop, m_DisplayRunLoop, m_DisplayRunLoopMode)
                            m_DisplayRunLoop = IntPtr.Zero
                            CG.CFRelease(m_DisplayRunLoopMode)
                            m_DisplayRunLoopMode = IntPtr.Zero
                        End If
                    End If
                    CG.CFRelease(m_DisplayStream)
                    m_DisplayStream = IntPtr.Zero
                End If
            End If
            ' Released even if the stream could not be stopped.
            If m_ColorSpace <> IntPtr.Zero Then
                CG.CGColorSpaceRelease(m_ColorSpace)
                m_ColorSpace = IntPtr.Zero
            End If
            If m_CompressionDictionary <> IntPtr.Zero Then
                CG.CFRelease(m_CompressionDictionary)
                m_CompressionDictionary = IntPtr.Zero
            End If
            If m_FormatString <> IntPtr.Zero Then
                CG.CFRelease(m_FormatString)
                m_FormatString = IntPtr.Zero
            End If
        End Sub

        Private Sub _CreateDisplayStreamThread()
            m_Thread = New Threading.Thread(AddressOf _DisplayStreamThread)
            m_Thread.Start()
        End Sub

        Private Sub _DisplayStreamThread()
            _CreateDisplayStream()

            'create new stream every second to account for changed window pos
            Dim StreamRestart As DateTime = Now
            Dim recreateStream As Boolean = False

            ' Dispose can come before the stream exists, when stopping it has nothing to stop.
            Do Until m_Stopped = True Or disposedValue
                ' Returns after one source is handled or after 1 second, so the bounds check below
                ' still runs when no frames arrive.
                CG.CFRunLoopRunInMode(m_DisplayRunLoopMode, 1, True)
                ' True once more than a second has passed since the last check.
                If StreamRestart < Now.AddSeconds(-1) Then
                    StreamRestart = Now
                    'update window if necessary
                    If _UpdateWindow() = True Then
                        recreateStream = True
                        ' Only stops frames. The loop keeps running until m_Stopped is set, and a
                        ' new stream is built after teardown.
                        _StopDisplayStream()
                    End If
                End If
            Loop

            ' Teardown stays on this thread because the source was added to this thread's run
            ' loop.
            _DestroyDisplayStream()
            If recreateStream = True And Not disposedValue Then
                ' The new thread rebuilds everything from the updated m_CaptureRectangleF, and
                ' this thread then ends.
                _CreateDisplayStreamThread()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when no frame is queued.
        ''' </summary>
        Public Function GetCompressed() As DesktopCapture.CaptureResult Implements IScreenCapture.GetCompressed
            If m_ReadQueue.Count > 0 Then
                Return m_ReadQueue.Dequeue()
            End If
            Return Nothing
        End Function

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _StopDisplayStream()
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
