Namespace dortaTor.DesktopCapture

    <Serializable()> Public Class Window

        Private m_Handle As Long
        Private m_Title As String

        Public Property Handle As Long
            Get
                Return m_Handle
            End Get
            Set(value As Long)
                m_Handle = value
            End Set
        End Property

        Public Property Title As String
            Get
                Return m_Title
            End Get
            Set(value As String)
                m_Title = value
            End Set
        End Property
    End Class
End Namespace
