Namespace dortaTor.DesktopCapture

    <Serializable> Public Class VersionInfo
        Public Version As String
        Public OSVersion As String
        Public OSPlatform As String
    End Class
End Namespace
