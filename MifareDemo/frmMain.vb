' Drives a contactless card reader from one form. It finds the reader by probing serial ports,
' then leads the user through the card steps in order: request, anticollision, select and
' authenticate, before block reads, writes and value operations. Buttons and tab pages open one
' step at a time, and ReaderOPError sends the user back to the request step after a failed card
' call. Block data sits in the shared buffer m_bBlock, with its length in m_iBlockCount:
' txtHex_TextChanged fills it from typed text and ShowBlock renders it back, with m_bUpdateBlock
' stopping rendering from being re-parsed. Port scans run from Button1 or, after a plug-in event,
' from TimerPlugin, and m_iScaning stops the form from closing while a scan is running.
Imports CYTEREN.NCF
Imports CYTEREN.NCF.Network
Imports System.Text
Imports Microsoft.WindowsCE.Forms
Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so the OnComm, OnPort, OnGNetEvent and OnGNetPlus handlers below bind to
    ''' it; it is created in frmMain_Load, so nothing may use it before the form loads.
    ''' </summary>
    Dim WithEvents m_oReader As CYTEREN.NCF.MifareReader

    ''' <summary>
    ''' Shared ASCII codec used both to show block bytes as text and to turn typed text into bytes;
    ''' characters outside ASCII are encoded as '?' bytes.
    ''' </summary>
    Friend Shared m_oEncode As New ASCIIEncoding

