Namespace dortaTor.DesktopCapture

    <Serializable> Public Class Setup
        Public Window As Long
        Public Rectangle As Drawing.Rectangle
        Public ShowCursor As Boolean
        Public CompressionFormat As Integer
    End Class
End Namespace
