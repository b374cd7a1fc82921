' Wraps an OpenNETCF serial port in a comm-control style object and runs two framed device
' protocols over it: binary packets that start with SOH and end in a CRC16, called GNetPlus here,
' and text packets framed by STX and CR with an optional hex checksum, called GNet here. Port
' driver events are not handled where they arrive; they are posted as WM_GNET_EVENT to a hidden
' message window, and m_oWinMsg_WindowProc parses the received bytes on that window's thread. That
' parser either stores bytes in a raw receive buffer or builds a package and sets a received flag
' in m_tGNetPlus or m_tGNet. Query and SendGNetCMD write a frame, then pump messages with DoEvents
' until that flag is set, the timeout runs out or a cancel flag is raised; the register, record
' and clock helpers are all built on Query and read the reply through the ByteBuffer and
' GNetBuffer queues. Port numbers and driver classes for enumeration come from the active-driver
' keys in the registry.
Option Explicit On 
Option Strict On

Imports OpenNETCF.Win32
Imports System.Text
Imports OpenNETCF.IO.Serial

''' <summary>
''' All state is per instance: one serial port, one current slave address, and at most one command
''' of each protocol in progress at a time, tracked as bits in m_iGNetCMDMode.
''' </summary>
Public Class GNetPlus

#Region "  Event Object"
	''' <summary>
	''' m_iCommEvent is always set before OnComm is raised, so handlers read CommEvent to learn
	''' which port event or receive condition caused it.
	''' </summary>
	Public Event OnComm()
    ''' <summary>
    ''' Raised from the device-change handler when a COM port appears or disappears; the port number
    ''' has already been parsed from the device name.
    ''' </summary>
    Public Event OnPort(ByVal iAction As CommPortEventConstants, ByVal CommPort As Short)
    ''' <summary>
    ''' Carries the text of a GNet frame that arrived while no GNet command was waiting for a reply.
    ''' </summary>
    Public Event OnGNetEvent(ByVal szEvent As String)
    ''' <summary>
    ''' Carries the data of a GNetPlus frame whose function byte is GNet_EVN and whose CRC matched,
    ''' read as an Integer.
    ''' </summary>
    Public Event OnGNetPlus(ByVal iEvent As Integer)
#End Region

    ''' <summary>
    ''' Growable byte queue. The live bytes are Buffer(m_iLBound) to Buffer(m_iUBound); reads move
    ''' the lower bound up, appends move the upper bound up, and the pair resets to 0 and -1 (empty)
    ''' once everything has been read.
    ''' </summary>
    Private Class ByteBuffer
        ''' <summary>
        ''' Public so callers can index raw positions. Indexes are absolute array positions, so the
        ''' fixed package offsets used by GNetBuffer hold only while LBound is 0.
        ''' </summary>
        Public Buffer() As Byte

        ''' <summary>
        ''' An empty queue is LBound 0 and UBound -1, which makes GetSize come out as 0 with no
        ''' special case.
        ''' </summary>
        Private m_iLBound As Integer = 0
        Private m_iUBound As Integer = -1
        ''' <summary>
        ''' Set by the CopyTo family when fewer bytes were buffered than the caller asked for;
        ''' CheckLostByte turns it into an error code.
        ''' </summary>
        Friend m_bLostByte As Boolean = False
        ''' <summary>
        ''' One ASCII encoder shared by every buffer; characters outside ASCII encode as '?'.
        ''' </summary>
        Friend Shared m_oEncode As New ASCIIEncoding

        Friend ReadOnly Property LostByte() As Boolean
            Get
                Return m_bLostByte
            End Get
        End Property

        Friend ReadOnly Property UBound() As Integer
            Get
                Return m_iUBound
            End Get
        End Property

        Friend ReadOnly Property LBound() As Integer
            Get
                Return m_iLBound
            End Get
        End Property

        Public Sub New()
            ' The initial array has 65 slots, so small appends do not reallocate.
            ReDim Buffer(64)
        End Sub

        Public Sub Clear()
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        ''' <summary>
        ''' Returns the live byte count (UBound - LBound + 1). It is 0 both for an empty queue and
        ''' after FreeMem has dropped the array.
        ''' </summary>
        Public Function GetSize() As Integer
            If Buffer Is Nothing Then
                Return 0
            End If
            Return m_iUBound - m_iLBound + 1
        End Function

        ''' <summary>
        ''' Discards the current content and leaves exactly iSize zeroed bytes starting at index 0,
        ''' ready to be filled by index. GetRegister uses this to make a target for its chunks. If
        ''' the allocation throws, the queue is left empty.
        ''' </summary>
        Public Sub AllocMem(ByVal iSize As Integer)
            Try
                ' The existing array is reused when it is large enough; the whole array is zeroed,
                ' not only the first iSize bytes.
                If iSize < Buffer.Length Then
                    Array.Clear(Buffer, 0, Buffer.Length)
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                Else
                    ' Rounds up to a multiple of 256 with at least 128 spare bytes. Example: iSize
                    ' 300 gives 683 And &HFFFFFF00 = 512, so the array has 513 slots.
                    ReDim Buffer((iSize + 383) And &HFFFFFF00) ' 128+255
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                End If
            Catch ex As Exception
                m_iLBound = 0
                m_iUBound = -1
            End Try
        End Sub

        ''' <summary>
        ''' After this GetSize reports 0 because Buffer is Nothing.
        ''' </summary>
        Public Sub FreeMem()
            Buffer = Nothing
            m_iLBound = 0
            m_iUBound = -1
        End Sub

        ''' <summary>
        ''' Drops iSize bytes from the front without copying them out. Example: bounds 0..9 and
        ''' DumpBuffer(4) give 4..9; a further DumpBuffer(8) would pass UBound, so the queue resets
        ''' to empty.
        ''' </summary>
        Public Sub DumpBuffer(ByVal iSize As Integer)
            m_iLBound += iSize
            If m_iLBound > m_iUBound Then
                m_iLBound = 0
                m_iUBound = -1
            End If
        End Sub

        ''' <summary>
        ''' Makes sure absolute index iNewSize - 1 fits. If the live bytes fit once moved to the
        ''' front, they are moved there; otherwise a larger array is allocated. Either way LBound
        ''' ends at 0.
        ''' </summary>
        Public Sub ResizeBuffer(ByVal iNewSize As Integer)
            Dim iSize As Integer
            Dim oTemp() As Byte

            ' Example: 65 slots, bounds 40..60 and an append of 10 bytes give iNewSize 71; 40 + 71
            ' >= 65 and 71 is not below 65, so the array grows to (71 + 383) And &HFFFFFF00 = 256,
            ' which is 257 slots, and the 21 live bytes move to 0..20.
            If m_iLBound + iNewSize >= Buffer.Length Then
                iSize = GetSize()
                If iNewSize < Buffer.Length Then
                    ' Moves the live bytes to the front so the next append can write after them
                    ' without reallocating.
                    Array.Copy(Buffer, m_iLBound, Buffer, 0, iSize)
                    m_iLBound = 0
                    m_iUBound = iSize - 1
                Else
                    Try
                        ReDim oTemp(iSize)
                        ' The live bytes are saved before Buffer is replaced, because ReDim
                        ' without Preserve discards the old content.
                        Array.Copy(Buffer, m_iLBound, oTemp, 0, iSize)

                        ReDim Buffer((iNewSize + 383) And &HFFFFFF00) ' 128+255
                        Array.Copy(oTemp, 0, Buffer, 0, iSize)
                        m_iLBound = 0
                        m_iUBound = iSize - 1
                    Catch ex As Exception
                        m_iLBound = 0
                        m_iUBound = -1
                    End Try
                    oTemp = Nothing
                End If
            End If
        End Sub

        ''' <summary>
        ''' Appends the ASCII bytes of the string.
        ''' </summary>
        Public Sub Append(ByRef Value As String)
            Dim Temp As Byte()
            Temp = m_oEncode.GetBytes(Value)
            Me.Append(Temp, 0, Temp.Length)
        End Sub

        Public Sub Append(ByRef Value As Byte)
            Dim Temp(0) As Byte
            Temp(0) = Value
            Me.Append(Temp, 0, 1)
        End Sub

        Public Sub Append(ByRef Value() As Byte)
            Me.Append(Value, 0, Value.Length)
        End Sub

        ''' <summary>
        ''' Passing the full Value.Length is safe because the three-argument overload cuts the count
        ''' to what remains after iStart.
        ''' </summary>
        Public Sub Append(ByRef Value() As Byte, ByVal iStart As Integer)
            Me.Append(Value, iStart, Value.Length)
        End Sub

        ''' <summary>
        ''' Core append: cuts the count so it does not read past the source, grows or compacts the
        ''' array, and copies right after the current UBound.
        ''' </summary>
        Public Sub Append(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer)
            Dim iAppendLen As Integer

            ' Example: a 10-byte source with iStart 4 and iLength 10 appends only 6 bytes.
            If iStart + iLength > Value.Length Then
                iAppendLen = Value.Length - iStart
            Else
                iAppendLen = iLength
            End If
            ' UBound + count + 1 is the absolute end index needed after the append.
            Me.ResizeBuffer(m_iUBound + iAppendLen + 1)
            Array.Copy(Value, iStart, Buffer, m_iUBound + 1, iAppendLen)
            m_iUBound = m_iUBound + iAppendLen
        End Sub

        ''' <summary>
        ''' Removes all buffered bytes and decodes them as ASCII. On an empty queue Value is "" and
        ''' the result is False.
        ''' </summary>
        Public Function Take(ByRef Value As String) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = GetSize()
            Value = ""
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Me.Take(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Like the previous overload, but removes at most iTakeSize bytes and leaves the rest
        ''' queued.
        ''' </summary>
        Public Function Take(ByRef Value As String, ByVal iTakeSize As Integer) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = GetSize()
            Value = ""
            If iTakeSize < iSize Then
                iSize = iTakeSize
            End If
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Take(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        ''' <summary>
        ''' Removes one byte. Value is 0 when the queue was empty, because Temp stays zeroed.
        ''' </summary>
        Public Function Take(ByRef Value As Byte) As Boolean
            Dim Temp(0) As Byte

            Take = Take(Temp, 0, 1)
            Value = Temp(0)
        End Function

        ''' <summary>
        ''' A length of -1 means fill the whole destination, or all buffered bytes if Value is
        ''' Nothing.
        ''' </summary>
        Public Function Take(ByRef Value() As Byte) As Boolean
            Take = Me.Take(Value, 0, -1)
        End Function

        Public Function Take(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Take = Me.Take(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Core removal. The destination length is Value.Length, or the buffered count when Value
        ''' is Nothing (then Value is allocated). The request is cut to fit the destination after
        ''' iStart. Bytes are removed only if all of the request is buffered; otherwise nothing is
        ''' consumed, the target range stays zeroed and the result is False.
        ''' </summary>
        Public Function Take(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iDestLen As Integer = 0

            If Value Is Nothing Then
                iDestLen = GetSize()
                If iDestLen > 0 Then
                    ReDim Value(iDestLen - 1)
                End If
            Else
                iDestLen = Value.Length
            End If
            If iLength = -1 Then
                iLength = iDestLen
            End If
            If iStart + iLength > iDestLen Then
                iLength = iDestLen - iStart
            End If
            If iLength > 0 Then
                ' The range is zeroed first, so on a shortfall the caller sees zeros rather than
                ' stale bytes.
                Array.Clear(Value, iStart, iLength)
                ' Example: 3 bytes buffered (bounds 0..2) and a 5-byte destination need index 4,
                ' which is past UBound 2, so nothing is copied.
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_iLBound = m_iLBound + iLength
                    ' Resetting once drained keeps later appends starting at index 0.
                    If m_iLBound > m_iUBound Then
                        m_iLBound = 0
                        m_iUBound = -1
                    End If
                    Take = True
                End If
            End If
        End Function

        ''' <summary>
        ''' Peek versions: the CopyTo family reads like Take but leaves the queue untouched, so a
        ''' reply can be read again.
        ''' </summary>
        Public Function CopyTo(ByRef Value As String) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = GetSize()
            Value = ""
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If CopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function CopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = GetSize()
            Value = ""
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If CopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function CopyTo(ByRef Value As Byte) As Boolean
            Dim Temp(0) As Byte

            CopyTo = CopyTo(Temp, 0, 1)
            Value = Temp(0)
        End Function

        ''' <summary>
        ''' The numeric overloads read bytes in the platform byte order used by BitConverter. A
        ''' shortfall leaves the missing high bytes zero.
        ''' </summary>
        Public Function CopyTo(ByRef Value As Short) As Boolean
            Dim Temp(1) As Byte

            CopyTo = CopyTo(Temp, 0, 2)
            Value = BitConverter.ToInt16(Temp, 0)
        End Function

        Public Function CopyTo(ByRef Value As Integer) As Boolean
            Dim Temp(3) As Byte

            CopyTo = CopyTo(Temp, 0, 4)
            Value = BitConverter.ToInt32(Temp, 0)
        End Function

        Public Function CopyTo(ByRef Value As Long) As Boolean
            Dim Temp(7) As Byte

            CopyTo = CopyTo(Temp, 0, 8)
            Value = BitConverter.ToInt64(Temp, 0)
        End Function

        Public Function CopyTo(ByRef Value() As Byte) As Boolean
            CopyTo = CopyTo(Value, 0, -1)
        End Function

        Public Function CopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            CopyTo = CopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Core peek. The range is sized like Take's. m_bLostByte stays True unless the request was
        ''' served in full or was for zero bytes. On a shortfall, whatever is buffered is copied to
        ''' the front of the range and the result is False. Example: 2 bytes buffered and a 4-byte
        ''' Integer requested give those 2 bytes plus two zeros, with LostByte True.
        ''' </summary>
        Public Function CopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iDestLen As Integer = 0

            If Value Is Nothing Then
                iDestLen = GetSize()
                If iDestLen > 0 Then
                    ReDim Value(iDestLen - 1)
                End If
            Else
                iDestLen = Value.Length
            End If
            If iLength = -1 Then
                iLength = iDestLen
            End If
            If iStart + iLength > iDestLen Then
                iLength = iDestLen - iStart
            End If
            m_bLostByte = True
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                If (m_iLBound + iLength - 1) <= m_iUBound Then
                    Array.Copy(Buffer, m_iLBound, Value, iStart, iLength)
                    m_bLostByte = False
                    Return True
                Else
                    If m_iUBound >= m_iLBound Then
                        Array.Copy(Buffer, m_iLBound, Value, iStart, m_iUBound - m_iLBound + 1)
                    End If
                End If
            ElseIf iLength = 0 Then
                m_bLostByte = False
                Return True
            End If
        End Function
    End Class

    ''' <summary>
    ''' Reads a stored GNetPlus package laid out from index 0 as address, function, length, data,
    ''' then two CRC bytes. The GNet methods copy the data field starting at fixed index 3 and never
    ''' consume anything.
    ''' </summary>
    Private Class GNetBuffer
        Inherits ByteBuffer

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Package size minus the 5 overhead bytes gives the data length; for example a 9-byte
        ''' package has 4 data bytes.
        ''' </summary>
        Public Function GNetCopyTo(ByRef Value As String) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = MyBase.GetSize()
            If iSize > GNETPACKAGE_NODATASIZE Then
                iSize -= GNETPACKAGE_NODATASIZE
            End If
            Value = ""
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Me.GNetCopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function GNetCopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = MyBase.GetSize()
            Value = ""
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Me.GNetCopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function GNetCopyTo(ByRef Value As Byte) As Boolean
            Dim Temp(0) As Byte

            GNetCopyTo = Me.GNetCopyTo(Temp, 0, 1)
            Value = Temp(0)
        End Function

        Public Function GNetCopyTo(ByRef Value As Short) As Boolean
            Dim Temp(1) As Byte

            GNetCopyTo = Me.GNetCopyTo(Temp, 0, 2)
            Value = BitConverter.ToInt16(Temp, 0)
        End Function

        Public Function GNetCopyTo(ByRef Value As Integer) As Boolean
            Dim Temp(3) As Byte

            GNetCopyTo = Me.GNetCopyTo(Temp, 0, 4)
            Value = BitConverter.ToInt32(Temp, 0)
        End Function

        Public Function GNetCopyTo(ByRef Value As Long) As Boolean
            Dim Temp(7) As Byte

            GNetCopyTo = Me.GNetCopyTo(Temp, 0, 8)
            Value = BitConverter.ToInt64(Temp, 0)
        End Function

        Public Function GNetCopyTo(ByRef Value() As Byte) As Boolean
            GNetCopyTo = Me.GNetCopyTo(Value, 0, -1)
        End Function

        Public Function GNetCopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            GNetCopyTo = Me.GNetCopyTo(Value, iStart, -1)
        End Function

        ''' <summary>
        ''' Core package read. The copy comes from Buffer(GNETPACKAGE_DATA) and must end before the
        ''' two CRC bytes at UBound - 1 and UBound. Example: a 9-byte package (UBound 8) with 4 data
        ''' bytes at 3..6 serves a 4-byte request because 3 + 4 &lt; 8. A 5-byte request fails that
        ''' test, copies only the 8 - 3 - 1 = 4 data bytes, sets LostByte and returns False.
        ''' </summary>
        Public Function GNetCopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iDestLen As Integer = 0
            Dim iCodeEnd As Integer

            If Value Is Nothing Then
                iDestLen = MyBase.GetSize()
                ' When Value is Nothing it is sized to the data length only, so the CRC bytes are
                ' not included.
                If iDestLen > GNETPACKAGE_NODATASIZE Then
                    iDestLen -= GNETPACKAGE_NODATASIZE
                End If
                If iDestLen > 0 Then
                    ReDim Value(iDestLen - 1)
                End If
            Else
                iDestLen = Value.Length
            End If
            If iLength = -1 Then
                iLength = iDestLen
            End If
            If iStart + iLength > iDestLen Then
                iLength = iDestLen - iStart
            End If
            Me.m_bLostByte = True
            If iLength > 0 Then
                Array.Clear(Value, iStart, iLength)
                iCodeEnd = Me.UBound
                If GNETPACKAGE_DATA + iLength < iCodeEnd Then
                    Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, iLength)
                    Me.m_bLostByte = False
                    Return True
                Else
                    ' A partial copy needs at least 6 package bytes (UBound 5), which is at least
                    ' one data byte.
                    If iCodeEnd >= 5 Then
                        Array.Copy(Buffer, GNETPACKAGE_DATA, Value, iStart, iCodeEnd - GNETPACKAGE_DATA - 1)
                    End If
                End If
            ElseIf iLength = 0 Then
                Me.m_bLostByte = False
                Return True
            End If
        End Function

        ''' <summary>
        ''' Copies like GNetCopyTo, then reverses the bytes so big-endian data from the device can
        ''' be read with BitConverter. Example: data 00 00 01 02 becomes 02 01 00 00, which ToInt32
        ''' reads as 258. The reversed span length is the package's length byte minus iStart, not
        ''' the requested length.
        ''' </summary>
        Public Function GNetRevCopyTo(ByRef Value() As Byte, ByVal iStart As Integer, ByVal iLength As Integer) As Boolean
            Dim iDestLen As Integer

            GNetRevCopyTo = GNetCopyTo(Value, iStart, iLength)
            iDestLen = Buffer(GNETPACKAGE_LENGTH) - iStart
            If iDestLen > 1 Then
                Array.Reverse(Value, iStart, iDestLen)
            End If
        End Function

        Public Function GNetRevCopyTo(ByRef Value As String) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = MyBase.GetSize()
            If iSize > GNETPACKAGE_NODATASIZE Then
                iSize -= GNETPACKAGE_NODATASIZE
            End If
            Value = ""
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Me.GNetRevCopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function GNetRevCopyTo(ByRef Value As String, ByVal iCopySize As Integer) As Boolean
            Dim Temp() As Byte
            Dim iSize As Integer

            iSize = MyBase.GetSize()
            Value = ""
            If iCopySize < iSize Then
                iSize = iCopySize
            End If
            If iSize > 0 Then
                ReDim Temp(iSize - 1)
                If Me.GNetRevCopyTo(Temp, 0, iSize) Then
                    Value = m_oEncode.GetString(Temp, 0, iSize)
                    Return True
                End If
            End If
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Byte) As Boolean
            Dim Temp(0) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(Temp, 0, 1)
            Value = Temp(0)
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Short) As Boolean
            Dim Temp(1) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(Temp, 0, 2)
            Value = BitConverter.ToInt16(Temp, 0)
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Integer) As Boolean
            Dim Temp(3) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(Temp, 0, 4)
            Value = BitConverter.ToInt32(Temp, 0)
        End Function

        Public Function GNetRevCopyTo(ByRef Value As Long) As Boolean
            Dim Temp(7) As Byte

            GNetRevCopyTo = Me.GNetRevCopyTo(Temp, 0, 8)
            Value = BitConverter.ToInt64(Temp, 0)
        End Function

        Public Function GNetRevCopyTo(ByRef Value() As Byte) As Boolean
            Return Me.GNetRevCopyTo(Value, 0, -1)
        End Function

        Public Function GNetRevCopyTo(ByRef Value() As Byte, ByVal iStart As Integer) As Boolean
            Return Me.GNetRevCopyTo(Value, iStart, -1)
        End Function
    End Class

