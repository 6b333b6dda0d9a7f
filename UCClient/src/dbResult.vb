''' <summary>
''' The outcome of a device call: SUCCESS, FAILURE or PENDING, an error code and text, and a result
''' packet whose "Entities" sub-packet holds the rows found.
''' </summary>
Public Class dbResult
    Implements IEnumerable

    Private m_Result As String
    Private m_ErrorCode As String
    Private m_ErrorText As String
    Private m_Packet As dbPacket

    Public Sub New()
        Me.New("SUCCESS", "", "")
    End Sub

    Public Sub New(ByVal sResult As String, Optional ByVal sErrorCode As String = "", Optional ByVal sErrorText As String = "")
        m_Result = UCase(sResult)
        m_ErrorCode = sErrorCode
        m_ErrorText = sErrorText
        m_Packet = New dbPacket("Packet")
    End Sub

    Public Sub New(ByVal sResult As String, ByVal xPacket As dbPacket)
        Me.New(sResult, "", "")
        If xPacket IsNot Nothing Then m_Packet = xPacket
    End Sub

    Public ReadOnly Property Result As String
        Get
            Return m_Result
        End Get
    End Property

    Public ReadOnly Property Success As Boolean
        Get
            Return m_Result = "SUCCESS"
        End Get
    End Property

    Public ReadOnly Property Pending As Boolean
        Get
            Return m_Result = "PENDING"
        End Get
    End Property

    ''' <summary>The error code given, else the packet's "ErrorCode" (a failure built from a service's answer).</summary>
    Public ReadOnly Property ErrorCode As String
        Get
            If Len(m_ErrorCode) = 0 AndAlso m_Packet IsNot Nothing Then Return m_Packet.Value("ErrorCode")
            Return m_ErrorCode
        End Get
    End Property

    ''' <summary>The error text given, else the packet's "Description", else the error code.</summary>
    Public ReadOnly Property ErrorText As String
        Get
            If Len(m_ErrorText) > 0 Then Return m_ErrorText
            If m_Packet IsNot Nothing AndAlso Len(m_Packet.Value("Description")) > 0 Then Return m_Packet.Value("Description")
            Return ErrorCode
        End Get
    End Property

    Public Property Packet As dbPacket
        Get
            Return m_Packet
        End Get
        Set(ByVal value As dbPacket)
            m_Packet = value
        End Set
    End Property

    Default Public Property Value(ByVal sName As String, Optional ByVal vDefault As Object = Nothing) As Object
        Get
            Return m_Packet.Value(sName, vDefault)
        End Get
        Set(ByVal vValue As Object)
            m_Packet.Value(sName, vDefault) = vValue
        End Set
    End Property

    Public Property SubPacket(ByVal sName As String, Optional ByVal bCreate As Boolean = False) As dbPacket
        Get
            Return m_Packet.SubPacket(sName, bCreate)
        End Get
        Set(ByVal value As dbPacket)
            m_Packet.SubPacket(sName, bCreate) = value
        End Set
    End Property

    ''' <summary>The rows of the result: the children of the packet's "Entities".</summary>
    Public ReadOnly Property Entities As List(Of dbPacket)
        Get
            Return m_Packet.SubPacket("Entities", False).SubPackets()
        End Get
    End Property

    ''' <summary>The first row; an invalid packet when there is none.</summary>
    Public ReadOnly Property FirstEntity As dbPacket
        Get
            Return m_Packet.SubPacket("Entities", False).SubPacket(1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Entities.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return Entities.GetEnumerator()
    End Function

    ''' <summary>The result as text: a Result element with the outcome as attributes around the packet.</summary>
    Public ReadOnly Property OuterXml As String
        Get
            Dim x As New dbPacket("Result")
            x.Attribute("Result") = m_Result
            If Len(m_ErrorCode) > 0 Then x.Attribute("ErrorCode") = m_ErrorCode
            If Len(m_ErrorText) > 0 Then x.Attribute("ErrorText") = m_ErrorText
            x.Append(m_Packet)
            Return x.OuterXml
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return OuterXml
    End Function
End Class
