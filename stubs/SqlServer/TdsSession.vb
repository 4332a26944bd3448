' Stand-in for SQL Server: one TDS session of a connection (the connection itself, or one MARS
' session). It answers PRELOGIN, LOGIN7, SQL batches, the RPCs sp_executesql, sp_prepare,
' sp_prepexec, sp_execute and sp_unprepare, and attention signals.

Public Class TdsSession

    Private Const DONE_MORE As Integer = &H1
    Private Const DONE_ERROR As Integer = &H2
    Private Const DONE_COUNT As Integer = &H10
    Private Const DONE_ATTN As Integer = &H20

    Friend Sid As Integer
    Friend RecvSeq As UInteger
    Friend SendSeq As UInteger

    Private mConnection As TdsConnection
    Private mMessage As New MemoryStream
    Private mPacketID As Byte
    Private mPrepared As New Dictionary(Of Integer, String())
    Private mNextHandle As Integer

    Public Sub New(ByVal objConnection As TdsConnection, ByVal intSid As Integer)
        mConnection = objConnection
        Sid = intSid
    End Sub

    ''' <summary>Adds a packet to the message; the last packet of a message has it answered.</summary>
    Friend Sub Receive(ByVal bytPacket() As Byte)
        mMessage.Write(bytPacket, 8, bytPacket.Length - 8)
        If (bytPacket(1) And 1) = 0 Then Return
        Dim bytMessage() As Byte = mMessage.ToArray()
        mMessage = New MemoryStream
        Dim rspAnswer As New TdsResponse
        Select Case bytPacket(0)
            Case &H12 : Prelogin(bytMessage, rspAnswer)
            Case &H10 : Login(bytMessage, rspAnswer)
            Case &H1 : Batch(bytMessage, rspAnswer)
            Case &H3 : Rpc(bytMessage, rspAnswer)
            Case &H6 : rspAnswer.Done(&HFD, DONE_ATTN, 0)
            Case Else : rspAnswer.Done(&HFD, 0, 0)
        End Select
        Send(rspAnswer.ToArray())
    End Sub

    ''' <summary>Splits a reply into tabular-result packets of the negotiated size.</summary>
    Private Sub Send(ByVal bytReply() As Byte)
        Dim intChunk As Integer = mConnection.PacketSize - 8
        Dim intPos As Integer = 0
        Do
            Dim intLength As Integer = Math.Min(intChunk, bytReply.Length - intPos)
            Dim bytPacket(intLength + 7) As Byte
            bytPacket(0) = &H4
            bytPacket(1) = If(intPos + intLength >= bytReply.Length, CByte(1), CByte(0))
            bytPacket(2) = CByte((intLength + 8) >> 8)
            bytPacket(3) = CByte((intLength + 8) And &HFF)
            ' Every packet of every connection and MARS session carries this same fixed process
            ' ID, where a real server gives each connection its own.
            bytPacket(5) = 51
            mPacketID = CByte((mPacketID + 1) And &HFF)
            bytPacket(6) = mPacketID
            Array.Copy(bytReply, intPos, bytPacket, 8, intLength)
            mConnection.SendPacket(Me, bytPacket)
            intPos += intLength
        Loop While intPos < bytReply.Length
    End Sub

