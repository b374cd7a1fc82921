' Stand-in for the card reader device, written for this project from the library's callers
' (GNetPlus.vb, MifareReader.vb, frmMain.vb); not a rebuilt device.
'   mono ReaderStandIn.exe COM5 [--class PCMCIA] [--card 1k|4k|ultralight|none] [--address 1]
' It lists COM5: in the registry (Drivers\Active\<n>), has socat make the port file COM5 in the port
' folder (NCF_PORT_DIR) and answers on the other end (Device.vb). A line of standard input sends
' what the device sends by itself: one character an event frame ("I" also puts the card in the
' field, "R" takes it away), "T <text>" a text frame. End of input, SIGTERM or SIGINT remove the
' port file and the registry entry and end it.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Mono.Unix
Imports Mono.Unix.Native

Module Program
    Private Const ACTIVE_KEY As String = "Drivers\Active"
    Private ReadOnly m_oLock As New Object
    Private m_bCleaned As Boolean
    Private m_szRegName, m_szLink, m_szPrivate As String
    Private m_oSocat As Process

    Function Main(ByVal args As String()) As Integer
        Dim szClass As String = "PCMCIA", szCard As String = "1k"
        Dim bAddr As Byte = 1
        Dim i As Integer
        Dim bOk As Boolean = args.Length Mod 2 = 1 AndAlso args(0).StartsWith("COM")
        For i = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--class" : szClass = args(i + 1)
                Case "--card" : szCard = args(i + 1).ToLowerInvariant()
                Case "--address" : bOk = bOk AndAlso Byte.TryParse(args(i + 1), bAddr) AndAlso bAddr > 0
                Case Else : bOk = False
            End Select
        Next
        If Not bOk OrElse Array.IndexOf(New String() {"1k", "4k", "ultralight", "none"}, szCard) < 0 Then
            Console.Error.WriteLine("usage: mono ReaderStandIn.exe COM5 [--class NAME] [--card 1k|4k|ultralight|none] [--address 1-255]")
            Return 2
        End If
        Dim szPort As String = args(0).TrimEnd(":"c)

        ' The registry entry comes first, so a program that sees the port file finds it listed.
        ' Entries of stand-ins killed outright (their StandIn process gone) are removed first.
        Using oActive As RegistryKey = Registry.LocalMachine.CreateSubKey(ACTIVE_KEY)
            For Each szName As String In oActive.GetSubKeyNames()
                Dim szPid As String = CStr(oActive.OpenSubKey(szName).GetValue("StandIn", ""))
                If szPid <> "" AndAlso Not Directory.Exists("/proc/" & szPid) Then oActive.DeleteSubKeyTree(szName, False)
            Next
            i = 0
            Do While Array.IndexOf(oActive.GetSubKeyNames(), CStr(i)) >= 0
                i += 1
            Loop
            m_szRegName = CStr(i)
            Using oKey As RegistryKey = oActive.CreateSubKey(m_szRegName)
                oKey.SetValue("Name", szPort & ":")
                oKey.SetValue("Key", "Drivers\" & szClass & "\Serial")
                oKey.SetValue("StandIn", Syscall.getpid())
            End Using
        End Using

        Dim szPortDir As String = OpenNETCF.IO.Serial.Port.PortFolder
        Directory.CreateDirectory(szPortDir)
        m_szLink = Path.Combine(szPortDir, szPort)
        m_szPrivate = Path.Combine(Path.GetTempPath(), "ncf-standin-" & Syscall.getpid() & "-" & szPort)

        Dim oSignals() As UnixSignal = {New UnixSignal(Signum.SIGTERM), New UnixSignal(Signum.SIGINT)}
        Dim oSignalThread As New Thread(Sub()
                                            UnixSignal.WaitAny(oSignals, -1)
                                            Cleanup()
                                            Environment.Exit(0)
                                        End Sub)
        oSignalThread.IsBackground = True
        oSignalThread.Start()

        ' setpriv has socat end (removing its links) should this program be killed outright.
        Dim oInfo As New ProcessStartInfo("setpriv", "--pdeathsig TERM socat pty,link=" & m_szLink & ",raw,echo=0 pty,link=" & m_szPrivate & ",raw,echo=0")
        oInfo.UseShellExecute = False
        SyncLock m_oLock
            If Not m_bCleaned Then m_oSocat = Process.Start(oInfo)
        End SyncLock
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do Until File.Exists(m_szPrivate) AndAlso File.Exists(m_szLink)
            If oWatch.ElapsedMilliseconds > 10000 OrElse m_oSocat Is Nothing OrElse m_oSocat.HasExited Then
                Console.Error.WriteLine("ReaderStandIn: socat made no " & m_szLink)
                Cleanup()
                Return 1
            End If
            Thread.Sleep(10)
        Loop

        Dim oDevice As New Device(New FileStream(m_szPrivate, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1),
                                  New FileStream(m_szPrivate, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1), szCard, bAddr)
        Dim oReader As New Thread(AddressOf oDevice.Run)
        oReader.IsBackground = True
        oReader.Start()
        Dim szLine As String = Console.In.ReadLine()
        Do Until szLine Is Nothing
            szLine = szLine.TrimEnd(ControlChars.Cr)
            If szLine.Length = 1 Then
                oDevice.SendEvent(szLine(0))
            ElseIf szLine.StartsWith("T ") Then
                oDevice.SendText(szLine.Substring(2))
            End If
            szLine = Console.In.ReadLine()
        Loop
        Cleanup()
        Return 0
    End Function

    ''' <summary>
    ''' Ends socat (which removes both links), deletes what is left of them and the registry entry.
    ''' Runs once, from whichever end comes first.
    ''' </summary>
    Private Sub Cleanup()
        SyncLock m_oLock
            If m_bCleaned Then Return
            m_bCleaned = True
        End SyncLock
        Try
            If m_oSocat IsNot Nothing AndAlso Not m_oSocat.HasExited Then
                Syscall.kill(m_oSocat.Id, Signum.SIGTERM)
                If Not m_oSocat.WaitForExit(2000) Then m_oSocat.Kill()
            End If
            ' File.Delete also removes a link whose pseudo-terminal is gone.
            If m_szLink IsNot Nothing Then File.Delete(m_szLink)
            If m_szPrivate IsNot Nothing Then File.Delete(m_szPrivate)
        Catch ex As Exception
        End Try
        Try
            Using oActive As RegistryKey = Registry.LocalMachine.OpenSubKey(ACTIVE_KEY, True)
                oActive.DeleteSubKeyTree(m_szRegName, False)
            End Using
        Catch ex As Exception
        End Try
    End Sub
End Module
