' Stand-in for SQL Server: one client connection. It reads TDS packets, or the SMP frames that carry
' them when the client asked for MARS at PRELOGIN, gathers each session's packets into messages and
' answers every message in full before reading on.

Public Class TdsConnection

    Private Const SMP_SYN As Byte = &H1
    Private Const SMP_ACK As Byte = &H2
    Private Const SMP_FIN As Byte = &H4
    Private Const SMP_DATA As Byte = &H8
    Private Const SMP_WINDOW As UInteger = 16

    Private mClient As TcpClient
    Private mStream As NetworkStream
    Private mDataFolder As String
    Private mSessions As New Dictionary(Of Integer, TdsSession)

    ''' <summary>The database named at login, shared by every session of the connection.</summary>
    Friend Database As SqlDatabase
    Friend PacketSize As Integer = 4096

    Public Sub New(ByVal tcpClient As TcpClient, ByVal strDataFolder As String)
        mClient = tcpClient
        mStream = tcpClient.GetStream()
        mDataFolder = strDataFolder
    End Sub

    Friend ReadOnly Property DataFolder As String
        Get
            Return mDataFolder
        End Get
    End Property

    Public Sub Run()
        Try
            Do
                Dim bytFirst() As Byte = ReadExact(1)
                If bytFirst Is Nothing Then Exit Do
                If bytFirst(0) = &H53 Then
                    ReadSmp(bytFirst(0))
                Else
                    Dim bytHeader() As Byte = Join(bytFirst, ReadExact(7))
                    Dim intLength As Integer = (CInt(bytHeader(2)) << 8) Or bytHeader(3)
                    If Not mSessions.ContainsKey(-1) Then mSessions(-1) = New TdsSession(Me, -1)
                    mSessions(-1).Receive(Join(bytHeader, ReadExact(intLength - 8)))
                End If
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Finally
            mClient.Close()
            If Database IsNot Nothing Then Database.Dispose()
        End Try
    End Sub

    ''' <summary>One SMP frame: SYN opens a session, FIN closes it, DATA carries one TDS packet.</summary>
    Private Sub ReadSmp(ByVal bytFirst As Byte)
        Dim bytHeader() As Byte = Join({bytFirst}, ReadExact(15))
        Dim intSid As Integer = BitConverter.ToUInt16(bytHeader, 2)
        Dim intLength As Integer = BitConverter.ToInt32(bytHeader, 4)
        Select Case bytHeader(1)
            Case SMP_SYN
                mSessions(intSid) = New TdsSession(Me, intSid)
            Case SMP_FIN
                mSessions.Remove(intSid)
                WriteSmp(SMP_FIN, intSid, 0, 0, Nothing)
            Case SMP_DATA
                Dim objSession As TdsSession = mSessions(intSid)
                objSession.RecvSeq = BitConverter.ToUInt32(bytHeader, 8)
                Dim bytPacket() As Byte = ReadExact(intLength - 16)
                ' A message that spans several packets needs room for the rest of it.
                If (bytPacket(1) And 1) = 0 Then WriteSmp(SMP_ACK, intSid, objSession.SendSeq, objSession.RecvSeq + SMP_WINDOW, Nothing)
                objSession.Receive(bytPacket)
        End Select
    End Sub

    ''' <summary>Sends one TDS packet of a session, wrapped in SMP when the session is a MARS one.</summary>
    Friend Sub SendPacket(ByVal objSession As TdsSession, ByVal bytPacket() As Byte)
        If objSession.Sid < 0 Then
            mStream.Write(bytPacket, 0, bytPacket.Length)
        Else
            objSession.SendSeq += 1UI
            WriteSmp(SMP_DATA, objSession.Sid, objSession.SendSeq, objSession.RecvSeq + SMP_WINDOW, bytPacket)
        End If
    End Sub

    Private Sub WriteSmp(ByVal bytFlags As Byte, ByVal intSid As Integer, ByVal intSeq As UInteger, ByVal intWindow As UInteger, ByVal bytPayload() As Byte)
        Dim intPayload As Integer = If(bytPayload Is Nothing, 0, bytPayload.Length)
        Dim strmFrame As New MemoryStream
        Dim wrtFrame As New BinaryWriter(strmFrame)
        wrtFrame.Write(CByte(&H53))
        wrtFrame.Write(bytFlags)
        wrtFrame.Write(CUShort(intSid))
        wrtFrame.Write(16 + intPayload)
        wrtFrame.Write(intSeq)
        wrtFrame.Write(intWindow)
        If bytPayload IsNot Nothing Then wrtFrame.Write(bytPayload)
        mStream.Write(strmFrame.ToArray(), 0, CInt(strmFrame.Length))
    End Sub

    ''' <summary>Exactly intCount bytes, or Nothing where the client closed the connection first.</summary>
    Private Function ReadExact(ByVal intCount As Integer) As Byte()
        Dim bytData(intCount - 1) As Byte
        Dim intRead As Integer = 0
        Do While intRead < intCount
            Dim intGot As Integer = mStream.Read(bytData, intRead, intCount - intRead)
            If intGot = 0 Then
                If intRead = 0 Then Return Nothing
                Throw New IOException("connection closed inside a packet")
            End If
            intRead += intGot
        Loop
        Return bytData
    End Function

    Private Shared Function Join(ByVal bytFirst() As Byte, ByVal bytRest() As Byte) As Byte()
        If bytRest Is Nothing Then Throw New IOException("connection closed inside a packet")
        Return bytFirst.Concat(bytRest).ToArray()
    End Function

End Class
