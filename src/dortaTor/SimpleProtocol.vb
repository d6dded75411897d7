Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml.Serialization

Namespace dortaTor
    ''' <summary>
    ''' The capture server's TCP protocol. New(port) listens on every interface and serves each
    ''' client on its own thread; each client is a SimpleProtocol of its own, handed to the
    ''' listener's events as sender. A message is one ASCII line, "Name args... length" ending in
    ''' CR LF, then length bytes of data.
    ''' </summary>
    Public Class SimpleProtocol
        Implements IDisposable

        Public Event Closed(ByVal sender As Object, ByVal e As EventArgs)
        Public Event ResponseReceived(ByVal sender As Object, ByVal e As SimpleProtocolArgs)

        Private m_Listener As TcpListener
        Private m_Server As SimpleProtocol
        Private m_Client As TcpClient
        Private m_Stream As NetworkStream
        Private m_Connections As New List(Of SimpleProtocol)
        Private m_SendLock As New LockObject()
        Private m_Thread As Threading.Thread
        Private m_Closed As Integer = 0

        Public Sub New(ByVal port As Integer)
            m_Listener = New TcpListener(IPAddress.Any, port)
            m_Listener.Start()
            m_Thread = New Threading.Thread(AddressOf _Listen)
            m_Thread.IsBackground = True
            m_Thread.Start()
        End Sub

        Private Sub New(ByVal server As SimpleProtocol, ByVal client As TcpClient)
            m_Server = server
            m_Client = client
            m_Stream = client.GetStream()
            m_Thread = New Threading.Thread(AddressOf _Read)
            m_Thread.IsBackground = True
        End Sub

        ''' <summary>
        ''' The number of clients connected now.
        ''' </summary>
        Public ReadOnly Property Connections As Integer
            Get
                SyncLock m_Connections
                    Return m_Connections.Count
                End SyncLock
            End Get
        End Property

        Private Sub _Listen()
            Try
                Do
                    Dim c As New SimpleProtocol(Me, m_Listener.AcceptTcpClient())
                    SyncLock m_Connections
                        m_Connections.Add(c)
                    End SyncLock
                    c.m_Thread.Start()
                Loop
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        ''' <summary>
        ''' Reads up to LF; a CR before it is dropped. Nothing when the connection has ended.
        ''' </summary>
        Private Function _ReadLine() As String
            Dim line As New List(Of Byte)
            Do
                Dim b As Integer = m_Stream.ReadByte()
                If b < 0 Then Return Nothing
                If b = 10 Then Exit Do
                line.Add(CByte(b))
            Loop
            If line.Count > 0 AndAlso line(line.Count - 1) = 13 Then line.RemoveAt(line.Count - 1)
            Return System.Text.Encoding.ASCII.GetString(line.ToArray())
        End Function

        Private Sub _Read()
            Try
                Do
                    Dim line As String = _ReadLine()
                    If line Is Nothing Then Exit Do
                    Dim e As New SimpleProtocolArgs(line)
                    Dim data(e.DataLength - 1) As Byte
                    Dim read As Integer = 0
                    While read < data.Length
                        Dim n As Integer = m_Stream.Read(data, read, data.Length - read)
                        If n <= 0 Then Exit Do
                        read += n
                    End While
                    e.Data = data

                    m_Server._RaiseResponseReceived(Me, e)
                    If e.Response Then
                        Send(New SimpleProtocolArgs(If(e.Success, "Ok", "Error"), New String() {e.Message}, Nothing))
                    End If
                Loop
            Catch ex As Exception
                ' The connection was closed from either side.
            End Try
            _Close()
        End Sub

        Private Sub _RaiseResponseReceived(ByVal connection As SimpleProtocol, ByVal e As SimpleProtocolArgs)
            RaiseEvent ResponseReceived(connection, e)
        End Sub

        ''' <summary>
        ''' Closes the socket and raises Closed once, whichever side closed first.
        ''' </summary>
        Private Sub _Close()
            If Threading.Interlocked.Exchange(m_Closed, 1) = 0 Then
                SyncLock m_Server.m_Connections
                    m_Server.m_Connections.Remove(Me)
                End SyncLock
                m_Client.Close()
                m_Server._RaiseClosed(Me)
            End If
        End Sub

        Private Sub _RaiseClosed(ByVal connection As SimpleProtocol)
            RaiseEvent Closed(connection, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The header always ends with the data length, 0 when there is no data.
        ''' </summary>
        Public Sub Send(ByVal args As SimpleProtocolArgs)
            Dim header As New System.Text.StringBuilder(args.Name)
            If args.Arguments IsNot Nothing Then
                For Each a As String In args.Arguments
                    header.Append(" ").Append(a)
                Next
            End If
            Dim length As Integer = If(args.Data Is Nothing, 0, args.Data.Length)
            header.Append(" ").Append(length).Append(vbCrLf)
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(header.ToString())
            SyncLock m_SendLock
                m_Stream.Write(bytes, 0, bytes.Length)
                If length > 0 Then m_Stream.Write(args.Data, 0, length)
                m_Stream.Flush()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Sends obj as XML, what SimpleProtocolArgs.GetObject reads back.
        ''' </summary>
        Public Sub Send(ByVal name As String, ByVal args As String(), ByVal obj As Object)
            Using ms As New MemoryStream()
                Dim serializer As New XmlSerializer(obj.GetType())
                serializer.Serialize(ms, obj)
                Send(New SimpleProtocolArgs(name, args, ms.ToArray()))
            End Using
        End Sub

        Public Sub Shutdown()
            _Close()
        End Sub

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    If m_Listener IsNot Nothing Then
                        m_Listener.Stop()
                        Dim open() As SimpleProtocol
                        SyncLock m_Connections
                            open = m_Connections.ToArray()
                        End SyncLock
                        For Each c As SimpleProtocol In open
                            c.Shutdown()
                        Next
                    Else
                        Shutdown()
                    End If
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region
    End Class
End Namespace
