Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports MifareDemo

''' <summary>
''' Drives the MifareDemo window through its controls' events against the reader stand-in.
''' </summary>
<TestFixture>
Public Class DemoTests
    ''' <summary>
    ''' Made fresh in SetUp for each test and disposed last in TearDown, so every test starts from
    ''' its own sandbox.
    ''' </summary>
    Private m_oBox As Sandbox
    ''' <summary>
    ''' Set only by ShowForm; TearDown uses it without a null check, so every test must show the
    ''' form.
    ''' </summary>
    Private m_oForm As frmMain

    <SetUp>
    Public Sub SetUp()
        m_oBox = New Sandbox
    End Sub

    <TearDown>
    Public Sub TearDown()
        ' A window left active would still probe the ports that later tests plug in.
        RaiseFormEvent("OnDeactivate")
        ' ClearAndExit has already disposed the form through its exit button, so closing the port
        ' and disposing are skipped there.
        If Not m_oForm.IsDisposed Then
            ' Click asserts the button is enabled before it closes the port.
            Click("Button2")
            m_oForm.Dispose()
        End If
        ' Disposed only after the form is gone, so nothing in the form still holds a port from
        ' this sandbox.
        m_oBox.Dispose()
    End Sub

    Private Sub ShowForm()
        ' Each call makes a new window, so state never carries over from an earlier test.
        m_oForm = New frmMain
        m_oForm.Show()
        ' Pumps the messages queued while the window was shown, so its start-up work is done
        ' before any assertion reads a control.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Xvfb has no window manager to activate and deactivate the window, as a tap would.
    ''' </summary>
    Private Sub RaiseFormEvent(ByVal szMethod As String)
        ' Looks up Form's protected handler by name. Invoking it through reflection still
        ' dispatches virtually, so any override in frmMain and the event's handlers run.
        GetType(Form).GetMethod(szMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(m_oForm, {EventArgs.Empty})
    End Sub

    Private Function Ctl(Of T)(ByVal szName As String) As T
        ' The designer's controls are reached through frmMain's non-public instance properties. A
        ' misspelled name makes GetProperty return Nothing, and the call then throws instead of
        ' failing an assertion.
        Return CType(GetType(frmMain).GetProperty(szName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(m_oForm, Nothing), T)
    End Function

    Private Function Text(ByVal szName As String) As String
        ' Works for labels, text boxes and combo boxes alike through Control.Text.
        Return Ctl(Of Control)(szName).Text
    End Function

    ''' <summary>
    ''' Raises the button's Click as a tap would, once the form has enabled it.
    ''' </summary>
    Private Sub Click(ByVal szName As String)
        Dim oButton As Button = Ctl(Of Button)(szName)
        ' OnClick raises Click without checking Enabled. This assertion stops the test where a
        ' real tap would have been ignored.
        Assert.IsTrue(oButton.Enabled, szName & " is enabled")
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oButton, {EventArgs.Empty})
        ' Lets the work the handler posted to the window run before the caller reads the result.
        Application.DoEvents()
    End Sub

    Private Function ScanReader(Optional ByVal szOptions As String = "") As Process
        ' Assigning to the function name sets the return value, so callers get the reader's
        ' Process and can write to its standard input.
        ScanReader = m_oBox.StartReader("COM5", szOptions)
        ShowForm()
        ' Button1 scans the ports for a reader. A found reader shows its port at the end of the
        ' caption, as in "... on COM5".
        Click("Button1")
        StringAssert.EndsWith(" on COM5", Text("labCaption"))
    End Function

    ''' <summary>
    ''' Request, Anti-collision, Select and Authenticate on the selected sector and key type.
    ''' </summary>
    Private Sub OpenCard(ByVal iSector As Integer, Optional ByVal szKey As String = Nothing)
        Click("Button10")
        Click("Button11")
        Click("Button12")
        ' The sector is chosen only after Request, which is when the 4K test finds the sector list
        ' filled.
        Ctl(Of ComboBox)("cboSector").SelectedIndex = iSector
        ' When no key is given, Send Key is left as it is, so a caller can authenticate with a key
        ' already saved in the reader.
        If szKey IsNot Nothing Then
            Ctl(Of CheckBox)("chkSendKey").Checked = True
            Ctl(Of TextBox)("txtSendKey").Text = szKey
        End If
        Click("Button15")
    End Sub

    <Test>
    Public Sub StartListsPortsWithClass()
        m_oBox.StartReader("COM5", "--class USB")
        ShowForm()
        ' The class passed by --class shows after the port name with three spaces and a dash.
        Assert.AreEqual({"COM5   - USB"}, Ctl(Of ComboBox)("cboPorts").Items.Cast(Of String).ToArray())
    End Sub

    <Test>
    Public Sub AutoScanFindsReaderAndClosePortLocks()
        ScanReader()
        StringAssert.StartsWith("PGM-T0605 ", Text("labCaption"))
        StringAssert.Contains("   Found PGM-T0605", Text("txtView"))
        Assert.IsTrue(Ctl(Of TabPage)("TabPage2").Enabled And Ctl(Of TabPage)("TabPage4").Enabled)
        Click("Button2")
        ' Closing the port disables both tabs and the Request button together.
        Assert.IsFalse(Ctl(Of TabPage)("TabPage2").Enabled Or Ctl(Of TabPage)("TabPage4").Enabled)
        Assert.IsFalse(Ctl(Of Button)("Button10").Enabled)
    End Sub

    <Test>
    Public Sub AutoScanWithoutReaderFindsNone()
        ' Registers COM7 as a PCMCIA serial port, a class the enumeration counts as external.
        Dim oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Drivers\Active\90")
        oKey.SetValue("Name", "COM7:")
        oKey.SetValue("Key", "Drivers\PCMCIA\Serial")
        Try
            ' The raw stream keeps COM7 open with nothing answering, so the scan finds the port
            ' but no reader.
            Using oRaw As FileStream = m_oBox.RawPort("COM7")
                ShowForm()
                Click("Button1")
                Assert.AreEqual("", Text("labCaption"))
                StringAssert.Contains("No External COM Port!!", Text("txtView"))
                Assert.IsFalse(Ctl(Of TabPage)("TabPage2").Enabled)
            End Using
        Finally
            ' Runs even when an assertion fails, so later tests never see COM7 in the registry.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Drivers\Active\90")
        End Try
    End Sub

    <Test>
    Public Sub AuthenticatesOneKWithSentAndSavedKeys()
        ScanReader()
        OpenCard(1, "FFFFFFFFFFFF")
        Assert.AreEqual("MIFARE 1K", Text("Label1"))
        ' The 1K card's identifier shows as 8 characters, against 16 for the ultralight card
        ' below.
        Assert.AreEqual(8, Text("Label2").Length)
        Assert.AreEqual("Pass", Text("Label4"))
        ' A passed authentication moves the tab control to index 2.
        Assert.AreEqual(2, Ctl(Of TabControl)("TabControl1").SelectedIndex)
        ' Key B saved in the reader for sector 2, then used with Send Key off.
        Ctl(Of TextBox)("txtKey").Text = "FFFFFFFFFFFF"
        Ctl(Of RadioButton)("optSaveKeyTypeB").Checked = True
        Ctl(Of ComboBox)("cboSaveSector").SelectedIndex = 2
        Click("Button13")
        Assert.AreEqual("Save Sector 2 OK", Text("Label8"))
        Ctl(Of RadioButton)("optKeyTypeB").Checked = True
        Ctl(Of CheckBox)("chkSendKey").Checked = False
        OpenCard(2)
        Assert.AreEqual("Pass", Text("Label4"))
        ' A wrong key shows red and sends the sequence back to Request.
        OpenCard(3, "123456789012")
        Assert.AreEqual("Authentication Error", Text("Label4"))
        Assert.AreEqual(Color.Red, Ctl(Of Label)("Label4").ForeColor)
        ' After the failure only Request is enabled again. Anti-collision and the block tab stay
        ' off until the sequence is repeated.
        Assert.IsTrue(Ctl(Of Button)("Button10").Enabled)
        Assert.IsFalse(Ctl(Of Button)("Button11").Enabled Or Ctl(Of TabPage)("TabPage3").Enabled)
    End Sub

    <Test>
    Public Sub FourKSectorAbove15ForcesSentKey()
        ScanReader("--card 4k")
        Click("Button10")
        Assert.AreEqual("MIFARE 4K", Text("Label1"))
        Assert.AreEqual(40, Ctl(Of ComboBox)("cboSector").Items.Count)
        Click("Button11")
        Click("Button12")
        Ctl(Of ComboBox)("cboSector").SelectedIndex = 35
        ' Choosing sector 35, above 15, checks Send Key and locks it.
        Assert.IsTrue(Ctl(Of CheckBox)("chkSendKey").Checked)
        Assert.IsFalse(Ctl(Of CheckBox)("chkSendKey").Enabled)
        Assert.AreEqual(16, Ctl(Of ComboBox)("cboBlock").Items.Count)
        Click("Button15")
        Assert.AreEqual("Pass", Text("Label4"))
    End Sub

    <Test>
    Public Sub UltralightSelectsWithoutAuthentication()
        ScanReader("--card ultralight")
        Click("Button10")
        Click("Button11")
        Click("Button12")
        Assert.AreEqual("MIFARE ultralight", Text("Label1"))
        Assert.AreEqual(16, Text("Label2").Length)
        Assert.IsTrue(Ctl(Of TabPage)("TabPage3").Enabled)
        ' Ultralight needs no key, so Authenticate stays disabled while the block tab is already
        ' usable after Select.
        Assert.IsFalse(Ctl(Of Button)("Button15").Enabled)
        Ctl(Of ComboBox)("cboBlock").SelectedIndex = 5
        Ctl(Of RadioButton)("optHex").Checked = True
        Click("Button7")
        Assert.AreEqual("Read OK", Text("Label6"))
        Assert.AreEqual(8, Text("txtHex").Length)
    End Sub

    <Test>
    Public Sub BlocksReadWriteAndValues()
        ScanReader()
        OpenCard(1, "FFFFFFFFFFFF")
        Ctl(Of ComboBox)("cboBlock").SelectedIndex = 1
        Ctl(Of RadioButton)("optHex").Checked = True
        Ctl(Of TextBox)("txtHex").Text = "41424344000000000000000000000000"
        Click("Button8")
        Assert.AreEqual("Write OK", Text("Label6"))
        Ctl(Of TextBox)("txtHex").Text = ""
        Click("Button7")
        Assert.AreEqual("41424344000000000000000000000000", Text("txtHex"))
        Ctl(Of RadioButton)("optASCII").Checked = True
        ' Switching to ASCII shows the same block as text, so the bytes written above read back as
        ' "ABCD".
        StringAssert.StartsWith("ABCD", Text("txtHex"))
        Assert.AreEqual("", Text("txtValue"))
        Click("Button6")
        Assert.AreEqual("Format Value OK", Text("Label7"))
        Click("Button7")
        ' Reading the freshly formatted value block fills the value box with 0.
        Assert.AreEqual("0", Text("txtValue"), "value box filled from a value block")
        Ctl(Of TextBox)("txtValue").Text = "7"
        Click("Button16")
        Assert.AreEqual("Increment OK", Text("Label7"))
        Ctl(Of TextBox)("txtValue").Text = "2"
        Click("Button17")
        Assert.AreEqual("Decrement OK", Text("Label7"))
        Click("Button18")
        ' Worked value: 0 incremented by 7, then decremented by 2, reads back as 5.
        Assert.AreEqual("5", Text("txtValue"))
        ' 9999999999 is beyond the Integer range, and the form reports the increment as an
        ' overflow.
        Ctl(Of TextBox)("txtValue").Text = "9999999999"
        Click("Button16")
        Assert.AreEqual("Increment NG(Overflow)", Text("Label7"))
    End Sub

    <Test>
    Public Sub OptionSaveAllKeysAndHalt()
        ScanReader()
        Click("Button10")
        Ctl(Of TextBox)("txtKey").Text = "A0A1A2A3A4A5"
        Click("Button14")
        Assert.AreEqual("Save Sector all OK", Text("Label8"))
        Click("Button9")
        Assert.AreEqual("Halt OK", Text("Label5"))
        Assert.IsFalse(Ctl(Of Button)("Button11").Enabled)
        Click("Button10")
        ' Request after Halt finds no card, so the card label turns red.
        Assert.AreEqual(Color.Red, Ctl(Of Label)("Label1").ForeColor, "a halted card does not answer")
    End Sub

    <Test>
    Public Sub ReaderFramesWrittenToLog()
        Dim oReader As Process = ScanReader()
        oReader.StandardInput.WriteLine("T hello")
        oReader.StandardInput.WriteLine("X")
        oReader.StandardInput.Flush()
        ' Frames arrive asynchronously from the reader process, so the log is polled. Its text is
        ' the failure message.
        Assert.IsTrue(Sandbox.WaitFor(Function() Text("txtView").Contains("OnEvent - hello") And Text("txtView").Contains("OnGNetPlus - 58")), Text("txtView"))
    End Sub

    <Test>
    Public Sub PluginFoundAndRemovalCloses()
        ShowForm()
        ' Raised by hand because no window manager activates the window. An active window reacts
        ' to the device-change posts.
        RaiseFormEvent("OnActivated")
        ' A port name no other test uses: the port watch sees it appear whatever folder it saw before.
        Dim oReader As Process = m_oBox.StartReader("COM6")
        ' The port watch polls the port folder every 250 ms, so the plug-in is awaited rather than
        ' checked at once.
        Assert.IsTrue(Sandbox.WaitFor(Function() Text("labCaption").EndsWith(" on COM6")), Text("txtView"))
        StringAssert.Contains("COM6 is Plugin", Text("txtView"))
        Assert.IsTrue(Ctl(Of TabPage)("TabPage2").Enabled)
        ' Closing the reader's input should make COM6 disappear, which the watch then posts as a
        ' removal.
        oReader.StandardInput.Close()
        Assert.IsTrue(Sandbox.WaitFor(Function() Text("txtView").Contains("COM6 is Remove and Closed")), Text("txtView"))
        Assert.IsFalse(Ctl(Of TabPage)("TabPage2").Enabled)
        Assert.AreEqual("", Text("labCaption"))
    End Sub

    <Test>
    Public Sub ClearAndExit()
        ScanReader()
        Click("Button4")
        ' Button4 empties the log.
        Assert.AreEqual("", Text("txtView"))
        Click("Button3")
        Assert.IsTrue(m_oForm.IsDisposed)
    End Sub

End Class
