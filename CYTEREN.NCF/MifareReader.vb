''' <summary>
''' Wraps a GNetPlus reader connection with MIFARE card commands. Each public method packs its
''' arguments into a byte payload, sends it with a command code through the inherited Query, and
''' reads any answer with GetReplyValue. A session runs request (card type), anticollision (serial
''' number), select and authenticate for a sector, then block reads, writes and value operations;
''' mfReadEx and mfWriteEx fold the authentication step in. The private fields remember the selected
''' card, the last authenticated sector, key type and key, and whether a write-type command was
''' sent. Repeated operations on one sector can therefore skip authentication, while a failure,
''' halt, new request or new select forces it again.
''' </summary>
Public Class MifareReader
    Inherits GNetPlus

    ''' <summary>
    ''' Codes carried by the base class's OnGNetPlus event for reader notifications;
    ''' MifareReader_OnGNetPlus routes exactly these four to OnReaderEvent.
    ''' </summary>
    Public Enum iReaderEventConstants
        READER_CARD_PRESENT = &H49 'I
        READER_CARD_REMOVE = &H52 'R
        READER_KEY_PRESS = &H4B 'K
        READER_ON_IRQ = &H51 'Q
    End Enum

    ''' <summary>
    ''' First byte of the payloads built by mfAuthenticate and mfSaveKey.
    ''' </summary>
    Public Enum bKeyTypeConstants As Byte
        KEY_A = &H60                'cMifareKeyA = &H60
        KEY_B = &H61                'cMifareKeyB = &H61
    End Enum

    ''' <summary>
    ''' Operation byte placed second in the mfValueOpt payload; mfValueOpt swaps one for the other
    ''' when the amount is negative.
    ''' </summary>
    Public Enum bMifareOptConstants As Byte
        MIFARE_OPT_INC = &HC1    'cMifareInc = &HC1
        MIFARE_OPT_DEC = &HC0    'cMifareDec = &HC0
    End Enum

    ''' <summary>
    ''' Card type as returned by mfRequest after SwapValue; any other reply value is still stored,
    ''' but mfCurrentClassStr reports it as unknown.
    ''' </summary>
    Public Enum nCardTypeConstants As Short
        MIFARE_None = &H0               'Type unknown
        MIFARE_UltraLight = &H4400      'K1U ULTRALIGHT
        MIFARE_1K = &H400               '1K S50 classic
        MIFARE_4K = &H200               '4K S70 classic
        MIFARE_DESFire = &H4403         '8K EV1 DES Fire
        MIFARE_ProX = &H407             'P5X
    End Enum

    Public Event OnGNetPlus(ByVal iEvent As Integer)
    Public Event OnReaderEvent(ByVal iReaderEvent As iReaderEventConstants)

    ''' <summary>
    ''' Type from the last mfRequest; reset to MIFARE_None by mfRequest, mfHalt and mfAutoMode.
    ''' </summary>
    Private m_nMFCurrentClass As nCardTypeConstants
    ''' <summary>
    ''' Serial number returned when mfRequestEx was called with Index 0; later calls treat seeing it
    ''' again as the end of the enumeration.
    ''' </summary>
    Private m_iFirstCardSN As Integer
    ''' <summary>
    ''' Set by each write-type command, whether or not it succeeded; while it is set, the next
    ''' mfAuthenticate re-selects the card even for the same sector and key.
    ''' </summary>
    Private m_bIsWriteCard As Boolean
    ''' <summary>
    ''' True only after a successful authentication, until a request, select, halt, auto-mode call
    ''' or failed write-type command clears it.
    ''' </summary>
    Private m_bAuthenticate As Boolean
    ''' <summary>
    ''' Serial number of the last successful mfSelectCard, 0 when none; mfAuthenticate uses it to
    ''' find and select the card again.
    ''' </summary>
    Private m_iSelCardSN As Integer
    ''' <summary>
    ''' Sector of the last successful authentication; &amp;HFF means none.
    ''' </summary>
    Private m_bSelSector As Byte
    Private m_bSelKeyType As bKeyTypeConstants
    ''' <summary>
    ''' Key string of the last successful authentication, stored after space removal.
    ''' </summary>
    Private m_szSelKey As String

    Public Sub New()
        MyBase.New()
        m_bIsWriteCard = False
        m_bAuthenticate = False
        m_iSelCardSN = 0
        m_bSelSector = &HFF
        m_bSelKeyType = bKeyTypeConstants.KEY_A
    End Sub

    ''' <summary>
    ''' Converts the raw code to the enum without checking it. The four reader codes become
    ''' OnReaderEvent, and every other code is re-raised unchanged as this class's OnGNetPlus, so a
    ''' subscriber to that event never sees the reader codes.
    ''' </summary>
    Private Sub MifareReader_OnGNetPlus(ByVal iEvent As Integer) Handles MyBase.OnGNetPlus
        Dim iReaderEvent As iReaderEventConstants = iEvent
        Select Case iReaderEvent
            Case iReaderEventConstants.READER_CARD_PRESENT
                RaiseEvent OnReaderEvent(iReaderEvent)
            Case iReaderEventConstants.READER_KEY_PRESS
                RaiseEvent OnReaderEvent(iReaderEvent)
            Case iReaderEventConstants.READER_ON_IRQ
                RaiseEvent OnReaderEvent(iReaderEvent)
            Case iReaderEventConstants.READER_CARD_REMOVE
                RaiseEvent OnReaderEvent(iReaderEvent)
            Case Else
                RaiseEvent OnGNetPlus(iEvent)
        End Select
    End Sub

    ''' <summary>
    ''' Clears the class, sector and authentication state, then sends command &amp;H20, so a failed
    ''' request leaves MIFARE_None. The reply is read into the function's own return variable,
    ''' passed through SwapValue and stored; the stored class is returned, which is 0 on failure.
    ''' </summary>
    Public Function mfRequest() As Short
        m_nMFCurrentClass = nCardTypeConstants.MIFARE_None
        m_bSelSector = &HFF
        m_bAuthenticate = False
        If Query(&H20) Then
            GetReplyValue(mfRequest)
            mfRequest = SwapValue(mfRequest)
            m_nMFCurrentClass = mfRequest
        End If
        Return m_nMFCurrentClass
    End Function

    ''' <summary>
    ''' Enumerates cards by repeating request and anticollision. Index 0 starts a pass and records
    ''' the serial number. A later call returns 0 once that first serial number comes back, as
    ''' happens when every card has been seen; it also returns 0 when the request fails.
    ''' </summary>
    Public Function mfRequestEx(Index As Integer) As Integer
        Dim iSerialNumber As Integer
        If mfRequest() Then
            iSerialNumber = mfAnticollision()
            If Index = 0 Then
                m_iFirstCardSN = iSerialNumber
            Else
                If m_iFirstCardSN = iSerialNumber Then
                    iSerialNumber = 0
                End If
            End If
        End If
        Return iSerialNumber
    End Function

    Public ReadOnly Property mfCurrentClass() As nCardTypeConstants
        Get
            Return m_nMFCurrentClass
        End Get
    End Property

    ''' <summary>
    ''' Any value not listed, including MIFARE_None, gives the text Unknow.
    ''' </summary>
    Public ReadOnly Property mfCurrentClassStr() As String
        Get
            Select Case m_nMFCurrentClass
                Case nCardTypeConstants.MIFARE_UltraLight : Return "MIFARE ultralight"
                Case nCardTypeConstants.MIFARE_1K : Return "MIFARE 1K"
                Case nCardTypeConstants.MIFARE_4K : Return "MIFARE 4K"
                Case nCardTypeConstants.MIFARE_DESFire : Return "MIFARE DESFire"
                Case nCardTypeConstants.MIFARE_ProX : Return "MIFARE ProX"
                Case Else : Return "Unknow"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Command &amp;H21 returns the serial number through GetReplyValue and SwapValue. When the
    ''' query fails the function's default of 0 is returned, which mfRequestEx and mfSelectCardEx
    ''' read as no card.
    ''' </summary>
    Public Function mfAnticollision() As Integer
        If Query(&H21) Then
            GetReplyValue(mfAnticollision)
            mfAnticollision = SwapValue(mfAnticollision)
        End If
    End Function

    ''' <summary>
    ''' Same steps as mfAnticollision, but with command &amp;H2C.
    ''' </summary>
    Public Function mfAnticollision2() As Integer
        If Query(&H2C) Then
            GetReplyValue(mfAnticollision2)
            mfAnticollision2 = SwapValue(mfAnticollision2)
        End If
    End Function

    Public Function mfSelectCard(ByVal iSerialNumber As Integer) As Short
        'Select the card with this Serial Number
        'Required for MIFARE Authentication
        'see mfAuthenticate()
        m_iSelCardSN = 0
        ' Cleared before sending, together with the serial number above, so a failed select leaves
        ' no card remembered and forces a new authentication.
        m_bSelSector = &HFF
        m_bAuthenticate = False
        ' The serial number is sent in SwapValue form and stored only when the query succeeds; the
        ' return is the reply value, or 0 on failure.
        If Query(CByte(&H22), SwapValue(iSerialNumber)) Then
            m_iSelCardSN = iSerialNumber
            GetReplyValue(mfSelectCard)
        End If
    End Function

    ''' <summary>
    ''' Runs mfRequestEx with Index 0, 1, 2, ... until the wanted card answers or the enumeration
    ''' ends. Example: with cards A and B present and target B, Index 0 gives A (recorded) and Index
    ''' 1 gives B, which is then selected. With target C absent, the calls give A, B, then A again,
    ''' which yields 0, and the function returns 0.
    ''' </summary>
    Public Function mfSelectCardEx(ByVal iSerialNumber As Integer) As Short
        Dim Index, SN As Integer
        Do
            SN = mfRequestEx(Index)
            If SN = iSerialNumber Then
                Return mfSelectCard(iSerialNumber)
            End If
            Index = Index + 1
        Loop Until SN = 0
        Return 0
    End Function

    ''' <summary>
    ''' Re-selection is skipped only when the class is still authenticated, no write-type command
    ''' came since, and sector, key type and key all match the last success. Otherwise a remembered
    ''' card is found again with mfSelectCardEx; if it is gone, nothing is sent and False is
    ''' returned.
    ''' </summary>
    Public Function mfAuthenticate(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, Optional ByVal szKey As String = "") As Boolean
        Dim bValue() As Byte
        Dim index, icount, len_key As Integer
        Dim need_select As Integer
        Dim bret As Boolean

        len_key = 0
        bret = True

        If m_bAuthenticate AndAlso Not m_bIsWriteCard Then
            If m_bSelSector = bSector AndAlso m_bSelKeyType = bKeyType AndAlso m_szSelKey = szKey Then
                need_select = 0
            Else
                need_select = 1
            End If
        Else
            need_select = 1
        End If
        ' need_select is 0 or 1, and And with the True (-1) of the comparison keeps that value, so
        ' the test passes only when re-selection is needed and a card serial number is known.
        If (need_select And (m_iSelCardSN <> 0)) Then
            If mfSelectCardEx(m_iSelCardSN) = 0 Then
                bret = False
            End If
        End If

        ' State is cleared before the attempt, so a failure of any kind leaves the class
        ' unauthenticated.
        m_bAuthenticate = False
        m_bIsWriteCard = False
        m_bSelSector = &HFF
        If Not (szKey Is Nothing) Then
            szKey = Replace(szKey, " ", "") & ""    'Remove all spaces
            len_key = szKey.Length
        End If
        If bret Then
            bret = False
            ' Example: "FF FF FF FF FF FF" becomes 12 characters and an 8-byte payload (key type,
            ' sector, then six key bytes) sent as &H2E. A pair that is not hex is sent as &H00
            ' instead of being rejected.
            If len_key = 12 Then 'Key length = 6 => 12 characters == &H112233445566
                ReDim bValue(7)
                bValue(0) = bKeyType
                bValue(1) = bSector
                index = 2
                For icount = 0 To len_key - 1 Step 2
                    Try
                        bValue(index) = CByte("&H" & szKey.Substring(icount, 2))
                    Catch ex As Exception
                        bValue(index) = &H0
                    End Try
                    index += 1
                Next
                bret = Query(&H2E, bValue)
            Else    'No Key
                ' Any other key length, including empty or Nothing, sends only key type and
                ' sector, with command &H23.
                ReDim bValue(1)
                bValue(0) = bKeyType
                bValue(1) = bSector
                bret = Query(&H23, bValue)
            End If
            ' On success, sector, key type and the space-stripped key are recorded for the skip
            ' checks in this method, mfReadEx and mfWriteEx.
            If bret Then
                m_bSelSector = bSector
                m_bSelKeyType = bKeyType
                m_szSelKey = szKey
            Else
                m_bSelSector = &HFF
                m_bSelKeyType = bKeyTypeConstants.KEY_A
                m_szSelKey = ""
            End If
            m_bAuthenticate = bret
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Clears authentication and card class before sending &amp;H2A, whatever the reply turns out
    ''' to be.
    ''' </summary>
    Public Function mfHalt() As Boolean
        m_bAuthenticate = False
        m_nMFCurrentClass = nCardTypeConstants.MIFARE_None
        Return Query(&H2A)
    End Function

    ''' <summary>
    ''' Both overloads send &amp;H3F; this one sends no data byte.
    ''' </summary>
    Public Function mfAutoMode() As Boolean
        m_bAuthenticate = False
        m_nMFCurrentClass = nCardTypeConstants.MIFARE_None
        Return Query(&H3F)
    End Function

    Public Function mfAutoMode(ByVal bEnabled As Boolean) As Boolean
        m_bAuthenticate = False
        m_nMFCurrentClass = nCardTypeConstants.MIFARE_None
        ' CByte(True) is 255 and CByte(False) is 0, so the data byte is &HFF or &H00.
        Return Query(&H3F, CByte(bEnabled))
    End Function

    ''' <summary>
    ''' Reads one block with command &amp;H24 and does no authentication check of its own; iSize and
    ''' iStart pass straight to GetReplyValue. Returns False if either step fails.
    ''' </summary>
    Public Function mfRead(ByVal bBlock As Byte, ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bret As Boolean = False

        bret = Query(&H24, bBlock)
        If bret Then
            bret = GetReplyValue(bBuffer, iSize, iStart)
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Authenticates only when needed, then reads; if authentication fails, the read is skipped and
    ''' False is returned.
    ''' </summary>
    Public Function mfReadEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, _
                                ByVal szKey As String, ByVal bBlock As Byte, _
                                ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, _
                                Optional ByVal iStart As Integer = 0) As Boolean
        Dim bret As Boolean
        bret = True
        ' The last successful sector, key type and key are compared, and a failed command or a
        ' halt since (m_bAuthenticate cleared) authenticates again.
        If Not m_bAuthenticate OrElse m_bSelSector <> bSector OrElse m_bSelKeyType <> bKeyType OrElse m_szSelKey <> szKey Then
            bret = mfAuthenticate(bSector, bKeyType, szKey)
        End If
        If bret Then
            bret = mfRead(bBlock, bBuffer, iSize, iStart)
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Same steps with an empty key, which makes mfAuthenticate send command &amp;H23 without key
    ''' bytes.
    ''' </summary>
    Public Function mfReadEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal bBlock As Byte, _
                                ByRef bBuffer() As Byte, Optional ByVal iSize As Integer = -1, _
                                Optional ByVal iStart As Integer = 0) As Boolean
        Return mfReadEx(bSector, bKeyType, "", bBlock, bBuffer, iSize, iStart)
    End Function

    ''' <summary>
    ''' Writes one 16-byte block with command &amp;H25; with no buffer, the block is written as 16
    ''' zero bytes.
    ''' </summary>
    Public Function mfWrite(ByVal bBlock As Byte, Optional ByVal bBuffer() As Byte = Nothing, _
                        Optional ByVal iSize As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim bret As Boolean
        ' 17 bytes: the block number at 0 and the 16 data bytes at 1 to 16; bytes that are not
        ' copied stay zero.
        Dim bValue(16) As Byte
        Dim i As Integer

        bValue(0) = bBlock
        If bBuffer Is Nothing Then  'Reset block to 0x00
            i = 16
        Else
            i = bBuffer.Length - iStart
            ' The copy count is the smallest of the buffer length past iStart, iSize (unless -1)
            ' and 16. iSize 0, or any negative other than -1, copies nothing, so the block is
            ' written as zeros. Array.Copy throws if iStart plus an iSize runs past bBuffer.
            If i > iSize And iSize <> -1 Then i = iSize
            If i > 0 Then
                If i > 16 Then i = 16
                Array.Copy(bBuffer, iStart, bValue, 1, i)
            End If
        End If
        ' A failed write drops authentication, and m_bIsWriteCard is set either way, so the next
        ' mfAuthenticate re-selects the card.
        bret = Query(&H25, bValue)
        If Not bret Then
            m_bAuthenticate = False
        End If
        m_bIsWriteCard = True
        Return bret
    End Function

    ''' <summary>
    ''' Authenticates when the last success does not match, then writes. m_bIsWriteCard is set even
    ''' when authentication failed and nothing was written.
    ''' </summary>
    Public Function mfWriteEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, _
                                ByVal szKey As String, ByVal bBlock As Byte, _
                                Optional ByVal bBuffer() As Byte = Nothing, _
                                Optional ByVal iSize As Integer = -1, _
                                Optional ByVal iStart As Integer = 0) As Boolean
        Dim bret As Boolean
        bret = True
        If Not m_bAuthenticate OrElse m_bSelSector <> bSector OrElse m_bSelKeyType <> bKeyType OrElse m_szSelKey <> szKey Then
            bret = mfAuthenticate(bSector, bKeyType, szKey)
        End If
        If bret Then
            bret = mfWrite(bBlock, bBuffer, iSize, iStart)
        End If
        m_bIsWriteCard = True
        Return bret
    End Function

    ''' <summary>
    ''' Empty-key form, as with mfReadEx.
    ''' </summary>
    Public Function mfWriteEx(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, _
                                ByVal bBlock As Byte, _
                                Optional ByVal bBuffer() As Byte = Nothing, _
                                Optional ByVal iSize As Integer = -1, _
                                Optional ByVal iStart As Integer = 0) As Boolean
        Return mfWriteEx(bSector, bKeyType, "", bBlock, bBuffer, iSize, iStart)
    End Function

    ''' <summary>
    ''' Reads a value block with command &amp;H27; the reply integer is passed through SwapValue
    ''' into iValue, which changes only when the query succeeds.
    ''' </summary>
    Public Function mfGetValue(ByVal bBlock As Byte, ByRef iValue As Integer) As Boolean
        Dim bret As Boolean

        bret = Query(&H27, bBlock)
        If bret Then
            bret = GetReplyValue(iValue)
            iValue = SwapValue(iValue)
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Sends command &amp;H28 with the block number and the value as four bytes, most significant
    ''' first. Example: 300 (&amp;H12C) gives 00 00 01 2C in bytes 1 to 4. A negative value sends
    ''' its two's-complement bytes, because the right shift keeps the sign bits.
    ''' </summary>
    Public Function mfSetValue(ByVal bBlock As Byte, ByVal iValue As Integer) As Boolean
        Dim bValue(4) As Byte
        Dim bret As Boolean
        Dim i As Integer

        bValue(0) = bBlock
        For i = 4 To 1 Step -1
            bValue(i) = iValue And &HFF
            iValue = iValue >> 8
        Next
        bret = Query(&H28, bValue)
        If Not bret Then
            m_bAuthenticate = False
        End If
        m_bIsWriteCard = True
        Return bret
    End Function

    ''' <summary>
    ''' Sends command &amp;H26 with block, operation and a four-byte amount, most significant first.
    ''' A negative amount is sent as its absolute value with the operation flipped: -5 with
    ''' MIFARE_OPT_INC goes out as MIFARE_OPT_DEC and 00 00 00 05. Math.Abs throws OverflowException
    ''' for Integer.MinValue.
    ''' </summary>
    Public Function mfValueOpt(ByVal bBlock As Byte, ByVal bOpt As bMifareOptConstants, ByVal iValue As Integer) As Boolean
        Dim bValue(5) As Byte
        Dim bret As Boolean
        Dim i As Integer

        If iValue < 0 Then
            iValue = Math.Abs(iValue)
            If bOpt = bMifareOptConstants.MIFARE_OPT_INC Then
                bOpt = bMifareOptConstants.MIFARE_OPT_DEC
            Else
                bOpt = bMifareOptConstants.MIFARE_OPT_INC
            End If
        End If

        bValue(0) = bBlock
        bValue(1) = bOpt
        For i = 5 To 2 Step -1
            bValue(i) = iValue And &HFF
            iValue = iValue >> 8
        Next
        bret = Query(&H26, bValue)
        If Not bret Then
            m_bAuthenticate = False
        End If
        m_bIsWriteCard = True
        Return bret
    End Function

    ''' <summary>
    ''' Sends a sector trailer with command &amp;H29. Both keys must be 12 characters after spaces
    ''' are removed, or nothing is sent and False is returned; a pair that is not hex also returns
    ''' False before sending. Layout: key A in bytes 0 to 5, the four condition bytes in 6 to 9, key
    ''' B in 10 to 15.
    ''' </summary>
    Public Function mfAccessCondition(ByVal szKeyA As String, ByVal szKeyB As String, _
                                        ByVal bCB0 As Byte, ByVal bCB1 As Byte, _
                                        ByVal bCB2 As Byte, ByVal bCB3 As Byte) As Boolean
        Dim bValue(15) As Byte
        Dim icount, i, len_ka, len_kb As Integer
        Dim bret As Boolean

        len_ka = 0
        len_kb = 0
        bret = False
        If Not (szKeyA Is Nothing) Then
            szKeyA = Replace(szKeyA, " ", "") & ""  'Remove all spaces
            len_ka = szKeyA.Length
        End If
        If Not (szKeyB Is Nothing) Then
            szKeyB = Replace(szKeyB, " ", "") & ""  'Remove all spaces
            len_kb = szKeyB.Length
        End If
        If len_ka = 12 And len_kb = 12 Then ' length key = 6 bytes = 12 characters
            i = 0
            ' Each pass fills byte i of key A and byte i + 10 of key B from the same two-character
            ' position in each string.
            For icount = 0 To 11 Step 2
                Try
                    bValue(i) = CByte("&H" & szKeyA.Substring(icount, 2))
                Catch ex As Exception
                    Return False
                End Try
                Try
                    bValue(i + 10) = CByte("&H" & szKeyB.Substring(icount, 2))
                Catch ex As Exception
                    Return False
                End Try
                i = i + 1
            Next
            bValue(6) = bCB0
            bValue(7) = bCB1
            bValue(8) = bCB2
            bValue(9) = bCB3
            bret = Query(&H29, bValue)
            If Not bret Then
                m_bAuthenticate = False
            End If
            m_bIsWriteCard = True
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Seven-argument form: a 17-byte payload with bGPB at byte 10 and key B moved to bytes 11 to
    ''' 16, so one byte more is sent than by the other overload.
    ''' </summary>
    Public Function mfAccessCondition(ByVal szKeyA As String, ByVal szKeyB As String, _
                                        ByVal bCB0 As Byte, ByVal bCB1 As Byte, _
                                        ByVal bCB2 As Byte, ByVal bCB3 As Byte, _
                                        ByVal bGPB As Byte) As Boolean
        Dim bValue(16) As Byte
        Dim icount, i, len_ka, len_kb As Integer
        Dim bret As Boolean

        len_ka = 0
        len_kb = 0
        bret = False
        If Not (szKeyA Is Nothing) Then
            szKeyA = Replace(szKeyA, " ", "") & ""  'Remove all spaces
            len_ka = szKeyA.Length
        End If
        If Not (szKeyB Is Nothing) Then
            szKeyB = Replace(szKeyB, " ", "") & ""  'Remove all spaces
            len_kb = szKeyB.Length
        End If
        If len_ka = 12 And len_kb = 12 Then ' length key = 6 bytes = 12 characters
            i = 0
            For icount = 0 To 11 Step 2
                Try
                    bValue(i) = CByte("&H" & szKeyA.Substring(icount, 2))
                Catch ex As Exception
                    Return False
                End Try
                Try
                    bValue(i + 11) = CByte("&H" & szKeyB.Substring(icount, 2))
                Catch ex As Exception
                    Return False
                End Try
                i = i + 1
            Next
            bValue(6) = bCB0
            bValue(7) = bCB1
            bValue(8) = bCB2
            bValue(9) = bCB3
            bValue(10) = bGPB
            bret = Query(&H29, bValue)
            If Not bret Then
                m_bAuthenticate = False
            End If
            m_bIsWriteCard = True
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Command &amp;H2D; the first five reply bytes go, in order, to the four condition bytes and
    ''' bGPB. The ByRef arguments change only when both steps succeed, and only a failed query, not
    ''' a failed reply read, drops authentication.
    ''' </summary>
    Public Function mfGetAccessCondition(ByRef bCB0 As Byte, ByRef bCB1 As Byte, _
                                        ByRef bCB2 As Byte, ByRef bCB3 As Byte, _
                                        ByRef bGPB As Byte) As Boolean
        Dim bValue(4) As Byte
        Dim bret As Boolean = False

        bret = Query(&H2D)
        If bret Then
            bret = GetReplyValue(bValue)
            If bret Then
                bCB0 = bValue(0)
                bCB1 = bValue(1)
                bCB2 = bValue(2)
                bCB3 = bValue(3)
                bGPB = bValue(4)
            End If
        Else
            m_bAuthenticate = False
        End If
        Return bret
    End Function


    ''' <summary>
    ''' Sends command &amp;H2B to store a key for a sector and key type. Unlike mfAuthenticate, a
    ''' pair that is not hex returns False before anything is sent, and the authentication state is
    ''' touched only on a failed query.
    ''' </summary>
    Public Function mfSaveKey(ByVal bSector As Byte, ByVal bKeyType As bKeyTypeConstants, ByVal szKey As String) As Boolean
        '(bKeyType + bSector + szKey)
        Dim bValue() As Byte
        Dim index, icount, len_key As Integer
        Dim bret As Boolean

        len_key = 0
        bret = False
        If Not (szKey Is Nothing) Then
            szKey = Replace(szKey, " ", "") & ""    'Remove all spaces
            len_key = szKey.Length
        End If
        If len_key = 12 Then 'Key length = 6 => 12 characters == &H112233445566
            ' Same layout as mfAuthenticate: key type, sector, then 6 key bytes. Without a
            ' 12-character hex key nothing is sent.
            ReDim bValue(7)
            bValue(0) = bKeyType
            bValue(1) = bSector
            index = 2
            For icount = 0 To len_key - 1 Step 2
                Try
                    bValue(index) = CByte("&H" & szKey.Substring(icount, 2))
                Catch ex As Exception
                    Return False
                End Try
                index += 1
            Next
            bret = Query(&H2B, bValue)
            If Not bret Then
                m_bAuthenticate = False
            End If
        End If
        Return bret
    End Function

    ''' <summary>
    ''' Checks the layout and discards the decoded value.
    ''' </summary>
    Public Function IsValueBlock(ByRef bBlock() As Byte) As Boolean
        Dim iValue As Integer = 0
        Return IsValueBlock(bBlock, iValue)
    End Function

    ''' <summary>
    ''' Checks a value-block layout starting at iStart: bytes 0 to 3 hold the value, 4 to 7 its
    ''' bitwise inverse and 8 to 11 a copy, while 12/13 and 14/15 are each a byte and its inverse.
    ''' Nothing, or fewer than 16 bytes from iStart, gives False with iValue 0.
    ''' </summary>
    Public Function IsValueBlock(ByRef bBlock() As Byte, ByRef iValue As Integer, Optional ByVal iStart As Integer = 0) As Boolean
        Dim i, j As Integer
        Dim bret As Boolean
        iValue = 0
        bret = False

        If bBlock Is Nothing Then
            bret = False
        Else ' 0 1 2 3 4 5 6 7 | 8 9 10 11 12 13 14 15
            If bBlock.Length > iStart + 15 Then 'Min block size 16 bytes
                bret = True
                ' Walks from byte 3 down to 0, so byte 0 ends as the least significant. Example:
                ' bytes 10 00 00 00, then EF FF FF FF, then 10 00 00 00, give iValue 16. Any
                ' mismatch resets iValue to 0.
                For i = 3 To 0 Step -1
                    j = iStart + i
                    ' Not on a Byte is the 8-bit bitwise complement, and = binds tighter than And,
                    ' so each value byte must equal both the inverse of its partner and its copy.
                    If bBlock(j) = (Not bBlock(j + 4)) And bBlock(j) = bBlock(j + 8) Then
                        iValue = iValue << 8
                        iValue = iValue Or bBlock(j)
                    Else
                        iValue = 0
                        bret = False
                        Exit For
                    End If
                Next
                If bret Then
                    ' Only the pairs 12/13 and 14/15 are checked; bytes 12 and 14 are never
                    ' compared with each other.
                    For i = 12 To 15 Step 2
                        j = iStart + i
                        If bBlock(j) <> (Not bBlock(j + 1)) Then
                            bret = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        Return bret
    End Function

End Class