#Region "  GNetPlus Constants"
	''' <summary>
	''' Frame marker bytes: SOH opens a GNetPlus frame, STX opens and CR closes a GNet frame, and
	''' ACK, NAK or EVN appear as the function byte of replies.
	''' </summary>
	Private Const GNet_SOH As Byte = CByte(&H1)	' H01
	Private Const GNet_STX As Byte = CByte(&H2)	' H02
	Private Const GNet_CR As Byte = CByte(&HD)	' H0D
	Private Const GNet_ACK As Byte = CByte(&H6)	' H06
	Private Const GNet_NAK As Byte = CByte(&H15)	' H15
	Private Const GNet_EVN As Byte = CByte(&H12)	' H12

	''' <summary>
	''' Offsets inside a stored package. The SOH itself is never stored, because the parser only
	''' starts appending after it.
	''' </summary>
	Private Const GNETPACKAGE_ADDR As Integer = 0
	Private Const GNETPACKAGE_FUNCTION As Integer = 1
	Private Const GNETPACKAGE_LENGTH As Integer = 2
	Private Const GNETPACKAGE_DATA As Integer = 3
	''' <summary>
	''' Address, function and length bytes plus two CRC bytes: every package is its data length plus
	''' 5 bytes.
	''' </summary>
	Private Const GNETPACKAGE_NODATASIZE As Integer = 5

	''' <summary>
	''' Positions in the 7-byte clock record. Each field holds its decimal digits as hex nibbles;
	''' for example month 11 is the byte &amp;H11.
	''' </summary>
	Private Const GNETTIME_SECOND As Integer = 0
	Private Const GNETTIME_MINUTE As Integer = 1
	Private Const GNETTIME_HOUR As Integer = 2
	Private Const GNETTIME_DAYOFWEEK As Integer = 3
	Private Const GNETTIME_DAY As Integer = 4
	Private Const GNETTIME_MONTH As Integer = 5
	Private Const GNETTIME_YEAR As Integer = 6
#End Region

    ''' <summary>
    ''' Actions reported through OnPort; comEvRemoveClosed means the removed port was the open one
    ''' and it has been closed.
    ''' </summary>
    Public Enum CommPortEventConstants
        comEvRemove _
              = 0
        comEvPlugin _
              = 1
        comEvRemoveClosed _
              = 2
    End Enum
	
	''' <summary>
	''' Bit flags tested with And in the receive parser: bit 1 lets unsolicited GNetPlus frames be
	''' parsed, bit 2 lets GNet frames be parsed, and GNetEvent_None sends every byte to the raw
	''' buffer.
	''' </summary>
	Public Enum GNetEventConstants
		GNetEvent_None = 0
        GNetEvent_GNetPlus = 1
        GNetEvent_GNet = 2
        GNetEvent_Both = 3
	End Enum
	
	''' <summary>
	''' Receive parser state: not inside a frame, inside a SOH frame, or inside an STX frame.
	''' </summary>
	Private Enum OnReceivedConstants
        OnReceived_None = 0
		OnReceived_SOH = 1
		OnReceived_STX = 2
	End Enum
	
	''' <summary>
	''' Bits kept in m_iGNetCMDMode while a command waits for its reply. Each mask clears only its
	''' own bit; for example mode 3 And GNetCMD_GNetPlus_Mask gives 2.
	''' </summary>
	Private Enum GNetCMDModeConstants
        GNetCMD_None = 0
		GNetCMD_GNetPlus = 1
        GNetCMD_GNetPlus_Mask = &HFFFFFFFE
        GNetCMD_GNet = 2
        GNetCMD_GNet_Mask = &HFFFFFFFD
	End Enum

    ''' <summary>
    ''' Values stored in m_iCommEvent before OnComm. comEvReceive also travels as the WParam of the
    ''' posted message that triggers parsing.
    ''' </summary>
    Public Enum CommEventConstants
        comEvSend = 1                 ' Output buffer is now empty
        comEvReceive = 2              ' Input data has arrived
        comEvCTS = 3                  ' Change in the CTS line
        comEvDSR = 4                  ' Change in the DSR line
        comEvCD = 5                   ' Change in the CD line
        comEvRing = 6                 ' The telephone is ringing
        comEvEOF = 7                  ' End of file (Chr(26) character received)

        comEventError = 1000          ' A communications error has occured
        comEventRxOver = 1008         ' Receive buffer overflow
        comEventTxFull = 1010         ' Transmit buffer is full

        comEvPower = 256 ' S/w Only    ' Power Status has changed
    End Enum

    Public Enum InputModeConstants
        comInputModeText
        comInputModeBinary
    End Enum

    Public Enum HandshakeConstants
        comNone
        comXonXoff
        comRtsCts
        comBoth
        comDtrDsr
        comRS485 = 8
    End Enum

    Public Enum GNetDataTypeConstants
        gnetByte                 ' byte = value
        gnetByteArray            ' byte[] = value
        gnetString               ' string = value
    End Enum

    ' For GNetPlus CMD Error Code
    Public Enum GNetErrorConstants
        IDS_MF_ERR_OK = 0
        IDS_MF_ERR_CRCNZ = 1
        IDS_MF_ERR_CRC = 2
        IDS_MF_ERR_EMPTY = 3
        IDS_MF_ERR_AUTH = 4
        IDS_MF_ERR_PTY = 5
        IDS_MF_ERR_CODE = 6
        IDS_MF_ERR_UNKNOWN = 7
        IDS_MF_ERR_SERNR = 8
        IDS_MF_ERR_KEY = 9
        IDS_MF_ERR_NOAUTH = 10
        IDS_MF_ERR_BITCOUNT = 11
        IDS_MF_ERR_BYTECOUNT = 12
        IDS_MF_ERR_IDLE = 13
        IDS_MF_ERR_TRANSFER = 14
        IDS_MF_ERR_WRITE = 15
        IDS_MF_ERR_INCR = 16
        IDS_MF_ERR_DECR = 17
        IDS_MF_ERR_READ = 18
        IDS_MF_ERR_ORVERFLOW = 19
        IDS_MF_ERR_POLLING = 20
        IDS_MF_ERR_FRAMING = 21
        IDS_MF_ERR_ACCESS = 22
        IDS_MF_ERR_UNKNOWNCMD = 23
        IDS_MF_ERR_COLLISION = 24
        IDS_MF_ERR_INIT = 25
        IDS_MF_ERR_INTERFACE = 26
        IDS_MF_ERR_TIMEOUT = 27
        IDS_MF_ERR_NOBIT = 28
        IDS_MF_ERR_MFUNKNOWN = 29
        IDS_MF_ERR_QUIT = 30

        '-- add --

        IDS_MF_ERR_NOTAG = 31
        IDS_MF_ERR_CHKFAILED = 32
        IDS_MF_ERR_COMP = 33
        IDS_MF_ERR_RXBUFOVER = 34
        IDS_MF_ERR_SENDNR = 35
        IDS_MF_ERR_TXBUFOVER = 36
        IDS_MF_ERR_BAUDRATE = 37
        IDS_MF_ERR_BAUD_REQ = 38
        IDS_MF_ERR_PARAM = 39
        IDS_MF_ERR_BREAK = 40
        IDS_MF_ERR_NY_IMP = 41
        IDS_MF_ERR_NORC500 = 42
        IDS_MF_ERR_RC500NOTAUTH = 43
        IDS_MF_ERR_DESMODE = 44
        IDS_MF_ERR_HOSTAUTH = 45
        IDS_MF_ERR_LOADMODE = 46
        IDS_MF_ERR_DESKEY = 47
        IDS_MF_ERR_KEYLOAD = 48
        IDS_MF_ERR_FIFOBUF = 49
        IDS_MF_ERR_ADDRESS = 50
        IDS_MF_ERR_DES_KEYLOAD = 51
        IDS_MF_ERR_SEL_CNT = 52
        IDS_MF_ERR_TESTMODE = 53
        IDS_MF_ERR_TEST = 54
        IDS_MF_ERR_TIMEOUTCOUNT = 55
        IDS_MF_ERR_CMDABORT = 56
        IDS_MF_ERR_INVALID_BASE = 57
        IDS_MF_ERR_RC500_RESET = 58
        IDS_MF_ERR_WRONG_VALUE = 59

        IDS_MF_ERR_VALUE = 60
        IDS_MF_ERR_SAK = 61

        IDS_MF_ERR_DENY = &HE0
        IDS_MF_ERR_ILLEGAL = &HE4
        IDS_MF_ERR_OVERRUN = &HE6
        IDS_MF_ERR_CRC_ERROR = &HE7

        IDS_MF_ERR_OUTOFMEM = &HED   '  HED
        IDS_MF_ERR_OUTOFRANGE = &HEE   '  HEE
        IDS_MF_ERR_UNKNOWN_ERROR = &HEF   '  HEF

        IDS_GNET_ERR_UNKNOWN = &H200 ' &H200
        IDS_GNET_ERR_PORTCLOSE = &H201 ' &H201
        IDS_GNET_ERR_TIMEOUT = &H202
        IDS_GNET_ERR_LOSTBYTE = &H203
        IDS_GNET_ERR_OUTOFSIZE = &H204
        IDS_GNET_ERR_GNETCHKERR = &H205
        IDS_GNET_ERR_WAITCMDDONE = &H206
        IDS_GNET_ERR_USERCANCEL = &H207

    End Enum
