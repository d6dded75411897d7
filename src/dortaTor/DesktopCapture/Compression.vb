Namespace dortaTor.DesktopCapture
    ''' <summary>
    ''' Setup.CompressionFormat carries the number: PNG 0, HighJPEG 1, MediumJPEG 2, LowJPEG 3.
    ''' </summary>
    Public Enum Compression
        PNG
        HighJPEG
        MediumJPEG
        LowJPEG
    End Enum
End Namespace
