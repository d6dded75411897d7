Namespace dortaTor.DesktopCapture

    <Serializable> Public Class CaptureResult
        Public Rectangle As Drawing.Rectangle
        Public Buffer() As Byte
    End Class
End Namespace