#Region "Login"

    ''' <summary>Answers version, no encryption and the client's own MARS choice.</summary>
    Private Sub Prelogin(ByVal bytMessage() As Byte, ByVal rspAnswer As TdsResponse)
        Dim bytMars As Byte = 0
        Dim intPos As Integer = 0
        Do While intPos < bytMessage.Length AndAlso bytMessage(intPos) <> &HFF
            Dim intOffset As Integer = (CInt(bytMessage(intPos + 1)) << 8) Or bytMessage(intPos + 2)
            If bytMessage(intPos) = 4 Then bytMars = bytMessage(intOffset)
            intPos += 5
        Loop
        Dim bytOptions()() As Byte = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {bytMars}}
        Dim intData As Integer = bytOptions.Length * 5 + 1
        For intOption As Integer = 0 To bytOptions.Length - 1
            rspAnswer.WriteBytes(New Byte() {CByte(intOption), CByte(intData >> 8), CByte(intData And &HFF), 0, CByte(bytOptions(intOption).Length)})
            intData += bytOptions(intOption).Length
        Next
        rspAnswer.WriteBytes(New Byte() {&HFF})
        For Each bytOption As Byte() In bytOptions
            rspAnswer.WriteBytes(bytOption)
        Next
    End Sub

    ''' <summary>Accepts any user; the database named in LOGIN7 is the one the connection uses.</summary>
    Private Sub Login(ByVal bytMessage() As Byte, ByVal rspAnswer As TdsResponse)
        Dim intPacketSize As Integer = BitConverter.ToInt32(bytMessage, 8)
        Dim strDatabase As String = Encoding.Unicode.GetString(bytMessage, BitConverter.ToUInt16(bytMessage, 68), 2 * BitConverter.ToUInt16(bytMessage, 70))
        If String.IsNullOrEmpty(strDatabase) Then strDatabase = "master"
        If intPacketSize >= 512 AndAlso intPacketSize <= 32767 Then mConnection.PacketSize = intPacketSize
        Try
            mConnection.Database = SqlDatabase.Open(mConnection.DataFolder, strDatabase)
        Catch ex As Exception
            rspAnswer.ErrorMessage(4060, "Cannot open database """ & strDatabase & """ requested by the login. " & ex.Message)
            rspAnswer.Done(&HFD, DONE_ERROR, 0)
            Return
        End Try
        rspAnswer.EnvChange(1, strDatabase, "master")
        rspAnswer.EnvChangeCollation()
        rspAnswer.EnvChange(4, CStr(mConnection.PacketSize), CStr(mConnection.PacketSize))
        rspAnswer.LoginAck()
        rspAnswer.Done(&HFD, 0, 0)
    End Sub

#End Region

#Region "Requests"

    Private Sub Batch(ByVal bytMessage() As Byte, ByVal rspAnswer As TdsResponse)
        Dim intHeaders As Integer = BitConverter.ToInt32(bytMessage, 0)
        Dim strSql As String = Encoding.Unicode.GetString(bytMessage, intHeaders, bytMessage.Length - intHeaders)
        Execute(strSql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), rspAnswer, False)
    End Sub

    Private Sub Rpc(ByVal bytMessage() As Byte, ByVal rspAnswer As TdsResponse)
        Dim rdrRpc As New TdsReader(bytMessage, BitConverter.ToInt32(bytMessage, 0))
        Dim intNameLength As Integer = rdrRpc.ReadUInt16()
        Dim intProc As Integer
        If intNameLength = &HFFFF Then
            intProc = rdrRpc.ReadUInt16()
        Else
            Select Case rdrRpc.ReadChars(intNameLength).ToLowerInvariant()
                Case "sp_executesql" : intProc = 10
                Case "sp_prepare" : intProc = 11
                Case "sp_execute" : intProc = 12
                Case "sp_prepexec" : intProc = 13
                Case "sp_unprepare" : intProc = 15
            End Select
        End If
        ' The RPC option flags are read and ignored, where a real server acts on them.
        rdrRpc.ReadUInt16()
        Dim lstNames As New List(Of String)
        Dim lstValues As New List(Of Object)
        ' Reading stops at the first batch separator, so only the first RPC of a request runs,
        ' where a real server runs each one in turn.
        Do While Not rdrRpc.AtEnd AndAlso rdrRpc.Peek() <> &HFF AndAlso rdrRpc.Peek() <> &H80
            lstNames.Add(rdrRpc.ReadChars(rdrRpc.ReadByte()))
            ' Each parameter's status byte is skipped, so no OUTPUT parameter but the prepared
            ' handle gets a value back, unlike a real server.
            rdrRpc.ReadByte()
            lstValues.Add(rdrRpc.ReadValue())
        Loop

        Dim intHandle As Integer = -1
        Dim strStatement() As String
        Dim intFirstValue As Integer
        Select Case intProc
            Case 10     ' sp_executesql @stmt, @params, values
                strStatement = {CStr(lstValues(0)), If(lstValues.Count > 1, CStr(lstValues(1) & String.Empty), String.Empty)}
                intFirstValue = 2
            Case 11, 13 ' sp_prepare / sp_prepexec @handle OUTPUT, @params, @stmt, values
                mNextHandle += 1
                intHandle = mNextHandle
                strStatement = {CStr(lstValues(2)), CStr(lstValues(1) & String.Empty)}
                mPrepared(intHandle) = strStatement
                intFirstValue = 3
            Case 12     ' sp_execute @handle, values
                strStatement = mPrepared(CInt(lstValues(0)))
                intFirstValue = 1
            Case 15     ' sp_unprepare @handle
                mPrepared.Remove(CInt(lstValues(0)))
                strStatement = Nothing
            Case Else
                ' A procedure named outside the five known ones leaves intProc at 0, so the
                ' message gives number 0 where a real server would name the procedure or run it.
                rspAnswer.ErrorMessage(2812, "Could not find stored procedure number " & intProc & ".")
                rspAnswer.Done(&HFE, DONE_ERROR, 0)
                Return
        End Select

        If strStatement IsNot Nothing AndAlso intProc <> 11 Then
            ' Values are matched to the names they carry, or else in the order @params declares them.
            Dim lstDeclared As List(Of String) = (From m As Match In Regex.Matches(strStatement(1), "@\w+") Select m.Value).ToList()
            Dim dicParams As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For intValue As Integer = intFirstValue To lstValues.Count - 1
                Dim strName As String = lstNames(intValue)
                If String.IsNullOrEmpty(strName) AndAlso intValue - intFirstValue < lstDeclared.Count Then strName = lstDeclared(intValue - intFirstValue)
                dicParams(strName) = lstValues(intValue)
            Next
            If Not Execute(strStatement(0), dicParams, rspAnswer, True) Then
                rspAnswer.ReturnStatus(0)
                rspAnswer.Done(&HFE, DONE_ERROR, 0)
                Return
            End If
        End If
        rspAnswer.ReturnStatus(0)
        If intHandle >= 0 Then rspAnswer.ReturnValue(lstNames(0), intHandle)
        rspAnswer.Done(&HFE, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs the SQL and writes each result set and the count of changed rows; a failing statement
    ''' writes an ERROR token instead. In an RPC the DONE tokens are DONEINPROC and the caller
    ''' closes with DONEPROC.
    ''' </summary>
    Private Function Execute(ByVal strSql As String, ByVal dicParams As Dictionary(Of String, Object), ByVal rspAnswer As TdsResponse, ByVal bolInProc As Boolean) As Boolean
        Dim bytDone As Byte = If(bolInProc, CByte(&HFF), CByte(&HFD))
        Dim objResult As SqlBatchResult
        Try
            objResult = mConnection.Database.Execute(strSql, dicParams)
        Catch ex As Exception
            ' Every failure goes out as error 50000 with the exception text, not the specific
            ' number a real server would report.
            rspAnswer.ErrorMessage(50000, ex.Message)
            If Not bolInProc Then rspAnswer.Done(&HFD, DONE_ERROR, 0)
            Return False
        End Try
        For Each objSet As SqlResultSet In objResult.ResultSets
            rspAnswer.ColMetadata(objSet)
            For Each objRow As Object() In objSet.Rows
                rspAnswer.Row(objSet, objRow)
            Next
            rspAnswer.Done(bytDone, DONE_MORE Or DONE_COUNT, objSet.Rows.Count, &HC1)
        Next
        If objResult.RecordsAffected >= 0 Then
            rspAnswer.Done(bytDone, If(bolInProc, DONE_MORE, 0) Or DONE_COUNT, objResult.RecordsAffected)
        Else
            rspAnswer.Done(bytDone, If(bolInProc, DONE_MORE, 0), 0)
        End If
        Return True
    End Function

#End Region

End Class
