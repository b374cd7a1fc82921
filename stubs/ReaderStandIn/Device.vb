' The reader stand-in's device side: the frames it reads and answers, and the state kept between
' them (slave address, clock, register memory, records, saved keys, the card in the field).
Imports System.IO

Public Class Device
    Private Const SOH As Byte = 1, STX As Byte = 2, CR As Byte = 13, ACK As Byte = 6, NAK As Byte = &H15, EVN As Byte = &H12
    ' Codes as GNetPlus.GNetErrorConstants numbers them.
    Private Const E_EMPTY As Byte = 3, E_AUTH As Byte = 4, E_SERNR As Byte = 8, E_NOAUTH As Byte = 10, E_OVERFLOW As Byte = 19
    Private Const E_ACCESS As Byte = 22, E_UNKNOWNCMD As Byte = 23, E_NOTAG As Byte = 31, E_PARAM As Byte = 39, E_ADDRESS As Byte = 50, E_VALUE As Byte = 60
    Private Shared ReadOnly NONE() As Byte = {}

    ' A refused command, answered NAK with Code.
    Private Class Refused
        Inherits Exception
        Public ReadOnly Code As Byte
        Public Sub New(ByVal bCode As Byte)
            Code = bCode
        End Sub
    End Class

    ' Card states. IDLE: in the field; READY: answered a request; ACTIVE: selected; HALT: answers
    ' no request until it is put in the field again.
    Private Const IDLE As Integer = 0, READY As Integer = 1, ACTIVE As Integer = 2, HALT As Integer = 3

    ' The port read by Run, and a second stream on it for every write (see Serial.vb's Port).
    Private ReadOnly m_oPort, m_oOutput As Stream
    Private m_bAddress As Byte
    Private m_tsClock As TimeSpan
    Private ReadOnly m_bRegister(65535) As Byte
    Private ReadOnly m_oRecords As New List(Of Byte()), m_oErased As New List(Of Byte())
    Private m_iRecord As Integer
    Private ReadOnly m_oKeys As New Dictionary(Of Integer, Byte())
    ' The card: kind, 16-byte blocks (Ultralight: 4-byte pages), serial, the sector authenticated.
    Private ReadOnly m_szCard As String, m_bCard(), m_bUID() As Byte
    Private m_bInField As Boolean
    Private m_iState As Integer
    Private m_iSector As Integer = -1
    ' The frame being read: m_bMode is 0 outside a frame, else SOH or STX.
    Private m_bMode As Byte
    Private ReadOnly m_oFrame As New List(Of Byte)
    Private m_iLastByte As Integer

    Public Sub New(ByVal oPort As Stream, ByVal oOutput As Stream, ByVal szCard As String, ByVal bAddress As Byte)
        m_oPort = oPort
        m_oOutput = oOutput
        m_szCard = szCard
        m_bAddress = bAddress
        m_bInField = szCard <> "none"
        If Ultralight() Then
            ' 16 pages; pages 0 and 1 hold the 7-byte serial.
            m_bUID = New Byte() {&H4, &H5B, &H2E, &H71, &HC2, &H19, &H80}
            m_bCard = New Byte(63) {}
            m_bUID.CopyTo(m_bCard, 0)
        Else
            ' Block 0 holds the serial; trailers key A, access bytes FF 07 80, GPB 69, key B.
            m_bUID = If(szCard = "4k", New Byte() {&H9C, &H41, &H7E, &H25}, New Byte() {&H3A, &H7C, &H51, &H9E})
            m_bCard = New Byte(If(szCard = "4k", 4095, 1023)) {}
            For i As Integer = 0 To SectorCount() - 1
                Array.Copy(New Byte() {255, 255, 255, 255, 255, 255, 255, 7, &H80, &H69, 255, 255, 255, 255, 255, 255}, 0, m_bCard, Trailer(i), 16)
            Next
            m_bUID.CopyTo(m_bCard, 0)
        End If
    End Sub

    ''' <summary>
    ''' Reads the port until it ends. Binary frames (SOH, address, function, length, data, CRC high
    ''' and low) are answered, text frames (STX, text, CR) echoed as they came. Half a frame is
    ''' dropped after half a second of silence.
    ''' </summary>
    Public Sub Run()
        Dim bData(1023) As Byte
        Dim iRead As Integer
        Do
            Try
                iRead = m_oPort.Read(bData, 0, bData.Length)
            Catch ex As IOException
                iRead = 0
            End Try
            SyncLock Me
                For i As Integer = 0 To iRead - 1
                    If Environment.TickCount - m_iLastByte > 500 Then m_bMode = 0
                    m_iLastByte = Environment.TickCount
                    If m_bMode = 0 Then
                        If bData(i) = SOH OrElse bData(i) = STX Then m_bMode = bData(i)
                        m_oFrame.Clear()
                    ElseIf m_bMode = STX AndAlso bData(i) = CR Then
                        m_bMode = 0
                        m_oFrame.Insert(0, STX)
                        m_oFrame.Add(CR)
                        Send(m_oFrame.ToArray())
                    Else
                        m_oFrame.Add(bData(i))
                        If m_bMode = SOH AndAlso m_oFrame.Count >= 3 AndAlso m_oFrame.Count = m_oFrame(2) + 5 Then
                            m_bMode = 0
                            Answer(m_oFrame.ToArray())
                        End If
                    End If
                Next
            End SyncLock
        Loop While iRead > 0
    End Sub

    ' A frame with a bad CRC, or addressed to neither 0 nor this device, gets no answer.
    Private Sub Answer(ByVal bFrame() As Byte)
        Dim iLen As Integer = bFrame.Length
        If Crc16(bFrame, 0, iLen - 2) <> (CInt(bFrame(iLen - 2)) << 8 Or bFrame(iLen - 1)) Then Return
        If bFrame(0) <> 0 AndAlso bFrame(0) <> m_bAddress Then Return
        Try
            SendFrame(ACK, Command(bFrame(1), Slice(bFrame, 3, iLen - 5)))
        Catch ex As Exception
            SendFrame(NAK, New Byte() {If(TypeOf ex Is Refused, DirectCast(ex, Refused).Code, E_PARAM)})
        End Try
    End Sub

    ' An event frame; "I" puts the card in the field, "R" takes it away.
    Public Sub SendEvent(ByVal cEvent As Char)
        SyncLock Me
            If cEvent = "I"c OrElse cEvent = "R"c Then
                m_bInField = cEvent = "I"c AndAlso m_szCard <> "none"
                m_iState = IDLE
                m_iSector = -1
            End If
            SendFrame(EVN, New Byte() {CByte(AscW(cEvent) And &HFF)})
        End SyncLock
    End Sub

    Public Sub SendText(ByVal szText As String)
        Send(Text.Encoding.ASCII.GetBytes(Chr(STX) & szText & Chr(CR)))
    End Sub

    Private Sub SendFrame(ByVal bFunction As Byte, ByVal bData() As Byte)
        Dim iLen As Integer = bData.Length
        Dim bFrame(iLen + 5) As Byte
        bFrame(0) = SOH
        bFrame(1) = m_bAddress
        bFrame(2) = bFunction
        bFrame(3) = CByte(iLen)
        bData.CopyTo(bFrame, 4)
        Dim iCrc As Integer = Crc16(bFrame, 1, iLen + 3)
        bFrame(iLen + 4) = CByte(iCrc >> 8)
        bFrame(iLen + 5) = CByte(iCrc And &HFF)
        Send(bFrame)
    End Sub

    Private Sub Send(ByVal bBytes() As Byte)
        SyncLock m_oOutput
            m_oOutput.Write(bBytes, 0, bBytes.Length)
            m_oOutput.Flush()
        End SyncLock
    End Sub

    ' Reflected CRC-16, polynomial A001, starting at FFFF.
    Private Shared Function Crc16(ByVal bBuffer() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Integer
        Dim iCrc As Integer = &HFFFF
        For i As Integer = iStart To iStart + iLength - 1
            iCrc = iCrc Xor bBuffer(i)
            For iBit As Integer = 0 To 7
                iCrc = If((iCrc And 1) <> 0, (iCrc >> 1) Xor &HA001, iCrc >> 1)
            Next
        Next
        Return iCrc
    End Function

    ' Data too short for a command refuses it.
    Private Shared Function Slice(ByVal bData() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Byte()
        If bData.Length < iStart + iLength Then Throw New Refused(E_PARAM)
        Dim bPart(iLength - 1) As Byte
        Array.Copy(bData, iStart, bPart, 0, iLength)
        Return bPart
    End Function

    ' Four bytes from iStart, high first.
    Private Shared Function BigEndian(ByVal bData() As Byte, ByVal iStart As Integer) As Integer
        Return CInt(bData(iStart)) << 24 Or CInt(bData(iStart + 1)) << 16 Or CInt(bData(iStart + 2)) << 8 Or bData(iStart + 3)
    End Function

    Private Shared Function BigEndian(ByVal iValue As Integer) As Byte()
        Return New Byte() {CByte(iValue >> 24 And &HFF), CByte(iValue >> 16 And &HFF), CByte(iValue >> 8 And &HFF), CByte(iValue And &HFF)}
    End Function

    ' The data of the ACK answer to one command.
    Private Function Command(ByVal bFunction As Byte, ByVal bData() As Byte) As Byte()
        Dim iAddr As Integer
        Select Case bFunction
            Case 0 ' its address, and 1 while a card is in the field
                Return New Byte() {m_bAddress, CByte(If(m_bInField, 1, 0))}
            Case 1
                Return Text.Encoding.ASCII.GetBytes("PGM-T0605 V1.0" & Chr(0))
            Case 2 ' answered from the new address
                If Slice(bData, 0, 1)(0) = 0 Then Throw New Refused(E_PARAM)
                m_bAddress = bData(0)
            Case 7 ' BCD (hex digits read as decimal): seconds, minutes, hours, weekday, day, month, year
                Try
                    m_tsClock = CDate(Hex(&H2000 + bData(6)) & "-" & Hex(bData(5)) & "-" & Hex(bData(4)) & " " & Hex(bData(2)) & ":" & Hex(bData(1)) & ":" & Hex(bData(0))) - Date.Now
                Catch ex As Exception
                    Throw New Refused(E_PARAM)
                End Try
            Case 8
                Dim dtNow As Date = Date.Now + m_tsClock
                Return Array.ConvertAll(New Integer() {dtNow.Second, dtNow.Minute, dtNow.Hour, dtNow.DayOfWeek + 1, dtNow.Day, dtNow.Month, dtNow.Year Mod 100}, Function(i) CByte("&H" & i))
            Case 9, 10 ' address high, low, then the length (9) or the data (10)
                iAddr = CInt(Slice(bData, 0, If(bFunction = 9, 3, 2))(0)) << 8 Or bData(1)
                Dim iLen As Integer = If(bFunction = 9, bData(2), bData.Length - 2)
                If iAddr + iLen > m_bRegister.Length Then Throw New Refused(E_ADDRESS)
                If bFunction = 9 Then Return Slice(m_bRegister, iAddr, iLen)
                Array.Copy(bData, 2, m_bRegister, iAddr, iLen)
            Case 11
                Return BigEndian(m_oRecords.Count)
            Case 12, 13 ' first, next
                m_iRecord = If(bFunction = 12, 0, Math.Min(m_iRecord + 1, m_oRecords.Count))
                If m_iRecord >= m_oRecords.Count Then Throw New Refused(E_EMPTY)
                Return m_oRecords(m_iRecord)
            Case 14 ' erased records are kept for 16
                m_oErased.AddRange(m_oRecords)
                m_oRecords.Clear()
            Case 15
                If bData.Length = 0 Then Throw New Refused(E_PARAM)
                m_oRecords.Add(bData)
            Case 16
                m_oRecords.InsertRange(0, m_oErased)
                m_oErased.Clear()
            Case 30 ' the field goes off and on: the card starts again from idle
                m_iState = IDLE
                m_iSector = -1
                m_iRecord = 0
            Case 31
            Case &H2B ' key type, sector, key: kept for 0x23
                m_oKeys(CInt(Slice(bData, 0, 8)(0)) << 8 Or bData(1)) = Slice(bData, 2, 6)
            Case &H3F ' auto mode: on, or as the data byte says
                Return New Byte() {CByte(If(bData.Length = 0 OrElse bData(0) <> 0, 1, 0))}
            Case &H20 To &H2E
                If Not m_bInField Then Throw New Refused(E_NOTAG)
                Return CardCommand(bFunction, bData)
            Case Else
                Throw New Refused(E_UNKNOWNCMD)
        End Select
        Return NONE
    End Function

    Private Function Ultralight() As Boolean
        Return m_szCard = "ultralight"
    End Function

    ' The first anticollision level; Ultralight's is cascade tag 88 and three serial bytes.
    Private Function Serial1() As Byte()
        Return If(Ultralight(), New Byte() {&H88, m_bUID(0), m_bUID(1), m_bUID(2)}, m_bUID)
    End Function

    Private Function SectorCount() As Integer
        Return If(m_bCard.Length = 4096, 40, 16)
    End Function

    ' Sectors 0 to 31 have 4 blocks, 32 to 39 have 16; the last is the trailer.
    Private Shared Function BlockCount(ByVal iSector As Integer) As Integer
        Return If(iSector < 32, 4, 16)
    End Function

    Private Shared Function Trailer(ByVal iSector As Integer) As Integer
        Return (If(iSector < 32, iSector * 4, 128 + (iSector - 32) * 16) + BlockCount(iSector) - 1) * 16
    End Function

    ' The offset of the block that data byte 0 numbers within the authenticated sector.
    Private Function Block(ByVal bData() As Byte) As Integer
        If m_iSector < 0 OrElse Slice(bData, 0, 1)(0) >= BlockCount(m_iSector) Then Throw New Refused(E_NOAUTH)
        Return Trailer(m_iSector) - (BlockCount(m_iSector) - 1 - bData(0)) * 16
    End Function

    Private Function CardCommand(ByVal bFunction As Byte, ByVal bData() As Byte) As Byte()
        Dim iValue, iTrailer As Integer
        Dim bAwake As Boolean = m_iState = READY OrElse m_iState = ACTIVE
        Select Case bFunction
            Case &H20 ' request: ATQA, high byte first
                If m_iState = HALT Then Throw New Refused(E_NOTAG)
                m_iState = READY
                m_iSector = -1
                Return New Byte() {CByte(If(Ultralight(), &H44, If(SectorCount() = 40, 2, 4))), 0}
            Case &H21, &H2C ' anticollision, and its second level (Ultralight)
                If Not bAwake OrElse (bFunction = &H2C AndAlso Not Ultralight()) Then Throw New Refused(E_NOTAG)
                Return If(bFunction = &H21, Serial1(), Slice(m_bUID, 3, 4))
            Case &H22, &H2A ' select by serial (answers SAK, as a Short), halt
                If Not bAwake Then Throw New Refused(E_NOTAG)
                m_iSector = -1
                If bFunction = &H2A Then
                    m_iState = HALT
                    Return NONE
                End If
                If BigEndian(Slice(bData, 0, 4), 0) <> BigEndian(Serial1(), 0) Then Throw New Refused(E_SERNR)
                m_iState = ACTIVE
                Return New Byte() {CByte(If(Ultralight(), 0, If(SectorCount() = 40, &H18, 8))), 0}
        End Select
        If m_iState <> ACTIVE Then Throw New Refused(E_NOTAG)
        If Ultralight() Then
            ' Pages of 4 bytes, no authentication; pages 0 to 3 (serial, lock, OTP) stay.
            If bFunction <> &H24 AndAlso bFunction <> &H25 Then Throw New Refused(If(bFunction >= &H26 AndAlso bFunction <= &H28, E_VALUE, E_AUTH))
            If Slice(bData, 0, 1)(0) > 15 OrElse (bFunction = &H25 AndAlso bData(0) < 4) Then Throw New Refused(E_ADDRESS)
            If bFunction = &H24 Then Return Slice(m_bCard, bData(0) * 4, 4)
            Array.Copy(Slice(bData, 1, 4), 0, m_bCard, bData(0) * 4, 4)
            Return NONE
        End If

        Select Case bFunction
            Case &H2E, &H23 ' key type, sector, then the key (0x2E) or the one saved by 0x2B
                If Slice(bData, 0, 2)(1) >= SectorCount() OrElse (bData(0) And &HFE) <> &H60 Then Throw New Refused(E_PARAM)
                Dim bKey() As Byte = Nothing
                If bFunction = &H2E Then
                    bKey = Slice(bData, 2, 6)
                ElseIf Not m_oKeys.TryGetValue(CInt(bData(0)) << 8 Or bData(1), bKey) Then
                    bKey = New Byte() {255, 255, 255, 255, 255, 255}
                End If
                iTrailer = Trailer(bData(1)) + If(bData(0) = &H60, 0, 10)
                m_iSector = -1
                For i As Integer = 0 To 5
                    If m_bCard(iTrailer + i) <> bKey(i) Then
                        m_iState = IDLE
                        Throw New Refused(E_AUTH)
                    End If
                Next
                m_iSector = bData(1)
            Case &H24
                Return Slice(m_bCard, Block(bData), 16)
            Case &H25 ' block, 16 bytes
                Array.Copy(Slice(bData, 1, 16), 0, m_bCard, Block(bData), 16)
            Case &H26, &H28 ' 0x28 block, value; 0x26 block, C1 increment or C0 decrement, amount (high bytes first)
                Dim lValue As Long = BigEndian(Slice(bData, 1, 4), 0)
                If bFunction = &H26 Then
                    If Not GetValue(Block(bData), iValue) Then Throw New Refused(E_VALUE)
                    If (bData(1) And &HFE) <> &HC0 Then Throw New Refused(E_PARAM)
                    ' The amount has no sign; a result outside the signed 32 bits is refused.
                    lValue = iValue + (BigEndian(Slice(bData, 2, 4), 0) And &HFFFFFFFFL) * If(bData(1) = &HC1, 1, -1)
                    If lValue < Integer.MinValue OrElse lValue > Integer.MaxValue Then Throw New Refused(E_OVERFLOW)
                End If
                If Block(bData) = Trailer(m_iSector) Then Throw New Refused(E_ACCESS)
                ' The value (lowest byte first, 32 bits), its inverse, the value again, then the
                ' block number, its inverse, the number and its inverse.
                For i As Integer = 0 To 3
                    m_bCard(Block(bData) + i) = CByte(lValue >> (8 * i) And &HFF)
                    m_bCard(Block(bData) + 4 + i) = Not m_bCard(Block(bData) + i)
                    m_bCard(Block(bData) + 8 + i) = m_bCard(Block(bData) + i)
                    m_bCard(Block(bData) + 12 + i) = If(i Mod 2 = 0, bData(0), Not bData(0))
                Next
            Case &H27 ' high byte first
                If Not GetValue(Block(bData), iValue) Then Throw New Refused(E_VALUE)
                Return BigEndian(iValue)
            Case &H29, &H2D ' 0x29 key A, CB0-CB3, [GPB], key B; 0x2D reads CB0-CB3 and GPB back
                If m_iSector < 0 Then Throw New Refused(E_NOAUTH)
                iTrailer = Trailer(m_iSector)
                ' Condition CBn is the bits C1 C2 C3 of block n. Bytes 6 to 8 hold each Cx as a
                ' nibble (bit n for block n) beside its inverse: ~C2 ~C1, C1 ~C3, C3 C2.
                Dim iC() As Integer = {m_bCard(iTrailer + 7) >> 4, m_bCard(iTrailer + 8) And 15, m_bCard(iTrailer + 8) >> 4}
                Dim bCB() As Byte = {0, 0, 0, 0, m_bCard(iTrailer + 9)}
                For i As Integer = 0 To 11
                    bCB(i \ 3) = CByte(bCB(i \ 3) << 1 Or (iC(i Mod 3) >> (i \ 3) And 1))
                Next
                If bFunction = &H2D Then Return bCB
                If bData.Length <> 16 AndAlso bData.Length <> 17 Then Throw New Refused(E_PARAM)
                iC = New Integer(2) {}
                For i As Integer = 0 To 11
                    If bData(6 + i \ 3) > 7 Then Throw New Refused(E_PARAM)
                    iC(i Mod 3) = iC(i Mod 3) Or (bData(6 + i \ 3) >> (2 - i Mod 3) And 1) << (i \ 3)
                Next
                Array.Copy(bData, 0, m_bCard, iTrailer, 6)
                m_bCard(iTrailer + 6) = CByte((Not iC(1) And 15) << 4 Or (Not iC(0) And 15))
                m_bCard(iTrailer + 7) = CByte(iC(0) << 4 Or (Not iC(2) And 15))
                m_bCard(iTrailer + 8) = CByte(iC(2) << 4 Or iC(1))
                If bData.Length = 17 Then m_bCard(iTrailer + 9) = bData(10)
                Array.Copy(bData, bData.Length - 6, m_bCard, iTrailer + 10, 6)
        End Select
        Return NONE
    End Function

    ' Bytes 0-3 the value, 4-7 its inverse, 8-11 the value; 13 and 15 the inverses of 12 and 14.
    Private Function GetValue(ByVal iOffset As Integer, ByRef iValue As Integer) As Boolean
        For i As Integer = 0 To 3
            If m_bCard(iOffset + i) <> (Not m_bCard(iOffset + 4 + i)) OrElse m_bCard(iOffset + i) <> m_bCard(iOffset + 8 + i) Then Return False
        Next
        If m_bCard(iOffset + 12) <> (Not m_bCard(iOffset + 13)) OrElse m_bCard(iOffset + 14) <> (Not m_bCard(iOffset + 15)) Then Return False
        iValue = BitConverter.ToInt32(m_bCard, iOffset)
        Return True
    End Function
End Class