#Region "Private Properites"


    ''' <summary>
    ''' Version text plus port of the reader that CheckMAC accepted, e.g. "&lt;version&gt; on COM5";
    ''' cleared at the start of every check and when a port is removed.
    ''' </summary>
    Private m_szFoundMAC As String
    ''' <summary>
    ''' First space-delimited word of the reader's version reply, compared in CheckMAC against the
    ''' one accepted model string.
    ''' </summary>
    Private m_szModel As String

    ''' <summary>
    ''' Set by m_oReader_OnGNetEvent and reset before each baud-rate try in CheckMAC.
    ''' </summary>
    Private m_bOnGNetEvent As Boolean
    Private m_szGNetEvent As String
    ''' <summary>
    ''' True once the requested card reports the UltraLight class; it switches the block size from
    ''' 16 bytes to 4 and makes the value operations fail at once.
    ''' </summary>
    Private m_bUltraLight As Boolean
    ''' <summary>
    ''' Serial returned by anticollision in Button11_Click; Button12_Click selects the card with it.
    ''' </summary>
    Private m_iCardSN As Int32
    ''' <summary>
    ''' Second serial part, read only for UltraLight cards and shown ahead of the first part in
    ''' Label2.
    ''' </summary>
    Private m_iCardSNEx As Int32
    '
    Private m_bBlockLower As Boolean
    ''' <summary>
    ''' Count of valid bytes in m_bBlock: 0 means nothing to show, 16 a full classic block, 4 a full
    ''' UltraLight page.
    ''' </summary>
    Private m_iBlockCount As Int32 = 0
    ''' <summary>
    ''' Upper bound 16 gives 17 bytes; reads and writes pass a count of 16 or 4, so only the leading
    ''' bytes go to or come from the card.
    ''' </summary>
    Private m_bBlock(16) As Byte
    ''' <summary>
    ''' Held True while ShowBlock writes txtHex, so txtHex_TextChanged skips re-parsing the text it
    ''' just produced.
    ''' </summary>
    Private m_bUpdateBlock As Boolean = False

    ''' <summary>
    ''' False when the card class is not one of the three handled in Button10_Click; Button12_Click
    ''' uses it to decide whether the block tab opens for cards without sectors.
    ''' </summary>
    Private m_bBlocksEnable As Boolean = False

    ''' <summary>
    ''' Port number from the latest plug-in event, handed on to TimerPlugin_Tick for checking.
    ''' </summary>
    Private m_iPlugin_Port As Int32
    ''' <summary>
    ''' Port where a reader was last found; ReListPorts and AutoScan prefer it, and 0 means none
    ''' yet.
    ''' </summary>
    Private m_iLastPort As Int32 = 0

    ''' <summary>
    ''' A counter rather than a flag, because AutoScan and each CheckMAC call it makes add one;
    ''' frmMain_Closing refuses to close while it is nonzero.
    ''' </summary>
    Private m_iScaning As Int32 = 0

    ''' <summary>
    ''' The user's chkSendKey choice, parked while sectors above 15 force the box on and restored
    ''' when a lower sector is picked.
    ''' </summary>
    Private m_bSendKey As Boolean = False
    ''' <summary>
    ''' Kept by the Activated and Deactivate handlers; TimerPlugin_Tick probes a newly plugged port
    ''' only while the form is in front.
    ''' </summary>
    Private m_bMeIsActive As Boolean = False

#End Region

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Entry point; runs the message loop until the form closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(New frmMain)
    End Sub


    ' Convert Bytes to Hex String
    'Parameter: Byte Array and Length of String
    Private Function BytesToHex(ByRef bBuffer() As Byte, Optional ByVal iLength As Int32 = -1) As String
        ' Builds two uppercase hex digits per byte; a negative iLength means the whole array, and
        ' a Nothing buffer yields an empty string.
        Dim oSB As New System.Text.StringBuilder
        Dim iIndex As Int32

        If Not bBuffer Is Nothing Then
            If iLength < 0 Then iLength = bBuffer.Length
            For iIndex = 0 To iLength - 1
                ' Adding 256 forces a three-digit hex value so Right keeps a leading zero: byte 10
                ' gives 266, "10A", then "0A"; byte 255 gives 511, "1FF", then "FF".
                oSB.Append(Microsoft.VisualBasic.Right(Hex(256 + bBuffer(iIndex)), 2))
            Next
        End If
        BytesToHex = oSB.ToString
    End Function

    ''' <summary>
    ''' Opens the given port and asks for the reader at 19200 and then at 9600 baud, accepting it
    ''' only when the version reply names the one supported model. On success the port stays open
    ''' for the card calls, m_szFoundMAC and m_iLastPort are updated and True is returned; otherwise
    ''' the port is closed.
    ''' </summary>
    Private Function CheckMAC(ByVal iPort As Integer) As Boolean
        Dim bFound As Boolean = False
        Dim iBaudRate As Int32
        Dim szFind As String
        ' Counted so frmMain_Closing refuses to close while ShowMsg and the reader calls here are
        ' still running.
        m_iScaning += 1 ' Begin Scan
        ShowMsg("Begin Check COM" & iPort & "...")
        m_szFoundMAC = ""

        With m_oReader
            ' Any port opened earlier is closed first, because CommPort is changed next.
            If .PortOpen Then .PortOpen = False
            .CommPort = iPort
            .PortOpen = True
            ' Begin to do scanning
            iBaudRate = 19200
            ' The loop subtracts 9600 after each failed try, so it runs at 19200, then at 9600,
            ' and stops when the rate falls to 0.
            Do
                .Settings = iBaudRate.ToString
                m_bOnGNetEvent = False
                If .PortOpen Then  'Check Port, surely it's open
                    ShowMsg("   Check in " & .Settings)
                    ' Lookfor device and create Virtual MAC device
                    'is reader present
                    If .Polling(0) <> -1 Then
                        szFind = .GetVersion()
                        If szFind.Length > 0 Then
                            ' The model is the text before the first space; appending a space lets
                            ' InStr find one even when the reply has none, so "X1 V2" gives "X1"
                            ' and "X1" also gives "X1".
                            m_szModel = Microsoft.VisualBasic.Left(szFind, InStr(szFind & " ", " ") - 1)
                        Else
                            m_szModel = ""
                        End If
                    End If
                    ' Turns szFind into an empty string when Polling failed on the first try and
                    ' szFind was never assigned, so the Length test below never runs on Nothing.
                    szFind = szFind & ""
                    If szFind.Length > 0 Then
                        ' Any other model clears both values, so the loop moves on to the next
                        ' rate.
                        Select Case m_szModel
                            Case "PGM-T0605"
                                m_szFoundMAC = szFind & " on COM" & iPort
                                bFound = True
                            Case Else
                                m_szModel = ""
                                szFind = ""
                        End Select
                    End If
                Else
                    ShowMsg("   Can't open COM" & iPort)
                End If
                ' Both branches leave the loop, and the found port is recorded in m_iLastPort so
                ' the next port list and scan prefer it.
                If bFound = True Then
                    If m_iLastPort = iPort Then
                        Exit Do
                    Else
                        m_iLastPort = iPort
                        Exit Do
                    End If
                End If
                iBaudRate -= 9600
            Loop While iBaudRate >= 9600
            ' The port stays open only after a match, which the card buttons rely on.
            If bFound = False Then .PortOpen = False
        End With
        m_iScaning -= 1 ' End Scan
        CheckMAC = bFound
    End Function


    ''' <summary>
    ''' Refills cboPorts from the reader's port enumeration and picks a default entry; returns True
    ''' when at least one port was listed.
    ''' </summary>
    Private Function ReListPorts(Optional ByVal iDefaultPort As Integer = -1) As Boolean
        Dim iPort As Integer
        Dim iDefaultPos As Integer

        Dim szClass As String
        Dim szFormat As String
        Dim iPortNo As Integer
        Dim bFound As Boolean = False
        With cboPorts.Items
            .Clear()
            iDefaultPos = -1
            ' Asks for up to 256 enumeration slots and stops at the first one that returns 0 or
            ' less.
            For iPort = 0 To 255
                iPortNo = m_oReader.EnumCommPortNum(iPort)
                If iPortNo <= 0 Then Exit For
                szClass = m_oReader.CommPortClass(iPortNo)
                ' Display the status of array.
                Select Case iPortNo
                    Case 0 To 9
                        szFormat = "COM0  "
                    Case 10 To 99
                        szFormat = "COM00 "
                    Case Else
                        szFormat = "COM000"
                End Select
                ' Default choice is the requested port, else a PCMCIA port, else the first port
                ' that is not BuiltIn. A PCMCIA entry listed later replaces any earlier choice,
                ' including the requested port; Items.Add returns the new index.
                If (iPortNo = iDefaultPort And iDefaultPort <> -1) Then
                    iDefaultPos = .Add(Format(iPortNo, szFormat) & " - " & szClass)
                Else
                    If szClass = "PCMCIA" Then
                        iDefaultPos = .Add(Format(iPortNo, szFormat) & " - " & szClass)
                    ElseIf szClass <> "BuiltIn" And iDefaultPos = -1 Then
                        iDefaultPos = .Add(Format(iPortNo, szFormat) & " - " & szClass)
                    Else
                        .Add(Format(iPortNo, szFormat) & " - " & szClass)
                    End If
                End If
            Next
            ' With nothing found the combo box stays empty and False is returned, so AutoScan
            ' skips the whole scan.
            If .Count > 0 Then
                If iDefaultPos = -1 Then
                    cboPorts.SelectedIndex = 0
                Else
                    cboPorts.SelectedIndex = iDefaultPos
                End If
                bFound = True
            End If
        End With
        ReListPorts = bFound
    End Function

    'Messages display
    Private Sub ShowMsg(ByVal szMsg As String)
        ' Appends at the end of the log by moving the selection there and replacing the empty
        ' selection, then scrolls so the newest line stays visible.
        With txtView
            .SelectionStart = Len(.Text)
            .SelectedText = szMsg & vbCrLf
            .ScrollToCaret()
        End With
    End Sub

    Private Function QueryTurnOffHPWiFi() As Boolean
        ' Returns True only on OK; the short sleep and DoEvents let pending window messages run
        ' after the dialog, before the port work that follows.
        Dim bRet As Boolean = False
        If MsgBox("Detect HP WiFi adapter is power on, you need to turn off it for compatibitity, do you want to turn off WiFi?", MsgBoxStyle.OKCancel) = MsgBoxResult.Ok Then bRet = True
        System.Threading.Thread.Sleep(5) 'sleep for HID
        'Application doEvents, prepare for next process
        System.Windows.Forms.Application.DoEvents()
        QueryTurnOffHPWiFi = bRet
    End Function


    ''' <summary>
    ''' Lists the ports and splits them into built-in and other groups, and on one device type may
    ''' switch off the wireless adapter. It then calls CheckMAC on each external port until one
    ''' holds the reader, also trying built-in ports only when bExtOnly is False, and returns True
    ''' when a reader was found.
    ''' </summary>
    Private Function AutoScan(Optional ByVal bExtOnly As Boolean = True) As Boolean
        Dim iIndex As Int32
        Dim iPort As Int32
        Dim bCheckMAC As Boolean
        Dim bCommEnable As Boolean
        Dim vBuiltInSocket As Collection
        Dim vPCMCIASocket As Collection
        Dim iPCMCIACount As Int32
        Dim iPort1 As Int32
        Dim bNoOpenPort As Boolean
        ' Adapter states saved before wireless is switched off; they are restored at the end only
        ' if the switch-off worked.
        Dim vAdaptersState() As clsNetworkAdapters.clsAdapterState = Nothing

        Dim bWiFiEnabled As Boolean = False
        bCommEnable = True
        vBuiltInSocket = New Collection
        vPCMCIASocket = New Collection
        iPCMCIACount = 0
        bCheckMAC = False
        bNoOpenPort = False
        ' Counted for the whole scan, so frmMain_Closing also waits across the dialog and DoEvents
        ' call below.
        m_iScaning += 1 ' Begin Scan
        labCaption.Text = ""

        ' Do Scan Ports
        ' Check to see if any communications ports are available.
        If (ReListPorts(m_iLastPort)) Then
            With m_oReader
                .GNetEvent = CYTEREN.NCF.GNetPlus.GNetEventConstants.GNetEvent_GNetPlus Or CYTEREN.NCF.GNetPlus.GNetEventConstants.GNetEvent_GNet
                ' Short timeout while probing; it is raised to 2000 once a reader answers.
                .GNetTimeout = 1000
                For iIndex = 0 To cboPorts.Items.Count - 1
                    Dim szChoice As String
                    szChoice = cboPorts.Items.Item(iIndex)
                    ' Characters 4 to 6 of the six-character prefix built by ReListPorts, e.g.
                    ' "COM12  - PCMCIA" gives "12 " and so 12; the conversion accepts the trailing
                    ' spaces.
                    iPort1 = Convert.ToInt16(szChoice.Substring(3, 3))
                    If iPort1 <> 0 Then
                        If InStr(szChoice, "BuiltIn") > 0 Then
                            vBuiltInSocket.Add(iPort1)
                        ElseIf InStr(szChoice, "PCMCIA") > 0 Then
                            iPCMCIACount += 1
                            If iPort1 = m_iLastPort Then
                                ' Try First
                                vPCMCIASocket.Add(iPort1, , 1)
                            Else
                                vPCMCIASocket.Add(iPort1, , iPCMCIACount)
                            End If
                        Else
                            vPCMCIASocket.Add(iPort1)
                        End If
                    End If
                Next

                ' It just for HP iPAQ
                If modHPiPAQ.IsHPiPAQ() Then
                    bWiFiEnabled = clsNetworkAdapters.IsWiFiAdapterPowerOn()
                    If bWiFiEnabled Then
                        ShowMsg("   Detect HP WiFi adapter is power on")
                        If QueryTurnOffHPWiFi() Then
                            vAdaptersState = clsNetworkAdapters.GetAdaptersState()
                            ShowMsg("   Turn off HP WiFi adapter")
                            clsNetworkAdapters.TrunOffWiFiAdapters()
                            ' If the adapter is still on after switching off, the scan is
                            ' cancelled and bWiFiEnabled is cleared, since there is nothing to
                            ' restore.
                            If clsNetworkAdapters.IsWiFiAdapterPowerOn() Then
                                bWiFiEnabled = False
                                bCommEnable = False
                            End If
                        Else
                            bWiFiEnabled = False
                            bCommEnable = False
                        End If
                    End If
                End If

                ' External ports are tried in collection order, and the first reader found ends
                ' the search with its port left open.
                If bCommEnable Then
                    For iIndex = 1 To vPCMCIASocket.Count
                        iPort = vPCMCIASocket.Item(iIndex)
                        bCheckMAC = CheckMAC(iPort)
                        If bCheckMAC Then
                            .GNetTimeout = 2000
                            Exit For
                        End If
                    Next
                    If bCheckMAC = False Then
                        ' With bExtOnly set, which Button1 passes from the hidden and checked
                        ' chkExtOnly, built-in ports are not probed.
                        If bExtOnly Then
                            If bNoOpenPort = False Then ShowMsg("   No External COM Port!!")
                        Else
                            For iIndex = 1 To vBuiltInSocket.Count
                                iPort = vBuiltInSocket.Item(iIndex)
                                bCheckMAC = CheckMAC(iPort)
                                If bCheckMAC = True Then
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Else
                    ShowMsg("   Please turn off HP WiFi adapter")
                End If
                ' Restores the states saved above only after a successful switch-off, whether or
                ' not a reader was found.
                If bWiFiEnabled Then
                    clsNetworkAdapters.SetAdaptersState(vAdaptersState)
                    ShowMsg("   Turn on HP WiFi adapter")
                End If
            End With
        End If
        vBuiltInSocket = Nothing
        vPCMCIASocket = Nothing
        m_iScaning -= 1 ' End Scan
        AutoScan = bCheckMAC
    End Function


    ''' <summary>
    ''' Creates the reader, fills the port and key-slot lists, and disables every tab after the
    ''' first until a reader is found.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cboPorts.Visible = False
        m_oReader = New CYTEREN.NCF.MifareReader
        txtHex.Text = ""
        LabelsClear()

        ReListPorts()
        '
        Dim iIndex As Int32
        With cboSaveSector
            .Items.Clear()
            ' Sixteen entries for the saved-key slots written by Button13 and Button14.
            For iIndex = 0 To 15
                .Items.Add("Sector " & iIndex)
            Next
            .SelectedIndex = 0
        End With
        '
        TabPage2.Enabled = False
        TabPage3.Enabled = False
        TabPage4.Enabled = False
        '
        optASCII.Checked = True

        cboPorts.Visible = True
        ' Hidden and checked, so Button1 scans only ports that are not BuiltIn.
        With chkExtOnly
            .Visible = False
            .Checked = True
        End With

        With TabControl1
            ' Places the caption label directly below the tab control.
            labCaption.Top = .Top + .Height
        End With

    End Sub

    ''' <summary>
    ''' Disconnects: closes the port and returns the form to its pre-scan state; frmMain_Closed also
    ''' calls it.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        labCaption.Text = ""
        m_oReader.PortOpen = False
        TabPage2.Enabled = False
        TabPage3.Enabled = False
        TabPage4.Enabled = False
        ReaderButtonsEnabled(False)
        LabelsClear()
    End Sub

    ''' <summary>
    ''' Runs a full scan with both connect buttons disabled, so neither a second scan nor a
    ''' disconnect can start during it. On success the request button and tabs 2 and 4 open, while
    ''' tab 3 waits for Button12 or Button15.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Button1.Enabled = False
        Button2.Enabled = False

        TabPage2.Enabled = False
        TabPage3.Enabled = False
        TabPage4.Enabled = False
        ReaderButtonsEnabled(False)
        labCaption.Text = ""

        If AutoScan(chkExtOnly.CheckState = CheckState.Checked) Then
            labCaption.Text = m_szFoundMAC
            ShowMsg("   Found " & m_szFoundMAC)
            ShowMsg("")
            Button10.Enabled = True
            TabPage2.Enabled = True
            TabPage4.Enabled = True
        End If

        Button2.Enabled = True
        Button1.Enabled = True

    End Sub

    Private Sub m_oReader_OnComm() Handles m_oReader.OnComm
        If m_oReader.CommEvent = CYTEREN.NCF.GNetPlus.CommEventConstants.comEvReceive Then
            m_oReader.InBufferCount = 0
        End If
    End Sub

    Private Sub m_oReader_OnGNetPlus(ByVal iEvent As Integer) Handles m_oReader.OnGNetPlus
        ShowMsg("OnGNetPlus - " & Hex(iEvent))
    End Sub


    ''' <summary>
    ''' Logs the event text and stores it with a flag; CheckMAC clears the flag before each
    ''' baud-rate try.
    ''' </summary>
    Private Sub m_oReader_OnGNetEvent(ByVal szEvent As String) Handles m_oReader.OnGNetEvent
        ShowMsg("OnEvent - " & szEvent)
        m_szGNetEvent = szEvent
        m_bOnGNetEvent = True
    End Sub

    ''' <summary>
    ''' A plug-in while no port is open starts TimerPlugin, so the check runs outside this event. A
    ''' removal resets the caption and port list, and a removal of the open port also locks every
    ''' card operation.
    ''' </summary>
    Private Sub m_oReader_OnPort(ByVal iAction As CYTEREN.NCF.GNetPlus.CommPortEventConstants, ByVal CommPort As Short) Handles m_oReader.OnPort

        Select Case iAction
            Case CYTEREN.NCF.GNetPlus.CommPortEventConstants.comEvPlugin
                ShowMsg("COM" & CommPort & " is Plugin")
                m_iPlugin_Port = CommPort
                If m_oReader.PortOpen = False Then
                    TimerPlugin.Enabled = True
                End If
            ' A plain removal resets the caption and list but leaves the tabs and buttons as they
            ' are.
            Case CYTEREN.NCF.GNetPlus.CommPortEventConstants.comEvRemove
                TabControl1.SelectedIndex = 0
                m_szFoundMAC = ""
                labCaption.Text = ""
                ReListPorts()
                ShowMsg("COM" & CommPort & " is Remove")
            ' The open port is gone, so all card tabs and buttons are locked as after a
            ' disconnect.
            Case CYTEREN.NCF.GNetPlus.CommPortEventConstants.comEvRemoveClosed
                TabControl1.SelectedIndex = 0
                m_szFoundMAC = ""
                labCaption.Text = ""
                TabPage2.Enabled = False
                TabPage3.Enabled = False
                TabPage4.Enabled = False
                ReaderButtonsEnabled(False)
                labCaption.Text = ""
                ReListPorts()
                ShowMsg("COM" & CommPort & " is Remove and Closed")
        End Select
    End Sub


    ''' <summary>
    ''' One-shot handler: it disables itself, relists ports with the plugged port as default, and
    ''' probes that single port only when no port is open and the form is active, handling the
    ''' wireless adapter the same way AutoScan does.
    ''' </summary>
    Private Sub TimerPlugin_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerPlugin.Tick
        Dim bWiFiEnabled As Boolean = False
        Dim bCommEnable As Boolean
        Dim vAdaptersState() As clsNetworkAdapters.clsAdapterState = Nothing
        bCommEnable = True

        ' Disabled before any other work, so ticks during the dialog or a slow check cannot start
        ' a second probe.
        TimerPlugin.Enabled = False
        ReListPorts(m_iPlugin_Port)
        ' An open port means a reader is already connected; a background form leaves the new port
        ' unchecked.
        If m_oReader.PortOpen = False And m_bMeIsActive Then
            TabControl1.SelectedIndex = 0
            Button1.Enabled = False
            Button2.Enabled = False

            TabPage2.Enabled = False
            TabPage3.Enabled = False
            TabPage4.Enabled = False
            ReaderButtonsEnabled(False)
            labCaption.Text = ""
            'Add HP codes to the end before open port. for HP iPAQ
            If modHPiPAQ.IsHPiPAQ() Then
                bWiFiEnabled = clsNetworkAdapters.IsWiFiAdapterPowerOn()
                If bWiFiEnabled Then
                    ShowMsg("   Detect HP WiFi adapter is power on")
                    If QueryTurnOffHPWiFi() Then
                        vAdaptersState = clsNetworkAdapters.GetAdaptersState()
                        ShowMsg("   Turn off HP WiFi adapter")
                        clsNetworkAdapters.TrunOffWiFiAdapters()
                        If clsNetworkAdapters.IsWiFiAdapterPowerOn() Then
                            bWiFiEnabled = False
                            bCommEnable = False
                        End If
                    Else
                        bWiFiEnabled = False
                        bCommEnable = False
                    End If
                End If
            End If

            If bCommEnable Then
                If CheckMAC(m_iPlugin_Port) Then
                    labCaption.Text = m_szFoundMAC
                    ShowMsg("   Found " & m_szFoundMAC)
                    ShowMsg("")
                    Button10.Enabled = True
                    TabPage2.Enabled = True
                    TabPage4.Enabled = True
                Else
                    labCaption.Text = "No Found Reader!!"
                    ShowMsg("   No Found Reader!!")
                End If
            Else
                ShowMsg("   Please turn off HP WiFi adapter")
            End If
            If bWiFiEnabled Then
                clsNetworkAdapters.SetAdaptersState(vAdaptersState)
                ShowMsg("   Turn on HP WiFi adapter")
            End If
            Button2.Enabled = True
            Button1.Enabled = True

        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Me.Close()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        txtView.Text = ""
    End Sub

    ''' <summary>
    ''' Rebuilds the block list for the chosen sector, keeping the block position when it still
    ''' exists, and forces key sending for sectors that have no saved-key slot. The block tab closes
    ''' because a new sector needs a new authentication.
    ''' </summary>
    Private Sub cboSector_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSector.SelectedIndexChanged
        Dim iIndex As Int32
        Dim iBlockIndex As Int32
        Label4.Text = ""
        '
        'Setup blocks items
        iBlockIndex = cboBlock.SelectedIndex
        If iBlockIndex = -1 Then iBlockIndex = 0
        cboBlock.Items.Clear()
        With cboSector
            ' Sectors below 32 get 4 blocks and higher ones 16, matching the 40-sector 4K list
            ' built in Button10_Click.
            If .SelectedIndex < 32 Then
                For iIndex = 0 To 3
                    cboBlock.Items.Add("Block " & iIndex)
                Next
            Else
                For iIndex = 0 To 15
                    cboBlock.Items.Add("Block " & iIndex)
                Next
            End If
        End With
        '
        If cboSector.SelectedIndex > 15 Then
            With chkSendKey
                If .Enabled Then
                    m_bSendKey = chkSendKey.Checked
                    .Checked = True
                    .Enabled = False
                End If
            End With

        Else
            ' Going back to a low sector restores the parked choice once, while the box is still
            ' locked.
            With chkSendKey
                If .Enabled = False Then
                    .Checked = m_bSendKey
                    .Enabled = True
                End If
            End With
        End If
        '
        'Select block index
        If iBlockIndex < cboBlock.Items.Count Then
            cboBlock.SelectedIndex = iBlockIndex
        Else
            If cboBlock.Items.Count > 0 Then cboBlock.SelectedIndex = 0
        End If
        '
        With cboSector
            If .Items.Count > 0 And .SelectedIndex <> -1 Then
                labCaption2.Text = .Items.Item(.SelectedIndex)
            End If
        End With

        TabPage3.Enabled = False
    End Sub

    'Check hex charts
    Private Sub txtHex_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtHex.KeyPress
        ' Control characters and hex digits always pass, and lowercase letters set m_bBlockLower
        ' for uppercasing later. Any other key is rejected only in hex mode, so ASCII mode accepts
        ' free text.
        Select Case Asc(e.KeyChar)
            Case 0 To 31
            Case Asc("0") To Asc("9")
            Case Asc("A") To Asc("F")
            Case Asc("a") To Asc("f")
                m_bBlockLower = True
            Case Else
                If optHex.Checked Then e.Handled = True
        End Select
    End Sub

    Private Sub cboBlock_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboBlock.SelectedIndexChanged
        ' The last block of a sector and block 0 of sector 0, which on classic cards hold the
        ' sector keys and the manufacturer data, lock Write and the three value buttons; every
        ' other block unlocks them.
        If cboBlock.SelectedIndex = cboBlock.Items.Count - 1 Then
            Button8.Enabled = False
        Else
            If cboBlock.SelectedIndex = 0 And cboSector.SelectedIndex = 0 Then
                Button8.Enabled = False
            Else
                Button8.Enabled = True
            End If
        End If
        Button6.Enabled = Button8.Enabled
        Button16.Enabled = Button8.Enabled
        Button17.Enabled = Button8.Enabled
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' Reads the selected block into m_bBlock, asking for 4 bytes on UltraLight and 16
        ' otherwise; the index passed is the list position.
        Dim bBlockIndex As Byte
        Dim bResult As Boolean = False
        ' When the box held text, clearing it also runs txtHex_TextChanged, which empties m_bBlock
        ' before the read fills it.
        txtHex.Text = ""
        Label6.Text = ""
        m_iBlockCount = 0
        If cboBlock.SelectedIndex <> -1 Then
            bBlockIndex = cboBlock.SelectedIndex
            '
            If m_bUltraLight Then
                m_iBlockCount = 4
            Else
                m_iBlockCount = 16
            End If
            Button7.Enabled = False
            bResult = m_oReader.mfRead(bBlockIndex, m_bBlock, m_iBlockCount, 0)
            Button7.Enabled = True

            ' A failed read leaves no valid bytes to show or write.
            If bResult = False Then m_iBlockCount = 0
        End If
        With Label6
            If bResult Then
                ShowBlock()
                .Text = "Read OK"
                .ForeColor = Color.Blue
            Else
                ' ReaderOPError sends the user back to the request step after a failed card call.
                ReaderOPError()
                .Text = "Read NG(" & m_oReader.GNetErrorCodeStr & ")"
                .ForeColor = Color.Red
                ShowMsg(.Text)
            End If
        End With


    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ' Writes the full block size from m_bBlock, not just what was typed; txtHex_TextChanged
        ' zeroes the buffer before parsing, so an entry of "AB" writes &HAB followed by 15 zero
        ' bytes.
        Dim bBlockIndex As Byte
        Dim bResult As Boolean = False
        Dim iBlockCount As Int32
        If m_bUltraLight Then
            iBlockCount = 4
        Else
            iBlockCount = 16
        End If
        If cboBlock.SelectedIndex <> -1 Then
            bBlockIndex = cboBlock.SelectedIndex
            ' display
            bResult = m_oReader.mfWrite(bBlockIndex, m_bBlock, iBlockCount, 0)
            With Label6
                If bResult Then
                    ShowBlock()
                    .Text = "Write OK"
                    .ForeColor = Color.Blue
                Else
                    ReaderOPError()
                    .Text = "Write NG(" & m_oReader.GNetErrorCodeStr & ")"
                    .ForeColor = Color.Red

                    ShowMsg(.Text)
                End If
            End With
        End If
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click

        ' ReaderOPError runs after the halt whatever its result, so even a successful halt needs a
        ' new request before more card work.
        With Label5
            If m_oReader.mfHalt Then
                .Text = "Halt OK"
                .ForeColor = Color.Blue
                ShowMsg("Helt OK")
            Else
                .Text = "Helt NG(" & m_oReader.GNetErrorCodeStr & ")"
                .ForeColor = Color.Red
                ShowMsg(.Text)
            End If
        End With
        ReaderOPError()
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Cancels closing while any scan is running; m_iScaning converts to Boolean, so any
        ' nonzero count counts as busy.
        If m_iScaning Then
            e.Cancel = True
        End If
    End Sub

    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        ' Closes the open port through the disconnect handler before the form is disposed.
        If m_oReader.PortOpen Then Button2_Click(Me, Nothing)
        Me.Dispose()
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        m_bMeIsActive = True
    End Sub

    Private Sub frmMain_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        m_bMeIsActive = False
    End Sub

    Private Sub txtHex_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtHex.GotFocus
        ' InputPanel1 is the on-screen keyboard, shown only while the entry box has focus.
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtHex_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles txtHex.LostFocus
        InputPanel1.Enabled = False
    End Sub


