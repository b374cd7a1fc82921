Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports CYTEREN.NCF.Network
Imports PS = CYTEREN.NCF.Network.clsNetworkAdapters.iPowerState

''' <summary>
''' The network library. Tests of category Handheld need the stood-in handheld (LD_LIBRARY_PATH
''' including stubs/native/lib, built by stubs/native/build.sh); the others run without it.
''' </summary>
<TestFixture>
Public Class NetworkTests

    Private Const SUSPEND As String = "System\CurrentControlSet\Control\Power\State\Suspend"

    ''' <summary>
    ''' The handheld's power manager lists its devices under Suspend; the adapters' device names
    ''' are built from the subkey there.
    ''' </summary>
    <OneTimeSetUp>
    Public Sub MakeSuspendKey()
        ' Created once for the whole fixture. Close releases the handle, and the key itself stays.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(SUSPEND & "\{98C5250D-C29A-4985-AE5F-AFE5367E5006}").Close()
    End Sub

    Private Shared Function Adapters() As List(Of clsNetworkAdapters.IP_ADAPTER_INFO)
        Dim oList As New List(Of clsNetworkAdapters.IP_ADAPTER_INFO)
        Dim oAdapter = clsNetworkAdapters.GetAdaptersInfo()
        ' Follows the oNext chain until it ends. An empty list results if GetAdaptersInfo returns
        ' Nothing.
        Do While oAdapter IsNot Nothing
            oList.Add(oAdapter)
            oAdapter = oAdapter.oNext
        Loop
        Return oList
    End Function

    Private Shared Function StateOf(ByVal oAdapter As clsNetworkAdapters.IP_ADAPTER_INFO) As PS
        Dim iState As PS = PS.PwrDeviceUnspecified
        ' StateOf fails the test when the read itself fails, naming the adapter.
        Assert.IsTrue(oAdapter.GetPowerState(iState), oAdapter.szAdapterName)
        Return iState
    End Function

    <Test>
    Public Sub WiFiRadioAnswersFalseWhereTheLibraryIsAbsent()
        Dim iState As modHPiPAQ.iPAQPowerState = modHPiPAQ.iPAQPowerState.PowerOff
        Assert.IsFalse(modHPiPAQ.IsHPiPAQ())
        Assert.IsFalse(modHPiPAQ.GetWLANPowerState(iState))
        ' A failed read leaves the ByRef state untouched.
        Assert.AreEqual(modHPiPAQ.iPAQPowerState.PowerOff, iState)
        Assert.IsFalse(modHPiPAQ.SetWLANPowerState(modHPiPAQ.iPAQPowerState.PowerOn))
    End Sub

    <Test, Category("Handheld")>
    Public Sub WiFiRadioIsSwitchedOffAndOn()
        Dim iState As modHPiPAQ.iPAQPowerState
        Assert.IsTrue(modHPiPAQ.IsHPiPAQ())
        For Each iSet In {modHPiPAQ.iPAQPowerState.PowerOff, modHPiPAQ.iPAQPowerState.PowerOn}
            Assert.IsTrue(modHPiPAQ.SetWLANPowerState(iSet))
            ' Reset before each read, so the assertion sees only what GetWLANPowerState wrote and
            ' not the previous round's state.
            iState = 5
            Assert.IsTrue(modHPiPAQ.GetWLANPowerState(iState))
            Assert.AreEqual(iSet, iState)
        Next
    End Sub

    <Test, Category("Handheld")>
    Public Sub AdapterListMatchesTheMachine()
        Dim oSeen As New List(Of String)
        For Each oAdapter In Adapters()
            Dim szName As String = oAdapter.szAdapterName
            oSeen.Add(szName)
            Dim oNic As NetworkInterface = Array.Find(NetworkInterface.GetAllNetworkInterfaces(), Function(n) n.Name = szName)
            Assert.IsNotNull(oNic, szName)
            Assert.AreEqual(oNic.Description, oAdapter.szDescription)
            Assert.AreEqual(oNic.GetIPProperties().GetIPv4Properties().Index, oAdapter.Index)
            ' Loopback interfaces must report type 24, and every other interface 6.
            Assert.AreEqual(If(oNic.NetworkInterfaceType = NetworkInterfaceType.Loopback, 24, 6), CInt(oAdapter.iType))
            ' Only the first iAddressLength bytes form the address. They are joined with colons
            ' and lower-cased to match the sysfs address file.
            Dim szMac As String = BitConverter.ToString(oAdapter.bAddress, 0, oAdapter.iAddressLength).Replace("-", ":")
            Assert.AreEqual(File.ReadAllText("/sys/class/net/" & szName & "/address").Trim(), szMac.ToLower(), szName)

            Dim oIp = oNic.GetIPProperties().UnicastAddresses.FirstOrDefault(Function(u) u.Address.AddressFamily = AddressFamily.InterNetwork)
            Dim oList As clsNetworkAdapters.IP_ADDR_STRING = oAdapter.oIpAddressList
            ' An interface with no IPv4 address gives empty address and mask strings.
            Assert.AreEqual(If(oIp Is Nothing, "", oIp.Address.ToString()), oList.szIpAddress, szName)
            Assert.AreEqual(If(oIp Is Nothing, "", oIp.IPv4Mask.ToString()), oList.szIpMask, szName)
            ' Each adapter carries a single address entry.
            Assert.IsNull(oList.oNext)
            Assert.AreEqual(oList.szIpAddress, oAdapter.iCurrentIpAddress.szIpAddress)
            ' The other lists lie inside the record; the stood-in handheld leaves them empty.
            For Each oOther In {oAdapter.oGatewayList, oAdapter.oDhcpServer, oAdapter.oPrimaryWinsServer, oAdapter.oSecondaryWinsServer}
                Assert.AreEqual("", oOther.szIpAddress, szName)
            Next
        Next
        ' Checks that no interface was missed or added, ignoring order.
        CollectionAssert.AreEquivalent(NetworkInterface.GetAllNetworkInterfaces().Select(Function(n) n.Name), oSeen)
    End Sub

    <Test, Category("Handheld")>
    Public Sub AdapterPowerStateIsSetAndRead()
        Dim oAdapter = Adapters().Find(Function(a) a.iType = clsNetworkAdapters.IP_ADAPTER_INFO.iIP_AdapterTypeConstants.MIB_IF_TYPE_ETHERNET)
        Dim oOther = Adapters().Find(Function(a) a.szAdapterName <> oAdapter.szAdapterName)
        ' Read before any change, so the last assertion shows that setting one adapter leaves the
        ' others alone.
        Dim iOther As PS = StateOf(oOther)
        ' Sleep counts as on here; off and unspecified as off.
        For Each oCase In {Tuple.Create(PS.PwrPowerOff, False), Tuple.Create(PS.PwrSleep, True),
                           Tuple.Create(PS.PwrDeviceUnspecified, False), Tuple.Create(PS.PwrFullPowerOn, True)}
            Assert.IsTrue(oAdapter.SetPowerState(oCase.Item1))
            Assert.AreEqual(oCase.Item1, StateOf(oAdapter))
            Assert.AreEqual(oCase.Item2, oAdapter.IsAdaptersPowerOn(), oCase.Item1.ToString())
        Next
        Assert.AreEqual(iOther, StateOf(oOther))
    End Sub

    <Test, Category("Handheld")>
    Public Sub WiFiAdaptersTurnOffAndSavedStatesComeBack()
        Dim oAll = Adapters()
        For Each oAdapter In oAll
            ' Loopback adapters are set to low power and all others to full power, giving a known
            ' starting point.
            oAdapter.SetPowerState(If(oAdapter.iType = 24, PS.PwrLowerPowerOn, PS.PwrFullPowerOn))
        Next
        ' One saved state per adapter, which is later fed back to SetAdaptersState.
        Dim oSaved() As clsNetworkAdapters.clsAdapterState = clsNetworkAdapters.GetAdaptersState()
        Assert.AreEqual(oAll.Count, oSaved.Length)
        Assert.IsTrue(clsNetworkAdapters.IsWiFiAdapterPowerOn())

        Assert.IsTrue(clsNetworkAdapters.TrunOffWiFiAdapters())
        Assert.IsFalse(clsNetworkAdapters.IsWiFiAdapterPowerOn())
        For Each oAdapter In oAll
            ' Only the non-loopback adapters are switched off. Loopback keeps its low-power state.
            Assert.AreEqual(If(oAdapter.iType = 24, PS.PwrLowerPowerOn, PS.PwrPowerOff), StateOf(oAdapter), oAdapter.szAdapterName)
        Next
        ' A second call with nothing left on returns False.
        Assert.IsFalse(clsNetworkAdapters.TrunOffWiFiAdapters())

        ' Restoring the saved array brings back each adapter's state from before the switch-off.
        Assert.IsTrue(clsNetworkAdapters.SetAdaptersState(oSaved))
        Assert.IsTrue(clsNetworkAdapters.IsWiFiAdapterPowerOn())
        For Each oAdapter In oAll
            Assert.AreEqual(If(oAdapter.iType = 24, PS.PwrLowerPowerOn, PS.PwrFullPowerOn), StateOf(oAdapter), oAdapter.szAdapterName)
        Next
    End Sub

End Class
