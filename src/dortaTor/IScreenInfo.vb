Namespace dortaTor
    Public Interface IScreenInfo
        Function GetDisplays() As Rectangle()
        Function GetWindows() As DesktopCapture.Window()
    End Interface
End Namespace
