' Stand-in for SQL Server: the TDS tokens the stand-in writes, and the reader of RPC parameter values.

''' <summary>The TDS type a result column is sent as.</summary>
Public Enum ColumnKind
    Int4
    Int8
    Bit
    Float
    DateTime
    NVarChar
    Binary
End Enum

''' <summary>A reply's token stream.</summary>
Public Class TdsResponse

    ''' <summary>
    ''' One fixed collation is announced at login and attached to every nvarchar column, whatever
    ''' collation the database uses, unlike a real server, which reports the database's and each
    ''' column's own.
    ''' </summary>
    Private Shared ReadOnly mCollation() As Byte = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly mEpoch As New Date(1900, 1, 1)

    Private mStream As New MemoryStream
    Private mWriter As New BinaryWriter(mStream)

    Public Function ToArray() As Byte()
        Return mStream.ToArray()
    End Function

    Public Sub WriteBytes(ByVal bytData() As Byte)
        mWriter.Write(bytData)
    End Sub

    ''' <summary>A token whose body starts with its own 2-byte length.</summary>
    Private Sub WriteSized(ByVal bytToken As Byte, ByVal bytBody() As Byte)
        mWriter.Write(bytToken)
        mWriter.Write(CUShort(bytBody.Length))
        mWriter.Write(bytBody)
    End Sub

    Private Shared Function Body(ByVal actWrite As Action(Of BinaryWriter)) As Byte()
        Dim strmBody As New MemoryStream
        actWrite(New BinaryWriter(strmBody))
        Return strmBody.ToArray()
    End Function

    Private Shared Sub BodyBVarChar(ByVal wrtBody As BinaryWriter, ByVal strText As String)
        wrtBody.Write(CByte(strText.Length))
        wrtBody.Write(Encoding.Unicode.GetBytes(strText))
    End Sub

    Public Sub EnvChange(ByVal bytType As Byte, ByVal strNew As String, ByVal strOld As String)
        WriteSized(&HE3, Body(Sub(w)
                                   w.Write(bytType)
                                   BodyBVarChar(w, strNew)
                                   BodyBVarChar(w, strOld)
                               End Sub))
    End Sub

    Public Sub EnvChangeCollation()
        WriteSized(&HE3, Body(Sub(w)
                                   w.Write(CByte(7))
                                   w.Write(CByte(mCollation.Length))
                                   w.Write(mCollation)
                                   w.Write(CByte(0))
                               End Sub))
    End Sub

    Public Sub LoginAck()
        WriteSized(&HAD, Body(Sub(w)
                                   w.Write(CByte(1))
                                   w.Write(New Byte() {&H74, 0, 0, 4})
                                   ' The interface, TDS version, program name and server version
                                   ' in the acknowledgement are fixed, whatever the client asked
                                   ' for, where a real server negotiates the TDS version with the
                                   ' client.
                                   BodyBVarChar(w, "Microsoft SQL Server")
                                   w.Write(New Byte() {15, 0, 7, 208})
                               End Sub))
    End Sub

    Public Sub ErrorMessage(ByVal intNumber As Integer, ByVal strMessage As String)
        WriteSized(&HAA, Body(Sub(w)
                                   w.Write(intNumber)
                                   ' State, severity, server name, the empty procedure name and
                                   ' the line number are the same for every error, where a real
                                   ' server fills them from the actual failure.
                                   w.Write(CByte(1))
                                   w.Write(CByte(16))
                                   w.Write(CUShort(strMessage.Length))
                                   w.Write(Encoding.Unicode.GetBytes(strMessage))
                                   BodyBVarChar(w, "SqlServer")
                                   BodyBVarChar(w, String.Empty)
                                   w.Write(1)
                               End Sub))
    End Sub

    Public Sub Done(ByVal bytToken As Byte, ByVal intStatus As Integer, ByVal lngCount As Long, Optional ByVal intCommand As Integer = 0)
        mWriter.Write(bytToken)
        mWriter.Write(CUShort(intStatus))
        mWriter.Write(CUShort(intCommand))
        mWriter.Write(lngCount)
    End Sub

    Public Sub ReturnStatus(ByVal intStatus As Integer)
        mWriter.Write(CByte(&H79))
        mWriter.Write(intStatus)
    End Sub

    ''' <summary>An int OUTPUT parameter's value, such as the handle of a prepared statement.</summary>
    Public Sub ReturnValue(ByVal strName As String, ByVal intValue As Integer)
        mWriter.Write(CByte(&HAC))
        mWriter.Write(CUShort(0))
        BodyBVarChar(mWriter, strName)
        mWriter.Write(CByte(1))
        mWriter.Write(0)
        mWriter.Write(CUShort(0))
        mWriter.Write(New Byte() {&H26, 4, 4})
        mWriter.Write(intValue)
    End Sub

    Public Sub ColMetadata(ByVal objSet As SqlResultSet)
        mWriter.Write(CByte(&H81))
        mWriter.Write(CUShort(objSet.Names.Count))
        For intColumn As Integer = 0 To objSet.Names.Count - 1
            ' Every column gets the same fixed user type and flags, so the client never sees a
            ' column's real nullability, identity or updatability as a real server would report
            ' them.
            mWriter.Write(0)
            mWriter.Write(CUShort(1))
            Select Case objSet.Kinds(intColumn)
                Case ColumnKind.Int4 : mWriter.Write(New Byte() {&H26, 4})
                Case ColumnKind.Int8 : mWriter.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : mWriter.Write(New Byte() {&H68, 1})
                Case ColumnKind.Float : mWriter.Write(New Byte() {&H6D, 8})
                Case ColumnKind.DateTime : mWriter.Write(New Byte() {&H6F, 8})
                Case ColumnKind.Binary : mWriter.Write(New Byte() {&HA5, &HFF, &HFF})
                Case Else
                    mWriter.Write(New Byte() {&HE7, &H40, &H1F})
                    mWriter.Write(mCollation)
            End Select
            BodyBVarChar(mWriter, objSet.Names(intColumn))
        Next
    End Sub

    Public Sub Row(ByVal objSet As SqlResultSet, ByVal objValues() As Object)
        mWriter.Write(CByte(&HD1))
        For intColumn As Integer = 0 To objValues.Length - 1
            Dim objValue As Object = objValues(intColumn)
            Dim bolNull As Boolean = objValue Is Nothing OrElse IsDBNull(objValue)
            Select Case objSet.Kinds(intColumn)
                Case ColumnKind.Int4, ColumnKind.Int8, ColumnKind.Bit, ColumnKind.Float, ColumnKind.DateTime
                    If bolNull Then
                        mWriter.Write(CByte(0))
                    Else
                        WriteFixed(objSet.Kinds(intColumn), objValue)
                    End If
                Case ColumnKind.Binary
                    If bolNull Then
                        mWriter.Write(ULong.MaxValue)
                    Else
                        Dim bytData() As Byte = CType(objValue, Byte())
                        mWriter.Write(CULng(bytData.Length))
                        If bytData.Length > 0 Then
                            mWriter.Write(bytData.Length)
                            mWriter.Write(bytData)
                        End If
                        mWriter.Write(0)
                    End If
                Case Else
                    If bolNull Then
                        mWriter.Write(UShort.MaxValue)
                    Else
                        Dim strText As String = Convert.ToString(objValue, CultureInfo.InvariantCulture)
                        ' Longer text is cut to 4000 characters to fit the fixed length
                        ' ColMetadata declares, where a real server would send an nvarchar(max)
                        ' value in full.
                        If strText.Length > 4000 Then strText = strText.Substring(0, 4000)
                        mWriter.Write(CUShort(strText.Length * 2))
                        mWriter.Write(Encoding.Unicode.GetBytes(strText))
                    End If
            End Select
        Next
    End Sub

    Private Sub WriteFixed(ByVal kndColumn As ColumnKind, ByVal objValue As Object)
        Select Case kndColumn
            Case ColumnKind.Int4
                mWriter.Write(CByte(4))
                mWriter.Write(Convert.ToInt32(objValue, CultureInfo.InvariantCulture))
            Case ColumnKind.Int8
                mWriter.Write(CByte(8))
                mWriter.Write(Convert.ToInt64(objValue, CultureInfo.InvariantCulture))
            Case ColumnKind.Bit
                mWriter.Write(CByte(1))
                mWriter.Write(If(Convert.ToInt64(objValue, CultureInfo.InvariantCulture) <> 0, CByte(1), CByte(0)))
            Case ColumnKind.Float
                mWriter.Write(CByte(8))
                mWriter.Write(Convert.ToDouble(objValue, CultureInfo.InvariantCulture))
            Case ColumnKind.DateTime
                Dim datValue As Date = CDate(objValue)
                mWriter.Write(CByte(8))
                mWriter.Write(CInt((datValue.Date - mEpoch).TotalDays))
                mWriter.Write(CUInt(Math.Round(datValue.TimeOfDay.TotalMilliseconds * 0.3)))
        End Select
    End Sub

End Class

''' <summary>Reads the parts of an RPC request: lengths, names and typed parameter values.</summary>
Public Class TdsReader

    Private mData() As Byte
    Private mPos As Integer

    Public Sub New(ByVal bytData() As Byte, ByVal intStart As Integer)
        mData = bytData
        mPos = intStart
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return mPos >= mData.Length
        End Get
    End Property

    Public Function Peek() As Byte
        Return mData(mPos)
    End Function

    Public Function ReadByte() As Byte
        mPos += 1
        Return mData(mPos - 1)
    End Function

    Public Function ReadUInt16() As Integer
        mPos += 2
        Return BitConverter.ToUInt16(mData, mPos - 2)
    End Function

    Private Function ReadBytes(ByVal intCount As Integer) As Byte()
        Dim bytData(intCount - 1) As Byte
        Array.Copy(mData, mPos, bytData, 0, intCount)
        mPos += intCount
        Return bytData
    End Function

    Public Function ReadChars(ByVal intCount As Integer) As String
        Return Encoding.Unicode.GetString(ReadBytes(intCount * 2))
    End Function

    ''' <summary>A TYPE_INFO and the value after it; DBNull for a null.</summary>
    Public Function ReadValue() As Object
        Dim bytType As Byte = ReadByte()
        Select Case bytType
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H7F ' fixed length
                Dim intSize As Integer = If(bytType = &H30 OrElse bytType = &H32, 1, If(bytType = &H34, 2, _
                    If(bytType = &H3C OrElse bytType = &H3D OrElse bytType = &H3E OrElse bytType = &H7F, 8, 4)))
                Return Decode(bytType, ReadBytes(intSize), 0)
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H25, &H2D, &H27, &H2F ' one-byte length
                ReadByte()
                Return Decode(bytType, ReadByteLen(), 0)
            Case &H37, &H3F, &H6A, &H6C ' decimal and numeric: length, precision, scale
                ReadByte()
                ReadByte()
                Dim intScale As Integer = ReadByte()
                Return Decode(bytType, ReadByteLen(), intScale)
            Case &H28 ' date
                Return Decode(bytType, ReadByteLen(), 0)
            Case &H29, &H2A, &H2B ' time, datetime2, datetimeoffset: scale
                Dim intScale As Integer = ReadByte()
                Return Decode(bytType, ReadByteLen(), intScale)
            Case &HA5, &HA7, &HAD, &HAF, &HE7, &HEF ' two-byte length, or PLP for max
                Dim intMax As Integer = ReadUInt16()
                ' The collation bytes of char and varchar parameters are skipped, and Decode reads
                ' such text as Latin-1 whatever code page the collation names, unlike a real
                ' server.
                If bytType = &HA7 OrElse bytType = &HAF OrElse bytType = &HE7 OrElse bytType = &HEF Then ReadBytes(5)
                Dim bytData() As Byte
                If intMax = &HFFFF Then
                    bytData = ReadPlp()
                Else
                    Dim intLength As Integer = ReadUInt16()
                    bytData = If(intLength = &HFFFF, Nothing, ReadBytes(intLength))
                End If
                Return Decode(bytType, bytData, 0)
            Case &H22, &H23, &H63 ' image, text, ntext
                ReadBytes(4)
                If bytType <> &H22 Then ReadBytes(5)
                Dim intLength As Integer = BitConverter.ToInt32(ReadBytes(4), 0)
                Return Decode(bytType, If(intLength = -1, Nothing, ReadBytes(intLength)), 0)
            Case &H1F
                Return DBNull.Value
        End Select
        ' Types outside these cases, such as xml, sql_variant, user-defined types and table-valued
        ' parameters, throw here although a real server accepts them.
        Throw New NotSupportedException("TDS type 0x" & bytType.ToString("X2") & " is not supported by the stand-in")
    End Function

    Private Function ReadByteLen() As Byte()
        Dim intLength As Integer = ReadByte()
        Return If(intLength = 0, Nothing, ReadBytes(intLength))
    End Function

    Private Function ReadPlp() As Byte()
        Dim lngTotal As ULong = BitConverter.ToUInt64(ReadBytes(8), 0)
        If lngTotal = ULong.MaxValue Then Return Nothing
        Dim strmData As New MemoryStream
        Do
            Dim intChunk As Integer = BitConverter.ToInt32(ReadBytes(4), 0)
            If intChunk = 0 Then Exit Do
            strmData.Write(ReadBytes(intChunk), 0, intChunk)
        Loop
        Return strmData.ToArray()
    End Function

    Private Shared Function Decode(ByVal bytType As Byte, ByVal bytData() As Byte, ByVal intScale As Integer) As Object
        If bytData Is Nothing Then Return DBNull.Value
        Select Case bytType
            Case &H30, &H26, &H34, &H38, &H7F
                Select Case bytData.Length
                    Case 1 : Return CInt(bytData(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(bytData, 0))
                    Case 4 : Return BitConverter.ToInt32(bytData, 0)
                    Case Else : Return BitConverter.ToInt64(bytData, 0)
                End Select
            Case &H32, &H68
                Return bytData(0) <> 0
            Case &H3B, &H3E, &H6D
                Return If(bytData.Length = 4, CDbl(BitConverter.ToSingle(bytData, 0)), BitConverter.ToDouble(bytData, 0))
            Case &H3C, &H7A, &H6E
                If bytData.Length = 4 Then Return BitConverter.ToInt32(bytData, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(bytData, 0)) << 32) Or BitConverter.ToUInt32(bytData, 4)) / 10000D
            Case &H37, &H3F, &H6A, &H6C
                Dim decValue As Decimal = 0
                For intByte As Integer = bytData.Length - 1 To 1 Step -1
                    decValue = decValue * 256D + bytData(intByte)
                Next
                decValue /= CDec(Math.Pow(10, intScale))
                Return If(bytData(0) = 1, decValue, -decValue)
            Case &H3A, &H3D, &H6F
                If bytData.Length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(bytData, 0)).AddMinutes(BitConverter.ToUInt16(bytData, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytData, 0)).AddMilliseconds(BitConverter.ToUInt32(bytData, 4) / 0.3)
            Case &H28
                Return Date.MinValue.AddDays(bytData(0) Or (CInt(bytData(1)) << 8) Or (CInt(bytData(2)) << 16))
            Case &H29, &H2A, &H2B
                Dim intTimeLength As Integer = If(intScale <= 2, 3, If(intScale <= 4, 4, 5))
                Dim lngTime As Long = 0
                For intByte As Integer = intTimeLength - 1 To 0 Step -1
                    lngTime = (lngTime << 8) Or bytData(intByte)
                Next
                Dim tsTime As TimeSpan = TimeSpan.FromTicks(lngTime * CLng(Math.Pow(10, 7 - intScale)))
                If bytType = &H29 Then Return tsTime
                ' For a datetimeoffset only the time and date are read; the two offset bytes after
                ' them are ignored, so the value comes back as the stored UTC time without its
                ' offset.
                Dim datDay As Date = Date.MinValue.AddDays(bytData(intTimeLength) Or (CInt(bytData(intTimeLength + 1)) << 8) Or (CInt(bytData(intTimeLength + 2)) << 16))
                Return datDay + tsTime
            Case &HE7, &HEF, &H63
                Return Encoding.Unicode.GetString(bytData)
            Case &HA7, &HAF, &H23, &H27, &H2F
                Return Encoding.Latin1.GetString(bytData)
            Case &H24
                Return New Guid(bytData)
        End Select
        Return bytData
    End Function

End Class
