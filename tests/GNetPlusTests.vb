Imports Microsoft.Win32

<TestFixture>
Public Class GNetPlusTests

    <Test>
    Public Sub IsValueBlockChecksLayout()
        ' The test relies on IsValueBlock returning the value through its ByRef argument.
        Dim oReader As New MifareReader
        Dim bBlock() As Byte = {&HE8, 3, 0, 0, &H17, &HFC, &HFF, &HFF, &HE8, 3, 0, 0, 5, &HFA, 5, &HFA}
        Dim iValue As Integer
        Assert.IsTrue(oReader.IsValueBlock(bBlock, iValue))
        Assert.AreEqual(1000, iValue)
        bBlock(5) = 0
        ' Byte 5 lies in the inverted copy of the value. Breaking it makes the layout check fail.
        Assert.IsFalse(oReader.IsValueBlock(bBlock, iValue), "broken inverse")
        bBlock(5) = &HFC
        bBlock(13) = 5
        ' The overload without the value argument is checked too. Only the address bytes are
        ' broken here.
        Assert.IsFalse(oReader.IsValueBlock(bBlock), "broken address bytes")
        ' Fifteen bytes, one short of a block, are rejected.
        Assert.IsFalse(oReader.IsValueBlock(New Byte(14) {}), "too short")
    End Sub

    <Test>
    Public Sub SwapValueReversesBytes()
        Dim oReader As New GNetPlus
        ' Each overload, for Long, Integer and Short, reverses the order of the bytes of its own
        ' width.
        Assert.AreEqual(&H8877665544332211L, oReader.SwapValue(&H1122334455667788L))
        Assert.AreEqual(&H44332211, oReader.SwapValue(&H11223344))
        Assert.AreEqual(CShort(&H3412), oReader.SwapValue(CShort(&H1234)))
    End Sub

    <Test>
    Public Sub SettingsParsedInAnyOrder()
        Dim oReader As New GNetPlus
        ' A new reader starts at 19200 baud, no parity, 8 data bits and 1 stop bit.
        Assert.AreEqual("19200,N,8,1", oReader.Settings)
        oReader.Settings = "E,7,1,9600"
        ' Fields are accepted in any order but are always read back in the order baud, parity,
        ' data bits, stop bits.
        Assert.AreEqual("9600,E,7,1", oReader.Settings)
        oReader.Settings = "o,2"
        ' Only parity and stop bits change here. Baud and data bits keep the values set above, and
        ' parity comes back upper-cased.
        Assert.AreEqual("9600,O,7,2", oReader.Settings)
    End Sub

    <Test>
    Public Sub PortsListedFromRegistry()
        Dim oActive As RegistryKey = Registry.LocalMachine.CreateSubKey("Drivers\Active")
        ' Earlier entries are cleared so that only the five ports below are counted.
        For Each szKey As String In oActive.GetSubKeyNames()
            oActive.DeleteSubKeyTree(szKey)
        Next
        ' The DSK entries are not COM ports. COM5 is written last of the three yet listed second,
        ' so ports are ordered by number.
        Dim szPorts(,) As String = {{"COM3:", "Drivers\BuiltIn\Serial"}, {"COM9:", "Drivers\PCMCIA\Serial"}, {"DSK3:", "Drivers\PCMCIA\ATADisk"}, {"COM5:", "Drivers\USB\Serial"}, {"DSK1:", "Drivers\PCMCIA\ATADisk"}}
        For i As Integer = 0 To szPorts.GetUpperBound(0)
            ' Subkeys are named 10 to 14.
            Dim oKey As RegistryKey = oActive.CreateSubKey(CStr(i + 10))
            oKey.SetValue("Name", szPorts(i, 0))
            oKey.SetValue("Key", szPorts(i, 1))
        Next
        Dim oReader As New GNetPlus
        Assert.AreEqual(3, oReader.NumOfPorts())
        Assert.AreEqual("COM3", oReader.EnumCommPort(0))
        Assert.AreEqual("COM5", oReader.EnumCommPort(1))
        Assert.AreEqual("COM9", oReader.EnumCommPort(2))
        ' An index past the last port gives an empty string.
        Assert.AreEqual("", oReader.EnumCommPort(3))
        Assert.AreEqual("BuiltIn", oReader.CommPortClass("COM3:"))
        ' CommPortClass takes either a name such as "COM3:" or a bare port number.
        Assert.AreEqual("USB", oReader.CommPortClass(5))
        ' External-only enumeration drops the BuiltIn COM3, leaving COM5 and COM9.
        oReader.EnumExternalCommPort = True
        Assert.AreEqual(2, oReader.NumOfPorts())
        Assert.AreEqual(5, oReader.EnumCommPortNum(0))
        ' In the filter, "!" excludes a class, so only the PCMCIA port, COM9, remains.
        Assert.AreEqual(1, oReader.NumOfPorts("PCMCIA;!BuiltIn"))
        Assert.AreEqual("COM9", oReader.EnumCommPort(0, "PCMCIA;!BuiltIn"))
        Assert.AreEqual("BuiltIn", oReader.CommPortClass(3), "a disk numbered 3 is no COM3")
        Assert.AreEqual(2, oReader.NumOfPorts(""), "empty filter leaves BuiltIn out")
        ' The result of this first pass is discarded. The next call must still start from the
        ' first match.
        oReader.EnumCommPortNum(0, "PCMCIA")
        Assert.AreEqual(9, oReader.EnumCommPortNum(0, "PCMCIA"), "a new pass rescans")
        ' The whole Drivers\Active tree is removed, not just the keys added here.
        Registry.LocalMachine.DeleteSubKeyTree("Drivers\Active")
    End Sub

    <Test>
    Public Sub QueryOnClosedPortFails()
        Dim oReader As New GNetPlus
        ' The reader was never opened, so Query fails at once with the port-closed code.
        Assert.IsFalse(oReader.Query(0))
        Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_PORTCLOSE, oReader.GNetErrorCode)
        Assert.AreEqual("Port Closed", oReader.GNetErrorCodeStr)
    End Sub

    <Test>
    Public Sub QueryOnSilentPortTimesOut()
        Using oBox As New Sandbox
            Using oRaw = oBox.RawPort("COM7")
                Dim oReader As New MifareReader
                ' A 200 ms timeout and a single retry keep the wait for the silent port short.
                oReader.GNetTimeout = 200
                oReader.GNetRetry = 1
                oReader.PortName = "COM7"
                oReader.PortOpen = True
                Assert.IsTrue(oReader.PortOpen)
                Assert.IsFalse(oReader.Query(0))
                Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oReader.GNetErrorCode)
                Dim bSent(5) As Byte
                ' The test reads the first 6 bytes the reader wrote from the other side of COM7.
                Assert.AreEqual(6, oRaw.Read(bSent, 0, 6))
                Assert.AreEqual({1, 0, 0, 0}, {bSent(0), bSent(1), bSent(2), bSent(3)})
                ' The port is closed before the raw stream and the sandbox are disposed.
                oReader.PortOpen = False
            End Using
        End Using
    End Sub

End Class
