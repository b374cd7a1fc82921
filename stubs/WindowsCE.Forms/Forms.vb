' Stand-in for the Microsoft.WindowsCE.Forms library of Windows CE, written for this project from its
' callers (clsWinMsg.vb, GNetPlus.vb, frmMain.vb). A MessageWindow is a hidden window made on the
' thread that creates it; PostMessage delivers on that thread, in order, at its next message pump.
' It also does the system's part for WM_DEVICECHANGE: it watches the serial port stand-in's port folder and posts to each window the arrival and removal of each COMn port file since that window was made.
' InputPanel is the handheld's on-screen keyboard, a device part: a plain stand-in that keeps the flag.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public HWnd As IntPtr
        Public Msg As Integer
        Public WParam As IntPtr
        Public LParam As IntPtr
    End Structure

    Public Class MessageWindow
        Private Const WM_DEVICECHANGE As Integer = &H219
        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        Private Const DBT_DEVTYP_PORT As Integer = 3

        Private Shared ReadOnly s_oWindows As New Dictionary(Of IntPtr, MessageWindow)
        Private Shared s_oPortWatch As System.Threading.Timer

        Private ReadOnly m_oWindow As New Control
        Private m_oPorts As HashSet(Of String) = ListPorts()

        Public Sub New()
            SyncLock s_oWindows
                s_oWindows(Hwnd) = Me
                If s_oPortWatch Is Nothing Then
                    s_oPortWatch = New System.Threading.Timer(AddressOf WatchPorts, Nothing, 250, 250)
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property Hwnd() As IntPtr
            Get
                Return m_oWindow.Handle
            End Get
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Shared Sub PostMessage(ByRef m As Message)
            Post(m, IntPtr.Zero)
        End Sub

        ''' <summary>
        ''' pFree, when set, is released once the window has handled the message.
        ''' </summary>
        Private Shared Sub Post(ByVal m As Message, ByVal pFree As IntPtr)
            Dim oWindow As MessageWindow = Nothing
            SyncLock s_oWindows
                s_oWindows.TryGetValue(m.HWnd, oWindow)
            End SyncLock
            If oWindow Is Nothing Then Return
            oWindow.m_oWindow.BeginInvoke(New MethodInvoker(Sub()
                                                                oWindow.WndProc(m)
                                                                If pFree <> IntPtr.Zero Then Marshal.FreeHGlobal(pFree)
                                                            End Sub))
        End Sub

        Private Shared Function ListPorts() As HashSet(Of String)
            Dim oPorts As New HashSet(Of String)
            Dim szDir As String = OpenNETCF.IO.Serial.Port.PortFolder
            If Directory.Exists(szDir) Then
                For Each szPath As String In Directory.GetFileSystemEntries(szDir, "COM*")
                    oPorts.Add(Path.GetFileName(szPath))
                Next
            End If
            Return oPorts
        End Function

        Private Shared Sub WatchPorts(ByVal state As Object)
            Dim oNow As HashSet(Of String) = ListPorts()
            SyncLock s_oWindows
                For Each oEntry As KeyValuePair(Of IntPtr, MessageWindow) In s_oWindows
                    For Each szPort As String In oNow
                        If Not oEntry.Value.m_oPorts.Contains(szPort) Then PostDeviceChange(oEntry.Key, szPort, DBT_DEVICEARRIVAL)
                    Next
                    For Each szPort As String In oEntry.Value.m_oPorts
                        If Not oNow.Contains(szPort) Then PostDeviceChange(oEntry.Key, szPort, DBT_DEVICEREMOVECOMPLETE)
                    Next
                    oEntry.Value.m_oPorts = oNow
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' DEV_BROADCAST_PORT: size, device type and a reserved Integer, then the name ("COM5:") one
        ''' byte a character and NUL-ended; the size counts them all.
        ''' </summary>
        Private Shared Sub PostDeviceChange(ByVal hWnd As IntPtr, ByVal szPort As String, ByVal iEvent As Integer)
            Dim bName() As Byte = System.Text.Encoding.ASCII.GetBytes(szPort & ":" & Chr(0))
            Dim m As Message
            m.Msg = WM_DEVICECHANGE
            m.WParam = New IntPtr(iEvent)
            Dim pBroadcast As IntPtr = Marshal.AllocHGlobal(32)
            Marshal.Copy(New Byte(31) {}, 0, pBroadcast, 32)
            Marshal.WriteInt32(pBroadcast, 0, 12 + bName.Length)
            Marshal.WriteInt32(pBroadcast, 4, DBT_DEVTYP_PORT)
            Marshal.Copy(bName, 0, pBroadcast + 12, Math.Min(bName.Length, 20))
            m.HWnd = hWnd
            m.LParam = pBroadcast
            Post(m, pBroadcast)
        End Sub
    End Class

    Public Class InputPanel
        Public Enabled As Boolean = False
    End Class

End Namespace