#Region "Request"
    'Clear all labels
    Private Sub LabelsClear()
        Label1.Text = ""
        Label2.Text = ""
        Label3.Text = ""
        Label4.Text = ""
        Label5.Text = ""
        Label6.Text = ""
        Label7.Text = ""
        Label8.Text = ""
    End Sub

    'If an error is occurrence
    Private Sub ReaderOPError()
        ' Locks the block tab and all card buttons, then re-enables only the request button, so
        ' any failure restarts the card steps.
        TabPage3.Enabled = False
        ReaderButtonsEnabled(False)
        Button10.Enabled = True
    End Sub


    ' Card request including authentication
    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        ' Requests a card, where a class of 0 means failure. Otherwise the sector list and text
        ' limits follow the card class: 1K cards get 16 sectors, 4K cards 40, UltraLight 16 pages
        ' and no sectors, and unknown classes get no block access.
        Dim wCardClass As Int16
        LabelsClear()
        TabPage3.Enabled = False
        ReaderButtonsEnabled(False)
        wCardClass = m_oReader.mfRequest()
        Button10.Enabled = True
        Button9.Enabled = True
        m_bUltraLight = False

        With Label1
            If wCardClass = 0 Then
                .Text = m_oReader.GNetErrorCodeStr
                .ForeColor = Color.Red
            Else
                Dim iIndex As Int32
                Dim iSectorIndex As Int32
                'with label1.text = Display what kind of PICC
                Button11.Enabled = True
                .Text = m_oReader.mfCurrentClassStr
                .ForeColor = Color.Blue

                ' ReaderButtonsEnabled(True) also re-runs both selection handlers, here still
                ' against the old sector list, before that list is rebuilt below.
                ReaderButtonsEnabled(True)
                txtValue.Enabled = True
                cboSector.Enabled = True
                m_bBlocksEnable = True
                '
                'Setup blocks items
                iSectorIndex = cboSector.SelectedIndex
                ' The previous sector is kept across requests, clamped to the last sector when the
                ' new card has fewer.
                If iSectorIndex = -1 Then iSectorIndex = 0
                cboSector.Items.Clear()
                Select Case m_oReader.mfCurrentClass
                    Case MifareReader.nCardTypeConstants.MIFARE_1K ' Std. 1K
                        For iIndex = 0 To 15
                            cboSector.Items.Add("Sector " & iIndex)
                        Next
                        txtHex.MaxLength = 32
                    Case MifareReader.nCardTypeConstants.MIFARE_4K ' Std. 4k
                        For iIndex = 0 To 39
                            cboSector.Items.Add("Sector " & iIndex)
                        Next
                        txtHex.MaxLength = 32
                    Case MifareReader.nCardTypeConstants.MIFARE_UltraLight ' Ultra Light
                        'setup label3 with
                        'mifare ultra light
                        cboSector.Enabled = False
                        cboBlock.Items.Clear()
                        For iIndex = 0 To 15
                            cboBlock.Items.Add("Page " & iIndex)
                        Next
                        cboBlock.SelectedIndex = 0
                        ' Eight hex digits for a four-byte page.
                        txtHex.MaxLength = 8            ' Ultra Light
                        m_bUltraLight = True
                    Case Else
                        m_bBlocksEnable = False
                        cboSector.Enabled = False
                End Select
                '
                If cboSector.Items.Count > 0 Then
                    If iSectorIndex < cboSector.Items.Count Then
                        cboSector.SelectedIndex = iSectorIndex
                    Else
                        cboSector.SelectedIndex = cboSector.Items.Count - 1
                    End If
                End If
                ' With no valid bytes, ShowBlock empties the text and value boxes.
                m_iBlockCount = 0
                ShowBlock()

            End If
        End With
    End Sub

    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        ' Runs anticollision for the card serial; any nonzero error code fails the step.
        m_iCardSN = m_oReader.mfAnticollision
        With Label2
            If m_oReader.GNetErrorCode Then
                .Text = m_oReader.GNetErrorCodeStr
                .ForeColor = Color.Red
                ReaderOPError()
            Else
                Button12.Enabled = True
                ' Shown as eight hex digits with leading zeros, e.g. a serial of &H1A2B shows as
                ' "00001A2B".
                .Text = Microsoft.VisualBasic.Right("00000000" & Hex(m_iCardSN), 8)
                .ForeColor = Color.Blue
            End If
        End With
        labCardSN.Text = "Card S/N: " & Label2.Text
    End Sub


    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        ' Selects the card by the stored serial. UltraLight cards read a second serial part and
        ' open the block tab without authentication, with the write and value buttons off; other
        ' cards move on to Button15.
        Dim iPICC As Integer
        iPICC = m_oReader.mfSelectCard(m_iCardSN)
        If m_oReader.GNetErrorCode = GNetPlus.GNetErrorConstants.IDS_MF_ERR_OK Then


            If m_oReader.mfCurrentClass = MifareReader.nCardTypeConstants.MIFARE_UltraLight Then
                ' For ultra light page address
                m_iCardSNEx = m_oReader.mfAnticollision2
                ' Label2 then holds 16 hex digits: the second part first, then the 8 digits from
                ' Button11.
                Label2.Text = Microsoft.VisualBasic.Right("00000000" & Hex(m_iCardSNEx), 8) & Microsoft.VisualBasic.Right(Label2.Text, 8)
                labCardSN.Text = "Card S/N: " & Label2.Text
                ' The write and value buttons stay off until cboBlock_SelectedIndexChanged runs
                ' again.
                MifareOperation(False)
                TabControl1.SelectedIndex = 2
            End If
        End If

        With Label3
            If m_oReader.GNetErrorCode Then
                .Text = m_oReader.GNetErrorCodeStr
                .ForeColor = Color.Red
                ReaderOPError()
            Else
                ' An enabled cboSector means a sector-based card that still needs a key; a
                ' disabled one means UltraLight or an unknown class, and m_bBlocksEnable keeps the
                ' block tab closed for the latter.
                If cboSector.Enabled Then
                    ' Std. or Pro.
                    Button15.Enabled = True
                    optKeyTypeA.Enabled = True
                    optKeyTypeB.Enabled = True
                Else
                    ' Ultra Light
                    TabPage3.Enabled = m_bBlocksEnable
                End If
                .Text = "PICC: " & iPICC
                .ForeColor = Color.Blue
            End If
        End With
    End Sub


    Private Sub Button15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button15.Click
        ' Authenticates the selected sector with key A or B, using the sector index as the key
        ' slot number. A typed key is sent only when chkSendKey is checked or locked; otherwise an
        ' empty key string is passed.
        Dim bKeyType As MifareReader.bKeyTypeConstants
        Dim szKey As String
        Dim bKeyIndex As Byte

        szKey = ""
        bKeyIndex = 0

        If chkSendKey.Checked Or chkSendKey.Enabled = False Then
            szKey = txtSendKey.Text
            ' The key is padded with zeros and cut to 12 hex digits, e.g. "FFFF" becomes
            ' "FFFF00000000".
            If szKey.Length < 12 Then
                szKey = szKey & "000000000000"
            End If
            szKey = szKey.Substring(0, 12)
        End If

        If optKeyTypeA.Checked Then
            bKeyType = MifareReader.bKeyTypeConstants.KEY_A
        Else
            bKeyType = MifareReader.bKeyTypeConstants.KEY_B
        End If
        With cboSector
            bKeyIndex = CType(.SelectedIndex, Byte)
        End With
        With Label4
            If Not m_oReader.mfAuthenticate(bKeyIndex, bKeyType, szKey) Then
                .ForeColor = Color.Red ' Red = 255
                .Text = m_oReader.GNetErrorCodeStr
                ReaderOPError()
            Else
                .ForeColor = Color.Blue ' Blue = 255 * 256 * 256
                .Text = "Pass"
                TabPage3.Enabled = True
                Threading.Thread.Sleep(150) ' Keep cursor change, phrase
                TabControl1.SelectedIndex = 2
                ' Re-applies the block rules, so Write and the value buttons match the current
                ' block on the newly opened tab.
                cboBlock_SelectedIndexChanged(cboBlock, Nothing)
            End If
        End With

    End Sub

    Private Sub ShowBlock()
        ' Renders the first m_iBlockCount bytes of m_bBlock as hex or ASCII and sets the text
        ' limit to match: two hex digits per byte gives 32 or 8 characters, and one character per
        ' byte gives 16 or 4.
        Dim szBlock As String = ""

        If optHex.Checked Then
            If m_iBlockCount > 0 Then szBlock = BytesToHex(m_bBlock, m_iBlockCount)
            If m_bUltraLight Then
                txtHex.MaxLength = 8            ' Ultra Light
            Else
                txtHex.MaxLength = 32           ' BinHex
            End If
        Else
            If m_iBlockCount > 0 Then szBlock = m_oEncode.GetString(m_bBlock, 0, m_iBlockCount)
            If m_bUltraLight Then
                txtHex.MaxLength = 4            ' Ultra Light
            Else
                txtHex.MaxLength = 16           ' ASCII
            End If
        End If
        m_bUpdateBlock = True
        txtHex.Text = szBlock
        If m_bUltraLight Then
            txtValue.Text = ""
        Else
            Dim iValue As Int32
            ' A value is looked for only in a full 16-byte classic block; partial or UltraLight
            ' data shows no value.
            If m_iBlockCount = 16 Then
                iValue = 0
                If m_oReader.IsValueBlock(m_bBlock, iValue, 0) Then
                    txtValue.Text = iValue
                Else
                    txtValue.Text = ""
                End If
            Else
                txtValue.Text = ""
            End If
        End If
        m_bUpdateBlock = False
    End Sub


    Private Sub optTextMode_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optHex.CheckedChanged, optASCII.CheckedChanged
        ' Runs for both buttons of the pair, so a mode switch renders twice, showing the same
        ' bytes in the new form.
        ShowBlock()
    End Sub

    Private Sub txtHex_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtHex.TextChanged
        ' Parses the text into m_bBlock, the buffer Button8 writes; text written by ShowBlock is
        ' skipped through m_bUpdateBlock.
        If m_bUpdateBlock = True Then Exit Sub
        Dim iIndex As Int32
        Dim iByteIndex As Int32
        Dim szBlock As String = txtHex.Text
        Dim iPos As Int32
        Dim iMaxLen As Int32
        If m_bUltraLight Then
            iMaxLen = 4
        Else
            iMaxLen = 16
        End If
        If optHex.Checked Then
            '
            'Force ABCDEF to be uppercase
            If m_bBlockLower Then
                With txtHex
                    szBlock = szBlock.ToUpper()
                    ' The caret position is saved and restored, because replacing Text would
                    ' otherwise move the caret.
                    iPos = .SelectionStart
                    .Text = szBlock
                    .SelectionStart = iPos
                End With
                m_bBlockLower = False
            End If
            '
            ' Setup Block Buffer for Binary Numbers
            iByteIndex = 0
            Array.Clear(m_bBlock, 0, m_bBlock.Length)   'Clear data
            ' Each pair of characters makes one byte, and an odd trailing digit becomes a byte of
            ' its own: "ABC" gives &HAB then &H0C. A pair that is not valid hex becomes 0.
            For iIndex = 1 To szBlock.Length Step 2
                Try
                    m_bBlock(iByteIndex) = CByte("&H" & Mid(szBlock, iIndex, 2))
                Catch ex As Exception
                    m_bBlock(iByteIndex) = 0
                End Try
                iByteIndex += 1

            Next
            m_iBlockCount = iByteIndex
        Else
            ' Clears only the first 16 bytes, the most that ASCII mode copies.
            Array.Clear(m_bBlock, 0, 16)
            If szBlock.Length > 0 Then
                'Setup Block Buffer for Text
                Dim bData() As Byte
                bData = m_oEncode.GetBytes(szBlock)
                '
                If iMaxLen > bData.Length Then iMaxLen = bData.Length
                Array.Copy(bData, 0, m_bBlock, 0, iMaxLen)
                m_iBlockCount = iMaxLen
            Else
                m_iBlockCount = 0
            End If
        End If
    End Sub


    ' Enable or disable buttons given value's condition
    ' bEnbled value so and NOT bEnabled value.
    Private Sub MifareOperation(ByVal bEnabled As Boolean)
        ' Switches the write and value controls together; Button12_Click uses it to lock them for
        ' UltraLight cards.
        Button18.Enabled = bEnabled
        Button8.Enabled = bEnabled
        Button6.Enabled = bEnabled
        Button16.Enabled = bEnabled
        Button17.Enabled = bEnabled

        txtValue.Enabled = bEnabled

    End Sub

    'Enable/Disable buttons given anther button(Enabled)
    Private Sub ReaderButtonsEnabled(ByVal bEnabled As Boolean)
        ' Disabling locks every card step. Enabling unlocks only request and the two reads, then
        ' re-runs the sector and block handlers, so Write and the value buttons follow the
        ' per-block rules instead of being forced on.
        Button10.Enabled = bEnabled
        If bEnabled = False Then
            Button11.Enabled = bEnabled     'Anticollision
            Button12.Enabled = bEnabled     'Selected 
            Button15.Enabled = bEnabled     'Authenticate
            cboSector.Enabled = bEnabled
            optKeyTypeA.Enabled = bEnabled
            optKeyTypeB.Enabled = bEnabled
        End If
        Button7.Enabled = bEnabled
        If bEnabled Then
            cboSector_SelectedIndexChanged(cboSector, Nothing)
            cboBlock_SelectedIndexChanged(cboBlock, Nothing)
        Else
            Button8.Enabled = bEnabled      'Write
            Button6.Enabled = bEnabled      'Value
            Button16.Enabled = bEnabled     'inc.
            Button17.Enabled = bEnabled     'dec.
        End If
        Button18.Enabled = bEnabled ' Read
    End Sub
