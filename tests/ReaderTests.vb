Imports System.Diagnostics
Imports System.IO
Imports System.Text

''' <summary>
''' The reader library (GNetPlus, MifareReader) on a port: the reader stand-in's (ReaderStandIn.exe),
''' or a raw pseudo-terminal end whose replies the test writes itself. Each test opens its own
''' Sandbox; TearDown closes the port, ends the stand-in through its standard input and removes the
''' Sandbox.
''' </summary>
<TestFixture>
Public Class ReaderTests
    ''' <summary>
    ''' Key passed by the tests that expect success: with mfAuthenticate on sectors 0 and 1, with
    ''' mfSaveKey as sector 2's key B, and with the Ex calls on sector 35. Its hex form has no
    ''' spaces, while other tests pass keys with spaces, so both forms are exercised.
    ''' </summary>
    Private Const KEY_DEFAULT As String = "FFFFFFFFFFFF"
    ''' <summary>
    ''' Created anew by Open or OpenRaw in each test. CloseAll disposes it last, after the port and
    ''' the processes, because disposing it deletes the folder that holds the port links.
    ''' </summary>
    Private m_oBox As Sandbox
    ''' <summary>
    ''' Set only by Open, so it stays Nothing in raw-port tests; Line needs it and cannot be used
    ''' after OpenRaw.
    ''' </summary>
    Private m_oDevice As Process
    ''' <summary>
    ''' Set only by OpenRaw; Reply writes here, so Reply only works in tests opened with OpenRaw.
    ''' </summary>
    Private m_oRaw As FileStream
    ''' <summary>
    ''' Assigned inside OpenReader, which is why OpenRaw can ignore OpenReader's return value and
    ''' still configure m_oReader.
    ''' </summary>
    Private m_oReader As MifareReader

    ''' <summary>
    ''' Starts the stand-in on COM5 with szOptions and opens the reader there.
    ''' </summary>
    Private Function Open(Optional ByVal szOptions As String = "") As MifareReader
        m_oBox = New Sandbox
        m_oDevice = m_oBox.StartReader("COM5", szOptions)
        Return OpenReader("COM5")
    End Function

    ''' <summary>
    ''' Opens the reader on COM7, whose other end m_oRaw the test drives; one short attempt a command.
    ''' </summary>
    Private Function OpenRaw() As MifareReader
        m_oBox = New Sandbox
        m_oRaw = m_oBox.RawPort("COM7")
        OpenReader("COM7")
        ' OpenRaw sets these before any command; a test may raise the timeout afterwards, as
        ' CancelAndSecondQueryWhileWaiting does with 5000.
        m_oReader.GNetTimeout = 300
        m_oReader.GNetRetry = 1
        Return m_oReader
    End Function

    Private Function OpenReader(ByVal szPort As String) As MifareReader
        m_oReader = New MifareReader
        m_oReader.PortName = szPort
        m_oReader.PortOpen = True
        ' If the open fails, the test fails here at setup instead of at a later command with a
        ' less clear error.
        Assert.IsTrue(m_oReader.PortOpen)
        Return m_oReader
    End Function

    <TearDown>
    Public Sub CloseAll()
        If m_oReader IsNot Nothing Then m_oReader.PortOpen = False
        If m_oDevice IsNot Nothing Then
            m_oDevice.StandardInput.Close()
            m_oDevice.WaitForExit(5000)
        End If
        If m_oRaw IsNot Nothing Then m_oRaw.Dispose()
        If m_oBox IsNot Nothing Then m_oBox.Dispose()
        ' NUnit reuses one fixture instance for all of its tests. Clearing the fields keeps the
        ' next test's CloseAll from closing objects that were already released.
        m_oReader = Nothing
        m_oDevice = Nothing
        m_oRaw = Nothing
        m_oBox = Nothing
    End Sub

    ''' <summary>
    ''' A line on the stand-in's standard input: what the device sends by itself.
    ''' </summary>
    Private Sub Line(ByVal szLine As String)
        m_oDevice.StandardInput.WriteLine(szLine)
        ' Without the flush, the line could stay buffered, and the WaitFor that follows would time
        ' out with no event.
        m_oDevice.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' Request, anticollision and select of the card in the field; returns its serial.
    ''' </summary>
    Private Function SelectCard(ByVal oReader As MifareReader) As Integer
        ' mfRequest returns 0 when no card answers, so a nonzero result means a card is in the
        ' field.
        Assert.AreNotEqual(0S, oReader.mfRequest())
        Dim iSerial As Integer = oReader.mfAnticollision()
        oReader.mfSelectCard(iSerial)
        ' The error code is checked instead of mfSelectCard's result because that result depends
        ' on the card: 8 for 1K, &H18 for 4K and 0 for Ultralight, so 0 alone cannot signal
        ' failure.
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK, oReader.GNetErrorCode)
        Return iSerial
    End Function

    ''' <summary>
    ''' A binary frame as the device sends it: SOH, address, function, length, data, CRC high and
    ''' low (reflected CRC-16 A001 from FFFF over address to data); iCrcXor spoils the CRC.
    ''' </summary>
    Private Shared Function Frame(ByVal bFunction As Byte, ByVal bData() As Byte, Optional ByVal iCrcXor As Integer = 0) As Byte()
        ' The upper bound is Length + 5, so the frame has Length + 6 bytes. For example, empty
        ' data gives 6 bytes: SOH, address, function, length 0, CRC high and CRC low.
        Dim bFrame(bData.Length + 5) As Byte
        bFrame(0) = 1
        bFrame(1) = 1
        bFrame(2) = bFunction
        ' CByte throws OverflowException for data longer than 255 bytes, so frames are limited to
        ' that size.
        bFrame(3) = CByte(bData.Length)
        bData.CopyTo(bFrame, 4)
        Dim iCrc As Integer = &HFFFF
        ' The loop runs from index 1, so SOH is left out. With empty data it covers only indices 1
        ' to 3: address, function and length.
        For i As Integer = 1 To bData.Length + 3
            iCrc = iCrc Xor bFrame(i)
            For iBit As Integer = 0 To 7
                ' Each bit shifts right, and the result is XORed with A001 whenever the bit
                ' shifted out was 1.
                iCrc = If((iCrc And 1) <> 0, (iCrc >> 1) Xor &HA001, iCrc >> 1)
            Next
        Next
        ' Starting from FFFF and only shifting right keeps the CRC within 16 bits. An iCrcXor of
        ' &H100 therefore changes just the high byte, which is enough for the checksum check to
        ' fail.
        iCrc = iCrc Xor iCrcXor
        ' The high byte is written first, as the device sends it. An iCrcXor above FFFF would make
        ' this CByte overflow.
        bFrame(bData.Length + 4) = CByte(iCrc >> 8)
        bFrame(bData.Length + 5) = CByte(iCrc And &HFF)
        Return bFrame
    End Function

    ''' <summary>
    ''' Written before the command goes out, a reply waits in the port until the command's wait
    ''' pumps the messages, and is then taken as that command's reply.
    ''' </summary>
    Private Sub Reply(ByVal bBytes() As Byte)
        m_oRaw.Write(bBytes, 0, bBytes.Length)
        ' The flush pushes the bytes into the pseudo-terminal before the test sends its command.
        m_oRaw.Flush()
    End Sub

    <Test>
    Public Sub PortOpensClosesAndPassesRawBytes()
        Dim oReader As MifareReader = Open()
        oReader.PortOpen = False
        Assert.IsFalse(oReader.PortOpen)
        ' With the port closed, Output does not throw; it only sets GNetErrorCode, and the next
        ' line asserts that.
        oReader.Output = "lost"
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, oReader.GNetErrorCode)
        ' The settings are changed while the port is closed, and the reopened port keeps them.
        ' CommPort 5 comes from the port name COM5.
        oReader.Settings = "9600,E,7,2"
        oReader.PortOpen = True
        Assert.IsTrue(oReader.PortOpen)
        Assert.AreEqual("9600,E,7,2", oReader.Settings)
        Assert.AreEqual(5S, oReader.CommPort)

        ' With no frame parsing every byte, framing included, reaches Input.
        oReader.GNetEvent = GNetPlus.GNetEventConstants.GNetEvent_None
        Dim oGot As New List(Of Byte)
        AddHandler oReader.OnComm, Sub()
                                       ' Input can arrive over several OnComm events, so the bytes
                                       ' are collected until all six are there: STX, four letters
                                       ' and CR.
                                       If oReader.CommEvent = GNetPlus.CommEventConstants.comEvReceive Then oGot.AddRange(CType(oReader.Input, Byte()))
                                   End Sub
        oReader.Output = Chr(2) & "PING" & vbCr
        Assert.IsTrue(Sandbox.WaitFor(Function() oGot.Count >= 6))
        CollectionAssert.AreEqual(Encoding.ASCII.GetBytes(Chr(2) & "PING" & vbCr), oGot)
    End Sub

    <Test>
    Public Sub PollingVersionAndSlaveAddress()
        Dim oReader As MifareReader = Open("--address 3")
        ' Polling answers the device's address and 1 for the card in its field.
        Assert.AreEqual(&H103S, oReader.Polling(0))
        Assert.AreEqual("PGM-T0605 V1.0", oReader.GetVersion())
        Assert.IsTrue(oReader.SetSlaveAddr(9))
        Assert.AreEqual(&H109S, oReader.Polling(0))
    End Sub

    <Test>
    Public Sub ClockKeepsTheTimeSet()
        Dim oReader As MifareReader = Open()
        ' The 0 to 5 second range allows for the time between SetDateTime and GetDateTime.
        Dim dtSet As New Date(2031, 12, 24, 23, 58, 9)
        Dim dtGot As Date
        Assert.IsTrue(oReader.SetDateTime(dtSet))
        Assert.IsTrue(oReader.GetDateTime(dtGot))
        Assert.That((dtGot - dtSet).TotalSeconds, NUnit.Framework.Is.InRange(0, 5))
        ' A rejected date sets OUTOFSIZE and returns False instead of throwing.
        Assert.IsFalse(oReader.SetDateTime(New Date(1999, 12, 31)))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oReader.GNetErrorCode)
    End Sub

    <Test>
    Public Sub RegistersInEveryFormAndInChunks()
        Dim oReader As MifareReader = Open()
        Dim bByte As Byte, nShort As Short, iInt As Integer, lLong As Long
        oReader.GNetPlusBufferSize = 16
        Assert.IsTrue(oReader.SetRegister(&H10, &H12345678))
        Assert.IsTrue(oReader.SetRegister(&H10, CByte(&HAB)))
        Assert.IsTrue(oReader.GetRegister(&H10, iInt))
        ' The Byte overload replaced only the low byte of &H12345678, so the register at &H10
        ' holds the integer's low byte first.
        Assert.AreEqual(&H123456AB, iInt, "a Byte writes one byte")
        Assert.IsTrue(oReader.GetRegister(&H10, bByte))
        Assert.AreEqual(&HAB, bByte)
        Assert.IsTrue(oReader.SetRegister(&H20, -2S))
        Assert.IsTrue(oReader.GetRegister(&H20, nShort))
        Assert.AreEqual(-2S, nShort)
        Assert.IsTrue(oReader.SetRegister(&H30, &H1122334455667788L))
        Assert.IsTrue(oReader.GetRegister(&H30, lLong))
        Assert.AreEqual(&H1122334455667788L, lLong)

        Assert.IsTrue(oReader.SetRegister(&H40, "register text"))
        ' The string is sized to 13 characters, the length of "register text", before it is read.
        ' Register &H49 is &H40 + 9, which skips "register " and gives the 4 bytes "text".
        Dim szText As String = New String(" "c, 13)
        Assert.IsTrue(oReader.GetRegister(&H40, szText))
        Assert.AreEqual("register text", szText)
        Assert.IsTrue(oReader.GetRegister(&H49, szText, 4))
        Assert.AreEqual("text", szText)

        ' 40 bytes go out in chunks of 14 and come back in chunks of 16.
        Dim bData(39) As Byte, bBack(39) As Byte
        For i As Integer = 0 To 39
            ' 37 and 256 share no factor, so all 40 bytes differ, and a chunk landing at the wrong
            ' offset shows up in the comparison.
            bData(i) = CByte((i * 37 + 1) And &HFF)
        Next
        Assert.IsTrue(oReader.SetRegister(&H100, bData))
        Assert.IsTrue(oReader.GetRegister(&H100, bBack))
        CollectionAssert.AreEqual(bData, bBack)
    End Sub

    <Test>
    Public Sub RecordsAddReadEraseRecover()
        Dim oReader As MifareReader = Open()
        Dim szRecord As String = Nothing
        Dim bRecord() As Byte = Nothing
        Assert.IsTrue(oReader.AddRecord("first"))
        Assert.IsTrue(oReader.AddRecord(New Byte() {1, 2, 3}))
        ' The empty record is rejected and is not stored, so the count below stays 2.
        Assert.IsFalse(oReader.AddRecord(""))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE, oReader.GNetErrorCode)
        Assert.AreEqual(2, oReader.GetRecordCount())
        Assert.IsTrue(oReader.GetFirstRecord(szRecord))
        Assert.AreEqual("first", szRecord)
        Assert.IsTrue(oReader.GetNextRecord(bRecord))
        CollectionAssert.AreEqual(New Byte() {1, 2, 3}, bRecord)
        ' Reading past the last record returns False and sets EMPTY.
        Assert.IsFalse(oReader.GetNextRecord())
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_EMPTY, oReader.GNetErrorCode)

        Assert.IsTrue(oReader.EraseRecords())
        Assert.AreEqual(0, oReader.GetRecordCount())
        Assert.IsFalse(oReader.GetFirstRecord())
        ' RecoverRecords brings back both erased records, so EraseRecords does not destroy their
        ' contents.
        Assert.IsTrue(oReader.RecoverRecords())
        Assert.AreEqual(2, oReader.GetRecordCount())
    End Sub

    <Test>
    Public Sub ResetAndIsp()
        Dim oReader As MifareReader = Open()
        Assert.IsTrue(oReader.Reset())
        Assert.IsTrue(oReader.GoToISP())
        ' GoToISP leaves the error code at OK as well as returning True.
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK, oReader.GNetErrorCode)
    End Sub

    <Test>
    Public Sub TextCommandsAndTextEvents()
        Dim oReader As MifareReader = Open()
        ' With both flags left at their defaults, the reply text matches the command text exactly.
        Assert.AreEqual("ABC", oReader.SendGNetCMD("ABC"))
        ' "ABC" sums to C6; the echo keeps it unless the reply's checksum is asked for.
        Assert.AreEqual("ABCC6", oReader.SendGNetCMD("ABC", False, True))
        Assert.AreEqual("ABC", oReader.SendGNetCMD("ABC", True, True))

        Dim szEvent As String = Nothing
        AddHandler oReader.OnGNetEvent, Sub(sz As String) szEvent = sz
        ' The handler receives the line without its first two characters, "T ".
        Line("T CARD 42")
        Assert.IsTrue(Sandbox.WaitFor(Function() szEvent IsNot Nothing))
        Assert.AreEqual("CARD 42", szEvent)
    End Sub

    <Test>
    Public Sub EventFramesRaiseReaderEvents()
        Dim oReader As MifareReader = Open()
        Dim oEvents As New List(Of String)
        AddHandler oReader.OnReaderEvent, Sub(iEvent As MifareReader.iReaderEventConstants) oEvents.Add(iEvent.ToString())
        AddHandler oReader.OnGNetPlus, Sub(iEvent As Integer) oEvents.Add("GNetPlus " & iEvent)
        ' The lines produce events in the order asserted below, and the list comparison is
        ' order-sensitive. "Z" arrives through OnGNetPlus with 90, the character code of "Z".
        For Each szLine As String In {"I", "R", "K", "Q", "Z"}
            Line(szLine)
        Next
        Assert.IsTrue(Sandbox.WaitFor(Function() oEvents.Count >= 5))
        CollectionAssert.AreEqual(New String() {"READER_CARD_PRESENT", "READER_CARD_REMOVE", "READER_KEY_PRESS", "READER_ON_IRQ", "GNetPlus 90"}, oEvents)
    End Sub

    <Test>
    Public Sub Card1KBlocksValuesAndHalt()
        Dim oReader As MifareReader = Open()
        Dim bBack() As Byte = Nothing
        Dim iValue As Integer
        ' mfRequest's Short result is the card type, so it can be compared against the enum.
        Assert.AreEqual(MifareReader.nCardTypeConstants.MIFARE_1K, CType(oReader.mfRequest(), MifareReader.nCardTypeConstants))
        Assert.AreEqual("MIFARE 1K", oReader.mfCurrentClassStr)
        Dim iSerial As Integer = oReader.mfAnticollision()
        Assert.AreEqual(&H3A7C519E, iSerial)
        Assert.AreEqual(8S, oReader.mfSelectCard(iSerial))
        ' This key is written with spaces; KEY_DEFAULT, used elsewhere, has none.
        Assert.IsTrue(oReader.mfAuthenticate(1, MifareReader.bKeyTypeConstants.KEY_A, "FF FF FF FF FF FF"))

        Dim bData() As Byte = Encoding.ASCII.GetBytes("sixteen bytes ok")
        ' The text is exactly 16 bytes, one full block.
        Assert.IsTrue(oReader.mfWrite(0, bData))
        Assert.IsTrue(oReader.mfRead(0, bBack))
        CollectionAssert.AreEqual(bData, bBack)
        ' From iStart 4 the 14 bytes left are written; the block's last two are zero.
        Assert.IsTrue(oReader.mfWrite(0, Encoding.ASCII.GetBytes("skipfourteen bytes"), , 4))
        Assert.IsTrue(oReader.mfRead(0, bBack))
        Assert.AreEqual("fourteen bytes" & New String(Chr(0), 2), Encoding.ASCII.GetString(bBack))

        Assert.IsTrue(oReader.mfSetValue(1, 1000))
        bBack = Nothing
        Assert.IsTrue(oReader.mfRead(1, bBack))
        ' IsValueBlock reads the value from the raw block bytes that mfRead returned.
        Assert.IsTrue(oReader.IsValueBlock(bBack, iValue))
        Assert.AreEqual(1000, iValue)
        ' 1000 + 250, then -50 turns the increment into a decrement and -10 the decrement round.
        Assert.IsTrue(oReader.mfValueOpt(1, MifareReader.bMifareOptConstants.MIFARE_OPT_INC, 250))
        Assert.IsTrue(oReader.mfValueOpt(1, MifareReader.bMifareOptConstants.MIFARE_OPT_INC, -50))
        Assert.IsTrue(oReader.mfValueOpt(1, MifareReader.bMifareOptConstants.MIFARE_OPT_DEC, -10))
        Assert.IsTrue(oReader.mfGetValue(1, iValue))
        ' 1000 + 250 gives 1250, the INC of -50 subtracts 50 to give 1200, and the DEC of -10 adds
        ' 10 to give 1210.
        Assert.AreEqual(1210, iValue)

        Assert.IsTrue(oReader.mfHalt())
        ' After mfHalt the card no longer answers a request, so the request returns 0 with NOTAG.
        Assert.AreEqual(0S, oReader.mfRequest())
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_NOTAG, oReader.GNetErrorCode)
    End Sub

    <Test>
    Public Sub Card1KSavedKeysAndAccessConditions()
        Dim oReader As MifareReader = Open()
        Dim bCB0, bCB1, bCB2, bCB3, bGPB As Byte
        SelectCard(oReader)
        ' After mfSaveKey, mfAuthenticate can be called without a key and uses the saved one.
        Assert.IsTrue(oReader.mfSaveKey(2, MifareReader.bKeyTypeConstants.KEY_B, KEY_DEFAULT))
        Assert.IsTrue(oReader.mfAuthenticate(2, MifareReader.bKeyTypeConstants.KEY_B))

        ' With the last argument left out, the GPB read back is &H69.
        Assert.IsTrue(oReader.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4B5", 0, 0, 0, 1))
        Assert.IsTrue(oReader.mfGetAccessCondition(bCB0, bCB1, bCB2, bCB3, bGPB))
        CollectionAssert.AreEqual(New Byte() {0, 0, 0, 1, &H69}, New Byte() {bCB0, bCB1, bCB2, bCB3, bGPB})
        ' A key pair that is not hex sends nothing.
        Assert.IsFalse(oReader.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4XX", 4, 0, 6, 3))
        Assert.IsFalse(oReader.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4XX", 4, 0, 6, 3, &H42))
        ' With valid hex, the &H42 given here is the GPB read back below.
        Assert.IsTrue(oReader.mfAccessCondition("A0A1A2A3A4A5", "B0B1B2B3B4B5", 4, 0, 6, 3, &H42))
        Assert.IsTrue(oReader.mfGetAccessCondition(bCB0, bCB1, bCB2, bCB3, bGPB))
        CollectionAssert.AreEqual(New Byte() {4, 0, 6, 3, &H42}, New Byte() {bCB0, bCB1, bCB2, bCB3, bGPB})

        ' The key saved earlier is now the old one; the new keys open the sector.
        Assert.IsFalse(oReader.mfAuthenticate(2, MifareReader.bKeyTypeConstants.KEY_B))
        Assert.IsTrue(oReader.mfSaveKey(2, MifareReader.bKeyTypeConstants.KEY_B, "B0B1B2B3B4B5"))
        Assert.IsTrue(oReader.mfAuthenticate(2, MifareReader.bKeyTypeConstants.KEY_B))
        ' Key A, changed by mfAccessCondition, now opens the sector too.
        Assert.IsTrue(oReader.mfAuthenticate(2, MifareReader.bKeyTypeConstants.KEY_A, "A0 A1 A2 A3 A4 A5"))
    End Sub

    <Test>
    Public Sub Card4KBigSectorAndAutoMode()
        Dim oReader As MifareReader = Open("--card 4k")
        Dim bBack() As Byte = Nothing
        ' Unlike mfRequest, mfRequestEx returns the serial.
        Dim iSerial As Integer = oReader.mfRequestEx(0)
        Assert.AreEqual("MIFARE 4K", oReader.mfCurrentClassStr)
        Assert.AreEqual(&H9C417E25, iSerial)
        Assert.AreEqual(&H18S, oReader.mfSelectCardEx(iSerial))
        ' Sector 35 has 16 blocks; block 12 lies beyond a small sector's four.
        Dim bData() As Byte = Encoding.ASCII.GetBytes("sector 35 blk 12")
        ' The Ex calls take sector, key type and key along with the block, so no separate
        ' mfAuthenticate precedes them.
        Assert.IsTrue(oReader.mfWriteEx(35, MifareReader.bKeyTypeConstants.KEY_A, KEY_DEFAULT, 12, bData))
        Assert.IsTrue(oReader.mfReadEx(35, MifareReader.bKeyTypeConstants.KEY_A, KEY_DEFAULT, 12, bBack))
        CollectionAssert.AreEqual(bData, bBack)
        ' Called first with its default argument and then with False; both calls must succeed.
        Assert.IsTrue(oReader.mfAutoMode())
        Assert.IsTrue(oReader.mfAutoMode(False))
    End Sub

    <Test>
    Public Sub UltralightPages()
        Dim oReader As MifareReader = Open("--card ultralight")
        Dim bBack() As Byte = Nothing
        Assert.AreEqual(MifareReader.nCardTypeConstants.MIFARE_UltraLight, CType(oReader.mfRequest(), MifareReader.nCardTypeConstants))
        Assert.AreEqual("MIFARE ultralight", oReader.mfCurrentClassStr)
        Dim iSerial As Integer = oReader.mfAnticollision()
        Assert.AreEqual(&H88045B2E, iSerial)
        ' A select result of 0 is success for this card, so only the error code can show whether
        ' it worked.
        Assert.AreEqual(0S, oReader.mfSelectCard(iSerial))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK, oReader.GNetErrorCode)
        Assert.AreEqual(&H71C21980, oReader.mfAnticollision2())
        ' Writes 4 bytes to page 5, and the read below returns the same 4 bytes.
        Assert.IsTrue(oReader.mfWrite(5, New Byte() {1, 2, 3, 4}))
        Assert.IsTrue(oReader.mfRead(5, bBack))
        CollectionAssert.AreEqual(New Byte() {1, 2, 3, 4}, bBack)
    End Sub

    <Test>
    Public Sub NakCodesReachGNetErrorCode()
        Dim oReader As MifareReader = Open()
        Dim bBack() As Byte = Nothing
        Dim iValue As Integer
        SelectCard(oReader)
        ' Reading before any authentication fails with NOAUTH.
        Assert.IsFalse(oReader.mfRead(0, bBack))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_NOAUTH, oReader.GNetErrorCode)
        Assert.AreEqual("Not Authenticate Error", oReader.GNetErrorCodeStr())
        ' A key the card rejects gives AUTH, and the sector has to be authenticated again with
        ' KEY_DEFAULT.
        Assert.IsFalse(oReader.mfAuthenticate(0, MifareReader.bKeyTypeConstants.KEY_A, "000000000000"))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_AUTH, oReader.GNetErrorCode)
        Assert.AreEqual("Authentication Error", oReader.GNetErrorCodeStr())
        Assert.IsTrue(oReader.mfAuthenticate(0, MifareReader.bKeyTypeConstants.KEY_A, KEY_DEFAULT))
        ' This test's fresh card has no value format in block 1, so mfGetValue fails with VALUE.
        Assert.IsFalse(oReader.mfGetValue(1, iValue))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_MF_ERR_VALUE, oReader.GNetErrorCode)
        Assert.IsFalse(oReader.Query(&H55))
        Assert.AreEqual("Unknown Command", oReader.GNetErrorCodeStr())

        Dim bRemoved As Boolean
        ' Any reader event sets the flag, and "R" is the only line sent.
        AddHandler oReader.OnReaderEvent, Sub(iEvent As MifareReader.iReaderEventConstants) bRemoved = True
        Line("R")
        Assert.IsTrue(Sandbox.WaitFor(Function() bRemoved))
        Assert.AreEqual(0S, oReader.mfRequest())
        Assert.AreEqual("No Tag Error", oReader.GNetErrorCodeStr())
    End Sub

    <Test>
    Public Sub DamagedRepliesAreReported()
        Dim oReader As MifareReader = OpenRaw()
        Dim dtGot As Date
        Reply(Frame(6, New Byte() {}, &H100))
        ' Query(0) takes the damaged frame as its reply and fails on the checksum.
        Assert.IsFalse(oReader.Query(0))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oReader.GNetErrorCode)
        ' Three of the clock's seven bytes.
        Reply(Frame(6, New Byte() {&H9, &H58, &H23}))
        ' Here the CRC is valid, so the failure comes from the short length: LOSTBYTE.
        Assert.IsFalse(oReader.GetDateTime(dtGot))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE, oReader.GNetErrorCode)
        ' "ABC" sums to C6, not C7.
        Reply(Encoding.ASCII.GetBytes(Chr(2) & "ABCC7" & vbCr))
        ' With the checksum check on, a mismatch makes SendGNetCMD return Nothing.
        Assert.IsNull(oReader.SendGNetCMD("ABC", True))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR, oReader.GNetErrorCode)
    End Sub

    <Test>
    Public Sub CancelAndSecondQueryWhileWaiting()
        Dim oReader As MifareReader = OpenRaw()
        Dim iSecond As GNetPlus.GNetErrorConstants
        ' The 5000 ms timeout is above the 4000 ms limit asserted below, so a pass shows that the
        ' cancel, not the timeout, ended the wait.
        oReader.GNetTimeout = 5000
        ' A text frame arriving during the wait runs this handler inside it.
        AddHandler oReader.OnGNetEvent, Sub(sz As String)
                                            ' A second query during a wait fails at once with
                                            ' WAITCMDDONE.
                                            Assert.IsFalse(oReader.Query(1))
                                            iSecond = oReader.GNetErrorCode
                                            ' GNetCancel ends the outer Query's wait with
                                            ' USERCANCEL.
                                            oReader.GNetCancel()
                                        End Sub
        ' Nothing answers Query(0) on the raw port; only this text frame arrives during its wait,
        ' and it triggers the handler.
        Reply(Encoding.ASCII.GetBytes(Chr(2) & "busy" & vbCr))
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Assert.IsFalse(oReader.Query(0))
        Assert.Less(oWatch.ElapsedMilliseconds, 4000)
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE, iSecond)
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_USERCANCEL, oReader.GNetErrorCode)
        Assert.AreEqual("User Cancel", oReader.GNetErrorCodeStr())
    End Sub

End Class
