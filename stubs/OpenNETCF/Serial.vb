' Stand-in for the OpenNETCF serial port of Windows CE, written for this project from its callers
' (GNetPlus.vb). Port "COMn:" is the file "COMn" in the port folder named by the environment
' variable NCF_PORT_DIR (default: the temp folder's "ncf-ports"), usually a pseudo-terminal made by
' socat. A pseudo-terminal has no line signals, so DTR, RTS and Break are only kept as values.
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace OpenNETCF.IO.Serial

    ''' <summary>
    ''' Opens the port file as two streams, one to read and one to write, and starts a background
    ''' thread that polls the read handle every 50 ms, queues the bytes that arrive and raises
    ''' DataReceived once RThreshold or more are waiting. Input drains that queue, and Output writes
    ''' straight through. Open has to come before Input, Output and Close.
    ''' </summary>
    Public Enum BaudRates
        CBR_110 = 110
        CBR_300 = 300
        CBR_600 = 600
        CBR_1200 = 1200
        CBR_2400 = 2400
        CBR_4800 = 4800
        CBR_9600 = 9600
        CBR_14400 = 14400
        CBR_19200 = 19200
        CBR_38400 = 38400
        CBR_56000 = 56000
        CBR_57600 = 57600
        CBR_115200 = 115200
        CBR_128000 = 128000
        CBR_256000 = 256000
    End Enum

    Public Enum Parity
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    Public Enum StopBits
        One = 0
        OnePointFive = 1
        Two = 2
    End Enum

    Public Enum DTRControlFlows
        disable = 0
        enable = 1
        handshake = 2
    End Enum

    Public Enum RTSControlFlows
        disable = 0
        enable = 1
        handshake = 2
        toggle = 3
    End Enum

    Public Class BasicPortSettings
        Public BaudRate As BaudRates = BaudRates.CBR_19200
        Public ByteSize As Byte = 8
        Public Parity As Parity = Parity.None
        Public StopBits As StopBits = StopBits.One
    End Class

    Public Class DetailedPortSettings
        Public OutCTS As Boolean = False
        Public OutDSR As Boolean = False
        Public DTRControl As DTRControlFlows = DTRControlFlows.enable
        Public DSRSensitive As Boolean = False
        Public RTSControl As RTSControlFlows = RTSControlFlows.enable
        Public DiscardNulls As Boolean = False
        Public ReplaceErrorChar As Boolean = False
        Public ErrorChar As Char = Chr(0)
    End Class

    Public Class HandshakeNone
        Inherits DetailedPortSettings
    End Class

    Public Class HandshakeXonXoff
        Inherits DetailedPortSettings
    End Class

    Public Class HandshakeCtsRts
        Inherits DetailedPortSettings
        Public Sub New()
            OutCTS = True
            RTSControl = RTSControlFlows.handshake
        End Sub
    End Class

    Public Class HandshakeDsrDtr
        Inherits DetailedPortSettings
        Public Sub New()
            OutDSR = True
            DSRSensitive = True
            DTRControl = DTRControlFlows.handshake
        End Sub
    End Class

    Public Class Port
        Public Event DataReceived()
        Public Event TxDone()
        Public Event CTSChange(ByVal NewState As Boolean)
        Public Event DSRChange(ByVal NewState As Boolean)
        Public Event RingChange(ByVal NewState As Boolean)
        Public Event RLSDChange(ByVal NewState As Boolean)
        Public Event FlagCharReceived()
        Public Event HighWater()
        Public Event OnError(ByVal Description As String)
        Public Event PowerEvent()

        Public PortName As String
        Public Settings As New BasicPortSettings
        Public DetailedSettings As DetailedPortSettings = New HandshakeNone
        Public RThreshold As Integer = 0
        Public SThreshold As Integer = 0
        Public InputLen As Integer = 0
        Public DTREnable As Boolean = False
        Public RTSEnable As Boolean = False
        Public Break As Boolean = False

        Private m_oStream As FileStream
        ' Writes go through a stream of their own: one Mono FileStream used from two threads
        ' can send a write twice, read it back or hang.
        Private m_oWriter As FileStream
        Private m_oReader As Thread
        Private m_bClosing As Boolean
        Private ReadOnly m_oInput As New Queue(Of Byte)

        <StructLayout(LayoutKind.Sequential)> _
        Private Structure PollFd
            Public fd As Integer
            Public events As Short
            Public revents As Short
        End Structure
        Private Declare Function poll Lib "libc" (ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer

        ''' <summary>
        ''' InputBufferSize and OutputBufferSize are ignored here. The input queue grows without
        ''' bound, unlike OpenNETCF, which sizes the driver buffers from them.
        ''' </summary>
        Public Sub New(ByVal PortName As String, ByVal InputBufferSize As Integer, ByVal OutputBufferSize As Integer)
            Me.PortName = PortName
        End Sub

        Public Shared ReadOnly Property PortFolder() As String
            Get
                Dim szDir As String = Environment.GetEnvironmentVariable("NCF_PORT_DIR")
                If String.IsNullOrEmpty(szDir) Then szDir = Path.Combine(Path.GetTempPath(), "ncf-ports")
                Return szDir
            End Get
        End Property

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return m_oStream IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Settings and DetailedSettings are never applied to the file, unlike OpenNETCF, which
        ''' sets the baud rate, framing and handshake from them when it opens.
        ''' </summary>
        Public Function Open() As Boolean
            If IsOpen Then Return True
            Dim szPath As String = Path.Combine(PortFolder, PortName.TrimEnd(":"c))
            m_oStream = New FileStream(szPath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            m_oWriter = New FileStream(szPath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            SyncLock m_oInput
                m_oInput.Clear()
            End SyncLock
            m_bClosing = False
            m_oReader = New Thread(AddressOf ReadLoop)
            m_oReader.IsBackground = True
            m_oReader.Start()
            Return True
        End Function

        Public Function Close() As Boolean
            If Not IsOpen Then Return False
            m_bClosing = True
            If Thread.CurrentThread IsNot m_oReader Then m_oReader.Join()
            m_oWriter.Close()
            m_oStream.Close()
            m_oStream = Nothing
            Return True
        End Function

        ''' <summary>
        ''' Waits for bytes with poll so that Close can end the thread; a read error or end of
        ''' file (the other side went away) ends it too.
        ''' </summary>
        Private Sub ReadLoop()
            Dim oFd As PollFd
            Dim bData(1023) As Byte
            Dim iRead As Integer
            Dim bRaise As Boolean
            oFd.fd = m_oStream.SafeFileHandle.DangerousGetHandle().ToInt32()
            oFd.events = 1 ' POLLIN
            Do Until m_bClosing
                oFd.revents = 0
                If poll(oFd, 1, 50) > 0 Then
                    Try
                        iRead = m_oStream.Read(bData, 0, bData.Length)
                    Catch ex As IOException
                        iRead = 0
                    End Try
                    If iRead <= 0 Then
                        If Not m_bClosing Then RaiseEvent OnError("Port " & PortName & " read ended")
                        Exit Do
                    End If
                    SyncLock m_oInput
                        For i As Integer = 0 To iRead - 1
                            m_oInput.Enqueue(bData(i))
                        Next
                        bRaise = RThreshold > 0 AndAlso m_oInput.Count >= RThreshold
                    End SyncLock
                    If bRaise Then RaiseEvent DataReceived()
                End If
            Loop
        End Sub

        Public ReadOnly Property InBufferCount() As Integer
            Get
                SyncLock m_oInput
                    Return m_oInput.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property OutBufferCount() As Integer
            Get
                ' Always 0 here, unlike OpenNETCF, which reports the bytes still queued for
                ' sending.
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Takes the waiting bytes, at most InputLen of them when InputLen is not 0.
        ''' </summary>
        Public ReadOnly Property Input() As Byte()
            Get
                SyncLock m_oInput
                    Dim iCount As Integer = m_oInput.Count
                    If InputLen > 0 AndAlso InputLen < iCount Then iCount = InputLen
                    Dim bData(iCount - 1) As Byte
                    For i As Integer = 0 To iCount - 1
                        bData(i) = m_oInput.Dequeue()
                    Next
                    Return bData
                End SyncLock
            End Get
        End Property

        Public WriteOnly Property Output() As Byte()
            Set(ByVal Value As Byte())
                m_oWriter.Write(Value, 0, Value.Length)
                m_oWriter.Flush()
                RaiseEvent TxDone()
            End Set
        End Property
    End Class

End Namespace