#End Region

#Region "Option"
    'Save Key eeprom
    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        ' Stores a 12-digit key for the chosen slot and key type through mfSaveKey; nothing
        ' happens without a selection or with a key of another length.
        Dim bKeyType As MifareReader.bKeyTypeConstants
        Dim szKey As String
        Dim bKeyIndex As Byte
        szKey = txtKey.Text
        Label8.Text = ""
        If cboSaveSector.SelectedIndex <> -1 Then
            If szKey.Length = 12 Then
                bKeyIndex = cboSaveSector.SelectedIndex
                '
                If optSaveKeyTypeA.Checked Then
                    bKeyType = MifareReader.bKeyTypeConstants.KEY_A
                Else
                    bKeyType = MifareReader.bKeyTypeConstants.KEY_B
                End If
                With Label8
                    .ForeColor = Color.Black
                    .Text = "Save Sector " & bKeyIndex & "..."
                    If Not m_oReader.mfSaveKey(bKeyIndex, bKeyType, szKey) Then
                        .Text = "Save Sector " & bKeyIndex & " NG(" & m_oReader.GNetErrorCodeStr & ")"
                        .ForeColor = Color.Red ' Red = 255
                    Else
                        .Text = "Save Sector " & bKeyIndex & " OK"
                        .ForeColor = Color.Blue '
                    End If
                End With
            End If
        End If
    End Sub

    'Save all sector key
    Private Sub Button14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button14.Click
        ' Saves the same key and type into slots 0 to 15 in order, stopping at the first failure.
        Dim bKeyType As MifareReader.bKeyTypeConstants
        Dim szKey As String
        Dim bKeyIndex As Byte
        Dim bStatus As Boolean = False
        szKey = txtKey.Text

        With Label8
            .Text = ""
            .ForeColor = Color.Black
        End With
        If szKey.Length = 12 Then
            bKeyIndex = cboSaveSector.SelectedIndex
            '
            If optSaveKeyTypeA.Checked Then
                bKeyType = MifareReader.bKeyTypeConstants.KEY_A
            Else
                bKeyType = MifareReader.bKeyTypeConstants.KEY_B
            End If

            ' After an early exit the loop variable still holds the failed slot, which the message
            ' below reports.
            For bKeyIndex = 0 To 15
                Label8.Text = "Save Sector " & bKeyIndex & "..."
                bStatus = m_oReader.mfSaveKey(bKeyIndex, bKeyType, szKey)
                If bStatus = False Then Exit For
            Next
            With Label8
                If Not bStatus Then
                    .Text = "Save Sector " & bKeyIndex & " NG(" & m_oReader.GNetErrorCodeStr & ")"
                    .ForeColor = Color.Red
                Else
                    .Text = "Save Sector all OK"
                    .ForeColor = Color.Blue
                End If
            End With
        End If
    End Sub


    Private Sub txtKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtKey.Click, txtSendKey.Click
        If InputPanel1.Enabled = False Then
            InputPanel1.Enabled = True
        End If
    End Sub

    Private Sub txtSendKey_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendKey.TextChanged
        ' Uppercases in place while keeping the caret; the rewrite raises this event again, but
        ' the text is then already uppercase, so it stops there.
        With txtSendKey
            Dim szKey As String
            Dim szTemp As String
            Dim iPos As Int32
            szTemp = .Text
            szKey = szTemp
            szTemp = szTemp.ToUpper
            If szKey <> szTemp Then
                iPos = .SelectionStart
                .Text = szTemp
                .SelectionStart = iPos
            End If
        End With
    End Sub


    Private Sub txtKey_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtKey.TextChanged
        With txtKey
            Dim szKey As String
            Dim szTemp As String
            Dim iPos As Int32
            szTemp = .Text
            szKey = szTemp
            szTemp = szTemp.ToUpper
            If szKey <> szTemp Then
                iPos = .SelectionStart
                .Text = szTemp
                .SelectionStart = iPos
            End If
        End With
        ' Only a full 12-digit key unlocks both save buttons.
        If txtKey.Text.Length = 12 Then
            Button13.Enabled = True
        Else
            Button13.Enabled = False
        End If
        Button14.Enabled = Button13.Enabled
    End Sub


    Private Sub txtKey_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtKey.GotFocus, txtSendKey.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtKey_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtKey.LostFocus, txtSendKey.LostFocus
        InputPanel1.Enabled = False
    End Sub

    Private Sub txtKey_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSendKey.KeyPress, txtKey.KeyPress
        ' Key boxes accept control keys and hex digits only; lowercase letters are let through and
        ' uppercased by the TextChanged handlers.
        Select Case Asc(e.KeyChar)
            Case 0 To 31
            Case Asc("0") To Asc("9")
            Case Asc("A") To Asc("F")
            Case Asc("a") To Asc("f")
            Case Else
                e.Handled = True
        End Select
    End Sub


