Namespace dortaTor
Partial Public Class AudioStreamerClient
    Implements IDisposable

    Private m_Thread As System.Threading.Thread
    Private m_Exit As Boolean = False
    Private m_Client As SimpleProtocol

    ReadOnly Property Client As SimpleProtocol
        Get
            Return m_Client
        End Get
    End Property

    Public Sub New(ByVal client As SimpleProtocol)
        m_Client = client

        m_Exit = False
        m_Thread = New System.Threading.Thread(AddressOf _Thread)
        m_Thread.Start()

    End Sub

    Private m_Count As Integer = 0


    Private Function _PtrOffset(ByVal p As IntPtr, ByVal offset As Integer) As IntPtr
        If IntPtr.Size = 8 Then
            Return New IntPtr(p.ToInt64() + offset)
        End If
        Return New IntPtr(p.ToInt32() + offset)
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects).
                If (Me.m_Thread IsNot Nothing) Then
                    Me.m_Exit = True
                    Me.m_Thread.Join()
                End If

            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
End Namespace
