Imports System.IO
Imports System.Xml.Serialization

Namespace dortaTor
    ''' <summary>
    ''' One protocol message: a name, space-separated arguments and an optional trailing payload
    ''' length.
    ''' </summary>
    Public Class SimpleProtocolArgs


        Private m_Arguments As String()
        Private m_Name As String
        Private m_Success As Boolean
        Private m_Message As String

        Public Property Name As String
            Get
                Return m_Name
            End Get
            Set(value As String)
                m_Name = value
            End Set
        End Property

        Public Property Success As Boolean
            Get
                Return m_Success
            End Get
            Set(value As Boolean)
                m_Success = value
            End Set
        End Property

        Public Property Message As String
            Get
                Return m_Message
            End Get
            Set(value As String)
                m_Message = value
            End Set
        End Property

        Private m_Response As Boolean = False
        Private m_Data As Byte()
        Private m_DataLength As Integer
        Private m_Exception As Exception

        Public ReadOnly Property Exception As Exception
            Get
                Return m_Exception
            End Get
        End Property

        Public Property DataLength As Integer
            Get
                Return m_DataLength
            End Get
            Set(value As Integer)
                m_DataLength = value
            End Set
        End Property

        Public Property Data As Byte()
            Get
                Return m_Data
            End Get
            Set(value As Byte())
                m_Data = value
                ' Nothing leaves the previous DataLength unchanged.
                If value IsNot Nothing Then
                    m_DataLength = value.Length
                End If
            End Set
        End Property

        Public Sub New(name As String, args() As String, bdata() As Byte)
            m_Name = name
            m_Arguments = args
            m_Data = bdata
            If m_Data IsNot Nothing Then
                m_DataLength = bdata.Length
            End If
        End Sub

        ''' <summary>
        ''' "Frame a b 2048" gives Name Frame, Arguments {a, b} and DataLength 2048. A numeric last
        ''' token is always read as the length, so "Ok 5" has no arguments. Arguments stays Nothing
        ''' when none remain.
        ''' </summary>
        Public Sub New(response As String)
            Dim tokens() As String = response.Split(" ")
            m_Name = tokens(0)
            Dim c As Integer = tokens.Length - 1
            If tokens.Length > 1 Then
                ' A failed parse leaves m_DataLength at 0.
                If Integer.TryParse(tokens(tokens.Length - 1), m_DataLength) Then
                    c = c - 1
                End If
            End If
            If c > 0 Then
                Dim a(c - 1) As String
                Array.Copy(tokens, 1, a, 0, c)
                m_Arguments = a
            End If
            ' The message is the joined arguments, or the word Error when there are none.
            If m_Name = "Error" Then
                If m_Arguments Is Nothing Then
                    m_Exception = New SimpleProtocolException(m_Name)
                Else
                    m_Exception = New SimpleProtocolException(String.Join(" ", m_Arguments))
                End If
            End If
        End Sub

        Public Property Response As Boolean
            Get
                Return m_Response
            End Get
            Set(value As Boolean)
                m_Response = value
            End Set
        End Property

        ''' <summary>
        ''' XML-deserializes Data as the given type. Data must be set first.
        ''' </summary>
        Public Function GetObject(type As Type) As Object
            Dim result As Object
            Dim serializer As XmlSerializer = New XmlSerializer(type)
            Using ms As MemoryStream = New MemoryStream(Me.m_Data)
                result = serializer.Deserialize(ms)
            End Using
            Return result
        End Function

        Public Property Arguments As String()
            Get
                Return m_Arguments
            End Get
            Set(value As String())
                m_Arguments = value
            End Set
        End Property

    End Class
End Namespace
