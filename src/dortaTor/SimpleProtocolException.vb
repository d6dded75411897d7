Namespace dortaTor
    ''' <summary>
    ''' Raised for an Error reply, using its arguments as the message.
    ''' </summary>
    Public Class SimpleProtocolException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
