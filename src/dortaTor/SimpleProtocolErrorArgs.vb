Namespace dortaTor
    ''' <summary>
    ''' Carries a single exception for error reporting.
    ''' </summary>
    Public Class SimpleProtocolErrorArgs

        Public Sub New(ex As Exception)
            m_Exception = ex
        End Sub

        Private m_Exception As Exception
        Public ReadOnly Property Exception As Exception
            Get
                Return m_Exception
            End Get
        End Property

    End Class
End Namespace