#Region "  Port Define"
    ''' <summary>
    ''' When True, the parameterless NumOfPorts skips ports whose driver class is "BuiltIn", and the
    ''' filtered form uses "!BuiltIn" for an empty filter.
    ''' </summary>
    Public EnumExternalCommPort As Boolean = False

#End Region

    ''' <summary>
    ''' Hidden window that receives the posted port events and device-change broadcasts; its events
    ''' are handled further down.
    ''' </summary>
    Private WithEvents m_oWinMsg As GNetPlus.clsWinMsg

#Region "  Port Enumeration"
    ''' <summary>
    ''' Sorted port numbers from the last enumeration; only the first m_iPortsCount entries are
    ''' valid.
    ''' </summary>
    Private m_nPorts(256) As Short
    ''' <summary>
    ''' Driver class per port number, indexed 1 to 256 and filled during enumeration.
    ''' </summary>
    Private m_szPortClass() As String
    Private m_iPortsCount As Integer
    ''' <summary>
    ''' Set when an enumeration found ports, so the next index-0 EnumCommPort call uses that list
    ''' instead of scanning again.
    ''' </summary>
    Private m_bSkipListPorts As Boolean = False

	''' <summary>
	''' Scans HKLM\Drivers\Active: each active driver key has a Name such as "COM3:" and a Key path.
	''' The port number comes from the name and the class from the Key path. Returns how many COM
	''' ports were kept, sorted ascending.
	''' </summary>
	Public Function NumOfPorts() As Integer

        Dim iPort, i, x As Integer
        Dim iVal As Short
        Dim SubKey As RegistryKey
        Dim Registry As RegistryKey
        Dim SubKeyNames() As String
        Dim szPortName As String, szKeyName As String
        Dim szPortClass As String
        Dim nBegin, nEnd As Integer

        m_iPortsCount = 0
        ' Each call replaces the list built by any earlier call.
        Registry = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("Drivers\Active")

        SubKeyNames = Registry.GetSubKeyNames
        ReDim m_szPortClass(256)
        For iPort = 0 To SubKeyNames.Length - 1
            SubKey = Registry.CreateSubKey(SubKeyNames(iPort))
            ' Entries whose Name or Key cannot be read are skipped.
            Try
                szPortName = CStr(SubKey.GetValue("Name"))
                szKeyName = CStr(SubKey.GetValue("Key"))
            Catch ex As Exception
                szPortName = Nothing
                szKeyName = Nothing
            End Try

            If Not (szPortName Is Nothing Or szKeyName Is Nothing) Then

                szPortClass = ""
                ' The class is the path segment between the first and second backslash. Example:
                ' "Drivers\BuiltIn\Serial" gives InStr positions 8 and 16 (1-based), so
                ' Substring(8, 7) is "BuiltIn".
                nBegin = InStr(szKeyName, "\")
                If nBegin <> -1 Then
                    nEnd = InStr(nBegin + 1, szKeyName, "\")
                End If

                If Not (nBegin = 0) And nEnd > nBegin Then
                    szPortClass = szKeyName.Substring(nBegin, nEnd - nBegin - 1)
                End If

                iVal = -1
                If EnumExternalCommPort = True Then
                    If szPortName.Substring(0, 3) = "COM" And szPortClass <> "BuiltIn" Then
                        szPortName = szPortName.Replace(":", "")
                        ' "COM10:" becomes "COM10" and then port 10.
                        iVal = Convert.ToInt16(szPortName.Substring(3))
                        m_nPorts(m_iPortsCount) = iVal
                        m_iPortsCount += 1
                    End If
                Else
                    If szPortName.Substring(0, 3) = "COM" Then
                        szPortName = szPortName.Replace(":", "")
                        iVal = Convert.ToInt16(szPortName.Substring(3))
                        m_nPorts(m_iPortsCount) = iVal
                        m_iPortsCount += 1
                    End If
                End If
                ' Only port numbers 1 to 256 have their class recorded, which matches the
                ' CommPortClass range.
                If iVal > 0 And iVal <= Byte.MaxValue + 1 Then
                    m_szPortClass(iVal) = szPortClass
                End If
            End If
            SubKey.Close()
        Next

        Registry.Close()

        ' Exchange sort into ascending order; for example 5, 1, 3 becomes 1, 3, 5.
        If m_iPortsCount > 0 Then
            For i = 0 To m_iPortsCount - 1
                For x = i + 1 To m_iPortsCount - 1
                    If m_nPorts(i) > m_nPorts(x) Then
                        iVal = m_nPorts(i)
                        m_nPorts(i) = m_nPorts(x)
                        m_nPorts(x) = iVal
                    End If
                Next
            Next
            m_bSkipListPorts = True
        End If
        Return m_iPortsCount
    End Function

    ''' <summary>
    ''' Same scan with a filter of ';'-separated class names. A name starting with '!' excludes that
    ''' class, and deny entries win over allow entries. Example: "USB;!BuiltIn" gives allow list
    ''' ";USB;" and deny list ";!BuiltIn;".
    ''' </summary>
    Public Function NumOfPorts(ByVal PortFilter As String) As Integer

        Dim nPort, x, y As Integer
        Dim bIsAllow As Boolean
        Dim bHasFilter As Boolean = False
        Dim iVal As Short
        Dim SubKey As RegistryKey
        Dim Registry As RegistryKey
        Dim SubKeyNames() As String
        Dim szPortName As String, szKeyName As String
        Dim szAllowList As String = ""
        Dim szDenyList As String = ""
        Dim szPortList As String = ""
        Dim szEntries() As String
        Dim szPortClass As String

        ReDim m_szPortClass(256)
        ' Appending "" turns a Nothing filter into an empty string.
        PortFilter = (PortFilter & "")
        If PortFilter.Length = 0 Then
            If EnumExternalCommPort = True Then
                szPortList = "!BuiltIn"
            Else
                szPortList = ""
            End If
        Else
            szPortList = PortFilter
        End If

        szEntries = Split(szPortList, ";")
        For nPort = 0 To szEntries.Length - 1
            If Left(szEntries(nPort), 1) = "!" Then
                szDenyList &= ";" & szEntries(nPort)
            Else
                If szEntries(nPort).Length > 0 Then
                    szAllowList &= ";" & szEntries(nPort)
                End If
            End If
        Next

        ' The trailing ';' leaves both lists delimited by ';' at each end.
        If szAllowList.Length > 0 Then
            szAllowList &= ";"
            bHasFilter = True
        End If
        If szDenyList.Length > 0 Then
            szDenyList &= ";"
            bHasFilter = True
        End If

        m_iPortsCount = 0
        Registry = OpenNETCF.Win32.Registry.LocalMachine.CreateSubKey("Drivers\Active")

        SubKeyNames = Registry.GetSubKeyNames
        For nPort = 0 To SubKeyNames.Length - 1
            SubKey = Registry.CreateSubKey(SubKeyNames(nPort))
            Try
                szPortName = CStr(SubKey.GetValue("Name"))
                szKeyName = CStr(SubKey.GetValue("Key"))
            Catch ex As Exception
                szPortName = Nothing
                szKeyName = Nothing
            End Try

            If Not (szPortName Is Nothing Or szKeyName Is Nothing) Then

                szPortClass = ""
                x = InStr(szKeyName, "\")
                If x <> -1 Then
                    y = InStr(x + 1, szKeyName, "\")
                    If y > x Then
                        szPortClass = szKeyName.Substring(x, y - x - 1)
                    End If
                End If

                bIsAllow = False
                If szPortName.Substring(0, 3) = "COM" Then
                    If bHasFilter Then
                        ' Matching is case-insensitive substring search. A port is allowed when
                        ' its "!class" is absent from the deny list and, if an allow list exists,
                        ' its class text occurs somewhere in that list.
                        If szDenyList.Length = 0 OrElse InStr(szDenyList, "!" & szPortClass, CompareMethod.Text) <= 0 Then
                            If szAllowList.Length > 0 Then
                                bIsAllow = (InStr(szAllowList, szPortClass, CompareMethod.Text) > 0)
                            Else
                                bIsAllow = True
                            End If
                        End If
                    Else
                        bIsAllow = True
                    End If
                    szPortName = szPortName.Replace(":", "")
                    iVal = Convert.ToInt16(szPortName.Substring(3))
                    If bIsAllow Then
                        m_nPorts(m_iPortsCount) = iVal
                        m_iPortsCount += 1
                    End If
                    ' Classes are recorded for filtered-out COM ports too, so CommPortClass still
                    ' answers for them.
                    If iVal > 0 And iVal <= Byte.MaxValue + 1 Then
                        m_szPortClass(iVal) = szPortClass
                    End If
                End If
            End If
            SubKey.Close()
        Next
        Registry.Close()

        ' Same ascending sort as the parameterless overload.
        If m_iPortsCount > 0 Then
            For nPort = 0 To m_iPortsCount - 1
                For x = nPort + 1 To m_iPortsCount - 1
                    If m_nPorts(nPort) > m_nPorts(x) Then
                        iVal = m_nPorts(nPort)
                        m_nPorts(nPort) = m_nPorts(x)
                        m_nPorts(x) = iVal
                    End If
                Next
            Next
            m_bSkipListPorts = True
        End If
        Return m_iPortsCount
    End Function

    ''' <summary>
    ''' Intended to be called with Index 0, 1, 2 and so on. Index 0 scans again unless a NumOfPorts
    ''' call just did, and in either case clears the skip flag so the next index-0 call scans fresh.
    ''' An index past the list returns 0.
    ''' </summary>
    Public Function EnumCommPortNum(ByVal Index As Integer, ByVal PortFilter As String) As Short

        EnumCommPortNum = 0
        If (Index = 0) Then
            If (m_bSkipListPorts = False) Then
                NumOfPorts(PortFilter)
            End If
            m_bSkipListPorts = False
        End If

        If Index < m_iPortsCount Then
            EnumCommPortNum = m_nPorts(Index)
        End If
    End Function

    Public Function EnumCommPortNum(ByVal Index As Integer) As Short
        EnumCommPortNum = 0
        If (Index = 0) Then
            If (m_bSkipListPorts = False) Then
                NumOfPorts()
            End If
            m_bSkipListPorts = False
        End If

        If Index < m_iPortsCount Then
            EnumCommPortNum = m_nPorts(Index)
        End If
    End Function

    Public Function EnumCommPort(ByVal Index As Integer, ByVal PortFilter As String) As String
        EnumCommPort = ""
        If (Index = 0) Then
            If (m_bSkipListPorts = False) Then
                NumOfPorts(PortFilter)
            End If
            m_bSkipListPorts = False
        End If

        If Index < m_iPortsCount Then
            ' Format with "COM0" turns 3 into "COM3" (no colon).
            EnumCommPort = Format(m_nPorts(Index), "COM0")
        End If
    End Function

    ''' <summary>
    ''' Same protocol as the filtered overload, but uses the EnumExternalCommPort setting.
    ''' </summary>
    Public Function EnumCommPort(ByVal Index As Integer) As String
        EnumCommPort = ""
        If (Index = 0) Then
            If m_bSkipListPorts = False Then
                NumOfPorts()
            End If
            m_bSkipListPorts = False
        End If
        If Index < m_iPortsCount Then
            EnumCommPort = Format(m_nPorts(Index), "COM0")
        End If
    End Function

    ''' <summary>
    ''' Answers from the last enumeration; returns "" for ports outside 1 to 256.
    ''' </summary>
    Public Function CommPortClass(ByVal CommPort As Integer) As String
        CommPortClass = ""
        Select Case CommPort
            Case 1 To 256
                CommPortClass = m_szPortClass(CommPort)
        End Select
    End Function

    ''' <summary>
    ''' Accepts names such as "COM3:" or "COM3". Text that cannot be parsed gives -1, which matches
    ''' no Case, so the result is "".
    ''' </summary>
    Public Function CommPortClass(ByVal CommPort As String) As String
        Dim iValue As Integer
        CommPortClass = ""
        CommPort = Replace(CommPort, ":", "")
        Try
            iValue = Convert.ToInt16(CommPort.Substring(3))
        Catch ex As Exception
            iValue = -1
        End Try
        Select Case iValue
            Case 1 To 256
                CommPortClass = m_szPortClass(iValue)
        End Select
    End Function


#End Region

    ''' <summary>
    ''' Maps the last recorded error code to English text; "" for success and "Unknown" for codes
    ''' not listed.
    ''' </summary>
    Public Function GNetErrorCodeStr() As String
        Dim szTemp As String

        Select Case m_iGNetErrorCode
            Case GNetErrorConstants.IDS_MF_ERR_OK
                szTemp = ""
            Case GNetErrorConstants.IDS_MF_ERR_CRCNZ
                szTemp = "CRC Not Zero"
            Case GNetErrorConstants.IDS_MF_ERR_CRC
                szTemp = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_EMPTY
                szTemp = "Empty"
            Case GNetErrorConstants.IDS_MF_ERR_AUTH
                szTemp = "Authentication Error"
            Case GNetErrorConstants.IDS_MF_ERR_PTY
                szTemp = "Parity Error"
            Case GNetErrorConstants.IDS_MF_ERR_CODE
                szTemp = "Code Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN
                szTemp = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_SERNR
                szTemp = "Sernr Error"
            Case GNetErrorConstants.IDS_MF_ERR_KEY
                szTemp = "Key Error"
            Case GNetErrorConstants.IDS_MF_ERR_NOAUTH
                szTemp = "Not Authenticate Error"
            Case GNetErrorConstants.IDS_MF_ERR_BITCOUNT
                szTemp = "Bit Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_BYTECOUNT
                szTemp = "Byte Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_IDLE
                szTemp = "Idle"
            Case GNetErrorConstants.IDS_MF_ERR_TRANSFER
                szTemp = "Transfer Error"
            Case GNetErrorConstants.IDS_MF_ERR_WRITE
                szTemp = "Write Error"
            Case GNetErrorConstants.IDS_MF_ERR_INCR
                szTemp = "Increment Error"
            Case GNetErrorConstants.IDS_MF_ERR_DECR
                szTemp = "Decrement Error"
            Case GNetErrorConstants.IDS_MF_ERR_READ
                szTemp = "Read Error"
            Case GNetErrorConstants.IDS_MF_ERR_ORVERFLOW
                szTemp = "Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_POLLING
                szTemp = "Polling"
            Case GNetErrorConstants.IDS_MF_ERR_FRAMING
                szTemp = "Framing Error"
            Case GNetErrorConstants.IDS_MF_ERR_ACCESS
                szTemp = "Access Error"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWNCMD
                szTemp = "Unknown Command"
            Case GNetErrorConstants.IDS_MF_ERR_COLLISION
                szTemp = "Collision Error"
            Case GNetErrorConstants.IDS_MF_ERR_INIT
                szTemp = "Initialize Error"
            Case GNetErrorConstants.IDS_MF_ERR_INTERFACE
                szTemp = "Interface Error"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUT
                szTemp = "Access Timeout"
            Case GNetErrorConstants.IDS_MF_ERR_NOBIT
                szTemp = "No Bit Wise Anticollision"
            Case GNetErrorConstants.IDS_MF_ERR_MFUNKNOWN
                szTemp = "Unknown"
            Case GNetErrorConstants.IDS_MF_ERR_QUIT
                szTemp = "Quit"
            Case GNetErrorConstants.IDS_MF_ERR_NOTAG
                szTemp = "No Tag Error"
            Case GNetErrorConstants.IDS_MF_ERR_CHKFAILED
                szTemp = "Check Failed"
            Case GNetErrorConstants.IDS_MF_ERR_COMP
                szTemp = "Check Comp Error"
            Case GNetErrorConstants.IDS_MF_ERR_RXBUFOVER
                szTemp = "Receive Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_SENDNR
                szTemp = "Send Byte NR"
            Case GNetErrorConstants.IDS_MF_ERR_TXBUFOVER
                szTemp = "Transmit Buffer Overflow"
            Case GNetErrorConstants.IDS_MF_ERR_BAUDRATE
                szTemp = "Baudrate Not Support"
            Case GNetErrorConstants.IDS_MF_ERR_BAUD_REQ
                szTemp = "Same Baudrate Required"
            Case GNetErrorConstants.IDS_MF_ERR_PARAM
                szTemp = "Wrong Parameter Value"
            Case GNetErrorConstants.IDS_MF_ERR_BREAK
                szTemp = "Break"
            Case GNetErrorConstants.IDS_MF_ERR_NY_IMP
                szTemp = "NY Implemented"
            Case GNetErrorConstants.IDS_MF_ERR_NORC500
                szTemp = "No Mifare RC500"
            Case GNetErrorConstants.IDS_MF_ERR_RC500NOTAUTH
                szTemp = "Mifrare RC500 Not Authenticate"
            Case GNetErrorConstants.IDS_MF_ERR_DESMODE
                szTemp = "Wrong DES Mode"
            Case GNetErrorConstants.IDS_MF_ERR_HOSTAUTH
                szTemp = "Host Authenticate Failed"
            Case GNetErrorConstants.IDS_MF_ERR_LOADMODE
                szTemp = "Wrong Load Mode"
            Case GNetErrorConstants.IDS_MF_ERR_DESKEY
                szTemp = "Wrong DES Key"
            Case GNetErrorConstants.IDS_MF_ERR_KEYLOAD
                szTemp = "Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_FIFOBUF
                szTemp = "FIFO Buffer Error"
            Case GNetErrorConstants.IDS_MF_ERR_ADDRESS
                szTemp = "Address Error"
            Case GNetErrorConstants.IDS_MF_ERR_DES_KEYLOAD
                szTemp = "DES Key Load Failed"
            Case GNetErrorConstants.IDS_MF_ERR_SEL_CNT
                szTemp = "Wrong Select CNT"
            Case GNetErrorConstants.IDS_MF_ERR_TESTMODE
                szTemp = "Wrong Test Mode"
            Case GNetErrorConstants.IDS_MF_ERR_TEST
                szTemp = "Test Failed"
            Case GNetErrorConstants.IDS_MF_ERR_TIMEOUTCOUNT
                szTemp = "Timeout Count Error"
            Case GNetErrorConstants.IDS_MF_ERR_CMDABORT
                szTemp = "Command Abort"
            Case GNetErrorConstants.IDS_MF_ERR_INVALID_BASE
                szTemp = "Invalid Base"
            Case GNetErrorConstants.IDS_MF_ERR_RC500_RESET
                szTemp = "Mifare RC500 Reset"
            Case GNetErrorConstants.IDS_MF_ERR_WRONG_VALUE
                szTemp = "Wrong Value"
            Case GNetErrorConstants.IDS_MF_ERR_VALUE
                szTemp = "Value Error"
            Case GNetErrorConstants.IDS_MF_ERR_SAK
                szTemp = "SAK Error"
            Case GNetErrorConstants.IDS_MF_ERR_DENY
                szTemp = "Deny"
            Case GNetErrorConstants.IDS_MF_ERR_ILLEGAL
                szTemp = "Illegal"
            Case GNetErrorConstants.IDS_MF_ERR_OVERRUN
                szTemp = "Overrun"
            Case GNetErrorConstants.IDS_MF_ERR_CRC_ERROR
                szTemp = "CRC Error"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFMEM
                szTemp = "Out of memory"
            Case GNetErrorConstants.IDS_MF_ERR_OUTOFRANGE
                szTemp = "Out of range"
            Case GNetErrorConstants.IDS_MF_ERR_UNKNOWN_ERROR
                szTemp = "Unknown"
            Case GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                szTemp = "Unknown Error"
            Case GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                szTemp = "Port Closed"
            Case GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                szTemp = "Communication Timeout"
            Case GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
                szTemp = "Lost Bytes"
            Case GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
                szTemp = "Out Of Size"
            Case GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                szTemp = "GNetPlus CRC16/GNet CheckSum Error"
            Case GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
                szTemp = "Waiting the Command Finish"
            Case GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                szTemp = "User Cancel"
            Case Else
                szTemp = "Unknown"
        End Select
        Return szTemp
    End Function

    Public Function GNetErrorCode() As GNetErrorConstants
        Return m_iGNetErrorCode
    End Function

    ''' <summary>
    ''' Reverses byte order by taking the low byte of Value each round and shifting it into the
    ''' result from the right. Example: &amp;H0102030405060708 becomes &amp;H0807060504030201.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Long) As Long
        Dim i As Integer
        Dim lRet As Long = 0

        For i = 0 To 7
            lRet <<= 8
            lRet = lRet Or (Value And &HFFL)
            Value >>= 8
        Next
        Return lRet
    End Function

    ''' <summary>
    ''' Example: &amp;H01020304 becomes &amp;H04030201.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Integer) As Integer
        Dim i As Integer
        Dim iRet As Integer = 0

        For i = 0 To 3
            iRet <<= 8
            iRet = iRet Or (Value And &HFF)
            Value >>= 8
        Next
        Return iRet
    End Function

    ''' <summary>
    ''' Example: &amp;H1234 becomes &amp;H3412; a low byte of &amp;H80 or more gives a negative
    ''' result.
    ''' </summary>
    Public Function SwapValue(ByVal Value As Short) As Short
        Dim i As Integer
        Dim nRet As Short = 0

        For i = 0 To 1
            nRet <<= 8
            nRet = nRet Or (Value And &HFFS)
            Value >>= 8
        Next
        Return nRet
    End Function

#Region "  Private Variable"
    Private m_oEncode As System.Text.ASCIIEncoding = New System.Text.ASCIIEncoding
    Private m_oLastError As Exception
    ''' <summary>
    ''' Last event passed to OnComm; read through CommEvent.
    ''' </summary>
    Private m_iCommEvent As CommEventConstants = CType(0, CommEventConstants)
    Private m_bCDHolding As Boolean = False
    Private m_bCTSHolding As Boolean = False
    Private m_bDSRHolding As Boolean = False
    Private m_bRingHolding As Boolean = False
    Private m_iHandshaking As HandshakeConstants = HandshakeConstants.comNone
    ''' <summary>
    ''' Used to size the port at construction and by the parser, which caps the raw receive buffer
    ''' at the larger of this and 4096.
    ''' </summary>
    Private m_iInBufferSize As Integer = 1024
    Private m_iOutBufferSize As Integer = 1024
    ''' <summary>
    ''' Largest chunk of register data per GNetPlus packet. It is 1 to 255 because the length field
    ''' is one byte.
    ''' </summary>
    Private m_iGNetPlusBufferSize As Integer = 128
    ''' <summary>
    ''' Nesting guard for the receive handler; a nested entry does nothing and leaves the bytes in
    ''' the port for the next posted message.
    ''' </summary>
    Private m_iEnterDataReceived As Integer = 0
    ''' <summary>
    ''' Bumped, wrapping at 65536, for every receive message. The command wait loops compare it to
    ''' push their deadline out while data is still arriving.
    ''' </summary>
    Private m_iDataReceivedCount As Integer = 0
    ''' <summary>
    ''' Raw bytes that were not parsed as frames; read by Input and counted by InBufferCount.
    ''' </summary>
    Private m_oRxBuffer As GNetBuffer = New GNetBuffer
    ''' <summary>
    ''' Collects the frame currently being parsed, without its SOH or STX.
    ''' </summary>
    Private m_oGNetBuffer As GNetBuffer = New GNetBuffer
    ''' <summary>
    ''' Data field of the last successful Query or GetRegister, read by GetReplyValue and the typed
    ''' GetRegister overloads.
    ''' </summary>
    Private m_oGNetPlusReply As ByteBuffer = New ByteBuffer

	''' <summary>
	''' Starts on COM1:; CommPort and PortName rename it later.
	''' </summary>
	Private WithEvents m_oSerialPort As New OpenNETCF.IO.Serial.Port("COM1:", m_iInBufferSize, m_iOutBufferSize)

    ''' <summary>
    ''' Hand-off between the parser and the command waiting for a reply. The parser fills oPackage
    ''' and bCheckSum and then sets bReceived. For GNet, bCheckSum on entry also tells the parser
    ''' whether to check a trailing checksum.
    ''' </summary>
    Private Structure t_GNetPackage
        Public bReceived As Boolean
        Public bCheckSum As Boolean
        Public oPackage As GNetBuffer
    End Structure

    Private m_tGNetPlus As t_GNetPackage
    Private m_tGNet As t_GNetPackage

    Private m_bRxBuffer() As Byte

    Private m_iGNetErrorCode As GNetErrorConstants = GNetErrorConstants.IDS_MF_ERR_OK
    ''' <summary>
    ''' Address byte placed in every GNetPlus frame; Query updates it from each reply that passes
    ''' the CRC check.
    ''' </summary>
    Private m_bCurAddr As Byte = 0
    Private m_iGNetRetry As Integer = 3
    Private m_iGNetCMDMode As GNetCMDModeConstants = GNetCMDModeConstants.GNetCMD_None
    ''' <summary>
    ''' Seconds since midnight (DateAndTime.Timer) at the last receive. An idle gap of GNetTimeout
    ''' or more makes the parser drop any partial frame.
    ''' </summary>
    Private m_dblLastReceivedTime As Double = DateAndTime.Timer
    ''' <summary>
    ''' Set before each send so the parser restarts frame detection and stale partial bytes cannot
    ''' join the reply.
    ''' </summary>
    Private m_bReSyncGNetPackage As Boolean = False
    ''' <summary>
    ''' Number of commands currently running; exposed as GNetBusy.
    ''' </summary>
    Private m_iBusy As Integer = 0
    ''' <summary>
    ''' Set by GNetCancel. Each command clears its own flag when it starts.
    ''' </summary>
    Private m_bGNetPlus_Cancel As Boolean = False
    Private m_bGNet_Cancel As Boolean = False
#End Region


#Region "  Constructor"
	Public Sub New()
		MyBase.New()
		' Configures the port through the public properties so the defaults are 19200 baud, no
		' parity, 8 data bits, 1 stop bit, and no handshaking.
		Me.Settings = "19200,N,8,1"
		Me.Handshaking = HandshakeConstants.comNone
        Me.InBufferSize = 1024 ' 512;
        Me.OutBufferSize = 1024 ' 512;
        m_tGNetPlus.oPackage = New GNetBuffer
        m_tGNet.oPackage = New GNetBuffer
        ' Must exist before the port opens, because every port event is posted to this window.
        m_oWinMsg = New GNetPlus.clsWinMsg()
        ReDim m_szPortClass(256)
    End Sub
#End Region

#Region "  SerialPort Property"
    Public Property Break() As Boolean
        Get
            Return m_oSerialPort.Break
        End Get
        Set(ByVal Value As Boolean)
            ' These setters keep exceptions in m_oLastError instead of throwing them; m_oLastError
            ' is cleared first so it reflects only this call.
            m_oLastError = Nothing
            Try
                m_oSerialPort.Break = Value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Updated from the port's RLSD change event.
    ''' </summary>
    Public ReadOnly Property CDHolding() As Boolean
        Get
            Return m_bCDHolding
        End Get

    End Property

    Public ReadOnly Property CommEvent() As CommEventConstants
        Get
            Return m_iCommEvent
        End Get

    End Property

    ''' <summary>
    ''' The getter parses PortName, so "COM3:" gives 3, and anything not starting with "COM" gives
    ''' -1. The setter closes an open port and renames it only if the close succeeded; it does not
    ''' reopen the port.
    ''' </summary>
    Public Property CommPort() As Short
        Get
            Dim iTemp As Short = -1
            Dim szPort As String = m_oSerialPort.PortName
            If szPort.Substring(0, 3) = "COM" Then
                szPort = szPort.Replace(":", "")
                iTemp = Convert.ToInt16(szPort.Substring(3))
            End If
            Return iTemp
        End Get
        Set(ByVal value As Short)
            Dim bRet As Boolean = True
            If m_oSerialPort.IsOpen Then
                bRet = m_oSerialPort.Close()
            End If
            If bRet Then
                ' Format with "COM0:" turns 3 into "COM3:".
                m_oSerialPort.PortName = Format(value, "COM0:")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A missing colon is added, so "COM2" becomes "COM2:". An open port is closed and stays
    ''' closed.
    ''' </summary>
    Public Property PortName() As String
        Get
            Return m_oSerialPort.PortName
        End Get
        Set(ByVal Value As String)
            If Right(Value, 1) <> ":" Then
                Value &= ":"
            End If
            If m_oSerialPort.IsOpen Then
                m_oSerialPort.Close()
            End If
            m_oSerialPort.PortName = Value
        End Set
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return m_bCTSHolding
        End Get
    End Property


    Public ReadOnly Property DSRHolding() As Boolean
        Get
            Return m_bDSRHolding
        End Get
    End Property

    Public Property DTREnable() As Boolean
        Get
            Return m_oSerialPort.DTREnable
        End Get
        Set(ByVal value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.DTREnable = value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Builds a fresh OpenNETCF handshake object for the chosen mode. comBoth starts from
    ''' HandshakeNone and turns on DSR and CTS output flow and handshake control of DTR and RTS;
    ''' comRS485 toggles RTS. The new object replaces the old one, so values set earlier through
    ''' NullDiscard or ParityReplace are not kept.
    ''' </summary>
    Public Property Handshaking() As HandshakeConstants
        Get
            Return m_iHandshaking
        End Get
        Set(ByVal Value As HandshakeConstants)
            Dim tmpHandshake As OpenNETCF.IO.Serial.DetailedPortSettings

            With m_oSerialPort
                Select Case Value
                    Case HandshakeConstants.comBoth
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeNone
                        With tmpHandshake
                            .DSRSensitive = True
                            .DTRControl = OpenNETCF.IO.Serial.DTRControlFlows.handshake
                            .OutCTS = True
                            .OutDSR = True
                            .RTSControl = OpenNETCF.IO.Serial.RTSControlFlows.handshake
                        End With
                    Case HandshakeConstants.comDtrDsr
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeDsrDtr
                    Case HandshakeConstants.comNone
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeNone
                    Case HandshakeConstants.comRS485
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeNone
                        With tmpHandshake
                            .RTSControl = OpenNETCF.IO.Serial.RTSControlFlows.toggle
                        End With
                    Case HandshakeConstants.comRtsCts
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeCtsRts
                    Case HandshakeConstants.comXonXoff
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeXonXoff
                    Case Else
                        tmpHandshake = New OpenNETCF.IO.Serial.HandshakeNone
                End Select
                .DetailedSettings = tmpHandshake
            End With
            m_iHandshaking = Value
        End Set
    End Property

    ''' <summary>
    ''' Counts only bytes left in the raw receive buffer, not bytes taken into frames. Setting it to
    ''' 0 empties that buffer; other values are ignored.
    ''' </summary>
    Public Property InBufferCount() As Integer
        Get
            Return m_oRxBuffer.GetSize
        End Get
        Set(ByVal Value As Integer)
            If Value = 0 Then
                m_oRxBuffer.Clear()
            End If
        End Set
    End Property

    ''' <summary>
    ''' When the port is open, it is closed and reopened around the change.
    ''' </summary>
    Public Property InBufferSize() As Integer
        Get
            Return m_iInBufferSize
        End Get
        Set(ByVal value As Integer)
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iInBufferSize = value
                PortOpen = True
            Else
                m_iInBufferSize = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Drains the raw receive buffer. Binary mode returns a Byte array, or Nothing when the buffer
    ''' is empty; text mode returns an ASCII string, "" when empty.
    ''' </summary>
    Public ReadOnly Property Input() As Object
        Get
            Dim bTemp as Byte()
            Dim szTemp as String
            m_oLastError = Nothing
            Try
                If Me.InputMode = InputModeConstants.comInputModeBinary Then
                    m_oRxBuffer.Take(bTemp)
                    Input = bTemp
                Else
                    m_oRxBuffer.Take(szTemp)
                    Input = szTemp
                End If
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Get
    End Property

    Public Property InBufferLen() As Integer
        Get
            Return m_oSerialPort.InputLen
        End Get
        Set(ByVal value As Integer)
            m_oSerialPort.InputLen = value
        End Set
    End Property

    Public Property NullDiscard() As Boolean
        Get
            Return m_oSerialPort.DetailedSettings.DiscardNulls
        End Get
        Set(ByVal value As Boolean)
            m_oSerialPort.DetailedSettings.DiscardNulls = value
        End Set
    End Property

    Public ReadOnly Property OutBufferCount() As Integer
        Get
            Return m_oSerialPort.OutBufferCount
        End Get
    End Property

    Public Property OutBufferSize() As Integer
        Get
            Return m_iOutBufferSize
        End Get
        Set(ByVal value As Integer)
            If m_oSerialPort.IsOpen Then
                PortOpen = False
                m_iOutBufferSize = value
                PortOpen = True
            Else
                m_iOutBufferSize = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends a Byte array, a String (ASCII) or a single Byte. Values of any other type are not sent
    ''' and report no error. A closed port records IDS_GNET_ERR_PORTCLOSE.
    ''' </summary>
    Public WriteOnly Property Output() As Object
        Set(ByVal value As Object)
            Dim Temp() As Byte
            Dim bIsValid As Boolean = True

            m_oLastError = Nothing
            If TypeOf value Is Byte() Then
                Temp = DirectCast(value, Byte())
            ElseIf TypeOf value Is String Then
                Temp = m_oEncode.GetBytes(CStr(value))
            ElseIf TypeOf value Is Byte Then
                ReDim Temp(0)
                Temp(0) = CByte(value)
            Else
                bIsValid = False
            End If

            If m_oSerialPort.IsOpen Then
                Try
                    If bIsValid = True Then
                        m_oSerialPort.Output = Temp
                    End If
                Catch ex As Exception
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                    m_oLastError = ex
                End Try
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
            End If
        End Set
    End Property

    ''' <summary>
    ''' Chr(0) stands for "no replacement" both ways: the getter returns it when replacement is off,
    ''' and setting it turns replacement off.
    ''' </summary>
    Public Property ParityReplace() As Char
        Get
            ParityReplace = Chr(0)
            If m_oSerialPort.DetailedSettings.ReplaceErrorChar Then
                ParityReplace = m_oSerialPort.DetailedSettings.ErrorChar
            End If
        End Get
        Set(ByVal value As Char)
            m_oSerialPort.DetailedSettings.ErrorChar = value
            If value = vbNullChar Then
                m_oSerialPort.DetailedSettings.ReplaceErrorChar = False
            Else
                m_oSerialPort.DetailedSettings.ReplaceErrorChar = True
            End If
    End Set
    End Property

    ''' <summary>
    ''' The setter always closes an open port first, clearing the raw buffer, the frame buffer and
    ''' both package hand-offs, then waits 50 ms. So setting True on an open port reopens it, and
    ''' setting False just closes it.
    ''' </summary>
    Public Property PortOpen() As Boolean
        Get
            Return m_oSerialPort.IsOpen
        End Get
        Set(ByVal value As Boolean)
            Dim bRet As Boolean = False

            m_oLastError = Nothing
            Try
                If m_oSerialPort.IsOpen Then
                    m_oSerialPort.Close()
                    m_oRxBuffer.Clear()
                    m_oGNetBuffer.Clear()
                    m_tGNetPlus.bCheckSum = False
                    m_tGNetPlus.bReceived = False
                    m_tGNetPlus.oPackage.Clear()
                    m_tGNet.bCheckSum = False
                    m_tGNet.bReceived = False
                    m_tGNet.oPackage.Clear()

                    System.Threading.Thread.Sleep(50)
                End If

                If value = True Then
                    ReDim m_bRxBuffer((m_iInBufferSize + 1151) And &HFFFFFF00)
                    With m_oSerialPort
                        .Open()
                        ' The nesting guard is reset so a count left over from the previous
                        ' session cannot block parsing.
                        m_iEnterDataReceived = 0
                        ' A threshold of 1 makes the port raise DataReceived as soon as one byte
                        ' is waiting.
                        .RThreshold = 1
                    End With
                End If
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    Public Property RTSEnable() As Boolean
        Get
            Return m_oSerialPort.RTSEnable
        End Get
        Set(ByVal value As Boolean)
            m_oLastError = Nothing
            Try
                m_oSerialPort.RTSEnable = value
            Catch ex As Exception
                m_oLastError = ex
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The getter builds text in the form "19200,N,8,1". In the setter each comma-separated token
    ''' is classified by its value, not its position: 1, 1.5 and 2 set stop bits, 4 to 8 set data
    ''' bits, any other number sets the baud rate, and a non-numeric token sets parity from its
    ''' first letter. Example: "9600,E,7,1" sets 9600 baud, even parity, 7 data bits and one stop
    ''' bit.
    ''' </summary>
    Public Property Settings() As String
        Get
            Dim udtSettings As BasicPortSettings
            Dim szTemp As New System.Text.StringBuilder
            Dim bIsErr As Boolean = False
            udtSettings = m_oSerialPort.Settings
            szTemp.Append(CStr(udtSettings.BaudRate))
            Select Case udtSettings.Parity
                Case Parity.Even
                    szTemp.Append(",E,")
                Case Parity.Mark
                    szTemp.Append(",M,")
                Case Parity.None
                    szTemp.Append(",N,")
                Case Parity.Odd
                    szTemp.Append(",O,")
                Case Parity.Space
                    szTemp.Append(",S,")
                Case Else
                    bIsErr = True
            End Select
            szTemp.Append(udtSettings.ByteSize.ToString)
            Select Case udtSettings.StopBits
                Case OpenNETCF.IO.Serial.StopBits.One
                    szTemp.Append(",1")
                Case OpenNETCF.IO.Serial.StopBits.OnePointFive
                    szTemp.Append(",1.5")
                Case OpenNETCF.IO.Serial.StopBits.Two
                    szTemp.Append(",2")
                Case Else
                    bIsErr = True
            End Select
            Return szTemp.ToString
        End Get
        Set(ByVal Value As String)
            Dim szSettings() As String
            Dim szTemp As String
            Dim dblTemp As Double
            Dim i As Integer

            ' Nothing or "" leaves the settings unchanged.
            If Value Is Nothing Then
                Exit Property
            End If
            If Value.Length = 0 Then
                Exit Property
            End If

            szSettings = Split(Value, ",")
            With m_oSerialPort.Settings
                For i = 0 To szSettings.Length - 1
                    If IsNumeric(szSettings(i)) = True Then
                        dblTemp = Convert.ToDouble(szSettings(i))
                        Select Case dblTemp
                            Case 1
                                .StopBits = OpenNETCF.IO.Serial.StopBits.One
                            Case 1.5
                                .StopBits = OpenNETCF.IO.Serial.StopBits.OnePointFive
                            Case 2
                                .StopBits = OpenNETCF.IO.Serial.StopBits.Two
                            Case 4 To 8
                                .ByteSize = CByte(dblTemp)
                            Case Else
                                .BaudRate = CType(CInt(dblTemp), OpenNETCF.IO.Serial.BaudRates)
                        End Select
                    Else
                        szTemp = Left(szSettings(i).ToUpper, 1)
                        If szTemp = "E" Then
                            .Parity = OpenNETCF.IO.Serial.Parity.Even
                        ElseIf szTemp = "M" Then
                            .Parity = OpenNETCF.IO.Serial.Parity.Mark
                        ElseIf szTemp = "N" Then
                            .Parity = OpenNETCF.IO.Serial.Parity.None
                        ElseIf szTemp = "O" Then
                            .Parity = OpenNETCF.IO.Serial.Parity.Odd
                        ElseIf szTemp = "S" Then
                            .Parity = OpenNETCF.IO.Serial.Parity.Space
                        End If
                    End If
                Next
            End With
            ' Assigns the edited settings object back to the port.
            m_oSerialPort.Settings = m_oSerialPort.Settings
        End Set
    End Property

    Public Property SThreshold() As Integer
        Get
            Return m_oSerialPort.SThreshold
        End Get
        Set(ByVal value As Integer)
            m_oSerialPort.SThreshold = value
        End Set
    End Property
#End Region

#Region "  SerialPort Event"
    ''' <summary>
    ''' Unlike the other port handlers, this one raises OnComm directly in the handler instead of
    ''' posting it through the message window.
    ''' </summary>
    Private Sub m_oSerialPort_CTSChange(ByVal NewState As Boolean) Handles m_oSerialPort.CTSChange
        m_bCTSHolding = NewState
        m_iCommEvent = CommEventConstants.comEvCTS
        RaiseEvent OnComm()
    End Sub

    ''' <summary>
    ''' Reflected CRC-16: start at &amp;HFFFF, XOR in each byte, then shift right eight times,
    ''' XORing &amp;HA001 whenever the bit shifted out was 1; there is no final XOR. A length of -1
    ''' or one past the end covers the rest of the array from iStart. Query sends the high byte
    ''' first, and the parser compares it the same way.
    ''' </summary>
    Private Function GNetCRC16(ByRef bBuffer() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Integer
        Dim i As Integer
        Dim iCRC16 As Integer = &HFFFF
        Dim iMaxLen As Integer = bBuffer.Length - iStart
        Dim iBit As Integer

        If iLength = -1 Or iLength > iMaxLen Then
            iLength = iMaxLen
        End If
        For i = iStart To iStart + iLength - 1
            iCRC16 = iCRC16 Xor bBuffer(i)
            For iBit = 0 To 7
                If (iCRC16 And 1) <> 0 Then
                    iCRC16 = (iCRC16 >> 1) Xor &HA001
                Else
                    iCRC16 = iCRC16 >> 1
                End If
            Next
        Next
        Return iCRC16
    End Function

    ''' <summary>
    ''' Sum of the bytes modulo 256. Example: "AB" is 65 + 66 = 131, which is &amp;H83.
    ''' </summary>
    Private Function GNetChkSum(ByRef bBuffer() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Byte
        Dim i, iChkSum As Integer
        Dim iMaxLen As Integer = bBuffer.Length - iStart

        If iLength = -1 Or iLength > iMaxLen Then
            iLength = iMaxLen
        End If
        For i = iStart To iStart + iLength - 1
            iChkSum = (iChkSum + bBuffer(i)) And &HFF
        Next
        Return CByte(iChkSum)
    End Function

    ''' <summary>
    ''' Moves a port event onto the message window's thread: the event code is posted in WParam of
    ''' WM_GNET_EVENT and handled later by m_oWinMsg_WindowProc. The post returns at once, so port
    ''' events never run parsing on the port's own thread.
    ''' </summary>
    Private Sub PostCommEvent(ByVal iCommEvent As CommEventConstants)
        Dim oMsg As Microsoft.WindowsCE.Forms.Message

        oMsg.HWnd = m_oWinMsg.Hwnd
        oMsg.Msg = clsWinMsg.WM_GNET_EVENT
        oMsg.WParam = New IntPtr(CInt(iCommEvent))
        clsWinMsg.PostMessage(oMsg)
    End Sub

    Private Sub m_oSerialPort_DataReceived() Handles m_oSerialPort.DataReceived
        PostCommEvent(CommEventConstants.comEvReceive)
    End Sub

    Private Sub m_oSerialPort_DSRChange(ByVal NewState As Boolean) Handles m_oSerialPort.DSRChange
        m_bDSRHolding = NewState
        PostCommEvent(CommEventConstants.comEvDSR)
    End Sub

    Private Sub m_oSerialPort_FlagCharReceived() Handles m_oSerialPort.FlagCharReceived
        PostCommEvent(CommEventConstants.comEvEOF)
    End Sub

    Private Sub m_oSerialPort_HighWater() Handles m_oSerialPort.HighWater
        PostCommEvent(CommEventConstants.comEventTxFull)
    End Sub

    ''' <summary>
    ''' The description is kept in CommLastError before the event is posted.
    ''' </summary>
    Private Sub m_oSerialPort_OnError(ByVal Description As String) Handles m_oSerialPort.OnError
        CommLastError = Description
        PostCommEvent(CommEventConstants.comEventError)
    End Sub

    Private Sub m_oSerialPort_PowerEvent() Handles m_oSerialPort.PowerEvent
        PostCommEvent(CommEventConstants.comEvPower)
    End Sub

    Private Sub m_oSerialPort_RingChange(ByVal NewState As Boolean) Handles m_oSerialPort.RingChange
        m_bRingHolding = NewState
        PostCommEvent(CommEventConstants.comEvRing)
    End Sub

    Private Sub m_oSerialPort_RLSDChange(ByVal NewState As Boolean) Handles m_oSerialPort.RLSDChange
        m_bCDHolding = NewState
        PostCommEvent(CommEventConstants.comEvCD)
    End Sub

    Private Sub m_oSerialPort_TxDone() Handles m_oSerialPort.TxDone
        PostCommEvent(CommEventConstants.comEvSend)
    End Sub
#End Region


    ''' <summary>
    ''' Sets both flags. A running command sees its flag in the wait loop and ends with
    ''' IDS_GNET_ERR_USERCANCEL. A cancel issued before a command starts has no effect, because the
    ''' command clears its flag at the start.
    ''' </summary>
    Public Sub GNetCancel()
        m_bGNet_Cancel = True
        m_bGNetPlus_Cancel = True
    End Sub

    Public ReadOnly Property GNetBusy() As Boolean
        Get
            Return (m_iBusy <> 0)
        End Get
    End Property

    ''' <summary>
    ''' Values outside 1 to 255 fall back to 128.
    ''' </summary>
    Public Property GNetPlusBufferSize() As Integer
        Get
            Return m_iGNetPlusBufferSize
        End Get
        Set(ByVal Value As Integer)
            Select Case Value
                Case 1 To 255
                    m_iGNetPlusBufferSize = Value
                Case Else
                    m_iGNetPlusBufferSize = 128
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Clamped to 1 to 10 attempts per command.
    ''' </summary>
    Public Property GNetRetry() As Integer
        Get
            Return m_iGNetRetry
        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                m_iGNetRetry = 1
            ElseIf Value > 10 Then
                m_iGNetRetry = 10
            Else
                m_iGNetRetry = Value
            End If
        End Set
    End Property
#Region "  GNetPlus Function"
    '*****************************************************
    Public Function Query(ByVal bFunction As Byte) As Boolean
        ' The typed overloads turn their parameter into bytes (numbers in BitConverter's platform
        ' order, strings as ASCII) and send it as the packet data.
        Return Me.Query(bFunction, Nothing, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Byte) As Boolean
        Dim Temp(0) As Byte

        Temp(0) = Param
        Return Me.Query(bFunction, Temp, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Short) As Boolean
        Dim Temp() As Byte

        Temp = BitConverter.GetBytes(Param)
        Return Me.Query(bFunction, Temp, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Integer) As Boolean
        Dim Temp() As Byte

        Temp = BitConverter.GetBytes(Param)
        Return Me.Query(bFunction, Temp, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As Long) As Boolean
        Dim Temp() As Byte

        Temp = BitConverter.GetBytes(Param)
        Return Me.Query(bFunction, Temp, -1, 0)
    End Function

    Public Function Query(ByVal bFunction As Byte, ByVal Param As String) As Boolean
        Query = Me.Query(bFunction, m_oEncode.GetBytes(Param), -1, 0)
    End Function

    ''' <summary>
    ''' Sends one GNetPlus request and waits for the reply. The frame is SOH, address, function,
    ''' length, data, CRC high, CRC low. Returns True only when the reply passes its CRC check and
    ''' carries ACK; otherwise m_iGNetErrorCode says why. A reply that passes its CRC check also
    ''' replaces m_oGNetPlusReply with its data, whether it carries ACK or NAK.
    ''' </summary>
    Public Function Query(ByVal bFunction As Byte, ByRef Params() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim iBufferTotalSize As Integer
        Dim iCRC16 As Integer
        Dim iRetryCount As Integer
        Dim Temp() As Byte
        Dim bRet As Boolean = False

        ' m_iBusy counts nesting rather than acting as a lock, so GNetBusy stays True until every
        ' running command has finished.
        m_iBusy += 1
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
        If m_oSerialPort.IsOpen Then
            m_bGNetPlus_Cancel = False
            ' Only one GNetPlus command may wait at a time. A nested call, such as one from an
            ' event handler run during DoEvents, fails with IDS_GNET_ERR_WAITCMDDONE.
            If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) = 0 Then
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNetPlus
                ' A Nothing parameter array or a start past its end sends a packet with no data.
                ' Otherwise the count is cut to what remains after iStart.
                If Params Is Nothing Then
                    iLength = 0
                    iStart = 0
                ElseIf iStart >= Params.Length Then
                    iLength = 0
                    iStart = 0
                Else
                    If iLength = -1 Then
                        iLength = Params.Length
                    End If

                    If iStart + iLength > Params.Length Then
                        iLength = Params.Length - iStart
                    End If
                End If

                ' The length field is one byte, so only the low 8 bits of the count are kept; 300
                ' becomes 44.
                iLength = iLength And &HFF

                ' Data length plus 6 bytes: the 5 package bytes plus the SOH.
                ReDim Temp(iLength + 5)
                Temp(0) = GNet_SOH
                Temp(1) = m_bCurAddr
                Temp(2) = bFunction
                Temp(3) = CByte(iLength)

                If iLength > 0 Then
                    Array.Copy(Params, iStart, Temp, 4, iLength)
                End If

                ' The CRC covers address, function, length and data, starting after the SOH; the
                ' parser checks the same span on replies.
                iCRC16 = GNetCRC16(Temp, iLength + 3, 1)
                Temp(4 + iLength) = CByte(iCRC16 >> 8)
                Temp(4 + iLength + 1) = CByte(iCRC16 And 255)

                ' Each attempt resends the whole frame and asks the parser to resynchronise before
                ' the reply can arrive.
                For iRetryCount = 1 To m_iGNetRetry
                    m_tGNetPlus.bReceived = False
                    m_bReSyncGNetPackage = True
                    If m_oSerialPort.IsOpen = True Then
                        Try
                            m_oSerialPort.Output = Temp
                        Catch ex As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                            Exit For
                        End Try
                    Else
                        Exit For
                    End If

                    ' The deadline is GNetTimeout ms after sending and moves out again whenever
                    ' another receive message was processed. DoEvents is what lets the message
                    ' window run the parser on this same thread. If Timer goes backwards, as it
                    ' does at midnight, the wait ends early.
                    Dim dblTime As Double = DateAndTime.Timer
                    Dim dblMustEnd As Double = dblTime + GNetTimeout / 1000
                    Dim iCurDataReceivedCount As Integer = m_iDataReceivedCount
                    While Not (DateAndTime.Timer > dblMustEnd Or m_bGNetPlus_Cancel = True)
                        System.Threading.Thread.Sleep(1)
                        System.Windows.Forms.Application.DoEvents()
                        If DateAndTime.Timer < dblTime Then
                            Exit While
                        End If
                        dblTime = DateAndTime.Timer
                        If iCurDataReceivedCount <> m_iDataReceivedCount Then
                            dblMustEnd = dblTime + GNetTimeout / 1000
                            iCurDataReceivedCount = m_iDataReceivedCount
                        End If

                        ' Exit For leaves both the wait loop and the retry loop as soon as a reply
                        ' has been handed over.
                        If m_tGNetPlus.bReceived = True Then Exit For
                    End While

                    If m_bGNetPlus_Cancel = True Then
                        Exit For
                    End If
                    ' A 50 ms pause follows attempts 1 and 2 only.
                    If iRetryCount < 3 Then
                        System.Threading.Thread.Sleep(50)
                    End If
                Next

                If m_bGNetPlus_Cancel = True Then
                    bRet = False
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf m_tGNetPlus.bReceived = True Then
                    If m_tGNetPlus.bCheckSum = True Then
                        m_bCurAddr = m_oGNetBuffer.Buffer(GNETPACKAGE_ADDR)
                        m_oGNetPlusReply.Clear()
                        ' The reply data is the package size minus 5 bytes. It is copied into
                        ' m_oGNetPlusReply so GetReplyValue can read it after further packets
                        ' arrive.
                        iBufferTotalSize = m_tGNetPlus.oPackage.GetSize - GNETPACKAGE_NODATASIZE
                        If (iBufferTotalSize > 0) Then
                            m_oGNetPlusReply.AllocMem(iBufferTotalSize)
                            m_tGNetPlus.oPackage.GNetCopyTo(m_oGNetPlusReply.Buffer, m_oGNetPlusReply.LBound, iBufferTotalSize)
                        End If

                        ' The function byte of the reply decides the result: ACK is success, and
                        ' NAK carries the device's error code in its data.
                        If m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_ACK Then
                            bRet = True
                        ElseIf m_tGNetPlus.oPackage.Buffer(GNETPACKAGE_FUNCTION) = GNet_NAK Then
                            ' The NAK data is read as an Integer. Example: data 04 gives a 6-byte
                            ' package with UBound 5; the partial copy takes 5 - 3 - 1 = 1 byte,
                            ' giving 4, which is IDS_MF_ERR_AUTH.
                            m_tGNetPlus.oPackage.GNetCopyTo(iCRC16)
                            m_iGNetErrorCode = CType(iCRC16, GNetErrorConstants)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                        End If
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                    End If
                Else
                    If m_oSerialPort.IsOpen Then
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                    End If
                End If
                ' Clears only the GNetPlus bit, so a GNet command in progress keeps its mark.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus_Mask
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If

        m_iBusy -= 1

        Return bRet
    End Function


    '*****************************************************
#End Region

#Region "  GNetPlus PropertyGet Function"
    ''' <summary>
    ''' Turns a failed read into IDS_GNET_ERR_LOSTBYTE, but only when no earlier error is recorded
    ''' and the received package's LostByte flag is set. The result is passed through unchanged.
    ''' </summary>
    Private Function CheckLostByte(ByVal bResult As Boolean) As Boolean
        If bResult = False And m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK And m_tGNetPlus.oPackage.LostByte Then
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_LOSTBYTE
        End If
        Return bResult
    End Function

    ''' <summary>
    ''' Reads the data of the last successful Query without consuming it, so it can be read again in
    ''' other forms.
    ''' </summary>
    Public Function GetReplyValue(ByRef Value As Byte) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value, iStart, iLength))
    End Function

    Public Function GetReplyValue(ByRef Value As Short) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As Integer) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    Public Function GetReplyValue(ByRef Value As String) As Boolean
        Return CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
    End Function

    '*****************************************************

    Public Function Polling(ByVal Addr As Byte) As Short
        Polling = -1
        If Me.Query(0, Addr) Then
            Polling = 0
            CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(Polling))
        End If
    End Function

    ''' <summary>
    ''' Function 1. The reply data is decoded as ASCII and one trailing NUL is removed. Returns
    ''' Nothing when the query fails.
    ''' </summary>
    Public Function GetVersion() As String
        Dim szTemp As String
        Dim cTemp As Char

        If Me.Query(1) Then
            m_tGNetPlus.oPackage.GNetCopyTo(szTemp)

            ' add for support NCF
            szTemp = szTemp & ""

            Try
                If szTemp.Length > 0 Then
                    cTemp = CChar(szTemp.Substring(szTemp.Length - 1, 1))
                    If (cTemp = Chr(0)) Then
                        szTemp = szTemp.Remove(szTemp.Length - 1, 1)
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
        Return szTemp
    End Function

    ''' <summary>
    ''' Function 2. Succeeds only when the reply came from the requested address, because Query
    ''' copies the reply's address into m_bCurAddr.
    ''' </summary>
    Public Function SetSlaveAddr(ByVal Addr As Byte) As Boolean
        SetSlaveAddr = False
        If Me.Query(2, Addr) Then
            If m_bCurAddr = Addr Then
                SetSlaveAddr = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Function 8 returns the 7-byte clock record. Each byte's hex digits are read as decimal
    ''' digits and assembled as text, which Convert.ToDateTime parses using the current culture.
    ''' Example: a month byte of &amp;H11 becomes "11".
    ''' </summary>
    Public Function GetDateTime(ByRef dtValue As Date) As Boolean
        Dim bTemp(6) As Byte, szTemp As String

        GetDateTime = False
        If Me.Query(8) Then
            If CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(bTemp)) Then
                szTemp = Hex(&H2000 + bTemp(GNETTIME_YEAR)) & "/" & Hex(bTemp(GNETTIME_MONTH)) & "/" & Hex(bTemp(GNETTIME_DAY)) & " " & Hex(bTemp(GNETTIME_HOUR)) & ":" & Hex(bTemp(GNETTIME_MINUTE)) & ":" & Hex(bTemp(GNETTIME_SECOND))
                dtValue = System.Convert.ToDateTime(szTemp)
                GetDateTime = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Function 7. Only years 2000 to 2099 fit the one-byte year; other years record
    ''' IDS_GNET_ERR_OUTOFSIZE and send nothing. Day of week is counted from Sunday as 1.
    ''' </summary>
    Public Function SetDateTime(ByRef dtValue As Date) As Boolean
        Dim bTemp(6) As Byte, iTemp As Integer

        SetDateTime = False
        iTemp = Year(dtValue)
        If iTemp >= 2000 AndAlso iTemp <= 2099 Then
            ' Each value is written as its decimal digits in hex nibbles: minute 45 becomes
            ' Val("&H45"), which is the byte &H45.
            bTemp(GNETTIME_YEAR) = CByte(Val("&H" & CStr(Year(dtValue) - 2000)))
            bTemp(GNETTIME_MONTH) = CByte(Val("&H" & CStr(Month(dtValue))))
            bTemp(GNETTIME_DAY) = CByte(Val("&H" & CStr(Day(dtValue))))
            bTemp(GNETTIME_DAYOFWEEK) = CByte(Val("&H" & CStr(Weekday(dtValue, FirstDayOfWeek.Sunday))))
            bTemp(GNETTIME_HOUR) = CByte(Val("&H" & CStr(Hour(dtValue))))
            bTemp(GNETTIME_MINUTE) = CByte(Val("&H" & CStr(Minute(dtValue))))
            bTemp(GNETTIME_SECOND) = CByte(Val("&H" & CStr(Second(dtValue))))
            If Me.Query(7, bTemp) Then SetDateTime = True
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
    End Function

    ''' <summary>
    ''' The typed overloads read 1, 2, 4 or 8 register bytes starting at iAddr, then decode them
    ''' from m_oGNetPlusReply in BitConverter order.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Byte) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 1, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Short) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 2, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Integer) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 4, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As Long) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, 8, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    ''' <summary>
    ''' The number of bytes read is the current length of the passed string; an empty or Nothing
    ''' string reads nothing and fails with IDS_GNET_ERR_OUTOFSIZE.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String) As Boolean
        Dim iLen As Integer
        If Value Is Nothing Then
            iLen = 0
        Else
            iLen = Value.Length
        End If
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, iLen, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value As String, ByVal iLength As Integer) As Boolean
        GetRegister = False
        If Me.GetRegister(iAddr, Nothing, iLength, 0) Then
            GetRegister = CheckLostByte(m_oGNetPlusReply.CopyTo(Value))
        End If
    End Function

    ''' <summary>
    ''' Reads iRegLen register bytes in chunks of at most GNetPlusBufferSize, each with function 9.
    ''' Each chunk's data is copied into Temp at its offset; on full success the result goes to
    ''' Value (if given) and to m_oGNetPlusReply. Example: 300 bytes with a chunk size of 128 gives
    ''' requests at iAddr, iAddr+128 and iAddr+256 for 128, 128 and 44 bytes.
    ''' </summary>
    Public Function GetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim Temp As New GNetBuffer
        Dim bAddr(2) As Byte
        Dim iPackageLen As Integer
        Dim iPackageStart As Integer
        Dim iPackageAddr As Integer
        Dim bRet As Boolean = False

        ' When no length is given, the length of the passed array decides how much to read.
        If iRegLen = -1 And Not (Value Is Nothing) Then
            iRegLen = Value.Length
        End If

        If iRegLen > 0 Then
            Temp.AllocMem(iRegLen)
            bRet = True

            For iPackageStart = 0 To iRegLen - 1 Step m_iGNetPlusBufferSize
                iPackageLen = iRegLen - iPackageStart
                If iPackageLen > m_iGNetPlusBufferSize Then
                    iPackageLen = m_iGNetPlusBufferSize
                End If
                iPackageAddr = iAddr + iPackageStart
                ' The three parameter bytes are the address high byte, the address low byte and
                ' the byte count; for example address &H1234 is sent as 12 34. Only the low 16
                ' bits of the address are sent.
                bAddr(0) = CByte(iPackageAddr >> 8 And &HFF)
                bAddr(1) = CByte(iPackageAddr And &HFF)
                bAddr(2) = CByte(iPackageLen And &HFF)

                If Me.Query(9, bAddr) Then
                    ' Any chunk that fails to transfer or arrives short stops the loop and makes
                    ' the whole call fail.
                    If Not (CheckLostByte(m_tGNetPlus.oPackage.GNetCopyTo(Temp.Buffer, iPackageStart, iPackageLen))) Then
                        bRet = False
                        Exit For
                    End If
                Else
                    bRet = False
                    Exit For
                End If
            Next

            If bRet Then
                If Not (Value Is Nothing) Then
                    Temp.CopyTo(Value, iStart, iRegLen)
                End If
                m_oGNetPlusReply.Clear()
                m_oGNetPlusReply.Append(Temp.Buffer, Temp.LBound, Temp.GetSize)
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bRet
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Byte) As Boolean
        Return Me.SetRegister(iAddr, New Byte() {Value}, -1, 0)
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Short) As Boolean
        Return Me.SetRegister(iAddr, BitConverter.GetBytes(Value), -1, 0)
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Integer) As Boolean
        Return Me.SetRegister(iAddr, BitConverter.GetBytes(Value), -1, 0)
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As Long) As Boolean
        Return Me.SetRegister(iAddr, BitConverter.GetBytes(Value), -1, 0)
    End Function

    Public Function SetRegister(ByVal iAddr As Integer, ByVal Value As String) As Boolean
        Return Me.SetRegister(iAddr, Me.m_oEncode.GetBytes(Value), -1, 0)
    End Function

    ''' <summary>
    ''' Writes register bytes in chunks with function 10, each packet being a 2-byte address
    ''' followed by up to GNetPlusBufferSize - 2 data bytes. Packets are sent straight out of Temp:
    ''' the two bytes just before each chunk's data are overwritten with that chunk's address. Any
    ''' failed chunk stops the loop, and the result is that chunk's outcome.
    ''' </summary>
    Public Function SetRegister(ByVal iAddr As Integer, ByRef Value() As Byte, Optional ByVal iRegLen As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        Dim Temp As New GNetBuffer
        Dim bAddr(1) As Byte
        Dim iPackageLen As Integer
        Dim iPackageStart As Integer
        Dim iPackageAddr As Integer
        Dim iBufferPos As Integer
        Dim bRet As Boolean = False

        If iRegLen = -1 And Not (Value Is Nothing) Then
            iRegLen = Value.Length
        End If

        If iRegLen > 0 Then
            ' Two placeholder bytes go in front of the data to hold the first chunk's address.
            Temp.Append(bAddr)
            Temp.Append(Value, iStart, iRegLen)

            ' Example: chunk size 128 gives 126 data bytes per packet, so 300 bytes go out as 126,
            ' 126 and 48 bytes at offsets 0, 126 and 252.
            For iPackageStart = 0 To iRegLen - 1 Step (m_iGNetPlusBufferSize - 2)
                iPackageLen = iRegLen - iPackageStart
                If iPackageLen > m_iGNetPlusBufferSize - 2 Then
                    iPackageLen = m_iGNetPlusBufferSize - 2
                End If
                iPackageAddr = iAddr + iPackageStart

                If (Temp.GetSize = 0) Then
                    bRet = False
                    Exit For
                Else
                    iBufferPos = Temp.LBound
                End If

                ' After DumpBuffer the new LBound points at the last two data bytes of the
                ' previous chunk, which were already sent, so overwriting them with the next
                ' address is harmless. Example: after the first packet LBound is 126, and the next
                ' data byte sits at 128.
                Temp.Buffer(iBufferPos) = CByte(iPackageAddr >> 8 And &HFF)
                Temp.Buffer(iBufferPos + 1) = CByte(iPackageAddr And &HFF)

                bRet = Me.Query(10, Temp.Buffer, iPackageLen + 2, iBufferPos)
                If bRet = False Then
                    Exit For
                Else
                    Temp.DumpBuffer(m_iGNetPlusBufferSize - 2)
                End If
            Next
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' Function 11. The reply data is treated as big-endian and reversed before being read as an
    ''' Integer. Returns -1 if the query fails.
    ''' </summary>
    Public Function GetRecordCount() As Integer
        GetRecordCount = -1
        If Query(11) Then
            CheckLostByte(m_tGNetPlus.oPackage.GNetRevCopyTo(GetRecordCount))
        End If
    End Function

    ''' <summary>
    ''' Record access uses function 12 for the first record and 13 for the next; the record data
    ''' stays readable through GetReplyValue.
    ''' </summary>
    Public Function GetFirstRecord() As Boolean
        Return Me.Query(12)
    End Function

    ''' <summary>
    ''' The result reflects only the query; whether the data could be read into Value is not part of
    ''' it.
    ''' </summary>
    Public Function GetFirstRecord(ByRef Value As String) As Boolean
        GetFirstRecord = Me.Query(12)
        If GetFirstRecord Then
            Me.GetReplyValue(Value)
        End If
    End Function

    Public Function GetFirstRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        GetFirstRecord = Me.Query(12)
        If GetFirstRecord Then
            Me.GetReplyValue(Value, iLength, iStart)
        End If
    End Function

    Public Function GetNextRecord() As Boolean
        Return Me.Query(13)
    End Function

    Public Function GetNextRecord(ByRef Value As String) As Boolean
        GetNextRecord = Me.Query(13)
        If GetNextRecord Then
            Me.GetReplyValue(Value)
        End If
    End Function

    Public Function GetNextRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        GetNextRecord = Me.Query(13)
        If GetNextRecord Then
            Me.GetReplyValue(Value, iLength, iStart)
        End If
    End Function

    ''' <summary>
    ''' Function 14.
    ''' </summary>
    Public Function EraseRecords() As Boolean
        Return Me.Query(14)
    End Function

    ''' <summary>
    ''' Function 16.
    ''' </summary>
    Public Function RecoverRecords() As Boolean
        Return Me.Query(16)
    End Function

    Public Function AddRecord(ByVal Value As String) As Boolean
        Return Me.AddRecord(m_oEncode.GetBytes(Value))
    End Function

    ''' <summary>
    ''' Function 15 with the record bytes as packet data. An empty record fails with
    ''' IDS_GNET_ERR_OUTOFSIZE.
    ''' </summary>
    Public Function AddRecord(ByRef Value() As Byte, Optional ByVal iLength As Integer = -1, Optional ByVal iStart As Integer = 0) As Boolean
        AddRecord = False
        If iLength = -1 And Not (Value Is Nothing) Then
            iLength = Value.Length
        End If

        If iLength > 0 Then
            AddRecord = Me.Query(15, Value, iLength, iStart)
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_OUTOFSIZE
        End If
    End Function

    ''' <summary>
    ''' Function 30.
    ''' </summary>
    Public Function Reset() As Boolean
        Return Me.Query(30)
    End Function

    ''' <summary>
    ''' Function 31.
    ''' </summary>
    Public Function GoToISP() As Boolean
        Return Me.Query(31)
    End Function

#End Region

    ''' <summary>
    ''' Only COM device names are handled: "COM4:" gives port 4. On removal of the port this object
    ''' has open, the port is closed (which also clears parse state) before comEvRemoveClosed is
    ''' raised.
    ''' </summary>
    Private Sub m_oWinMsg_DeviceChange(ByVal szDevice As String, ByVal iAction As GNetPlus.clsWinMsg.DeviceChangeConstants) Handles m_oWinMsg.DeviceChange
        Dim iPortNo As Integer
        Dim szDeviceNo As String

        If Mid(szDevice, 1, 3) = "COM" Then
            szDeviceNo = szDevice.Replace(":", "")
            iPortNo = Convert.ToInt32(szDeviceNo.Substring(3))
            If iAction = GNetPlus.clsWinMsg.DeviceChangeConstants.DBT_DEVICEARRIVAL Then
                RaiseEvent OnPort(CommPortEventConstants.comEvPlugin, CType(iPortNo, Short))
            ElseIf iAction = GNetPlus.clsWinMsg.DeviceChangeConstants.DBT_DEVICEREMOVECOMPLETE Then
                If Me.PortOpen And (Me.CommPort = CType(iPortNo, Short)) Then
                    Me.PortOpen = False
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemoveClosed, CType(iPortNo, Short))
                Else
                    RaiseEvent OnPort(CommPortEventConstants.comEvRemove, CType(iPortNo, Short))
                End If
            End If
        End If
    End Sub

#Region "  GNet Add"
    ' support GNet CMD
    Public Function SendGNetCMD(ByVal szCMD As String, Optional ByVal bRxChkSum As Boolean = False, Optional ByVal bTxChkSum As Boolean = False) As String
        Dim bTemp() As Byte
        Dim bGNetChkSum As Byte
        Dim iRetryCount As Integer
        Dim bRet As Boolean = False
    
        m_iBusy += 1
        m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK
        If m_oSerialPort.IsOpen Then
            m_bGNet_Cancel = False
            ' Only one GNet command may wait at a time; the GNetPlus bit is independent, so the
            ' two protocols can each have a command in progress.
            If ((m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0) Then
                m_iGNetCMDMode = m_iGNetCMDMode Or GNetCMDModeConstants.GNetCMD_GNet
                If bTxChkSum = True Then
                    ' The checksum covers the command text only, not STX. Right(Hex(256 + sum), 2)
                    ' always gives two digits; for example sum 5 gives "105" and then "05", and
                    ' "AB" is sent as STX "AB83" CR.
                    bGNetChkSum = GNetChkSum(m_oEncode.GetBytes(szCMD))
                    szCMD = Chr(GNet_STX) & szCMD & Right(Hex(256 + bGNetChkSum), 2) & vbCr
                Else
                    szCMD = Chr(GNet_STX) & szCMD & vbCr
                End If
                bTemp = m_oEncode.GetBytes(szCMD)

                For iRetryCount = 1 To m_iGNetRetry
                    m_tGNet.bReceived = False
                    ' Set before each attempt because the parser reads it as "check the checksum"
                    ' and overwrites it with the outcome.
                    m_tGNet.bCheckSum = bRxChkSum
                    m_bReSyncGNetPackage = True
                    If m_oSerialPort.IsOpen Then
                        Try
                            ' Unlike Query, a failed write is recorded but does not stop the
                            ' remaining attempts.
                            m_oSerialPort.Output = bTemp
                        Catch ex As Exception
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_UNKNOWN
                            m_oLastError = ex
                        End Try
                    Else
                        m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
                        Exit For
                    End If

                    ' Same sliding deadline and DoEvents wait as in Query, driven by the GNet
                    ' received flag.
                    Dim dblTime As Double = DateAndTime.Timer
                    Dim dblMustEnd As Double = dblTime + GNetTimeout / 1000
                    Dim iCurDataReceivedCount As Integer = m_iDataReceivedCount
                    While Not (DateAndTime.Timer > dblMustEnd Or m_bGNet_Cancel = True)
                        System.Threading.Thread.Sleep(1)
                        System.Windows.Forms.Application.DoEvents()
                        If DateAndTime.Timer < dblTime Then
                            Exit While
                        End If
                        dblTime = DateAndTime.Timer
                        If iCurDataReceivedCount <> m_iDataReceivedCount Then
                            dblMustEnd = dblTime + GNetTimeout / 1000
                            iCurDataReceivedCount = m_iDataReceivedCount
                        End If

                        If m_tGNet.bReceived = True Then Exit For
                    End While
                Next

                If m_bGNet_Cancel = True Then
                    SendGNetCMD = ""
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_USERCANCEL
                ElseIf m_tGNet.bReceived = True Then
                    If bRxChkSum = True Then
                        If (m_tGNet.bCheckSum = True) Then
                            m_tGNet.oPackage.CopyTo(SendGNetCMD)
                        Else
                            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_GNETCHKERR
                        End If
                    Else
                        m_tGNet.oPackage.CopyTo(SendGNetCMD)
                    End If

                    If bRxChkSum = False Or m_tGNet.bCheckSum Then
                        m_tGNet.oPackage.CopyTo(SendGNetCMD)
                    End If
                ElseIf m_iGNetErrorCode = GNetErrorConstants.IDS_MF_ERR_OK Then
                    m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_TIMEOUT
                End If
                ' Clears only the GNet bit so a GNetPlus command in progress keeps its mark.
                m_iGNetCMDMode = m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet_Mask
            Else
                m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_WAITCMDDONE
            End If
        Else
            m_iGNetErrorCode = GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE
        End If

        m_iBusy -= 1
    End Function

    ''' <summary>
    ''' Chooses which frame types the parser extracts while no command of that kind is running;
    ''' GNetEvent_None leaves every byte in the raw buffer.
    ''' </summary>
    Public GNetEvent As GNetEventConstants = GNetPlus.GNetEventConstants.GNetEvent_Both
    Public InputMode As InputModeConstants = InputModeConstants.comInputModeBinary
    ''' <summary>
    ''' Milliseconds to wait for a reply after the last data arrived; it is also the idle gap that
    ''' resets the parser.
    ''' </summary>
    Public GNetTimeout As Integer = 1000
    Public RThreshold As Integer = 0
    Public CommLastError As String = ""

    ''' <summary>
    ''' Runs on the message window's thread for every message. Receive events drive the byte parser;
    ''' any other posted port event is reported through OnComm. Because the command loops call
    ''' DoEvents, this is also where their replies are parsed.
    ''' </summary>
    Private Sub m_oWinMsg_WindowProc(ByRef oMsg As Microsoft.WindowsCE.Forms.Message) Handles m_oWinMsg.WindowProc
        Dim iCommEvent As Integer
        Dim bData() As Byte
        Dim bGNetEnable, bGNetPlusEnable, bSkipRx, bRxOver As Boolean
        Dim i, iMaxRxSize, iSize As Integer
        Dim bCRCOk As Boolean
        Dim iCRC16, iDataLen As Integer
        Dim iEvent As Integer
        Dim bChkSum As Byte
        Dim szChkSum As String
        Dim szEvent As String

        If oMsg.Msg = clsWinMsg.WM_GNET_EVENT Then
            iCommEvent = oMsg.WParam.ToInt32
            Select Case iCommEvent
                Case CommEventConstants.comEvReceive
                    ' Static so that a frame split across several receive messages continues where
                    ' it stopped.
                    Static OnReceived As OnReceivedConstants = OnReceivedConstants.OnReceived_None

                    bRxOver = False
                    ' The raw buffer holds at most the larger of InBufferSize and 4096 bytes.
                    ' Later bytes are dropped for that buffer and comEventRxOver is reported once
                    ' after the loop.
                    If m_iInBufferSize < 4096 Then
                        iMaxRxSize = 4096
                    Else
                        iMaxRxSize = m_iInBufferSize
                    End If
                    m_iDataReceivedCount = (m_iDataReceivedCount + 1) And &HFFFF
                    With m_oSerialPort
                        ' The nesting guard means a nested entry does nothing and leaves the bytes
                        ' in the port.
                        If .InBufferCount > 0 And m_iEnterDataReceived = 0 Then
                            m_iEnterDataReceived += 1
                            ' A pending resync request or an idle gap of at least GNetTimeout
                            ' drops any partial frame before new bytes are parsed.
                            If m_bReSyncGNetPackage OrElse Math.Abs(m_dblLastReceivedTime - DateAndTime.Timer) * 1000 >= GNetTimeout Then
                                m_bReSyncGNetPackage = False
                                OnReceived = OnReceivedConstants.OnReceived_None
                            End If
                            bData = .Input

                            bGNetPlusEnable = False
                            ' Frame parsing is on for a protocol when GNetEvent asks for it or
                            ' when a command of that protocol is waiting.
                            If (GNetEvent And GNetEventConstants.GNetEvent_GNetPlus) <> 0 Then
                                bGNetPlusEnable = True
                            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNetPlus) <> 0 Then
                                bGNetPlusEnable = True
                            End If
                            bGNetEnable = False
                            If (GNetEvent And GNetEventConstants.GNetEvent_GNet) <> 0 Then
                                bGNetEnable = True
                            ElseIf (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) <> 0 Then
                                bGNetEnable = True
                            End If

                            For i = 0 To bData.Length - 1
                                If m_oRxBuffer.GetSize < iMaxRxSize Then
                                    bSkipRx = False
                                Else
                                    bRxOver = True
                                    bSkipRx = True
                                End If
                                ' With GNetEvent_None every byte goes to the raw buffer first. It
                                ' still passes through the parser, and bSkipRx stops a second
                                ' append.
                                If GNetEvent = GNetEventConstants.GNetEvent_None AndAlso Not bSkipRx Then
                                    m_oRxBuffer.Append(bData(i))
                                    bSkipRx = True
                                End If

                                Select Case OnReceived
                                    Case OnReceivedConstants.OnReceived_None
                                        Select Case bData(i)
                                            ' SOH opens a binary frame only when GNetPlus parsing
                                            ' is on; otherwise it is ordinary raw data.
                                            Case GNet_SOH
                                                If bGNetPlusEnable Then
                                                    OnReceived = OnReceivedConstants.OnReceived_SOH
                                                    m_oGNetBuffer.Clear()
                                                ElseIf Not bSkipRx Then
                                                    m_oRxBuffer.Append(bData(i))
                                                End If
                                            Case GNet_STX
                                                If bGNetEnable Then
                                                    OnReceived = OnReceivedConstants.OnReceived_STX
                                                    m_oGNetBuffer.Clear()
                                                ElseIf Not bSkipRx Then
                                                    m_oRxBuffer.Append(bData(i))
                                                End If
                                            Case Else
                                                If Not bSkipRx Then
                                                    m_oRxBuffer.Append(bData(i))
                                                End If
                                        End Select

                                    ' Bytes are collected until the length byte is known. The
                                    ' frame is complete at data length + 5 bytes; for example a
                                    ' length byte of 2 means address, function, length, 2 data
                                    ' bytes and 2 CRC bytes.
                                    Case OnReceivedConstants.OnReceived_SOH
                                        m_oGNetBuffer.Append(bData(i))
                                        iSize = m_oGNetBuffer.GetSize
                                        If iSize > 2 Then
                                            iDataLen = m_oGNetBuffer.Buffer(GNETPACKAGE_LENGTH)
                                            If iSize >= iDataLen + GNETPACKAGE_NODATASIZE Then
                                                ' The stored CRC is big-endian and is compared with
                                                ' the CRC over everything before it (iSize - 2
                                                ' bytes).
                                                iCRC16 = (CInt(m_oGNetBuffer.Buffer(GNETPACKAGE_DATA + iDataLen)) << 8) + m_oGNetBuffer.Buffer(iDataLen + GNETPACKAGE_DATA + 1)
                                                bCRCOk = False
                                                If GNetCRC16(m_oGNetBuffer.Buffer, iSize - 2, 0) = iCRC16 Then
                                                    bCRCOk = True
                                                End If
                                                ' EVN frames become OnGNetPlus events and are not
                                                ' handed to a waiting Query; EVN frames that fail
                                                ' the CRC check are dropped without notice. Any
                                                ' other frame is handed over even if the CRC failed,
                                                ' with bCheckSum False so Query reports
                                                ' IDS_GNET_ERR_GNETCHKERR.
                                                If m_oGNetBuffer.Buffer(GNETPACKAGE_FUNCTION) = GNet_EVN Then
                                                    If bCRCOk Then
                                                        ' Read as 4 bytes; a shorter event payload fills
                                                        ' only the low bytes.
                                                        m_oGNetBuffer.GNetCopyTo(iEvent)
                                                        m_oGNetBuffer.Clear()
                                                        RaiseEvent OnGNetPlus(iEvent)
                                                    End If
                                                Else
                                                    m_tGNetPlus.oPackage.Clear()
                                                    m_tGNetPlus.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize)
                                                    m_tGNetPlus.bCheckSum = bCRCOk
                                                    m_tGNetPlus.bReceived = True
                                                    m_oGNetBuffer.Clear()
                                                End If
                                                OnReceived = OnReceivedConstants.OnReceived_None
                                            End If
                                        End If

                                    Case OnReceivedConstants.OnReceived_STX
                                        iSize = m_oGNetBuffer.GetSize
                                        Select Case bData(i)
                                            ' A SOH inside a text frame abandons the text and
                                            ' starts a binary frame.
                                            Case GNet_SOH
                                                OnReceived = OnReceivedConstants.OnReceived_SOH
                                                m_oGNetBuffer.Clear()
                                            ' CR completes the text frame. When a checksum is
                                            ' expected, the last two characters are read as hex
                                            ' and compared with the sum of the bytes before them;
                                            ' for example "AB83" matches because "AB" sums to
                                            ' &H83. The package then keeps only the text before
                                            ' the digits.
                                            Case GNet_CR
                                                m_tGNet.oPackage.Clear()
                                                If m_tGNet.bCheckSum Then
                                                    m_tGNet.bCheckSum = False
                                                    ' With 2 characters or fewer there is no room for
                                                    ' text plus checksum, so the package stays empty and
                                                    ' the check stays failed.
                                                    If iSize > 2 Then
                                                        szChkSum = "&H" & Chr(m_oGNetBuffer.Buffer(iSize - 2)) & Chr(m_oGNetBuffer.Buffer(iSize - 1))
                                                        If IsNumeric(szChkSum) Then
                                                            bChkSum = CByte(szChkSum)
                                                            If bChkSum = GNetChkSum(m_oGNetBuffer.Buffer, iSize - 2, 0) Then
                                                                m_tGNet.bCheckSum = True
                                                            End If
                                                        End If
                                                        m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize - 2)
                                                    End If
                                                Else
                                                    m_tGNet.oPackage.Append(m_oGNetBuffer.Buffer, 0, iSize)
                                                End If
                                                ' Unsolicited text frames are reported only when no
                                                ' GNet command is waiting. The event text is taken
                                                ' from the collected frame, so it still includes any
                                                ' checksum digits.
                                                If (m_iGNetCMDMode And GNetCMDModeConstants.GNetCMD_GNet) = 0 AndAlso m_oGNetBuffer.CopyTo(szEvent) Then
                                                    RaiseEvent OnGNetEvent(szEvent)
                                                End If
                                                m_oGNetBuffer.Clear()
                                                ' Set for every completed text frame, so a waiting
                                                ' SendGNetCMD takes the next frame that ends in CR.
                                                m_tGNet.bReceived = True
                                                OnReceived = OnReceivedConstants.OnReceived_None
                                            Case Else
                                                m_oGNetBuffer.Append(bData(i))
                                        End Select
                                End Select
                            Next

                            ' Overflow is reported before the receive event, and comEvReceive is
                            ' raised only if raw bytes are waiting to be read with Input.
                            If bRxOver Then
                                m_iCommEvent = CommEventConstants.comEventRxOver
                                RaiseEvent OnComm()
                            End If
                            If m_oRxBuffer.GetSize > 0 Then
                                m_iCommEvent = CommEventConstants.comEvReceive
                                RaiseEvent OnComm()
                            End If
                            ' The timestamp and the guard release happen only after a pass that
                            ' actually read bytes.
                            m_dblLastReceivedTime = DateAndTime.Timer
                            m_iEnterDataReceived -= 1
                        End If
                    End With
                ' Events posted by the port handlers reach the application here, on the window's
                ' thread.
                Case Else
                    m_iCommEvent = CType(iCommEvent, CommEventConstants)
                    RaiseEvent OnComm()
            End Select
        End If
    End Sub

#End Region

End Class