#End Region


#Region "Blocks"


    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtValue.KeyPress
        ' Only digits and control keys are accepted, so the value box cannot hold a sign.
        Select Case Asc(e.KeyChar)
            Case 0 To 31
            Case Asc("0") To Asc("9")
            Case Else
                e.Handled = True
        End Select
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        'Format Value block
        Dim bBlockIndex As Byte
        ' Formats the selected block as a value block holding 0; with UltraLight cards or no
        ' selection, the call is skipped and the failure path runs ReaderOPError.
        Dim bResult As Boolean = False
        Label7.Text = ""
        If cboBlock.SelectedIndex <> -1 And m_bUltraLight = False Then
            bBlockIndex = CByte(cboBlock.SelectedIndex)
            bResult = m_oReader.mfSetValue(bBlockIndex, 0)
        End If
        With Label7
            If Not bResult Then
                ReaderOPError()
                .Text = "Format Value NG(" & m_oReader.GNetErrorCodeStr & ")"
                .ForeColor = Color.Red

            Else
                ' When txtHex held text, clearing it also empties m_bBlock through
                ' txtHex_TextChanged.
                txtHex.Text = ""
                .Text = "Format Value OK"
                .ForeColor = Color.Blue
            End If
        End With

    End Sub

    Private Sub Button16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button16.Click
        ' Increments the selected value block by the typed amount, with an empty box counting as
        ' 0. A number too large for Int32, such as "3000000000", fails as an overflow without
        ' ReaderOPError, so the card session stays open.
        Dim bBlockIndex As Byte
        Dim bResult As Boolean = False
        Dim bOverFlow As Boolean = False
        Label7.Text = ""
        If cboBlock.SelectedIndex <> -1 And m_bUltraLight = False Then
            bBlockIndex = CByte(cboBlock.SelectedIndex)
            Dim szValue As String = txtValue.Text & ""
            If szValue = "" Then szValue = "0"
            Try
                bResult = m_oReader.mfValueOpt(bBlockIndex, MifareReader.bMifareOptConstants.MIFARE_OPT_INC, CInt(szValue))
            Catch ex As OverflowException
                bOverFlow = True
                bResult = False
            Catch ex As Exception
                bResult = False
            End Try

        End If
        With Label7
            If Not bResult Then
                If bOverFlow Then
                    .Text = "Increment NG(Overflow)"
                Else
                    ReaderOPError()
                    .Text = "Increment NG(" & m_oReader.GNetErrorCodeStr & ")"
                End If
                .ForeColor = Color.Red
            Else
                txtHex.Text = ""
                .Text = "Increment OK"
                .ForeColor = Color.Blue
            End If
        End With

    End Sub

    Private Sub Button17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button17.Click
        ' Works like Button16_Click, but with a decrement.
        Dim bBlockIndex As Byte
        Dim bResult As Boolean = False
        Dim bOverFlow As Boolean = False
        Label7.Text = ""
        If cboBlock.SelectedIndex <> -1 And m_bUltraLight = False Then
            bBlockIndex = CByte(cboBlock.SelectedIndex)
            Dim szValue As String = txtValue.Text & ""
            If szValue = "" Then szValue = "0"
            Try
                bResult = m_oReader.mfValueOpt(bBlockIndex, MifareReader.bMifareOptConstants.MIFARE_OPT_DEC, CInt(szValue))
            Catch ex As OverflowException
                bOverFlow = True
                bResult = False
            Catch ex As Exception
                bResult = False
            End Try
        End If
        With Label7
            If Not bResult Then
                If bOverFlow Then
                    .Text = "Decrement NG(Overflow)"
                Else
                    ReaderOPError()
                    .Text = "Decrement NG(" & m_oReader.GNetErrorCodeStr & ")"
                End If
                .ForeColor = Color.Red
            Else
                txtHex.Text = ""
                .Text = "Decrement OK"
                .ForeColor = Color.Blue
            End If
        End With

    End Sub

    Private Sub Button18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button18.Click
        ' Reads the selected block's value into txtValue; a failure or an UltraLight card sends
        ' the user back to the request step.
        Dim bBlockIndex As Byte
        Dim bResult As Boolean = False
        Label7.Text = ""
        Dim iValue As Int32
        If cboBlock.SelectedIndex <> -1 And m_bUltraLight = False Then
            bBlockIndex = CByte(cboBlock.SelectedIndex)
            bResult = m_oReader.mfGetValue(bBlockIndex, iValue)
        End If
        With Label7
            If Not bResult Then
                ReaderOPError()
                .Text = "Read Value NG(" & m_oReader.GNetErrorCodeStr & ")"
                .ForeColor = Color.Red

            Else
                txtHex.Text = ""
                txtValue.Text = iValue.ToString
                .Text = "Read Value OK"
                .ForeColor = Color.Blue
            End If
        End With

    End Sub

    Private Sub txtValue_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.GotFocus
        InputPanel1.Enabled = True
    End Sub

    Private Sub txtValue_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtValue.LostFocus
        InputPanel1.Enabled = False
    End Sub

#End Region


    Private Sub TabPage4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPage4.Click
        ' Copies the key type chosen for authentication over to the save-key options when tab 4 is
        ' tapped.
        If optKeyTypeA.Checked Then
            optSaveKeyTypeA.Checked = True
        Else
            optSaveKeyTypeB.Checked = True
        End If
    End Sub

    Private Sub TabPages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPage1.Click, TabPage2.Click, TabPage3.Click, TabPage4.Click
        ' Tapping any tab page hides the on-screen keyboard; on tab 4 this runs alongside
        ' TabPage4_Click.
        InputPanel1.Enabled = False
    End Sub


End Class
