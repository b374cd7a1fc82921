Imports System.Diagnostics
Imports System.IO

''' <summary>
''' A folder of the test's own for ports (NCF_PORT_DIR, read at each port open); the registry
''' folder is the run's (RegistryFolder below).
''' </summary>
Public Class Sandbox
    Implements IDisposable

    Public ReadOnly Folder As String
    Private ReadOnly m_oProcesses As New List(Of Process)

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "ncf-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "ports"))
        Environment.SetEnvironmentVariable("NCF_PORT_DIR", Path.Combine(Folder, "ports"))
    End Sub

    ''' <summary>
    ''' Two linked pseudo-terminals: the port file COMn in the port folder and a raw end that the
    ''' test drives itself.
    ''' </summary>
    Public Function RawPort(ByVal szPort As String) As FileStream
        Dim szRaw As String = Path.Combine(Folder, szPort & ".raw")
        Start("socat", "pty,link=" & Path.Combine(Folder, "ports", szPort) & ",raw,echo=0 pty,link=" & szRaw & ",raw,echo=0")
        WaitFor(Function() File.Exists(szRaw) AndAlso File.Exists(Path.Combine(Folder, "ports", szPort)))
        Return New FileStream(szRaw, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
    End Function

    ''' <summary>
    ''' Starts the reader stand-in on szPort (e.g. "COM5") and waits for its port file.
    ''' </summary>
    Public Function StartReader(ByVal szPort As String, Optional ByVal szOptions As String = "") As Process
        Dim oProcess As Process = Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ReaderStandIn.exe") & " " & szPort & " " & szOptions)
        WaitFor(Function() File.Exists(Path.Combine(Folder, "ports", szPort)))
        Return oProcess
    End Function

    Public Function Start(ByVal szFile As String, ByVal szArgs As String) As Process
        Dim oInfo As New ProcessStartInfo(szFile, szArgs)
        oInfo.UseShellExecute = False
        oInfo.RedirectStandardInput = True
        Dim oProcess As Process = Process.Start(oInfo)
        m_oProcesses.Add(oProcess)
        Return oProcess
    End Function

    ''' <summary>
    ''' Pumps the thread's messages until the condition holds or 10 seconds pass.
    ''' </summary>
    Public Shared Function WaitFor(ByVal oCondition As Func(Of Boolean)) As Boolean
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do Until oCondition()
            If oWatch.ElapsedMilliseconds > 10000 Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A stand-in ends at the end of its input, taking its registry entry and port away.
        For Each oProcess As Process In m_oProcesses
            If Not oProcess.HasExited Then oProcess.StandardInput.Close()
            If Not oProcess.WaitForExit(If(oProcess.StartInfo.FileName = "mono", 5000, 0)) Then oProcess.Kill()
            oProcess.WaitForExit()
        Next
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' Mono reads MONO_REGISTRY_PATH once, at the first registry use, so the whole run gets one registry
''' folder of its own; the stand-ins started by the tests inherit it.
''' </summary>
<SetUpFixture>
Public Class RegistryFolder
    <OneTimeSetUp>
    Public Sub SetUp()
        Dim szFolder As String = Path.Combine(Path.GetTempPath(), "ncf-registry-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(szFolder)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", szFolder)
    End Sub

    <OneTimeTearDown>
    Public Sub TearDown()
        Directory.Delete(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), True)
    End Sub
End Class
