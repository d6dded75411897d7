Namespace dortaTor
    ''' <summary>
    ''' A running capture. GetCompressed returns the next encoded frame, or Nothing when none is ready.
    ''' </summary>
    Public Interface IScreenCapture
        Inherits IDisposable

        Function GetCompressed() As DesktopCapture.CaptureResult
    End Interface
End Namespace
