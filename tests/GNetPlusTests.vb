<TestFixture>
Public Class GNetPlusTests

    <Test>
    Public Sub QueryOnSilentPortTimesOut()
        Using oBox As New Sandbox
            Using oRaw = oBox.RawPort("COM7")
                Dim oReader As New MifareReader
                oReader.GNetTimeout = 200
                oReader.GNetRetry = 1
                oReader.PortName = "COM7"
                oReader.PortOpen = True
                Assert.IsTrue(oReader.PortOpen)
                Assert.IsFalse(oReader.Query(0))
                Assert.AreEqual(GNetPlus.GNetErrorConstants.IDS_GNET_ERR_TIMEOUT, oReader.GNetErrorCode)
                Dim bSent(5) As Byte
                Assert.AreEqual(6, oRaw.Read(bSent, 0, 6))
                Assert.AreEqual(1, bSent(0))
                oReader.PortOpen = False
            End Using
        End Using
    End Sub

End Class
